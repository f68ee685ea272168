' Builds SQL Server text that flattens visa and payment records from ActVisa, ActVisa1, ActVisa2,
' ActPayVisa and ActPayVisa1 into one row set of amounts per budget code. It then runs that text,
' or wraps it into temporary tables, data tables or the ActPayAllDetail table. GetVisaMoneyDT sums
' the row set into used amounts, and GetBudgetSQL and GetBudgetDT sum bgtBudget rows into budget
' amounts. The check methods subtract one from the other and return an approval or a message. The
' generated text names parameters such as @acmYear and @parAcmWordNum, so every caller must add
' matching parameters before executing it.
Option Strict Off
Imports ToolsFun.DbClass
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports ToolsFun
Imports System.Web
Imports ReportFun
''' <summary>
''' Holds only Shared members. Callers pass connections, transactions and commands in, and no field
''' or cache survives between calls.
''' </summary>
Public Class CheckBudget

    Public Shared Function GetPayDetailSQL( _
    Optional ByVal EDate As String = Nothing, _
    Optional ByVal SDate As String = Nothing, _
    Optional ByVal acmYear As Integer = 0, _
    Optional ByVal parAcmWordNum As String = Nothing, _
    Optional ByVal parPassFlag As String = Nothing _
    ) As String
        Dim Rv As String, WhereFlag As Boolean = False
        Rv = ""
        Rv &= "SELECT    " & vbCrLf
        ' Key columns come from V and fall back to PV when the V side is null, so every row
        ' carries a year, a master number and a visa number.
        Rv &= "        ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo, ISNULL(V.acvNo,PV.acvNo) as acvNo " & vbCrLf
        ' acmNoPrv takes the first non-null value from the deepest level upward and ends with
        ' V.acmNo when no level sets one. For example, a chain with only V and V1, where
        ' V1.acmNoPrv is 7 and V.acmNoPrv is null, yields 7. The wrappers below join ActMain on
        ' IsNull(acmNoPrv, acmNo), so this column decides which master row a detail line is
        ' reported under.
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),IsNull(V.acmNoPrv, V.acmNo)) AS acmNoPrv" & vbCrLf
        ' Absent child levels are reported as 0 rather than null. The join conditions below follow
        ' the same convention: a row attached directly to a higher level stores 0 in the keys of
        ' the level it skips.
        Rv &= "      , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf
        Rv &= "      , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf
        Rv &= "      , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf
        ' acpPayYear1 exists only for rows that reach ActPayVisa1, and it is read from actPay1 by
        ' the PV1 keys. The scalar subquery must find at most one row, or SQL Server stops the
        ' whole statement with an error. Rows without PV1 get NULL, which GetVisaMoneyDT handles
        ' through IsNull(acpPayYear1, acpPayYear).
        Rv &= "     , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1 " & _
                        "                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear " & vbCrLf & _
                        "                                                     And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                        "                                                     And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                        "        End ) As acpPayYear1 " & vbCrLf
        Rv &= "      , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf
        ' Each code column takes the most specific value available, in the order PV1, PV, V2, V1,
        ' V. A code left null on a child record therefore inherits the value from its parent.
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode  " & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtDepCode,PV.acvBgtDepCode),V2.acvBgtDepCode),V1.acvBgtDepCode),V.acvBgtDepCode) AS acvBgtDepCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag " & vbCrLf
        ' The amount comes from the deepest level that exists, found by testing that level's key
        ' column for NULL rather than its amount. A level that is present but has a null amount
        ' yields 0 through the outer ISNULL; it does not fall back to the parent.
        Rv &= "      , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney" & vbCrLf
        Rv &= "                   WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END),0) AS acvMoney" & vbCrLf
        ' acvMoney_Kind records which level supplied the amount: 12 for ActPayVisa1, 11 for
        ' ActPayVisa, 3 for ActVisa2, 2 for ActVisa1 and 1 for ActVisa. GetVisaMoneyDT builds its
        ' sums on these values, for example treating kind 11 and above as payments.
        Rv &= "      ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 WHEN PV.acvSubNo IS NOT NULL THEN 11" & vbCrLf
        Rv &= "        WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) AS acvMoney_Kind  " & vbCrLf
        ' Detail rows carry residual flag 1. The remainder branches below use 2, 3, 11 or 12 to
        ' name the child level that took part of the parent's amount, and GetVisaMoneyDT reads
        ' flag 3 together with kinds 1 and 2 to form 標餘款.
        Rv &= "      , 1 AS acvMoney_ResFlag" & vbCrLf
        ' Adjustments come only from child levels; a bare ActVisa row contributes 0 through the
        ' ELSE branch.
        Rv &= "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf
        Rv &= "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney ELSE 0 END),0) AS acvAdjustMoney" & vbCrLf
        Rv &= " FROM" & vbCrLf
        Rv &= " ActVisa V " & vbCrLf
        Rv &= " LEFT OUTER JOIN ActVisa1 V1 " & vbCrLf
        ' When a year is given, the filter sits inside the ON clause. It therefore limits which V1
        ' rows attach but does not remove V rows; the WHERE added further down does that.
        Rv &= " ON " & If(acmYear > 0, " V1.acmYear=@acmYear AND ", "") & "V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        Rv &= " LEFT OUTER JOIN ActVisa2 V2 " & vbCrLf
        Rv &= " ON " & If(acmYear > 0, " V2.acmYear=@acmYear AND ", "") & "V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        ' A V2 row attaches only when its V1 keys equal the V1 keys found for this row, or are 0
        ' when no V1 row matched. A V2 record is thus reported under exactly the V1 record it
        ' names.
        Rv &= "                                And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
        ' ActPayVisa and ActPayVisa1 are joined inside parentheses. PV1 attaches to its own PV
        ' first, and the pair then joins the visa chain as one unit, so PV1 rows can only ever
        ' match through their PV row.
        Rv &= " Left  JOIN" & vbCrLf
        Rv &= " (ActPayVisa PV " & vbCrLf
        Rv &= "  LEFT OUTER JOIN" & vbCrLf
        Rv &= "  ActPayVisa1 PV1 " & vbCrLf
        ' PV1 must agree with PV on every key, including payment year, payment number, sub number
        ' and both child-level key pairs.
        Rv &= "  ON " & If(acmYear > 0, " PV1.acmYear=@acmYear AND ", "") & "PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
        Rv &= "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        Rv &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
        Rv &= "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
        Rv &= " )" & vbCrLf
        ' PV attaches to the specific V, V1, V2 combination of the row, with 0 standing for an
        ' absent level. A payment made directly on an ActVisa row stores 0 in both child key
        ' pairs.
        Rv &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        Rv &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
        Rv &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)" & vbCrLf
        ' The year filter uses ISNULL(V.acmYear, PV.acmYear), so a row is kept by whichever side
        ' supplied its year.
        If acmYear > 0 Then
            Rv &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        End If
        ' Keeps rows whose master number belongs to an actMain record whose first non-null of
        ' acmTopWordNum, acmSourWordNum and acmWordNum equals @parAcmWordNum. In Visual Basic,
        ' comparing a String with Nothing treats Nothing as an empty string, so an empty
        ' parAcmWordNum also skips this filter.
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' UNION ALL pairs columns by position, not by name. Each branch below must therefore list
        ' the same 26 columns in the same order as the first branch, and literal NULLs fill the
        ' keys of levels that do not apply to a remainder row.
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select  " & vbCrLf
        Rv &= "        acmYear, acmNo, acvNo " & vbCrLf
        Rv &= "        , acmNoPrv  " & vbCrLf
        Rv &= "        , Null As acmNo1, Null As acvNo1 " & vbCrLf
        Rv &= "        , Null As acmNo2, NULL AS acvNo2  " & vbCrLf
        Rv &= "        , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  " & vbCrLf
        Rv &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  " & vbCrLf
        Rv &= "        , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvBgtDepcode, acvPrePayFlag " & vbCrLf
        ' The ActVisa remainder is the record's amount less everything its direct children used,
        ' each child counted as amount plus adjustment. For example, an amount of 1000 with
        ' ActVisa1 children of 300 and 200, one direct ActVisa2 child of 100 and no direct payment
        ' gives 1000 - (500 + 100 + 0) = 400.
        Rv &= "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " & vbCrLf
        Rv &= "        , 1 AS acvMoney_Kind " & vbCrLf
        ' The flag names the first child level that exists, checked in the order ActVisa1,
        ' ActVisa2, payment. A record that has only direct payments gets 11.
        Rv &= "        , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
        Rv &= "      , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "FROM (" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear, acmNo, acvNo " & vbCrLf
        Rv &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode " & vbCrLf
        Rv &= "       , acvAccKind, acvBizCode, acvBgtDepCode, acvPrePayFlag, acvMoney " & vbCrLf
        Rv &= "       , IsNull(V.acmNoPrv, V.acmNo) As acmNoPrv " & vbCrLf
        ' Each child sum is NULL, not 0, when the record has no children of that level. The outer
        ' WHERE relies on this to drop records that were never split.
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa1 V1 " & vbCrLf
        Rv &= "  WHERE V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_V1" & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa2 V2 " & vbCrLf
        Rv &= "  WHERE V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        ' Only ActVisa2 rows hung directly on the ActVisa record, with both V1 keys 0, count here.
        ' ActVisa2 rows under an ActVisa1 record are handled in the ActVisa1 remainder branch.
        Rv &= "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_V2" & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
        Rv &= "  WHERE PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        ' Likewise, only payments made directly on the ActVisa record, with all four child keys 0,
        ' are subtracted here.
        Rv &= "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
        Rv &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_P" & vbCrLf
        Rv &= "FROM actVisa V " & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE V.acmYear=@acmYear "
        End If
        ' A remainder row is produced only when at least one child sum exists and the children do
        ' not consume the whole amount. If 1000 is split into children totalling exactly 1000, or
        ' has no children at all, no remainder row appears; the unsplit case is covered by the
        ' detail branch.
        Rv &= ") E WHERE "
        Rv &= "E.acvMoney<>(ISNULL(E.acvMoney_Out_V1,0)+ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V1 IS NOT NULL OR E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL )" & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear,acmNo, acvNo " & vbCrLf
        Rv &= "       , acmNoPrv " & vbCrLf
        Rv &= "       , acmNo1, acvNo1  " & vbCrLf
        Rv &= "       , Null As acmNo2, Null AS acvNo2  " & vbCrLf
        Rv &= "       , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo " & vbCrLf
        Rv &= "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  " & vbCrLf
        Rv &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvBgtDepCode, acvPrePayFlag " & vbCrLf
        ' The ActVisa1 remainder subtracts the ActVisa2 records and direct payments under this V1
        ' record. Payments that sit under an ActVisa2 record are left to the ActVisa2 branch.
        Rv &= "       , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " & vbCrLf
        Rv &= "       , 2 AS acvMoney_Kind" & vbCrLf
        ' Flag 3 when ActVisa2 children exist, otherwise 11 for payments only.
        Rv &= "       , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag " & vbCrLf
        Rv &= "        , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= " ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= " ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind, ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode" & vbCrLf & _
                " , ISNULL(V1.acvBgtDepCode,V.acvBgtDepCode) AS acvBgtDepCode" & vbCrLf
        Rv &= " ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag " & vbCrLf
        ' acmNoPrv prefers V1, then V's own acmNoPrv, then V.acmNo, the same order the detail
        ' branch uses.
        Rv &= " ,ISNULL(V1.acmNoPrv,IsNull(V.acmNoPrv, V.acmNo)) AS acmNoPrv " & vbCrLf
        Rv &= " ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney " & vbCrLf
        Rv &= ", v1.acmNo1, v1.acvNo1 " & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa2 V2 " & vbCrLf
        Rv &= "  WHERE V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo" & vbCrLf
        Rv &= "  And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_v2" & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
        Rv &= "  WHERE PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo" & vbCrLf
        Rv &= "  AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_P" & vbCrLf
        Rv &= "FROM actVisa1 V1 " & vbCrLf
        ' The parent ActVisa row is joined only so codes can be inherited. A V1 row without a
        ' parent still appears, with codes from V1 alone.
        Rv &= "     LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE V1.acmYear=@acmYear "
        End If
        ' Same rule as the ActVisa branch: a remainder row appears only when some child exists and
        ' the amounts differ.
        Rv &= ") E WHERE E.acvMoney<>(ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL)" & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear, acmNo, acvNo " & vbCrLf
        Rv &= "       , acmNoPrv  " & vbCrLf
        Rv &= "       , acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf
        Rv &= "       , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo " & vbCrLf
        Rv &= "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 " & vbCrLf
        Rv &= "       , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode, acvBgtDepCode,acvPrePayFlag" & vbCrLf
        ' ActVisa2 remainders always carry kind 3 and flag 11, since payments are their only child
        ' level.
        Rv &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag" & vbCrLf
        Rv &= "        , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind ,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf & _
                    " ,ISNULL(ISNULL(V2.acvBgtDepCode,V1.acvBgtDepCode),V.acvBgtDepCode) AS acvBgtDepCode" & vbCrLf & _
              "       ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),IsNull(V.acmNoPrv, V.acmNo)) AS acmNoPrv  " & vbCrLf
        Rv &= " ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney" & vbCrLf
        Rv &= " ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 " & vbCrLf
        Rv &= "  , V2.acvPrePayFlag "
        ' A payment counts against an ActVisa2 record only when all six visa keys match, so each
        ' payment is charged to exactly one visa level.
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
        Rv &= "  WHERE  PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo" & vbCrLf
        Rv &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1" & vbCrLf
        Rv &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
        Rv &= "  ) AS acvMoney_Out" & vbCrLf
        Rv &= "FROM actVisa2 V2 " & vbCrLf
        ' V1 and V are left-joined only for code inheritance, in the order V2, V1, V.
        Rv &= "     LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "     LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE V2.acmYear=@acmYear "
        End If
        ' acvMoney_Out IS NOT NULL drops ActVisa2 records that have no payments at all.
        Rv &= ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear, acmNo, acvNo " & vbCrLf
        Rv &= "       , acmNoPrv  " & vbCrLf
        Rv &= "       , acmNo1, acvNo1  " & vbCrLf
        Rv &= "       , acmNo2, acvNo2  " & vbCrLf
        Rv &= "       , acpPayYear, acpPayNo, acvSubNo " & vbCrLf
        Rv &= "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 " & vbCrLf
        Rv &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvBgtDepCode, acvPrePayFlag " & vbCrLf
        ' ActPayVisa remainders subtract the ActPayVisa1 lines under the same payment and sub
        ' number; kind 11 with flag 12 marks a payment partly carried by those lines. For example,
        ' a payment of 500 with ActPayVisa1 lines of 200 and 250 leaves a remainder of 50.
        Rv &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  " & vbCrLf
        Rv &= "       , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag " & vbCrLf
        Rv &= "        , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvBgtDepCode,V2.acvBgtDepCode),V1.acvBgtDepCode),V.acvBgtDepCode) AS acvBgtDepCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
        Rv &= "      ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv), IsNull(V.acmNoPrv, V.acmNo)) AS acmNoPrv " & vbCrLf
        Rv &= " ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney " & vbCrLf
        Rv &= " ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  " & vbCrLf
        Rv &= " ,PV.acpPayNo, PV.acvSubNo " & vbCrLf
        ' The ActPayVisa1 match uses all nine keys shared with the parent payment, so lines
        ' belonging to another sub number are not subtracted.
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa1 PV1 " & vbCrLf
        Rv &= "  WHERE  PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
        Rv &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
        Rv &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
        Rv &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        Rv &= "  ) AS acvMoney_Out" & vbCrLf
        Rv &= "FROM actPayVisa PV " & vbCrLf
        ' Visa levels are left-joined from the payment side, so codes can be inherited in the
        ' order PV, V2, V1, V even when a visa level is absent.
        Rv &= "     LEFT OUTER JOIN actVisa2 V2 ON PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
        Rv &= "     LEFT OUTER JOIN actVisa1 V1 ON PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "     LEFT OUTER JOIN actVisa V ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE PV.acmYear=@acmYear "
        End If
        Rv &= ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        Return Rv
    End Function

    ''' <summary>
    ''' Produces the same five-branch layout as GetPayDetailSQL, but each visa or payment table is
    ''' inner-joined to its master table (actMain, actMain1, actMain2, actPay, actPay1), so records
    ''' without a master row are left out. Each branch adds acmBgtUnitNo, acmWorkUnitNo, acmWordNum
    ''' and acmPassFlag from those masters and has no acvBgtDepCode column. The payment group is
    ''' FULL OUTER JOINed, so payments with no matching visa chain still appear. When no level sets
    ''' acmNoPrv, it falls back directly to V.acmNo.
    ''' </summary>
    Public Shared Function GetPayDetailSQLV2( _
    Optional ByVal EDate As String = Nothing, _
    Optional ByVal SDate As String = Nothing, _
    Optional ByVal acmYear As Integer = 0, _
    Optional ByVal parAcmWordNum As String = Nothing, _
    Optional ByVal parPassFlag As String = Nothing _
    ) As String
        Dim Rv As String, WhereFlag As Boolean = False
        Rv = ""
        Rv &= "SELECT    " & vbCrLf
        ' For payment rows that found no visa chain through the FULL OUTER JOIN, the V columns are
        ' null, so these keys come from PV.
        Rv &= "        ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo, ISNULL(V.acvNo,PV.acvNo) as acvNo " & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf
        Rv &= "      , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf
        Rv &= "      , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf
        Rv &= "      , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf
        Rv &= "     , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1 " & _
                        "                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear " & vbCrLf & _
                        "                                                     And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                        "                                                     And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                        "        End ) As acpPayYear1 " & vbCrLf
        Rv &= "      , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode  " & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        Rv &= "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag " & vbCrLf
        Rv &= "      , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney" & vbCrLf
        Rv &= "                   WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END),0) AS acvMoney" & vbCrLf
        Rv &= "      ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 WHEN PV.acvSubNo IS NOT NULL THEN 11" & vbCrLf
        Rv &= "        WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) AS acvMoney_Kind  " & vbCrLf
        Rv &= "      , 1 AS acvMoney_ResFlag" & vbCrLf
        Rv &= "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf
        Rv &= "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney ELSE 0 END),0) AS acvAdjustMoney  " & vbCrLf
        ' The budget unit is taken from the most specific master first: actPay1's mark unit, then
        ' actPay's, then actMain2's. After that come actMain1's budget or work unit, then
        ' actMain's budget or work unit.
        Rv &= "        , IsNull(IsNull(IsNull(IsNull(P1.acpMarkUnitNo, P.acpMarkUnitNo) , M2.acmMarkUnitNo) , IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)) , IsNull( M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf
        Rv &= "        , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo  " & vbCrLf
        ' The word number always comes from the top-level actMain record, preferring
        ' acmTopWordNum, then acmSourWordNum, then acmWordNum. Every level of one case therefore
        ' shares the number that the word filter compares.
        Rv &= "        ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf
        ' The pass flag follows the same most-specific-first order as the budget unit.
        Rv &= "        ,  IsNull(IsNull(IsNull(P1.acpPassFlag, P.acpPassFlag) , M2.acmPassFlag) , IsNull(M1.acmPassFlag, M.acmPassFlag)) AS acmPassFlag " & vbCrLf
        Rv &= " FROM" & vbCrLf
        ' The inner join inside the parentheses drops ActVisa rows that have no actMain row with
        ' the same year and number.
        Rv &= " ( ActVisa V  Join actMain M On " & vbCrLf & _
                        If(acmYear > 0, " V.acmYear=@acmYear AND ", "") & _
                        "  M.acmYear=V.acmyear And M.acmNo=V.acmNo ) " & vbCrLf
        ' actMain1 is matched on IsNull(V1.acmNoPrv, V1.acmNo). A V1 record that points to an
        ' earlier master number is therefore joined to that master's actMain1 row.
        Rv &= " LEFT OUTER JOIN  (ActVisa1 V1  Join actMain1 M1 On  " & vbCrLf & _
                       If(acmYear > 0, " V1.acmYear=@acmYear AND ", "") & _
                        " M1.acmYear=V1.acmYear and m1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1) " & vbCrLf
        ' As in GetPayDetailSQL, the year filter in this ON clause limits only which V1 pairs
        ' attach.
        Rv &= " ON " & If(acmYear > 0, " V1.acmYear=@acmYear AND ", "") & "V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        Rv &= " LEFT OUTER JOIN  ( ActVisa2 V2  Join actMain2 M2 On " & vbCrLf & _
                        If(acmYear > 0, " V2.acmYear=@acmYear AND ", "") & _
                        "  M2.acmYear=V2.acmYear And M2.acmNo= IsNull(V2.acmNoPrv, V2.acmNo) And M2.acmNo1= V2.acmNo1 and M2.acmNo2= V2.acmNo2 ) " & vbCrLf
        Rv &= " ON " & If(acmYear > 0, " V2.acmYear=@acmYear AND ", "") & "V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        Rv &= "                                And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
        ' FULL OUTER JOIN keeps payment groups that match no visa row. For those rows every V, V1
        ' and V2 column is null, and the ISNULL fallbacks above supply keys and codes.
        Rv &= " FULL OUTER JOIN" & vbCrLf
        ' actPay is matched on IsNull(PV.acmNoPrv, PV.acmNo) plus the payment year and number, so
        ' a payment without its actPay row is dropped from the group.
        Rv &= " ( (ActPayVisa PV Join actPay P ON  " & vbCrLf & _
                        If(acmYear > 0, " PV.acmYear=@acmYear AND ", "") & _
                        "  PV.acmYear = P.acmYear AND  IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo) " & vbCrLf
        Rv &= "  LEFT OUTER JOIN" & vbCrLf
        Rv &= "  ( ActPayVisa1 PV1 Join actPay1 P1  On " & vbCrLf & _
                        If(acmYear > 0, " PV1.acmYear=@acmYear AND ", "") & _
                        " PV1.acmYear = P1.acmYear AND IsNull(PV1.acmNoPrv, PV1.acmNo) = P1.acmNo AND PV1.acpPayYear = P1.acpPayYear AND PV1.acpPayNo = P1.acpPayNo AND PV1.acpPayNo1 = P1.acpPayNo1) " & vbCrLf
        Rv &= "  ON " & If(acmYear > 0, " PV1.acmYear=@acmYear AND ", "") & "PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
        Rv &= "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        Rv &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
        Rv &= "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
        Rv &= " )" & vbCrLf
        ' The payment group joins the visa chain on the same zero-keyed rules as in
        ' GetPayDetailSQL.
        Rv &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        Rv &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
        Rv &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)" & vbCrLf
        If acmYear > 0 Then
            ' ISNULL(V.acmYear, PV.acmYear) lets payment-only rows pass the year filter on their
            ' own year.
            Rv &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        End If
        If parAcmWordNum <> Nothing Then
            ' The word filter compares M directly. For payment-only rows M is null, the comparison
            ' is unknown, and those rows are filtered out whenever a word number is given.
            Rv = Rv & " And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum  "
        End If
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select  " & vbCrLf
        Rv &= "        acmYear, acmNo, acvNo " & vbCrLf
        ' Unlike GetPayDetailSQL, this ActVisa remainder reports acmNo itself as acmNoPrv.
        Rv &= "        , acmNo AS acmNoPrv  " & vbCrLf
        Rv &= "        , Null As acmNo1, Null As acvNo1 " & vbCrLf
        Rv &= "        , Null As acmNo2, NULL AS acvNo2  " & vbCrLf
        Rv &= "        , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  " & vbCrLf
        Rv &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  " & vbCrLf
        Rv &= "        , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " & vbCrLf
        Rv &= "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " & vbCrLf
        Rv &= "        , 1 AS acvMoney_Kind " & vbCrLf
        Rv &= "        , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
        Rv &= "      , 0 AS acvAdjustMoney " & vbCrLf
        ' The four master columns are appended after acvAdjustMoney in every branch, keeping
        ' positions aligned with the detail branch.
        Rv &= " ,acmBgtUnitNo, acmWorkUnitNo, acmWordNum, acmPassFlag  "
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT V.acmYear, V.acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney " & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa1 V1 " & vbCrLf
        Rv &= "  WHERE V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_V1" & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa2 V2 " & vbCrLf
        Rv &= "  WHERE V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        Rv &= "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_V2" & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
        Rv &= "  WHERE PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        Rv &= "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
        Rv &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_P" & vbCrLf
        ' Master columns for the ActVisa remainder come from actMain alone, since no child level
        ' applies.
        Rv &= " , IsNull( M.acmBgtUnitNo, M.acmWorkUnitNo) AS acmBgtUnitNo, M.acmWorkUnitNo  AS acmWorkUnitNo " & vbCrLf
        Rv &= "        ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf
        Rv &= "        ,  M.acmPassFlag " & vbCrLf
        Rv &= " FROM   (actVisa V  Join  actMain  M On " & vbCrLf & _
                        If(acmYear > 0, " V.acmYear=@acmYear And ", "") & _
                        "  V.acmYear=M.acmYear and V.acmNo=M.acmNo ) " & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE V.acmYear=@acmYear "
        End If
        Rv &= ") E WHERE "
        Rv &= "E.acvMoney<>(ISNULL(E.acvMoney_Out_V1,0)+ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V1 IS NOT NULL OR E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL )" & vbCrLf

        If parAcmWordNum <> Nothing Then
            ' The filter can use E.acmWordNum because the derived table already exposes the
            ' computed word number.
            Rv = Rv & " And E.acmWordNum =@parAcmWordNum "
        End If

        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear,acmNo, acvNo " & vbCrLf
        Rv &= "       , acmNoPrv " & vbCrLf
        Rv &= "       , acmNo1, acvNo1  " & vbCrLf
        Rv &= "       , Null As acmNo2, Null AS acvNo2  " & vbCrLf
        Rv &= "       , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo " & vbCrLf
        Rv &= "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  " & vbCrLf
        Rv &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " & vbCrLf
        Rv &= "       , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " & vbCrLf
        Rv &= "       , 2 AS acvMoney_Kind" & vbCrLf
        Rv &= "       , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag " & vbCrLf
        Rv &= "        , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "        , acmBgtUnitNo, acmWorkUnitNo, acmWordNum, acmPassFlag "
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= " ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= " ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode" & vbCrLf
        Rv &= " ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag " & vbCrLf
        Rv &= " ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv " & vbCrLf
        Rv &= " ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney " & vbCrLf
        Rv &= ", v1.acmNo1, v1.acvNo1 " & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActVisa2 V2 " & vbCrLf
        Rv &= "  WHERE V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo" & vbCrLf
        Rv &= "  And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_v2" & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
        Rv &= "  WHERE PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo" & vbCrLf
        Rv &= "  AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
        Rv &= "  ) AS acvMoney_Out_P" & vbCrLf
        ' Budget unit and work unit prefer actMain1 over actMain; the pass flag below follows the
        ' same order.
        Rv &= " , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo ), IsNull( M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo, IsNull(M1.acmWorkUnitNo,  M.acmWorkUnitNo)  AS acmWorkUnitNo " & vbCrLf
        Rv &= "        ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf
        Rv &= "        , IsNull(M1.acmPassFlag, M.acmPassFlag) As acmPassFlag " & vbCrLf
        ' An ActVisa1 row needs an actMain1 row to appear at all. The parent pair of ActVisa and
        ' actMain is optional and only feeds inherited codes and master columns.
        Rv &= "FROM   (ActVisa1 V1  Join actMain1 M1 On " & vbCrLf & _
                       If(acmYear > 0, " V1.acmYear=@acmYear AND ", "") & _
                        " M1.acmYear=V1.acmYear and m1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1) " & vbCrLf
        Rv &= "     LEFT OUTER JOIN ( actVisa V Join actMain M On " & vbCrLf & _
                        If(acmYear > 0, " V.acmYear=@acmYear AND ", "") & _
                        "  M.acmYear=V.acmyear And M.acmNo=V.acmNo ) " & vbCrLf
        Rv &= " ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE V1.acmYear=@acmYear "
        End If
        Rv &= ") E WHERE E.acvMoney<>(ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL)" & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  E.acmWordNum =@parAcmWordNum  "
        End If
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear, acmNo, acvNo " & vbCrLf
        Rv &= "       , acmNoPrv  " & vbCrLf
        Rv &= "       , acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf
        Rv &= "       , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo " & vbCrLf
        Rv &= "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 " & vbCrLf
        Rv &= "       , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
        Rv &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag" & vbCrLf
        Rv &= "        , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "        , acmBgtUnitNo, acmWorkUnitNo, acmWordNum, acmPassFlag "
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        Rv &= "       ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  " & vbCrLf
        Rv &= " ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney" & vbCrLf
        Rv &= " ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 " & vbCrLf
        Rv &= "  , V2.acvPrePayFlag "
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa PV " & vbCrLf
        Rv &= "  WHERE  PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo" & vbCrLf
        Rv &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1" & vbCrLf
        Rv &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
        Rv &= "  ) AS acvMoney_Out" & vbCrLf
        Rv &= " , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo ), IsNull( M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo, IsNull(M1.acmWorkUnitNo,  M.acmWorkUnitNo)  AS acmWorkUnitNo " & vbCrLf
        Rv &= "        ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf
        ' The pass flag looks through actMain2, actMain1 and actMain, in that order.
        Rv &= "        , IsNull(M2.acmPassFlag, IsNull(M1.acmPassFlag, M.acmPassFlag)) As acmPassFlag " & vbCrLf
        ' Each optional parent pair is a parenthesised inner join. An ActVisa1 row lacking its
        ' actMain1 row is therefore treated as absent as a whole, rather than half-joined.
        Rv &= " FROM  ( ActVisa2 V2  Join actMain2 M2 On " & vbCrLf & _
                        If(acmYear > 0, " V2.acmYear=@acmYear AND ", "") & _
                        "  M2.acmYear=V2.acmYear And M2.acmNo= IsNull(V2.acmNoPrv, V2.acmNo) And M2.acmNo1= V2.acmNo1 and M2.acmNo2= V2.acmNo2 ) " & vbCrLf
        Rv &= "     LEFT OUTER JOIN (ActVisa1 V1  Join actMain1 M1 On " & _
                        If(acmYear > 0, " V1.acmYear=@acmYear AND ", "") & _
                        " M1.acmYear=V1.acmYear and m1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1) " & vbCrLf
        Rv &= " On  V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "     LEFT OUTER JOIN ( ActVisa V  Join actMain M On  " & _
                        If(acmYear > 0, " V.acmYear=@acmYear AND ", "") & _
                        "  M.acmYear=V.acmyear And M.acmNo=V.acmNo ) " & vbCrLf
        Rv &= " ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE V2.acmYear=@acmYear "
        End If
        Rv &= ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  E.acmWordNum =@parAcmWordNum  "
        End If
        Rv &= "UNION ALL" & vbCrLf
        Rv &= " Select " & vbCrLf
        Rv &= "       acmYear, acmNo, acvNo " & vbCrLf
        Rv &= "       , acmNoPrv " & vbCrLf
        Rv &= "       , acmNo1, acvNo1  " & vbCrLf
        Rv &= "       , acmNo2, acvNo2  " & vbCrLf
        Rv &= "       , acpPayYear, acpPayNo, acvSubNo " & vbCrLf
        Rv &= "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 " & vbCrLf
        Rv &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " & vbCrLf
        Rv &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  " & vbCrLf
        Rv &= "       , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag " & vbCrLf
        Rv &= "        , 0 AS acvAdjustMoney " & vbCrLf
        Rv &= "        , acmBgtUnitNo, acmWorkUnitNo , acmWordNum, acmPassFlag "
        Rv &= "FROM (" & vbCrLf
        Rv &= "SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        Rv &= " ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
        Rv &= "      ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf
        Rv &= " ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney " & vbCrLf
        Rv &= " ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  " & vbCrLf
        Rv &= " ,PV.acpPayNo, PV.acvSubNo " & vbCrLf
        Rv &= " ,(SELECT SUM(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) FROM ActPayVisa1 PV1 " & vbCrLf
        Rv &= "  WHERE  PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
        Rv &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
        Rv &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
        Rv &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        Rv &= "  ) AS acvMoney_Out" & vbCrLf
        ' The budget unit takes actPay's mark unit first, then actMain2's mark unit, then the
        ' actMain1 and actMain units. actPay1 does not appear because the payment remainder has no
        ' ActPayVisa1 side.
        Rv &= "        , IsNull(IsNull(IsNull( P.acpMarkUnitNo , M2.acmMarkUnitNo) , IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)) , IsNull( M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf
        Rv &= " ,  IsNull(M1.acmWorkUnitNo,  M.acmWorkUnitNo)  AS acmWorkUnitNo  " & vbCrLf
        Rv &= "        ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf
        Rv &= "        ,  IsNull(IsNull(P.acpPassFlag , M2.acmPassFlag) , IsNull(M1.acmPassFlag, M.acmPassFlag)) AS acmPassFlag " & vbCrLf
        ' Payment rows without an actPay row are left out of the remainder branch, matching the
        ' inner join in the detail branch.
        Rv &= "FROM (ActPayVisa PV Join actPay P ON  " & vbCrLf & _
                       If(acmYear > 0, " PV.acmYear=@acmYear AND ", "") & _
                        "  PV.acmYear = P.acmYear AND  IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo) " & vbCrLf
        Rv &= "     LEFT OUTER JOIN (ActVisa2 V2  Join actMain2 M2 On " & vbCrLf & _
                        If(acmYear > 0, " V2.acmYear=@acmYear AND ", "") & _
                        "  M2.acmYear=V2.acmYear And M2.acmNo= IsNull(V2.acmNoPrv, V2.acmNo) And M2.acmNo1= V2.acmNo1 and M2.acmNo2= V2.acmNo2 ) " & vbCrLf
        Rv &= "  ON PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
        Rv &= "     LEFT OUTER JOIN (ActVisa1 V1  Join actMain1 M1 On  " & vbCrLf & _
                        If(acmYear > 0, " V1.acmYear=@acmYear AND ", "") & _
                        " M1.acmYear=V1.acmYear and m1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1) " & vbCrLf
        Rv &= " ON PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
        Rv &= "     LEFT OUTER JOIN  ( ActVisa V  Join actMain M On " & _
                        If(acmYear > 0, " V.acmYear=@acmYear AND ", "") & _
                        "  M.acmYear=V.acmYear And M.acmNo=V.acmNo ) " & vbCrLf
        Rv &= "  ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then
            Rv &= " WHERE PV.acmYear=@acmYear "
        End If
        Rv &= ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            Rv = Rv & " And  E.acmWordNum =@parAcmWordNum  "
        End If

        Return Rv
    End Function

    Shared Function SaveToTmpTable(Optional ByVal EDateStr$ = Nothing, _
    Optional ByVal SDateStr$ = Nothing, _
    Optional ByVal acmYear% = 0, _
    Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        Dim Cms As IDataParameterCollection = New ParameterCollection(), cm As IDataParameter

        Dim SDate$ = Nothing
        ' Start and end strings become dates through WebDateFun.StrToDate. A parameter is added
        ' only when the conversion yields a value.
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then cm = New SqlParameter("@SDate", SqlDbType.DateTime) : cm.Value = SDate : Cms.Add(cm)
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)

        If EDate <> Nothing Then cm = New SqlParameter("@EDate", SqlDbType.DateTime) : cm.Value = EDate : Cms.Add(cm)


        ' An acmYear of -1 asks for the working year derived from the end date. A year of 0 or
        ' below after this step means no year filter and no @acmYear parameter.
        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            cm.Value = acmYear
            Cms.Add(cm)
        End If

        ' The suffix uses .NET custom format codes: seven fraction-of-second digits, then seconds,
        ' minutes, 24-hour hours, month and four-digit year. Together with the ##_TC prefix, the
        ' name is 25 characters long.
        Dim TmpTableName$ = "##_TC" & Format(Date.Now, "_fffffffssmmHHMMyyyy")
        ' SQL Server caps temporary table names at 116 characters, so longer names are cut. With
        ' the fixed 25-character name built here, the cut never applies.
        If TmpTableName.StartsWith("##") AndAlso TmpTableName.Length > 116 Then TmpTableName = Left(TmpTableName, 116)
        Dim SQL$ = "SELECT * INTO " & TmpTableName & " FROM (" & GetPayDetailSQL(EDateStr, SDateStr, acmYear, , ) & ") EV "
        Try
            ' GetDbVal runs the SELECT INTO. Its return value is ignored; success is judged only
            ' by the absence of an exception.
            Dim Val = GetDbVal(SQL, Cms, parCn, Nothing, -1)
            Return TmpTableName '[成功,回傳資料表名稱]
        Catch ex As Exception
            Return Nothing '[失敗]
        End Try

    End Function

    ''' <summary>
    ''' Returns the GetPayDetailSQLV2 row set joined to ActMain, with the master's word number added
    ''' in front, optionally limited to one word number. Returns Nothing when the query fails.
    ''' </summary>
    Shared Function GetBaseDT _
    (Optional ByVal EDateStr$ = Nothing, _
    Optional ByVal SDateStr$ = Nothing, _
    Optional ByVal acmYear% = 0, _
    Optional ByVal parAcmWordNum As String = Nothing, _
    Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
    ) As DataTable

        Dim Cms As IDataParameterCollection = New ParameterCollection(), cm As IDataParameter, SDate$ = Nothing
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then cm = New SqlParameter("@SDate", SqlDbType.DateTime, 0) : cm.Value = SDate : Cms.Add(cm)
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then cm = New SqlParameter("@EDate", SqlDbType.DateTime, 0) : cm.Value = EDate : Cms.Add(cm)

        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            cm.Value = acmYear
            Cms.Add(cm)
        End If
        If parAcmWordNum <> Nothing Then
            cm = New SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0)
            cm.Value = parAcmWordNum
            Cms.Add(cm)
        End If

        Dim SQL$ = " Select IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)  as acmWordNum, EV.*  " & vbCrLf & _
                     "       From ( " & vbCrLf & _
                        CheckBudget.GetPayDetailSQL(EDateStr, SDateStr, acmYear, , ) & vbCrLf & _
                     " ) EV " & vbCrLf & _
                     "  JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) " & vbCrLf
        SQL &= " Where 1=1 "
        ' The executed text wraps GetPayDetailSQLV2, called without a word number, so the inner
        ' query carries no word filter. ActMain is matched on IsNull(acmNoPrv, acmNo), and rows
        ' without that master are dropped by the inner join.
        SQL = " Select IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)  as acmWordNum, EV.*  " & vbCrLf & _
             "       From ( " & vbCrLf & _
                CheckBudget.GetPayDetailSQLV2(EDateStr, SDateStr, acmYear, , ) & vbCrLf & _
             " ) EV " & vbCrLf & _
             "  JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) " & vbCrLf
        SQL &= " Where 1=1 "
        ' The word filter is applied only in this outer query, against the ActMain row found
        ' through acmNoPrv.
        If parAcmWordNum <> Nothing Then
            SQL &= " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum  "
        End If

        Try
            Return GetDbTable(SQL, Cms, parCn, Nothing, -1)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Shared Sub UpdateActPayAllDetail _
        (Optional ByVal EDateStr$ = Nothing, _
        Optional ByVal SDateStr$ = Nothing, _
        Optional ByVal acmYear% = 0, _
        Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parPassFlag As String = Nothing, _
        Optional ByVal parSqlCm As SqlCommand = Nothing, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim Cms As IDataParameterCollection = New ParameterCollection(), cm As IDataParameter
        Dim SDate$ = Nothing
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then cm = New SqlParameter("@SDate", SqlDbType.DateTime, 0) : cm.Value = SDate : Cms.Add(cm)
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then cm = New SqlParameter("@EDate", SqlDbType.DateTime, 0) : cm.Value = EDate : Cms.Add(cm)

        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            cm.Value = acmYear
            Cms.Add(cm)
        End If
        If parAcmWordNum > 0 Then
            cm = New SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0)
            cm.Value = parAcmWordNum
            Cms.Add(cm)
        End If
        ' Deleting and inserting in one batch means that, after a successful call, the table holds
        ' exactly one fresh set of rows for the year and word number.
        Dim SQL$ = " Delete From ActPayAllDetail Where acmYear=@acmYear And  acmWordNum=@parAcmWordNum "
        SQL &= " ; " & vbCrLf
        ' The 27 target columns are listed explicitly. They must match, by position, acmWordNum
        ' followed by the 26 GetPayDetailSQL columns in their SELECT order.
        SQL &= " Insert Into ActPayAllDetail ( " & vbCrLf &
                        "                   acmWordNum, acmYear, acmNo, acvNo, acmNoPrv, acmNo1, acvNo1, acmNo2 " & vbCrLf &
                        "               , acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayYear1, acpPayNo1  " & vbCrLf &
                        "               , acvSubNo1, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode  " & vbCrLf &
                        "               , acvAccKind, acvBizCode, acvBgtDepCode, acvPrePayFlag, acvMoney, acvMoney_Kind, acvMoney_ResFlag, acvAdjustMoney  " & vbCrLf &
                        " ) " & vbCrLf
        ' Here the word number is passed into GetPayDetailSQL, so the filter appears both inside
        ' each branch and in the outer WHERE below.
        SQL &= " Select IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)  as acmWordNum, EV.*  " & vbCrLf & _
                "       From ( " & vbCrLf & _
                        CheckBudget.GetPayDetailSQL(EDateStr, SDateStr, acmYear, parAcmWordNum, parPassFlag) & vbCrLf & _
                " ) EV " & vbCrLf & _
                "  JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) " & vbCrLf
        SQL &= " Where 1=1 "

        SQL = SQL & " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum  "


        Try
            ' With a caller's command, the text and parameters are placed on that command, so it
            ' runs on the command's connection and transaction. Parameters are appended to those
            ' already present, so a command reused for another call also keeps the earlier names.
            If parSqlCm IsNot Nothing Then
                parSqlCm.CommandText = SQL
                For Each cm In Cms
                    parSqlCm.Parameters.Add(cm)
                Next
                Dim Val = GetDbVal(parSqlCm, Nothing, Nothing, -1)
            Else
                Dim Val = GetDbVal(SQL, Cms, parCn, Nothing, -1)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Shared Sub DeleteActPayAllDetail _
        (Optional ByVal EDateStr$ = Nothing, _
        Optional ByVal SDateStr$ = Nothing, _
        Optional ByVal acmYear% = 0, _
        Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parPassFlag As String = Nothing, _
        Optional ByVal parSqlCm As SqlCommand = Nothing, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim Cms As IDataParameterCollection = New ParameterCollection(), cm As IDataParameter
        Dim SDate$ = Nothing
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then cm = New SqlParameter("@SDate", SqlDbType.DateTime, 0) : cm.Value = SDate : Cms.Add(cm)
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then cm = New SqlParameter("@EDate", SqlDbType.DateTime, 0) : cm.Value = EDate : Cms.Add(cm)

        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            cm.Value = acmYear
            Cms.Add(cm)
        End If
        If parAcmWordNum <> Nothing Then
            cm = New SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0)
            cm.Value = parAcmWordNum
            Cms.Add(cm)
        End If
        Dim SQL$ = " Delete From ActPayAllDetail Where acmYear=@acmYear And  acmWordNum=@parAcmWordNum "

        Try
            If parSqlCm IsNot Nothing Then
                parSqlCm.CommandText = SQL
                For Each cm In Cms
                    parSqlCm.Parameters.Add(cm)
                Next
                Dim Val = GetDbVal(parSqlCm, Nothing, Nothing, -1)
            Else
                Dim Val = GetDbVal(SQL, Cms, parCn, Nothing, -1)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates ActPayAllDetail from scratch with SELECT INTO over the GetPayDetailSQLV2 rows that
    ''' have an ActMain master. SELECT INTO fails when the target table already exists, so this
    ''' succeeds only while the table is absent; DeleteActPayAllDetail removes rows, not the table.
    ''' Only EV columns are kept, and errors are rethrown.
    ''' </summary>
    Shared Sub SaveIntoActPayAllDetail _
        (Optional ByVal EDateStr$ = Nothing, _
        Optional ByVal SDateStr$ = Nothing, _
        Optional ByVal acmYear% = 0, _
        Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing)

        Dim Cms As IDataParameterCollection = New ParameterCollection(), cm As IDataParameter
        Dim SDate$ = Nothing
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then cm = New SqlParameter("@SDate", SqlDbType.DateTime, 0) : cm.Value = SDate : Cms.Add(cm)
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then cm = New SqlParameter("@EDate", SqlDbType.DateTime, 0) : cm.Value = EDate : Cms.Add(cm)

        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            cm.Value = acmYear
            Cms.Add(cm)
        End If
        If parAcmWordNum > 0 Then
            cm = New SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0)
            cm.Value = parAcmWordNum
            Cms.Add(cm)
        End If

        ' The inner join to ActMain removes detail rows whose master cannot be found through
        ' acmNoPrv or acmNo.
        Dim SQL$ = " Select  EV.*  " & vbCrLf & _
                "       From ( " & vbCrLf & _
                CheckBudget.GetPayDetailSQLV2(EDateStr, SDateStr, acmYear, , ) & vbCrLf & _
                " ) EV " & vbCrLf & _
                "  JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) " & vbCrLf

        SQL = "SELECT * INTO ActPayAllDetail  " & _
                 "FROM ( " & vbCrLf & SQL & vbCrLf & " ) EV "


        Try
            Dim Val = GetDbVal(SQL, Cms, parCn, Nothing, -1)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Compares the budget for one combination of codes with the amount already committed plus
    ''' parMoney. Returns "OK", or a message built from the budget, allocation and visa totals.
    ''' </summary>
    Public Shared Function CheckOverBudget( _
    Optional ByVal parBDate As String = Nothing, _
        Optional ByVal parEDate As String = Nothing, _
        Optional ByVal parBMonth As Integer = -1, _
        Optional ByVal parEMonth As Integer = -1, _
        Optional ByVal parAcmYear As Integer = 0, _
        Optional ByVal parTeamCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, _
        Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parBizCode As String = Nothing, _
        Optional ByVal parBgtSource As String = Nothing, _
        Optional ByVal parAccKind As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, _
        Optional ByVal parWorkDepCode As String = Nothing, _
        Optional ByVal parMoney As Double = 0, _
        Optional ByVal parGetUpLevel As Boolean = False, _
        Optional ByVal parCheckMonth As Boolean = False, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing, _
        Optional ByVal PayDetailTmpTableName1 As String = Nothing, _
        Optional ByVal parNotAcmWordNum As String = Nothing _
        ) As String
        ' The business code is kept only for the two budget-unit codes listed here and is cleared
        ' for every other unit. That includes a Nothing unit, which compares as an empty string.
        If parBgtDepCode <> "199" And parBgtDepCode <> "197" Then parBizCode = Nothing
        ' Outlay codes may arrive in year:code form. The year fills parOulYear when none was
        ' given, and the code is replaced by its level-1 code; for example "12:A1203" with
        ' parOulYear 0 sets parOulYear to 12 and looks up A1203's level-1 code in version 12.
        ' IndexOf(":") > 0 means a leading colon is not read as a separator. Under Option Strict
        ' Off the year text is converted to Integer implicitly, so a non-numeric year throws.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                parOulCode = GetLevel1OulCode(parOulCode.Split(":")(0), parOulCode.Split(":")(1), parCn)
            Else
                parOulCode = GetLevel1OulCode(parAcmYear, parOulCode, parCn)
            End If

        End If
        ' Plan codes in year:code form are cut to the code part. The year is used only when
        ' parOulYear is still 0.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                parPlanCode = parPlanCode.Split(":")(1)
            End If
        End If
        ' Without a year from any source, the outlay year defaults to the accounting year.
        If parOulYear = 0 Then parOulYear = parAcmYear
        Dim bgtBgtSource As String = parBgtSource
        Dim bgtAccKind As String = parAccKind, acvPlanCode_Add1 As String = Nothing
        If parPlanCode <> Nothing Then acvPlanCode_Add1 = GetMonthBudgetPlan(parAcmYear, parPlanCode, parAccKind, parBgtSource, parCn)

        Dim yBgtVal As Double = 0, yAllocateVal As Double = 0, yVoucherVal As Double = 0
        If parGetUpLevel Then
            Dim tmp As String = Nothing
            ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, parAcmYear, tmp, parOulYear, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, False, Nothing)
        End If


        '檢查預算
        '原預算數(全年分配比率)+流入數
        yBgtVal = 0

        ' The four sums split bgtMoney by source code and budget kind. Rows of kind 1, 2 or 4 are
        ' left out of the first two sums; kind 4 rows form 流入流出金額, and kind 4 rows with sub-kind 1
        ' form 勻支金額. A null bgtKind counts as 0.
        Dim Sele As String = "     IsNull(SUM(CASE WHEN bgtBgtSourceCode NOT IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) AS 原預算  " & vbCrLf &
        "   , IsNull(SUM(CASE WHEN bgtBgtSourceCode     IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) as 預備金或追加減預算金額  " & vbCrLf &
        "   , IsNull(SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END),0)  as 流入流出金額    " & vbCrLf &
        "   , IsNull(SUM(CASE WHEN bgtKind='4' And IsNull(bgtSubKind,'0')='1' THEN bgtMoney ELSE 0 END),0)  as 勻支金額    " & vbCrLf
        ' The column text goes to ReportFun.GetBudgetDT with the year and outlay year converted by
        ' StrFun.atoi, and with no month range.
        Dim bgtDT As DataTable = ReportFun.GetBudgetDT(Nothing, Nothing, -1, -1, ToolsFun.StrFun.atoi(parAcmYear), parTeamCode, _
                      ToolsFun.StrFun.atoi(parOulYear), parBgtSource, parAccKind, _
                      parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, Sele, False, Nothing, Nothing, Nothing, 0, 0, 0, 0, Nothing)
        '分配比率
        Sele = "    IsNull(SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtmMoney ELSE 0 END) ,0) AS 分配數  " & vbCrLf
        ' The allocation query passes parEMonth as the month bound and sums bgtmMoney.
        Dim bgtAlcateDT As DataTable = ReportFun.GetBudgetDT(Nothing, Nothing, parEMonth, -1, ToolsFun.StrFun.atoi(parAcmYear), parTeamCode, _
                                                             ToolsFun.StrFun.atoi(parOulYear), parBgtSource, parAccKind, _
                                                             parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, Sele, False, Nothing, Nothing, Nothing, 0, 0, 0, 0, Nothing)

        ' Committed amounts come from GetVisaMoneyDT. It reads the named temporary table when one
        ' is given, otherwise the inline detail query, and excludes records under
        ' parNotAcmWordNum.
        Dim acvVisaMoney As DataTable = GetVisaMoneyDT(ToolsFun.StrFun.atoi(parAcmYear), parTeamCode, ToolsFun.StrFun.atoi(parOulYear), parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, _
                                                       PayDetailTmpTableName:=PayDetailTmpTableName1, _
                                                       Conn:=parCn, _
                                                       parNotAcmWordNum:=parNotAcmWordNum)

        Dim Msg1 As String, Msg2 As String = "", Msg3 As String

        ' The budget is original plus source-coded adjustments plus kind 4 transfers; 勻支金額 is not
        ' added. Each value is read with Val on its text form, so a DBNull becomes 0.
        If bgtDT.Rows.Count > 0 Then yBgtVal = Val(bgtDT.Rows(0)("原預算") & "") + Val(bgtDT.Rows(0)("預備金或追加減預算金額") & "") + Val(bgtDT.Rows(0)("流入流出金額") & "")
        If bgtAlcateDT.Rows.Count > 0 Then yAllocateVal = Val(bgtAlcateDT.Rows(0)("分配數") & "")
        ' The committed amount is 會簽數 plus 標餘款 from the visa sums.
        If acvVisaMoney.Rows.Count > 0 Then yVoucherVal = Val(acvVisaMoney.Rows(0)("會簽數") & "") + Val(acvVisaMoney.Rows(0)("標餘款") & "")
        ' parMoney is turned to text, stripped of commas and read back with Val. For example, a
        ' budget of 1000 with 會簽數 600, 標餘款 100 and parMoney 250 gives 1000 - (700 + 250) = 50,
        ' which passes the total check.
        Dim yBgtSurplus As Double = yBgtVal - (yVoucherVal + Val(Replace(parMoney, ",", "")))

        Msg1 = "預算數：" & Format(yBgtVal, "#,0") & vbCrLf & _
                    "分配數：" & Format(yAllocateVal, "#,0") & vbCrLf & _
                    "會簽數：" & Format(yVoucherVal, "#,0")
        Msg3 = "計畫代碼：" & parPlanCode & " ;用途別：" & parOulCode & "=>"
        ' A non-positive budget always fails. Over the total budget, a positive allocation decides
        ' alone, so a request within the allocation returns "OK" even though the total is
        ' exceeded. Without an allocation, the overrun message is returned, or the month message
        ' when parCheckMonth finds monthly budget rows. Within the total budget, the allocation
        ' and month checks work the same way.
        If yBgtVal <= 0 Then  '繳回不扣減
            Return Msg3 & "預算數為 0 元，無法存檔。" & vbCrLf & Msg1
        Else
            If yBgtSurplus < 0 Then
                If yAllocateVal > 0 Then  '重新分配後
                    ' The allocation surplus uses parMoney directly. For example, allocation 800,
                    ' committed 700 and request 250 give -150, which is reported as over the
                    ' allocation.
                    Dim yAllocateSurplus As Double = yAllocateVal - (yVoucherVal + parMoney)
                    If yAllocateSurplus < 0 Then   '繳回不扣減
                        Return Msg3 & "超出累計分配數 (" & Format(yAllocateSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                    Else
                        Return "OK"
                    End If
                Else
                    If parCheckMonth Then
                        ' CheckBgtMonth counts budget rows that have month records. With no
                        ' allocation, a count above zero selects the month message instead of the
                        ' overrun message.
                        If CheckBgtMonth(parAcmYear, , parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                            Msg2 = Msg3 & "累計分配數在本月以前尚未分配。"
                        Else   '繳回不扣減
                            Msg2 = Msg3 & "超出總預算 (" & Format(yBgtSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                        End If
                    Else
                        Msg2 = Msg3 & "超出總預算 (" & Format(yBgtSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                    End If
                End If
            Else
                If yAllocateVal > 0 Then  '重新分配後
                    Dim yAllocateSurplus As Double = yAllocateVal - (yVoucherVal + parMoney)
                    If yAllocateSurplus < 0 Then  '繳回不扣減
                        Return Msg3 & "超出累計分配數 (" & Format(yAllocateSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                    Else
                        Msg2 = "OK"
                    End If
                Else  '未分配時
                    If parCheckMonth Then
                        If CheckBgtMonth(parAcmYear, , parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                            Msg2 = Msg3 & "累計分配數在本月以前尚未分配。"
                        Else   '繳回不扣減
                            Msg2 = "OK"
                        End If
                    Else
                        Msg2 = "OK"
                    End If
                End If
            End If
            Return Msg2

        End If

    End Function

    '處理absBudget之getBudgetSQL,傳回符合該控制點額度
    Public Shared Function FrieActCheckOverVisaBudget( _
    Optional ByVal parBDate As String = Nothing, _
        Optional ByVal parEDate As String = Nothing, _
        Optional ByVal parBMonth As Integer = -1, _
        Optional ByVal parEMonth As Integer = -1, _
        Optional ByVal parAcmYear As Integer = 0, _
        Optional ByVal parTeamCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, _
        Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parBizCode As String = Nothing, _
        Optional ByVal parBgtSource As String = Nothing, _
        Optional ByVal parAccKind As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, _
        Optional ByVal parWorkDepCode As String = Nothing, _
        Optional ByVal parMoney As Double = 0, _
        Optional ByVal parGetUpLevel As Boolean = False, _
        Optional ByVal parCheckMonth As Boolean = False, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing, _
        Optional ByVal PayDetailTmpTableName1 As String = Nothing, _
        Optional ByVal parNotAcmWordNum As String = Nothing, _
        Optional ByVal parNotAcpPayNo As Integer = 0, _
        Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
        ) As String

        ' Checks a visa request against the total budget only. Year:code outlay and plan codes are
        ' cut to the code part, with no level-1 mapping, and the allocation stays 0. The budget
        ' query is filled into bgtSelect and bgtParams by ReportFun.GetBudgetDT and run through
        ' SqlDbHelper with parTrans. The result is a message when the request exceeds the total
        ' budget, and otherwise Msg2's unassigned value, Nothing, so callers must treat Nothing as
        ' approval rather than expect "OK".
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                parPlanCode = parPlanCode.Split(":")(1)
            End If
        End If
        If parOulYear = 0 Then parOulYear = parAcmYear
        Dim bgtBgtSource As String = parBgtSource
        Dim bgtAccKind As String = parAccKind, acvPlanCode_Add1 As String = Nothing
        If parPlanCode <> Nothing Then acvPlanCode_Add1 = GetMonthBudgetPlan(parAcmYear, parPlanCode, parAccKind, parBgtSource, parCn, parTrans)

        Dim yBgtVal As Double = 0, yAllocateVal As Double = 0, yVoucherVal As Double = 0, yPayVal As Double = 0
        If parGetUpLevel Then
            Dim tmp As String = Nothing
            ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, parAcmYear, tmp, parOulYear, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, False, Nothing)
        End If


        '檢查預算
        yBgtVal = 0
        yAllocateVal = 0


        Dim SelectField As String = "--超支檢查動支部份" & vbCrLf
        SelectField = "     IsNull(SUM(CASE WHEN bgtBgtSourceCode NOT IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) AS 原預算  " & vbCrLf & _
        "   , IsNull(SUM(CASE WHEN bgtBgtSourceCode     IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) as 預備金或追加減預算金額  " & vbCrLf & _
        "   , IsNull(SUM(Case When ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtFreezeMoney ELSE 0 END), 0) As 凍結數" & vbCrLf & _
        "   , IsNull(SUM(Case When ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtSavingMoney ELSE 0 END), 0) As 節約數" & vbCrLf & _
        "   , IsNull(SUM(Case When ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtCutMoney ELSE 0 END), 0) As 刪除數" & vbCrLf & _
        "   , IsNull(SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END),0)  as 流入流出金額    " & vbCrLf & _
        "   , 0 AS 分配數  " & vbCrLf
        Dim bgtSelect As String = Nothing, bgtParams As New ParameterCollection()
        ' bgtSelect and bgtParams are filled by ReportFun.GetBudgetDT and then executed below with
        ' parTrans, so the budget read takes place in the caller's transaction.
        ReportFun.GetBudgetDT(Nothing, Nothing, -1, -1, parAcmYear, parTeamCode, _
                      parOulYear, parBgtSource, parAccKind, _
                      parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, SelectField, False, Nothing, bgtSelect, bgtParams, 0, 0, 0, 0, parCn)
        Dim bgtDT As DataTable = SqlDbHelper.GetDbTable(bgtSelect, bgtParams, parCn, parTrans, -1)

        Dim Ck1 As String = "" '額度檢查報告單項
        Ck1 &= "10,60" '原預算數(原預算數*累計分配比率+原預算減流出數或+流入流出數) 
        '分配數
        '決標計數
        Dim acvVisaMoney As DataTable = GetVisaMoneyDT(parAcmYear, parTeamCode, parOulYear, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, _
                                                       PayDetailTmpTableName:=PayDetailTmpTableName1, _
                                                       Conn:=parCn, _
                                                       parNotAcmWordNum:=parNotAcmWordNum, parNotAcpPayNo:=parNotAcpPayNo, parTrans:=parTrans)
        Dim Msg1 As String, Msg2 As String, Msg3 As String

        If bgtDT.Rows.Count > 0 Then

            yBgtVal = Val(bgtDT.Rows(0)("原預算") & "") + Val(bgtDT.Rows(0)("預備金或追加減預算金額") & "") + Val(bgtDT.Rows(0)("流入流出金額") & "")

            ' Frozen, saved and cut sums reduce the budget. For example, 1000 original plus 200
            ' transferred in, with 50 frozen, leaves 1150.
            yBgtVal = yBgtVal - Val(bgtDT.Rows(0)("凍結數") & "") - Val(bgtDT.Rows(0)("節約數") & "") - Val(bgtDT.Rows(0)("刪除數") & "")
        End If
        If acvVisaMoney.Rows.Count > 0 Then yVoucherVal = Val(acvVisaMoney.Rows(0)("會簽數") & "") + Val(acvVisaMoney.Rows(0)("標餘款") & "")
        If acvVisaMoney.Rows.Count > 0 Then
            yVoucherVal = Val(acvVisaMoney.Rows(0)("會簽數") & "") + Val(acvVisaMoney.Rows(0)("標餘款") & "")
            yPayVal = Val(acvVisaMoney.Rows(0)("實支數") & "") + Val(acvVisaMoney.Rows(0)("暫付數") & "")
        End If
        Dim yBgtSurplus As Double = yBgtVal - (yVoucherVal + Val(Replace(parMoney, ",", "")))

        Msg1 = "預算數：" & Format(yBgtVal, "#,0") & vbCrLf & _
                    "分配數：" & Format(yAllocateVal, "#,0") & vbCrLf & _
                    "會簽數：" & Format(yVoucherVal, "#,0") & vbCrLf & _
                    "已報支(實支+預付)：" & Format(yPayVal, "#,0")
        ' Msg3 marks whether the check covered all budget units or only the one in parBgtDepCode;
        ' a Nothing unit counts as empty.
        Msg3 = "計畫代碼：" & parPlanCode & " ;用途別：" & parOulCode & IIf(If(parBgtDepCode, "") = "", "(不分經費單位)", "(該經費單位)") & "=>"
        ' A non-positive budget produces its own message only when the request also exceeds it.
        ' With a budget of 0 and nothing committed or requested, the surplus is 0 and the result
        ' is Nothing.
        If yBgtVal <= 0 AndAlso yBgtSurplus < 0 Then '繳回不扣減
            Return Msg3 & "預算數為 0 元。" & vbCrLf & Msg1
        Else
            If yBgtSurplus < 0 Then
                Msg2 = Msg3 & "超出總預算 (" & Format(yBgtSurplus, "#,0") & ") 元" & vbCrLf & Msg1
            End If
            Return Msg2
        End If

    End Function

    '處理absBudget之getBudgetSQL,傳回符合該控制點額度
    Public Shared Function FrieActCheckOverPayBudget( _
    Optional ByVal parBDate As String = Nothing, _
        Optional ByVal parEDate As String = Nothing, _
        Optional ByVal parBMonth As Integer = -1, _
        Optional ByVal parEMonth As Integer = -1, _
        Optional ByVal parAcmYear As Integer = 0, _
        Optional ByVal parTeamCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, _
        Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parBizCode As String = Nothing, _
        Optional ByVal parBgtSource As String = Nothing, _
        Optional ByVal parAccKind As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, _
        Optional ByVal parWorkDepCode As String = Nothing, _
        Optional ByVal parMoney As Double = 0, _
        Optional ByVal parGetUpLevel As Boolean = False, _
        Optional ByVal parCheckMonth As Boolean = False, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing, _
        Optional ByVal PayDetailTmpTableName1 As String = Nothing, _
        Optional ByVal parNotAcmWordNum As String = Nothing, _
        Optional ByVal parNotAcpPayNo As Integer = 0, _
        Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
        Optional ByVal parChkMonthBgt As Boolean = True, _
        Optional ByVal parWhereTxt As String = Nothing _
        ) As String

        ' Checks a payment request. The total budget is compared with committed visas plus the
        ' request, and the allocation with actual and advance payments plus the request. Outlay
        ' codes are mapped to level-1 codes, and every query runs in parTrans. The result joins
        ' Msg2 and Msg4, so it can be "OK", an empty string when no check applied, or message
        ' text.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                parOulCode = GetLevel1OulCode(parOulCode.Split(":")(0), parOulCode.Split(":")(1), parCn, parTrans)
            Else
                parOulCode = GetLevel1OulCode(parAcmYear, parOulCode, parCn, parTrans)
            End If
        End If
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                parPlanCode = parPlanCode.Split(":")(1)
            End If
        End If
        If parOulYear = 0 Then parOulYear = parAcmYear
        Dim bgtBgtSource As String = parBgtSource
        Dim bgtAccKind As String = parAccKind, acvPlanCode_Add1 As String = Nothing
        If parPlanCode <> Nothing Then acvPlanCode_Add1 = GetMonthBudgetPlan(parAcmYear, parPlanCode, parAccKind, parBgtSource, parCn, parTrans)

        Dim yBgtVal As Double = 0, yAllocateVal As Double = 0, yVoucherVal As Double = 0, yPayVal As Double = 0
        If parGetUpLevel Then
            Dim tmp As String = Nothing
            ReportFun.GetHaveBgtVal(Nothing, Nothing, -1, -1, parAcmYear, tmp, parOulYear, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, False, Nothing)
        End If

        '--超支檢查動支部份
        Dim SelectField As String = "     IsNull(SUM(CASE WHEN bgtBgtSourceCode NOT IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) AS 原預算  " & vbCrLf &
       "   , IsNull(SUM(CASE WHEN bgtBgtSourceCode     IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) as 預備金或追加減預算金額  " & vbCrLf &
       "   , IsNull(SUM(Case When ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtFreezeMoney ELSE 0 END), 0) As 凍結數" & vbCrLf &
       "   , IsNull(SUM(Case When ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtSavingMoney ELSE 0 END), 0) As 節約數" & vbCrLf &
       "   , IsNull(SUM(Case When ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtCutMoney ELSE 0 END), 0) As 刪除數" & vbCrLf &
       "   , IsNull(SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END),0)  as 流入流出金額    " & vbCrLf &
       "   , 0 AS 分配數  " & vbCrLf
        Dim bgtSelect As String = Nothing, bgtParams As New ParameterCollection()
        ReportFun.GetBudgetDT(Nothing, Nothing, -1, -1, parAcmYear, parTeamCode, _
                      parOulYear, parBgtSource, parAccKind, _
                      parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, SelectField, False, Nothing, bgtSelect, bgtParams, 0, 0, 0, 0, parCn)
        Dim bgtDT As DataTable = SqlDbHelper.GetDbTable(bgtSelect, bgtParams, parCn, parTrans, -1)

        SelectField = " IsNull(SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtmMoney ELSE 0 END) ,0) AS 分配數  " & vbCrLf
        ' The parameter collection is emptied before reuse, so the allocation query starts without
        ' the budget query's parameters.
        bgtSelect = Nothing : bgtParams.Clear()
        ReportFun.GetBudgetDT(Nothing, Nothing, parEMonth, -1, parAcmYear, parTeamCode, _
                              parOulYear, parBgtSource, parAccKind, _
                              parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, SelectField, False, Nothing, bgtSelect, bgtParams, 0, 0, 0, 0, parCn)
        Dim bgtAlcateDT As DataTable = SqlDbHelper.GetDbTable(bgtSelect, bgtParams, parCn, parTrans, -1)

        ' parWhereTxt is passed through and appended verbatim to the visa query's join condition,
        ' so it must begin with its own AND.
        Dim acvVisaMoney As DataTable = GetVisaMoneyDT(parAcmYear, parTeamCode, parOulYear, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode, parBizCode, parPlanCode, parOulCode, _
                                                       PayDetailTmpTableName:=PayDetailTmpTableName1, _
                                                       Conn:=parCn, _
                                                       parNotAcmWordNum:=parNotAcmWordNum, parNotAcpPayNo:=parNotAcpPayNo, parTrans:=parTrans, _
                                                       parWhereTxt:=parWhereTxt)

        Dim Ck1 As String = "" '額度檢查報告單項
        Ck1 &= "10,60" '原預算數(原預算數*累計分配比率+原預算減流出數或+流入流出數) 
        '分配數
        '決標計數
        Dim Msg1 As String, Msg2 As String = "", Msg3 As String, Msg4 As String = ""

        If bgtDT.Rows.Count > 0 Then

            ' The budget here is original plus adjustments plus transfers.
            yBgtVal = Val(bgtDT.Rows(0)("原預算") & "") + Val(bgtDT.Rows(0)("預備金或追加減預算金額") & "") + Val(bgtDT.Rows(0)("流入流出金額") & "")
        End If
        If bgtAlcateDT.Rows.Count > 0 Then yAllocateVal = Val(bgtAlcateDT.Rows(0)("分配數") & "")
        If acvVisaMoney.Rows.Count > 0 Then
            yVoucherVal = Val(acvVisaMoney.Rows(0)("會簽數") & "") + Val(acvVisaMoney.Rows(0)("標餘款") & "")
            ' yPayVal is actual plus advance payments (實支數 plus 暫付數), and it is what the
            ' allocation is compared against.
            yPayVal = Val(acvVisaMoney.Rows(0)("實支數") & "") + Val(acvVisaMoney.Rows(0)("暫付數") & "")
        End If
        Dim yBgtSurplus As Double = yBgtVal - (yVoucherVal + Val(Replace(parMoney, ",", "")))

        Msg1 = "預算數：" & Format(yBgtVal, "#,0") & vbCrLf & _
                    "分配數：" & Format(yAllocateVal, "#,0") & vbCrLf & _
                    "會簽數：" & Format(yVoucherVal, "#,0") & vbCrLf & _
                    "已報支(實支+預付)：" & Format(yPayVal, "#,0")
        Msg3 = "計畫代碼：" & parPlanCode & " ;用途別：" & parOulCode & IIf(If(parBgtDepCode, "") = "", "(不分經費單位)", "(該經費單位)") & "=>"
        ' A non-positive budget always returns a message. Over the total budget with an
        ' allocation, exceeding the allocation fills Msg4, while staying within it still reports
        ' the total overrun in Msg2. Without an allocation, the month check or the overrun message
        ' follows. Within the total budget, the allocation is checked only once something has been
        ' paid; if yPayVal is 0, the call returns an empty string.
        If yBgtVal <= 0 Then '繳回不扣減
            Return Msg3 & "預算數為 0 元。" & vbCrLf & Msg1
        Else
            If yBgtSurplus < 0 Then
                If yAllocateVal > 0 Then  '重新分配後
                    ' For example, allocation 900, payments 700 and request 250 give 900 - 950 =
                    ' -50, an allocation overrun.
                    Dim yAllocateSurplus As Double = yAllocateVal - (yPayVal + parMoney)
                    If yAllocateSurplus < 0 Then   '繳回不扣減
                        Msg4 = Msg3 & "超出累計分配數 (" & Format(yAllocateSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                    Else
                        Msg2 = Msg3 & "超出總預算 (" & Format(yBgtSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                    End If
                Else
                    If parCheckMonth Then
                        If CheckBgtMonth(parAcmYear, , parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                            Msg4 = Msg3 & "累計分配數在本月以前尚未分配。"
                        Else
                            Msg2 = Msg3 & "超出總預算 (" & Format(yBgtSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                        End If
                    Else
                        Msg2 = Msg3 & "超出總預算 (" & Format(yBgtSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                    End If
                End If
            Else
                If yPayVal > 0 Then
                    If yAllocateVal > 0 Then  '重新分配後
                        Dim yAllocateSurplus As Double = yAllocateVal - (yPayVal + parMoney)
                        If yAllocateSurplus < 0 Then   '繳回不扣減
                            Msg4 = Msg3 & "超出累計分配數 (" & Format(yAllocateSurplus, "#,0") & ") 元" & vbCrLf & Msg1
                        Else
                            Msg2 = "OK"
                        End If
                    Else
                        If parCheckMonth Then
                            If CheckBgtMonth(parAcmYear, , parPlanCode, parOulYear, parOulCode, parBizCode, parBgtSource, parAccKind, parBgtDepCode, parWorkDepCode) > 0 Then
                                Msg4 = Msg3 & "累計分配數在本月以前尚未分配。"
                            Else
                                Msg2 = "OK"
                            End If
                        Else
                            Msg2 = "OK"
                        End If
                    End If
                End If
            End If
            ' In every branch above only one of Msg2 and Msg4 is set, so the joined result holds a
            ' single outcome.
            If Msg4 <> "" Then Msg2 &= Msg4
            Return Msg2
        End If

    End Function

    ''' <summary>
    ''' Materialises GetPayDetailSQL for one year into a table named TmpTableName plus the same
    ''' timestamp suffix SaveToTmpTable uses. Returns that name, or Nothing if the SELECT INTO
    ''' fails. The prefix decides the table kind: # for a session table, ## for a global one,
    ''' anything else for a permanent table. TmpTableName must not be Nothing, because StartsWith is
    ''' called on it outside the Try.
    ''' </summary>
    Public Shared Function CreatePayDetailTmpDT(Optional ByVal EDateStr$ = Nothing,
                                                Optional ByVal SDateStr$ = Nothing,
                                                Optional ByVal OtherFieldKind% = 0,
                                                Optional ByVal acmYear% = 0,
                                                Optional ByVal UserRes1Flag As Boolean = True,
                                                Optional ByVal Kind1Res2_3_11Flag As Boolean = True,
                                                Optional ByVal Kind2Res3_11Flag As Boolean = True,
                                                Optional ByVal Kind3Res11Flag As Boolean = True,
                                                Optional ByVal Kind11Res12Flag As Boolean = True,
                                                Optional ByVal TmpTableName As String = Nothing,
                                                Optional ByRef Conn As SqlClient.SqlConnection = Nothing
                                                ) As String

        Dim Cms As IDataParameterCollection = New ParameterCollection(), cm As IDataParameter

        Dim SDate$ = Nothing
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then cm = New SqlParameter("@SDate", SqlDbType.DateTime) : cm.Value = SDate : Cms.Add(cm)
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then cm = New SqlParameter("@EDate", SqlDbType.DateTime) : cm.Value = EDate : Cms.Add(cm)

        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            cm.Value = acmYear
            Cms.Add(cm)
        End If
        ' Only the year is passed, so the text names @acmYear alone, and only when acmYear is
        ' above zero.
        Dim SQL$ = GetPayDetailSQL(, , acmYear)
        Dim sTmpTableName$ = TmpTableName & Format(Date.Now, "_fffffffssmmHHMMyyyy")
        ' Names starting with # are cut to SQL Server's 116-character limit for temporary tables;
        ' other names are left as built.
        If TmpTableName.StartsWith("#") AndAlso sTmpTableName.Length > 116 Then sTmpTableName = Left(sTmpTableName, 116)
        SQL = "SELECT * INTO " & sTmpTableName & " FROM (" & SQL & ") EV "
        Try
            ' A # table lives only in the session that ran this statement, so later readers of the
            ' returned name must use the same connection.
            Dim Val = GetDbVal(SQL, Cms, Conn, Nothing, -1)
            Return sTmpTableName
        Catch ex As Exception
            Return Nothing '失敗
        End Try

    End Function

    ''' <summary>
    ''' Counts bgtBudget rows that have at least one bgtMonth row and match the given codes. Text
    ''' filters use LIKE on the values exactly as given, with no % added, so they match exactly
    ''' unless the caller includes wildcards. The accounting year is written into the SQL as a
    ''' number rather than bound as a parameter.
    ''' </summary>
    Public Shared Function CheckBgtMonth( _
        Optional ByVal parAcmYear As Integer = 0, _
        Optional ByVal parTeamCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, _
        Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parBizCode As String = Nothing, _
        Optional ByVal parBgtSource As String = Nothing, _
        Optional ByVal parAccKind As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, _
        Optional ByVal parWorkDepCode As String = Nothing, _
        Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
    ) As Integer '檢查該年有無月份預算，0:無,>0:有
        Dim ChkMonthBgt As Integer = 0, PlanCode2, Oulcode2 As String
        Dim Params As New ParameterCollection(), cm As IDataParameter
        ' bgtMonth is inner-joined, so budget rows without month records are never counted.
        Dim SQL As String = " SELECT Count(*) " & vbCrLf & _
     " From bgtBudget B " & vbCrLf & _
     " JOIN bgtMonth M ON B.bgtYear = M.bgtYear AND B.bgtNo = M.bgtNo " & vbCrLf & _
     " Where  1=1 "
        SQL &= " "
        If parAcmYear > 0 Then SQL &= " And  B.bgtYear= " & parAcmYear & vbCrLf
        If parTeamCode <> Nothing Then
            SQL &= " And  ISNULL(B.bgtTeaCode,'') LIKE @acmTeaCode   " & vbCrLf
            cm = New SqlParameter("@acmTeaCode", SqlDbType.VarChar) : cm.Value = parTeamCode : Params.Add(cm)
        End If
        ' Source and account-kind filters accept comma-separated lists, and AddInListParams binds
        ' each item as its own parameter.
        If parBgtSource <> Nothing Then SQL &= " And  ISNULL(B.bgtBgtSourceCode,'') IN (" & AddInListParams(parBgtSource, "@parBgtSource", Params) & ")   " & vbCrLf
        If parAccKind <> Nothing Then SQL &= " And  ISNULL(B.bgtAccKind,'') IN (" & AddInListParams(parAccKind, "@parAccKind", Params) & ")   " & vbCrLf
        If parBgtDepCode <> Nothing Then
            SQL &= " And  ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo),'') LIKE @parBgtDepCode   " & vbCrLf
            cm = New SqlParameter("@parBgtDepCode", SqlDbType.VarChar) : cm.Value = parBgtDepCode : Params.Add(cm)
        End If
        If parWorkDepCode <> Nothing Then
            SQL &= " And  ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode),'') LIKE @parWorkDepCode    " & vbCrLf
            cm = New SqlParameter("@parWorkDepCode", SqlDbType.VarChar) : cm.Value = parWorkDepCode : Params.Add(cm)
        End If
        If parBizCode <> Nothing Then
            SQL &= " And  ISNULL(B.bgtBizCode,'') LIKE @parBizCode   " & vbCrLf
            cm = New SqlParameter("@parBizCode", SqlDbType.VarChar) : cm.Value = parBizCode : Params.Add(cm)
        End If
        ' Plan and outlay codes in year:code form are cut to the code; the year part is not used
        ' in this count.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                PlanCode2 = parPlanCode.Split(":")(1)
            Else
                PlanCode2 = parPlanCode
            End If
            SQL &= " And  ISNULL(B.bgtPlanCode,'') LIKE @PlanCode2   " & vbCrLf
            cm = New SqlParameter("@PlanCode2", SqlDbType.VarChar) : cm.Value = PlanCode2 : Params.Add(cm)
        End If
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                Oulcode2 = parOulCode.Split(":")(1)
            Else
                Oulcode2 = parOulCode
            End If
            SQL &= " And  ISNULL(B.bgtOutlayCode,'') LIKE @Oulcode2   " & vbCrLf
            cm = New SqlParameter("@Oulcode2", SqlDbType.VarChar) : cm.Value = Oulcode2 : Params.Add(cm)
        End If
        ' Restricts the outlay year to parOulYear, which is written into the SQL as a number.
        If parOulYear > 0 Or ChkMonthBgt > 0 Then SQL &= " And B.bgtOutlayYear=ISNULL(NULLIF(" & parOulYear & ",0),B.bgtOutlayYear)  " & vbCrLf
        ' The count comes back through GetDbVal and is converted to Integer implicitly under
        ' Option Strict Off.
        Return GetDbVal(SQL, Params, parCn, Nothing, -1)
    End Function

    Public Shared Function GetMonthBudgetPlan(ByVal parBgtYear As Integer, _
                                                        ByVal parPlanCode As String, _
                                                        Optional ByVal parAccKind As String = Nothing, _
                                                        Optional ByVal parBgtSource As String = Nothing, _
                                                        Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                                        Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim SQL As String, PlanYear As Integer = 0, PlanCode2 As String
        Dim Params As New ParameterCollection(), cm As IDataParameter
        ' A year:code value supplies both the outlay year and the code. A plain code uses
        ' parBgtYear as the outlay year.
        If parPlanCode.IndexOf(":") > 0 Then
            PlanYear = parPlanCode.Split(":")(0)
            PlanCode2 = parPlanCode.Split(":")(1)
        Else
            If PlanYear = 0 Then PlanYear = parBgtYear
            PlanCode2 = parPlanCode
        End If
        ' parBgtYear and PlanYear are written into the text as numbers; the plan code, account
        ' kind and source are bound as parameters.
        SQL = " Select Distinct bgtPlanCode " & _
              " From bgtBudget B " & _
              "          Join bgtMonth M ON B.bgtYear = M.bgtYear AND B.bgtNo = M.bgtNo  " & _
              "  Where B.bgtYear =" & parBgtYear & " And @PlanCode2 Like bgtPlanCode + '%' "
        cm = New SqlParameter("@PlanCode2", SqlDbType.VarChar) : cm.Value = PlanCode2 : Params.Add(cm)
        If PlanYear > 0 Then
            SQL &= " And bgtOutlayYear=" & PlanYear
        End If
        If parAccKind <> Nothing Then
            SQL &= " And bgtAccKind =@parAccKind"
            cm = New SqlParameter("@parAccKind", SqlDbType.VarChar) : cm.Value = parAccKind : Params.Add(cm)
        End If
        If parBgtSource <> Nothing Then
            SQL &= " And bgtBgtSourceCode =@parBgtSource"
            cm = New SqlParameter("@parBgtSource", SqlDbType.VarChar) : cm.Value = parBgtSource : Params.Add(cm)
        End If

        Return GetDbVal(SQL, Params, parSqlCn, parSqlTrans, -1)
    End Function

    Public Shared Function GetVisaMoneyDT( _
    Optional ByVal acmYear As Integer = 0, _
    Optional ByVal acmTeaCode As String = Nothing, _
    Optional ByVal acvOutlayYear As Integer = 0, _
    Optional ByVal acvBgtSourceCode As String = Nothing, _
    Optional ByVal acvAccKind As String = Nothing, _
    Optional ByVal acmBgtUnitNo As String = Nothing, _
    Optional ByVal acmWorkUnitNo As String = Nothing, _
    Optional ByVal acvBizCode As String = Nothing, _
    Optional ByVal plnPlanCode As String = Nothing, _
    Optional ByVal oulOutlayCode As String = Nothing, _
    Optional ByVal acmWordNum As String = Nothing, _
    Optional ByVal parTableFlag As Boolean = False, _
    Optional ByVal PayDetailTmpTableName As String = Nothing, _
    Optional ByRef Conn As SqlClient.SqlConnection = Nothing, _
    Optional ByVal parNotAcmWordNum As String = Nothing, _
    Optional ByVal parNotAcpPayNo As Integer = 0, _
    Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing _
    ) As DataTable
        '1.實支數:ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)
        '2.暫付數:ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)
        '3.會簽數(影響可用預算=總預算-會簽數-標餘款-實支數-暫付數):acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2)
        '4.決標數:acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0
        Dim Params As ParameterCollection = New ParameterCollection()
        ' 決標未執行數 takes kind 3 rows. 繳回款 sums adjustments on kind 12 rows paid in the accounting
        ' year; for example, kind 12 rows with acvAdjustMoney -30 and -20 give -50.
        Dim SQL$ = " Select  " & vbCrLf & _
            "           SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS 實支數 " & vbCrLf & _
            "       , SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS 暫付數 " & vbCrLf & _
            "       , SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 會簽數 " & vbCrLf & _
            "       , SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) AS 決標未執行數 " & vbCrLf & _
            "       , SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 標餘款 " & vbCrLf & _
            "       , SUM((CASE WHEN acvMoney_Kind=12 AND acmYear= IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) AS 繳回款   " & vbCrLf & _
            "       , SUM((CASE WHEN acvMoney_Kind>=3 AND ISNULL(acvNo2,0)>0 THEN EV.acvMoney ELSE 0 END)) AS 決標數 " & vbCrLf & _
            "   From ( " & vbCrLf & _
            "           Select  " & vbCrLf & _
            "                 ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') AS acmWorkUnitNo  " & vbCrLf & _
            "               , ISNULL(acvPlanCode,'') AS acvPlanCode,ISNULL(acvOutlayYear,0) AS acvOutlayYear,ISNULL(acvOutlayCode,'') AS acvOutlayCode   " & vbCrLf & _
            "               , ISNULL(acvBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(acvAccKind,'') AS acvAccKind,ISNULL(acvBizCode,'') AS acvBizCode   " & vbCrLf & _
            "               , acvPrePayFlag,acvMoney,acvMoney_Kind,acvMoney_ResFlag,EV.acmYear,EV.acmNo,EV.acvNo2,EV.acpPayYear, EV.acpPayYear1    " & vbCrLf & _
            "               , EV.acvNo,acvSubNo, EV.acvAdjustMoney    " & vbCrLf & _
            "           FROM " & vbCrLf
        ' A table name given here is inserted into the text as written, so it must already be a
        ' valid identifier. With parTableFlag set, ActPayAllDetail is read instead.
        If parTableFlag Then
            SQL &= " ActPayAllDetail " & vbCrLf
        Else
            If PayDetailTmpTableName <> Nothing Then
                SQL &= PayDetailTmpTableName & vbCrLf
            Else
                SQL &= " ( " & GetPayDetailSQL(, , acmYear) & "  ) " & vbCrLf
            End If
        End If
        ' With parNotAcpPayNo above zero, the master is found through IsNull(acmNoPrv, acmNo);
        ' otherwise through acmNo alone. Either way the ON clause carries EV.acmYear=@acmYear, so
        ' @acmYear must be supplied.
        If parNotAcpPayNo > 0 Then   '水利不重覆
            SQL &= "  EV    " & vbCrLf & _
                    "      JOIN  ActMain M ON EV.acmYear=@acmYear And M.acmYear=EV.acmYear AND M.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)    " & vbCrLf
        Else
            SQL &= "  EV    " & vbCrLf & _
                    "      JOIN  ActMain M ON EV.acmYear=@acmYear And M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo " & vbCrLf
        End If

        Dim BgtYear As Integer
        If acvBgtSourceCode <> Nothing Then
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(acvBgtSourceCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                acvBgtSourceCode = acvBgtSourceCode.Split(":")(1)
            End If
        End If
        ' The filters below are appended to the JOIN's ON clause with AND, which for this inner
        ' join restricts rows exactly as a WHERE would. Their bound values get % appended further
        ' down, so they match by prefix; for example, plnPlanCode A12 matches A1203.
        If acmTeaCode <> Nothing Then SQL &= " And M.acmTeaCode Like @acmTeaCode  " & vbCrLf
        If acvOutlayYear > 0 Then SQL &= " AND EV.acvOutlayYear =@acvOutlayYear  " & vbCrLf
        ' Source codes may be a comma-separated list and become an IN list of numbered parameters.
        If acvBgtSourceCode <> Nothing Then SQL &= " AND EV.acvBgtSourceCode in (" & AddInListParams(acvBgtSourceCode, "@acvBgtSourceCode", Params) & " )    " & vbCrLf
        If acvAccKind <> Nothing Then SQL &= " AND EV.acvAccKind = @acvAccKind  " & vbCrLf
        ' The budget-unit filter prefers the detail row's own acvBgtDepCode and falls back to the
        ' master's budget unit, then its work unit.
        If acmBgtUnitNo <> Nothing Then SQL &= " AND IsNull(EV.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) Like @acmBgtUnitNo  " & vbCrLf
        If acmWorkUnitNo <> Nothing Then SQL &= " AND M.acmWorkUnitNo Like @acmWorkUnitNo  " & vbCrLf
        If acvBizCode <> Nothing Then SQL &= " AND EV.acvBizCode Like @acvBizCode  " & vbCrLf
        If plnPlanCode <> Nothing Then SQL &= " AND EV.acvPlanCode Like @plnPlanCode  " & vbCrLf
        If oulOutlayCode <> Nothing Then SQL &= " AND EV.acvOutlayCode Like @oulOutlayCode  " & vbCrLf
        If acmWordNum <> Nothing Then SQL &= " AND IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) Like @acmWordNum  " & vbCrLf
        ' When a payment number is given, only that payment within the word number is excluded.
        ' Otherwise every row whose master acmWordNum matches the pattern is excluded.
        If parNotAcpPayNo > 0 Then  '水利不重覆
            If parNotAcmWordNum <> Nothing AndAlso parNotAcpPayNo > 0 Then
                SQL &= " AND Not ( IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)   Like @parNotAcmWordNum And EV.acpPayNo=@parNotAcpPayNo) " & vbCrLf
            End If
        Else
            If parNotAcmWordNum <> Nothing Then SQL &= " AND Not   M.acmWordNum  Like @parNotAcmWordNum  " & vbCrLf
        End If
        ' parWhereTxt is appended verbatim inside the join condition, so it must start with AND;
        ' it may refer to EV and M.
        If parWhereTxt <> Nothing Then
            SQL &= parWhereTxt

        End If
        SQL &= " ) EV " & vbCrLf

        Dim EDate$
        Dim cm As IDataParameter
        ' A non-positive year is replaced by the working year from WebDateFun.GetWorkCYear. The
        ' parameter is added only when the result is positive.
        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            cm.Value = acmYear
            Params.Add(cm)
        End If
        If acmTeaCode <> Nothing Then
            cm = New SqlParameter("@acmTeaCode", SqlDbType.VarChar, 0)
            cm.Value = acmTeaCode & "%"
            Params.Add(cm)
        End If
        If acvAccKind <> Nothing Then
            cm = New SqlParameter("@acvAccKind", SqlDbType.VarChar, 0)
            cm.Value = acvAccKind
            Params.Add(cm)
        End If
        If acmBgtUnitNo <> Nothing Then
            cm = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            cm.Value = acmBgtUnitNo & "%"
            Params.Add(cm)
        End If
        If acmWorkUnitNo <> Nothing Then
            cm = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            cm.Value = acmWorkUnitNo & "%"
            Params.Add(cm)
        End If
        ' A year:code value in the business, plan or outlay code updates acvOutlayYear before the
        ' @acvOutlayYear parameter is bound below.
        Dim bgsFlag As Boolean = False
        If acvBizCode <> Nothing Then
            bgsFlag = True
            If acvBizCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(acvBizCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                acvBizCode = acvBizCode.Split(":")(1)
            End If
            cm = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
            cm.Value = acvBizCode & "%"
            Params.Add(cm)
        End If
        If plnPlanCode <> Nothing Then
            bgsFlag = True
            If plnPlanCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(plnPlanCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                plnPlanCode = plnPlanCode.Split(":")(1)
            End If
            cm = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
            cm.Value = plnPlanCode & "%"
            Params.Add(cm)
        End If
        If oulOutlayCode <> Nothing Then
            bgsFlag = True
            If oulOutlayCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(oulOutlayCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                oulOutlayCode = oulOutlayCode.Split(":")(1)
            End If
            cm = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
            cm.Value = oulOutlayCode & "%"
            Params.Add(cm)
        End If
        If acvOutlayYear > 0 Then
            cm = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt, 0)
            cm.Value = acvOutlayYear
            Params.Add(cm)
        End If

        If acmWordNum <> Nothing Then
            cm = New SqlParameter("@acmWordNum", SqlDbType.VarChar, 0)
            cm.Value = acmWordNum & "%"
            Params.Add(cm)
        End If
        ' parNotAcmWordNum also gets % appended, so excluding word number W also excludes every
        ' word number that starts with W.
        If parNotAcmWordNum <> Nothing Then
            cm = New SqlParameter("@parNotAcmWordNum", SqlDbType.VarChar, 0)
            cm.Value = parNotAcmWordNum & "%"
            Params.Add(cm)
        End If
        ' @parNotAcpPayNo is bound as SmallInt, and only when above zero, matching the condition
        ' that wrote it into the text.
        If parNotAcpPayNo > 0 Then
            cm = New SqlParameter("@parNotAcpPayNo", SqlDbType.SmallInt, 0)
            cm.Value = parNotAcpPayNo
            Params.Add(cm)
        End If
        ' The command timeout is read from the CommandTimeOut application setting and converted to
        ' Integer implicitly.
        Dim acvControlBudgetTimeOut% = System.Configuration.ConfigurationSettings.AppSettings("CommandTimeOut")
        Return GetDbTable(SQL, Params, Conn, parTrans, acvControlBudgetTimeOut)
    End Function

    Private Shared Function AddInListParams(ByVal parList As String, ByVal parPrefix As String, ByVal Params As IDataParameterCollection) As String
        Dim Names As New List(Of String)
        ' Splitting is on commas only, so a quoted item that contains a comma is split as well.
        For Each Item As String In parList.Split(","c)
            Dim Name As String = parPrefix & Names.Count
            Dim cm As IDataParameter = New SqlParameter(Name, SqlDbType.VarChar)
            ' Spaces are trimmed first, then single quotes. An empty item becomes an empty-string
            ' parameter.
            cm.Value = Item.Trim().Trim("'"c)
            Params.Add(cm)
            Names.Add(Name)
        Next
        Return String.Join(",", Names.ToArray())
    End Function

    '傳回該欄位之一級科目
    Public Shared Function GetLevel1OulCode(parOulYear As Integer, parOulCode As String, Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Looks up, in code version parOulYear, the level-1 outlay code that is a prefix of
        ' parOulCode; for example, A1203 returns A1 when codOutlayCode lists A1 at level 1. With
        ' no ORDER BY, the query does not fix the result when several level-1 codes are prefixes.
        Dim SQL As String = " Select oulOutlayCode From codOutlayCode Where codCodeVer=@parCodCodeVer And @parOulCode Like oulOutlayCode +'%' And oulLevel =1  "
        Dim cm As IDataParameter, Params As ParameterCollection = New ParameterCollection()
        cm = New SqlParameter("@parCodCodeVer", SqlDbType.SmallInt, 0)
        cm.Value = parOulYear
        Params.Add(cm)
        cm = New SqlParameter("@parOulCode", SqlDbType.VarChar, 0)
        cm.Value = parOulCode
        Params.Add(cm)
        Return GetDbVal(SQL, Params, parCn, parSqlTrans, -1)
    End Function

    ''' <summary>
    ''' Prepares parameters and SQL for a budget sum over bgtBudget through GetBudgetSQL. If the
    ''' caller passes no Params, the method creates its own collection, runs the query and returns
    ''' the table. If a collection is passed, it is filled, SQL is returned through the ByRef
    ''' argument, and the return value is Nothing, leaving execution to the caller.
    ''' </summary>
    Public Shared Function GetBudgetDT(Optional ByVal EDateStr$ = Nothing, _
    Optional ByVal SDateStr$ = Nothing, _
    Optional ByVal EMonth% = -1, _
    Optional ByVal SMonth% = -1, _
    Optional ByVal acmYear% = 0, _
    Optional ByVal acmTeaCode$ = Nothing, _
    Optional ByVal acvOutlayYear% = 0, _
    Optional ByVal acvBgtSourceCode$ = Nothing, _
    Optional ByVal acvAccKind$ = Nothing, _
    Optional ByVal acmBgtUnitNo$ = Nothing, _
    Optional ByVal acmWorkUnitNo$ = Nothing, _
    Optional ByVal acvBizCode$ = Nothing, _
    Optional ByVal plnPlanCode$ = Nothing, _
    Optional ByVal oulOutlayCode$ = Nothing, _
    Optional ByVal SelectField$ = Nothing, _
    Optional ByVal JoinMainFlag As Boolean = False, _
    Optional ByVal Filter As String = Nothing, _
    Optional ByRef SQL$ = Nothing, _
   Optional ByRef Params As IDataParameterCollection = Nothing, _
   Optional ByVal OwnDataKind% = 0, _
   Optional ByVal plnLevel% = 0, _
   Optional ByVal oulLevel% = 0, _
   Optional ByVal teaLevel% = 0, _
    Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As DataTable
        '未傳入Params則自行執行SQL，並回傳DataTable
        Dim MyFlag As Boolean = False
        ' MyFlag records whether the collection was created here; only in that case does the
        ' method execute the query itself.
        If Params Is Nothing Then MyFlag = True : Params = New ParameterCollection
        Dim cm As IDataParameter
        If SMonth > 0 Then
            cm = New SqlParameter("@SMonth", SqlDbType.SmallInt, 0)
            cm.Value = SMonth
            Params.Add(cm)
        End If
        If EMonth > 0 Then
            cm = New SqlParameter("@EMonth", SqlDbType.SmallInt, 0)
            cm.Value = EMonth
            Params.Add(cm)
        End If
        Dim SDate$ = Nothing
        If SDateStr IsNot Nothing Then SDate = WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then
            cm = New SqlParameter("@SDate", SqlDbType.DateTime, 0)
            cm.Value = SDate
            Params.Add(cm)
        End If
        Dim EDate$ = Nothing
        If EDateStr IsNot Nothing Then EDate = WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then
            cm = New SqlParameter("@EDate", SqlDbType.DateTime, 0)
            cm.Value = EDate
            Params.Add(cm)
        End If
        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            cm = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            cm.Value = acmYear
            Params.Add(cm)
        End If
        If acmTeaCode <> Nothing Then
            cm = New SqlParameter("@acmTeaCode", SqlDbType.VarChar, 0)
            cm.Value = acmTeaCode
            Params.Add(cm)
        End If
        Dim BgtYear%
        If acvBgtSourceCode <> Nothing Then
            ' A code in year:code form sets acvOutlayYear to the year read by StrFun.atoi and
            ' keeps only the code. When several codes carry a year, the last one processed wins.
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(acvBgtSourceCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                acvBgtSourceCode = acvBgtSourceCode.Split(":")(1)
            End If
            cm = New SqlParameter("@acvBgtSourceCode", SqlDbType.VarChar, 0)
            cm.Value = acvBgtSourceCode
            Params.Add(cm)
        End If
        If acvAccKind <> Nothing Then
            cm = New SqlParameter("@acvAccKind", SqlDbType.VarChar, 0)
            cm.Value = acvAccKind
            Params.Add(cm)
        End If
        If acmBgtUnitNo <> Nothing Then
            cm = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            cm.Value = acmBgtUnitNo & "%"
            Params.Add(cm)
        End If
        If acmWorkUnitNo <> Nothing Then
            cm = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            cm.Value = acmWorkUnitNo & "%"
            Params.Add(cm)
        End If
        If acvBizCode <> Nothing Then
            If acvBizCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(acvBizCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                acvBizCode = acvBizCode.Split(":")(1)
            End If
            cm = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
            cm.Value = acvBizCode
            Params.Add(cm)
        End If
        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(plnPlanCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                plnPlanCode = plnPlanCode.Split(":")(1)
            End If
            cm = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
            cm.Value = plnPlanCode
            Params.Add(cm)
        End If
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                BgtYear = ToolsFun.StrFun.atoi(oulOutlayCode)
                If BgtYear > 0 Then acvOutlayYear = BgtYear
                oulOutlayCode = oulOutlayCode.Split(":")(1)
            End If
            cm = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
            cm.Value = oulOutlayCode
            Params.Add(cm)
        End If
        ' An outlay year of -1 combined with any plan, outlay or business code defaults to the
        ' accounting year, or to the working year when no accounting year is set.
        If acvOutlayYear = -1 AndAlso Not (plnPlanCode Is Nothing AndAlso oulOutlayCode Is Nothing AndAlso _
        acvBizCode Is Nothing) Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = ToolsFun.WebDateFun.GetWorkCYear(EDate, 0)
            End If
        End If
        ' GetBudgetSQL writes @acvOutlayYear exactly when a business, plan or outlay code is
        ' given, so the parameter is added in those cases even when its value is 0. Inside the
        ' SQL, NULLIF(@acvOutlayYear,0) makes 0 accept any year.
        If acvOutlayYear > 0 OrElse acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
            cm = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt, 0)
            cm.Value = acvOutlayYear
            Params.Add(cm)
        End If

        ' Without a caller's column list a default set is used. Its 流用說明欄 column reads BS.bgsMemo,
        ' so JoinMainFlag is forced on to bring in bgtBudgetSet.
        If SelectField = Nothing Then
            SelectField &= "SUM(CASE WHEN bgtBgtSourceCode NOT IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 原預算" & vbCrLf
            SelectField &= ",SUM(CASE WHEN bgtKind='4' AND bgtMoney>0 AND bgtBgtSourceCode NOT IN ('20','30','40','50') THEN bgtMoney ELSE 0 END) AS 原預算之流入" & vbCrLf
            SelectField &= ",0.0 AS 流入百分比" & vbCrLf
            SelectField &= ",SUM(CASE WHEN bgtKind='4' AND bgtMoney<0 AND bgtBgtSourceCode NOT IN ('20','30','40','50') THEN bgtMoney ELSE 0 END) AS 原預算之流出" & vbCrLf
            SelectField &= ",0.0 AS 流出百分比,0.0 AS 流用後分配預算數" & vbCrLf
            SelectField &= ",MAX((CASE WHEN bgtKind='4' AND bgtBgtSourceCode NOT IN ('20','30','40','50') THEN ISNULL(B.bgtMemo,BS.bgsMemo) END)) AS 流用說明欄" & vbCrLf
            JoinMainFlag = True
        End If

        ' The SQL names the parameters bound above, so the two steps must stay in step. For
        ' example, @acmBgtUnitNo is bound with % appended, so even the exact-match block matches
        ' that unit by prefix.
        SQL = GetBudgetSQL(EDate:=EDate, SDate:=SDate, EMonth:=EMonth, SMonth:=SMonth, acmYear:=acmYear, acmTeaCode:=acmTeaCode, acvOutlayYear:=acvOutlayYear, _
        acvBgtSourceCode:=acvBgtSourceCode, _
          acvAccKind:=acvAccKind, acmBgtUnitNo:=acmBgtUnitNo, acmWorkUnitNo:=acmWorkUnitNo, acvBizCode:=acvBizCode, plnPlanCode:=plnPlanCode, oulOutlayCode:=oulOutlayCode, _
          SelectField:=SelectField, JoinMainSetFlag:=JoinMainFlag, OwnDataKind:=OwnDataKind, plnLevel:=plnLevel, oulLevel:=oulLevel, teaLevel:=teaLevel)
        ' A Filter starting with ORDER BY, ignoring leading spaces and case, is appended as is.
        ' Any other filter is joined with AND to the WHERE that GetBudgetSQL ends with; for
        ' example, "B.bgtKind='4'" becomes " AND B.bgtKind='4'".
        If Filter <> Nothing Then
            If InStr(LTrim(Filter), "ORDER BY ", CompareMethod.Text) = 1 Then '最先的
                SQL &= " " & Filter
            Else
                SQL &= " AND " & Filter
            End If
        End If
        If MyFlag Then
            Return GetDbTable(SQL, Params, Conn, Nothing, -1)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns one total for the given codes. It sums month amounts (bgtmMoney) when either month
    ''' bound is 0 or above, and yearly amounts (bgtMoney) otherwise, leaving out kinds 1 and 2. It
    ''' calls GetBudgetDT without a parameter collection so the query runs there, and returns 0 when
    ''' no row or a null sum comes back.
    ''' </summary>
    Public Shared Function GetBudgetVal(Optional ByVal EDateStr$ = Nothing, _
        Optional ByVal SDateStr$ = Nothing, _
        Optional ByVal EMonth% = -1, _
        Optional ByVal SMonth% = -1, _
        Optional ByVal acmYear% = 0, _
        Optional ByVal acmTeaCode$ = Nothing, _
        Optional ByVal acvOutlayYear% = 0, _
        Optional ByVal acvBgtSourceCode$ = Nothing, _
        Optional ByVal acvAccKind$ = Nothing, _
        Optional ByVal acmBgtUnitNo$ = Nothing, _
        Optional ByVal acmWorkUnitNo$ = Nothing, _
        Optional ByVal acvBizCode$ = Nothing, _
        Optional ByVal plnPlanCode$ = Nothing, _
        Optional ByVal oulOutlayCode$ = Nothing, _
        Optional ByVal Filter As String = Nothing, _
        Optional ByVal OwnDataKind% = 0, _
   Optional ByVal plnLevel% = 0, _
   Optional ByVal oulLevel% = 0, _
   Optional ByVal teaLevel% = 0) As Double
        Dim bgtSelect$ = Nothing
        If SMonth >= 0 OrElse EMonth >= 0 Then
            bgtSelect = "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtmMoney ELSE 0 END) AS Val "
        Else
            bgtSelect = "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS Val "
        End If
        Dim bgtDT = GetBudgetDT(EDateStr, SDateStr, EMonth, SMonth, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, _
        acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, bgtSelect, False, Filter, OwnDataKind:=OwnDataKind, plnLevel:=plnLevel, oulLevel:=oulLevel, teaLevel:=teaLevel)
        If bgtDT IsNot Nothing AndAlso bgtDT.Rows.Count > 0 AndAlso Not IsDBNull(bgtDT.Rows(0).Item(0)) Then Return bgtDT.Rows(0).Item(0)
        Return 0
    End Function

    ''' <summary>
    ''' Builds the budget SELECT over bgtBudget. The WHERE has two blocks. In the exact block, each
    ''' dimension given must match and each dimension not given must be empty; in the prefix block,
    ''' given codes match by prefix and the rest are ignored. OwnDataKind 1 keeps only the exact
    ''' block, 2 keeps prefix-block rows that are not in the exact block, and any other value keeps
    ''' rows in either.
    ''' </summary>
    Public Shared Function GetBudgetSQL(Optional ByVal EDate$ = Nothing, _
    Optional ByVal SDate$ = Nothing, _
    Optional ByVal EMonth% = -1, _
    Optional ByVal SMonth% = -1, _
    Optional ByVal acmYear% = 0, _
    Optional ByVal acmTeaCode$ = Nothing, _
    Optional ByVal acvOutlayYear% = 0, _
    Optional ByVal acvBgtSourceCode$ = Nothing, _
    Optional ByVal acvAccKind$ = Nothing, _
    Optional ByVal acmBgtUnitNo$ = Nothing, _
    Optional ByVal acmWorkUnitNo$ = Nothing, _
    Optional ByVal acvBizCode$ = Nothing, _
    Optional ByVal plnPlanCode$ = Nothing, _
    Optional ByVal oulOutlayCode$ = Nothing, _
    Optional ByVal SelectField$ = Nothing, _
    Optional ByVal JoinMainSetFlag As Boolean = False, _
   Optional ByVal OwnDataKind% = 0, _
   Optional ByVal plnLevel% = 0, _
   Optional ByVal oulLevel% = 0, _
   Optional ByVal teaLevel% = 0) As String
        Dim SQL As String = "SELECT " & vbCrLf
        ' A column list that does not start with a comma replaces the default sum. One that starts
        ' with a comma is appended after SUM(bgtmMoney) or SUM(bgtMoney) as Val; for example,
        ' ",SUM(bgtFreezeMoney) AS F" yields Val followed by F.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            SQL &= SelectField
        Else
            If SMonth >= 0 OrElse EMonth >= 0 Then
                SQL &= " SUM(bgtmMoney) as Val "
            Else
                SQL &= " SUM(bgtMoney) as Val "
            End If
            If SelectField <> Nothing Then SQL &= vbCrLf & SelectField & vbCrLf
        End If
        SQL &= " FROM "
        SQL &= " bgtBudget B " & vbCrLf
        ' Month amounts need the bgtMonth join. The month bounds sit in its ON clause, so budget
        ' rows with no month in range still appear with a null bgtmMoney, which SUM ignores.
        If SMonth >= 0 OrElse EMonth >= 0 Then
            SQL &= " LEFT OUTER JOIN bgtMonth BM ON B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo " & vbCrLf
            ' The month bounds are worked out in SQL by dbo.fn_GetBudgetDate, from strings built
            ' from acmYear + 1911 and the month, with 'S' for the lower bound and 'E' for the
            ' upper. The year and month are written into the text as literals.
            If SMonth > 0 Then SQL &= "AND BM.bgtmMonth>= Month(dbo.fn_GetBudgetDate('" & acmYear + 1911 & "','" & acmYear + 1911 & "/" & SMonth & "/01','S'))" & vbCrLf
            If EMonth > 0 Then SQL &= "AND BM.bgtmMonth<= Month(dbo.fn_GetBudgetDate('" & acmYear + 1911 & "','" & acmYear + 1911 & "/" & EMonth & "/01','E'))" & vbCrLf
        End If
        If JoinMainSetFlag Then SQL &= " LEFT OUTER JOIN bgtBudgetSet BS ON B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo " & vbCrLf
        SQL &= " WHERE " & vbCrLf
        ' Each date or year condition ends with AND, so the block that follows completes the
        ' expression.
        If SDate <> Nothing Then SQL &= " B.bgtDate>=@SDate AND " & vbCrLf
        If EDate <> Nothing Then SQL &= " B.bgtDate<=@EDate AND " & vbCrLf
        If acmYear > 0 Then SQL &= " B.bgtYear=@acmYear AND " & vbCrLf
        ' The opening "((" and the optional NOT around the exact block are closed by the "))" at
        ' the very end. With OwnDataKind 2, the NOT turns the exact block into an exclusion.
        SQL &= " ((" & If(OwnDataKind = 2, " NOT ", "") & "(1=1 " & vbCrLf
        ' The outlay-year test applies only when a business, plan or outlay code is given, and a
        ' parameter value of 0 accepts any year through NULLIF.
        If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
        ' In the exact block, a code that is not given means the row's code must be empty, so a
        ' query without a plan code reads only rows stored without one. Given values are compared
        ' with LIKE without %, which is an exact match unless the value carries wildcards.
        If plnPlanCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')" & vbCrLf Else SQL &= "  AND ISNULL(B.bgtPlanCode, '')  = ''" & vbCrLf
        ' Keeps a row when its plan code's level range in codPlanCode contains plnLevel, or when
        ' the code is not listed there. For example, with plnLevel 2, a code of level 1 with level
        ' end 3 passes, while a code of level 3 gets -1 and is excluded.
        If plnLevel > 0 Then SQL &= " AND ISNULL((SELECT TOP 1 (CASE WHEN Z.plnLevel>" & plnLevel & " OR ISNULL(Z.plnLevelEnd,Z.plnLevel)<" & plnLevel & " THEN -1 END) FROM codPlanCode Z WHERE Z.codCodeVer=ISNULL(B.bgtOutlayYear, B.bgtYear) AND Z.plnPlanCode = B.bgtPlanCode),0)=0 " & vbCrLf
        If oulOutlayCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')" & vbCrLf Else SQL &= "  AND ISNULL(B.bgtOutlayCode, '') = ''" & vbCrLf
        ' The same level-range test, applied to the outlay code in codOutlayCode.
        If oulLevel > 0 Then SQL &= " AND ISNULL((SELECT TOP 1 (CASE WHEN Z.oulLevel>" & oulLevel & " OR ISNULL(Z.oulLevelEnd,Z.oulLevel)<" & oulLevel & " THEN -1 END) FROM codOutlayCode Z WHERE Z.codCodeVer=ISNULL(B.bgtOutlayYear, B.bgtYear) AND Z.oulOutlayCode = B.bgtOutlayCode),0)=0 " & vbCrLf
        If acmBgtUnitNo <> Nothing Then SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(@acmBgtUnitNo,'')" & vbCrLf Else SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ''" & vbCrLf
        If acmWorkUnitNo <> Nothing Then SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')" & vbCrLf Else SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''" & vbCrLf
        If acmTeaCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')" & vbCrLf Else SQL &= "  AND ISNULL(B.bgtTeaCode, '')  = ''" & vbCrLf
        ' Keeps rows whose team's teaLevel equals the given level; teams not found default to that
        ' level and pass.
        If teaLevel > 0 Then SQL &= " AND ISNULL((SELECT TOP 1 Z.teaLevel FROM codTeamName Z WHERE Z.teaCode = B.bgtTeaCode)," & teaLevel & ")=" & teaLevel & " " & vbCrLf
        If acvBgtSourceCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(@acvBgtSourceCode,'')" & vbCrLf Else SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  = ''" & vbCrLf
        If acvAccKind <> Nothing Then SQL &= "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(@acvAccKind,'')" & vbCrLf Else SQL &= "  AND ISNULL(B.bgtAccKind, '')  = ''" & vbCrLf
        If acvBizCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')" & vbCrLf Else SQL &= "  AND ISNULL(B.bgtBizCode, '')  = ''" & vbCrLf
        SQL &= " )" & vbCrLf
        ' Joins the two blocks: AND for OwnDataKind 2, OR for any value other than 1, and nothing
        ' for 1, which also skips the prefix block.
        If OwnDataKind = 2 Then
            SQL &= " AND  " & vbCrLf
        ElseIf OwnDataKind <> 1 Then
            SQL &= " OR" & vbCrLf
        End If
        If OwnDataKind <> 1 Then
            SQL &= " (1=1 " & vbCrLf
            If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
            ' In the prefix block, given codes match by prefix, so plnPlanCode A12 covers rows
            ' with A12 or A1203; dimensions not given are not tested.
            If plnPlanCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')+'%'" & vbCrLf
            If oulOutlayCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')+'%'" & vbCrLf
            If acmBgtUnitNo <> Nothing Then SQL &= "  AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')   LIKE ISNULL(@acmBgtUnitNo,'')+'%'" & vbCrLf
            If acmWorkUnitNo <> Nothing Then SQL &= "  AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')+'%'" & vbCrLf
            If acmTeaCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')+'%'" & vbCrLf
            ' Source code and account kind use NULLIF(…,''), so an empty value matches every row
            ' through '%'.
            If acvBgtSourceCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')" & vbCrLf
            If acvAccKind <> Nothing Then SQL &= "  AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(@acvAccKind,''),'%')" & vbCrLf
            If acvBizCode <> Nothing Then SQL &= "  AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')+'%'" & vbCrLf
            '排除B.bgtIndepFlag(彈性獨立預算註記)=1 --> 含該註記者排除之
            '排除B.bgtIndepFlag(彈性獨立預算註記)=2 --> 有逐步累積之比率則排除
            SQL &= "  AND (ISNULL(B.bgtIndepFlag,'0')='0'" & vbCrLf
            ' A row flagged 2 survives only if no other in-scope row BZ covers it. BZ covers B
            ' when the two differ in at least one dimension or kind, yet every code of BZ is a
            ' prefix of B's, BZ's kind matches B's or is empty, and BZ's outlay year is 0 or
            ' equal. For example, B with plan A12 and BZ with plan A1, all else equal, removes B.
            SQL &= "      OR (ISNULL(B.bgtIndepFlag,'0')='2' AND NOT EXISTS" & vbCrLf
            SQL &= "          (SELECT * FROM bgtBudget BZ" & vbCrLf
            SQL &= "           WHERE 1=1 " & vbCrLf
            ' BZ is limited by the same date, year and code filters as B, so only rows inside the
            ' current query can remove a flagged row.
            If SDate <> Nothing Then SQL &= "             AND BZ.bgtDate>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQL &= "             AND BZ.bgtDate<=@EDate " & vbCrLf
            If acmYear > 0 Then SQL &= "             AND BZ.bgtYear=@acmYear " & vbCrLf
            If acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))" & vbCrLf
            If plnPlanCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(@plnPlanCode,'')+'%'" & vbCrLf
            If oulOutlayCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(@oulOutlayCode,'')+'%'" & vbCrLf
            If acmBgtUnitNo <> Nothing Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(@acmBgtUnitNo,'')+'%'" & vbCrLf
            If acmWorkUnitNo <> Nothing Then SQL &= "             AND ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode), '')  LIKE ISNULL(@acmWorkUnitNo,'')+'%'" & vbCrLf
            If acmTeaCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtTeaCode, '')  LIKE ISNULL(@acmTeaCode,'')+'%'" & vbCrLf
            If acvBgtSourceCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtBgtSourceCode, '')  LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')" & vbCrLf
            If acvAccKind <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(@acvAccKind,''),'%')" & vbCrLf
            If acvBizCode <> Nothing Then SQL &= "             AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(@acvBizCode,'')+'%'" & vbCrLf
            SQL &= "             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')" & vbCrLf
            SQL &= "                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')" & vbCrLf
            SQL &= "                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')" & vbCrLf
            SQL &= "                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')" & vbCrLf
            SQL &= "                     )" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'" & vbCrLf
            SQL &= "             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'" & vbCrLf
            SQL &= "             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')" & vbCrLf
            SQL &= "             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'" & vbCrLf
            SQL &= "         ))" & vbCrLf
            SQL &= "     )" & vbCrLf
            SQL &= " )"
        End If
        SQL &= ")) " & vbCrLf
        Return SQL
    End Function

End Class
