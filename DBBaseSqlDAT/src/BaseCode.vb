''' <summary>
''' Builds the text of one SQL Server query, without running it, that lists amount rows at every
''' level of a record chain along with the part of each parent amount its child rows have not drawn.
''' The first SELECT walks ActVisa down through ActVisa1, ActVisa2, ActPayVisa and ActPayVisa1 and
''' reports the deepest level present on each row. Four further SELECTs, one per parent table, each
''' report what is left after subtracting that table's child subtotals. All five are joined by UNION
''' ALL, so each must return the same columns in the same order, and the result takes its column
''' names from the first. The optional arguments only decide which joins and conditions appear;
''' their values never enter the text, so the caller binds the matching @-parameters before
''' executing.
''' </summary>
Public Class BaseCode
    Public Shared Function NewBaseSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal acmYear As Integer = 0, _
                                    Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, _
                                    Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, _
                                    Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parAcmMemo As String = Nothing, Optional ByVal parInspectFlag As String = Nothing, _
                                    Optional ByVal parAcvMoney As Double = 0 _
                                    ) As String
        ' First branch: one row per combination of V, its children V1 and V2, and the payment rows
        ' PV and PV1. Each descriptive column takes the value from the deepest level that has one
        ' (PV1, then PV, V2, V1, V), so a lower level overrides what it inherits.
        Dim SqlStr As String = "                       SELECT     " & vbCrLf
        SqlStr &= "                                   ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo " & vbCrLf
        SqlStr &= "                               , ISNULL(V.acvNo,PV.acvNo) as acvNo" & vbCrLf
        ' A full-outer-joined payment row with no matching V chain still gets a number here from
        ' PV1 or PV, and the chain ends at V.acmNo, the record's own number, when no level stores
        ' a previous one.
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf '前案號
        ' Zero rather than Null marks an absent child or grandchild level, the same convention the
        ' ON clauses below use when they compare keys through ISNULL(...,0).
        SqlStr &= "                               , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf '子案號
        SqlStr &= "                               , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf '孫案號
        SqlStr &= "                               , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf ' 付款案號
        ' Fetches acpPayYear1 from actPay1 for the matching PV1 key only when a PV1 row exists;
        ' the CASE has no ELSE, so rows without PV1 get Null.
        SqlStr &= "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1  " & vbCrLf
        SqlStr &= "                                                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear   " & vbCrLf
        SqlStr &= "                                                                                           And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf
        SqlStr &= "                                                                                           And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf
        SqlStr &= "                                       End ) As acpPayYear1 " & vbCrLf '12-5更新付款步驟
        SqlStr &= "                               , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf ' 付款案號
        ' The seven attribute columns from here through acvPrePayFlag all use the same five-level
        ' coalesce order, and the filters for parPlanCode and parOulCode below repeat the exact
        ' expression, so a change to the order must be made in both places.
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode  " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind  " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag  " & vbCrLf
        ' Chooses the amount of the deepest level present, not a sum. For example, with V 1000, V1
        ' 400 and a PV row of 150 under that V1, the PV test fires first and the row reports 150;
        ' without the PV row it reports 400. A Null amount at the chosen level becomes 0.
        SqlStr &= "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney " & vbCrLf
        SqlStr &= "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney  " & vbCrLf '付出立帳
        SqlStr &= "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney " & vbCrLf '孫案立帳
        SqlStr &= "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney " & vbCrLf '子案立帳
        SqlStr &= "                                               ELSE V.acvMoney END),0) AS acvMoney  " & vbCrLf
        ' Level code for the amount just chosen: 12 for PV1, 11 for PV, 3 for V2, 2 for V1, 1 for
        ' V. The remainder branches below reuse the same codes in acvMoney_Kind and
        ' acvMoney_ResFlag.
        SqlStr &= "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 " & vbCrLf
        SqlStr &= "                                       WHEN PV.acvSubNo IS NOT NULL THEN 11 " & vbCrLf '付出立帳
        SqlStr &= "                                       WHEN V2.acvNo2 IS NOT NULL THEN 3 " & vbCrLf '孫案立帳
        SqlStr &= "                                       WHEN V1.acvNo1 IS NOT NULL THEN 2 " & vbCrLf '子案立帳
        SqlStr &= "                                       ELSE 1 END) AS acvMoney_Kind " & vbCrLf
        ' This branch always reports 1; the remainder branches put the level code of the child
        ' table that drew from the parent here instead.
        SqlStr &= "                               , 1 AS acvMoney_ResFlag   " & vbCrLf
        ' Adjustment comes from the same level as acvMoney, except that a bare V row falls to the
        ' ELSE and reports 0 rather than any V adjustment.
        SqlStr &= "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney  " & vbCrLf
        SqlStr &= "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney   " & vbCrLf '付出立帳
        SqlStr &= "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney  " & vbCrLf '孫案立帳
        SqlStr &= "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney  " & vbCrLf '子案立帳
        SqlStr &= "                                               ELSE 0 END),0) AS acvAdjustMoney   " & vbCrLf
        SqlStr &= "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo   " & vbCrLf
        ' Raw amounts of every level side by side, so a caller can see both the chosen amount and
        ' the parents it came from; the remainder branches fill the same slots.
        SqlStr &= "                               , V.acvMoney As VMoney,V1.acvMoney As V1Money, V2.acvMoney As V2Money  " & vbCrLf
        SqlStr &= "                               , PV.acvMoney As PVMoney,PV1.acvMoney As PV1Money  " & vbCrLf '新增
        SqlStr &= "                               , P1.acpMarkDate As acpMarkDateP1  " & vbCrLf
        ' Memo and payee come from the master tables, which are joined only when a date bound is
        ' given; the coalesce runs payment detail first, then payment, then grandchild, child and
        ' top record.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " , IsNull(IsNull(IsNull(IsNull(P1.acpMemo, P.acpMemo), M2.acmMemo), M1.acmMemo), M.acmMemo) As acmMemo " & vbCrLf & _
                      "   , IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) As acmPayName"
        Else
            SqlStr &= " , Null As acmMemo, Null As acmPayName " & vbCrLf
        End If
        SqlStr &= " , IsNull(PV1.acvExchNo, PV.acvExchNo)  As acvExchNo " & vbCrLf
        ' Inspection flag is coalesced deepest level first, like the attribute columns; the
        ' parInspectFlag filter repeats this chain but defaults a missing V value to '0'.
        SqlStr &= "                               , IsNull(IsNull(IsNull(IsNull(PV1.inspect,PV.inspect), V2.inspect), V1.inspect), V.inspect) As inspect " & vbCrLf
        SqlStr &= "                           FROM   " & vbCrLf
        ' V is the driving table; children are left-joined, and the payment group is
        ' full-outer-joined, so payment rows with no matching visa chain are still returned.
        SqlStr &= "                               ActVisa V  " & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            ' The date test is written into the ON clause of an inner join, so V rows whose master
            ' date falls outside the window drop out entirely. The date text is built as year plus
            ' 1911, then two-digit month and day; for example year 112, month 3 and a Null day
            ' give '2023/03/01'. The comparison is string-based, so @SDate and @EDate must use the
            ' same four-digit-year, zero-padded 'yyyy/MM/dd' layout.
            SqlStr &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        ' Written as "Left Join ActVisa1 V1 JOIN ActMain1 M1 ON ... ON ...", the inner V1–M1 join
        ' binds first. An out-of-range child therefore only turns the V1 columns to Null instead
        ' of removing the V row.
        SqlStr &= "                                  Left Join ActVisa1 V1 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= "JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= " ON  "
        ' The year test sits in the ON clause, so a child from another year yields Null child
        ' columns rather than dropping the parent.
        If acmYear > 0 Then
            SqlStr &= " V1.acmYear=@acmYear AND "
        End If
        SqlStr &= " V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"

        SqlStr &= "                                  Left Join  ActVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= " ON  "
        If acmYear > 0 Then
            SqlStr &= " V2.acmYear=@acmYear AND "
        End If
        SqlStr &= "     V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        ' A grandchild hangs directly under V when its acmNo1 and acvNo1 are 0. For example, V
        ' with no V1 row makes ISNULL(V1.acmNo1,0)=0, so V2 rows with acmNo1=0 attach to it.
        SqlStr &= "                     And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)"

        ' The parentheses group PV with its PV1 detail, and optionally ActPay/ActPay1, into one
        ' operand, so the inner joins and the left join are resolved before the full outer join
        ' matches the group to the visa chain.
        SqlStr &= " FULL OUTER JOIN"
        SqlStr &= " (ActPayVisa PV "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= " LEFT OUTER JOIN"
        SqlStr &= "  ActPayVisa1 PV1 " & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
            If SDate <> Nothing Then
                ' Payment detail dates use acpPayYear1 when set and otherwise fall back to
                ' acpPayYear; unlike the ActMain tables, the pay day is not defaulted, so a Null
                ' day yields a Null date string that matches neither bound.
                SqlStr &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= " ON  "
        If acmYear > 0 Then
            SqlStr &= " PV1.acmYear=@acmYear AND "
        End If
        ' PV1 must match PV on every key, including the payment number, sub-number and both child
        ' levels, so each detail row attaches to exactly one PV row.
        SqlStr &= "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo"
        SqlStr &= " And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        SqlStr &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        SqlStr &= "   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        SqlStr &= " )"
        ' A PV row attaches to the visa combination whose missing levels read as 0. For example,
        ' PV with acmNo1=0 and acmNo2=0 matches a V row only where that row has no V1 or V2
        ' partner.
        SqlStr &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        SqlStr &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)"
        SqlStr &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)"

        If acmYear > 0 Then
            SqlStr &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        Else
            ' 1=1 gives the optional conditions below a WHERE to attach their leading "And" to
            ' when no year is given.
            SqlStr &= " WHERE 1=1 "
        End If


        ' Keeps a row when its number belongs to an actMain record whose word number matches,
        ' checking acmTopWordNum first, then acmSourWordNum, then acmWordNum.
        If parAcmWordNum <> Nothing Then SqlStr &= " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "  ' 案號在 actMain：Where 原字號=@parAcmWordNum 
        '目的：預算類別為[ZZ]時，抓預算類別為"ZZ"及空白
        If parOulCode <> Nothing Then
            ' Only the exact value "zz" switches to the two-pattern form; any other code is
            ' matched with a single LIKE, so wildcards inside it are honoured.
            If parOulCode = "zz" Then
                SqlStr &= " And( ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode Or " & _
                          " ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode1 )  "
            Else
                SqlStr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode  "
            End If
        End If
        If parPlanCode <> Nothing Then SqlStr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) Like @parPlanCode  "  ' 傳入的計畫代號
        ' Budget unit is taken from the deepest level that stores one; at the child and top levels
        ' the budget unit falls back to the work unit when it is Null.
        If parAcmBgtDepCode <> Nothing Then SqlStr &= "  And IsNull(IsNull(IsNull(IsNull(P1.acpMarkUnitNo, P.acpBgtUnitNo), M2.acmMarkUnitNo), IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo )) =@parAcmBgtDepCode  "  ' 編列單位
        If parAcmWorkDepCode <> Nothing Then SqlStr &= "  And IsNull( M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parAcmWorkDepCode "  ' 業務單位
        If SDate <> Nothing OrElse EDate <> Nothing Then
            ' With a date window, the memo test also reads the ActMain and ActPay memos; without
            ' one, only the V and PV memo columns are tested.
            If parAcmMemo <> Nothing Then SqlStr &= " And IsNull(IsNull(V.acmMemo, M.acmMemo), IsNull(PV.acvMemo, P.acpMemo)) Like @parAcmMemo "  ' 傳入的摘要
        Else
            If parAcmMemo <> Nothing Then SqlStr &= " And  IsNull(V.acmMemo, PV.acvMemo) Like @parAcmMemo "  ' 傳入的摘要
        End If

        ' A chain with no inspection value at any level is compared as '0', so a caller passing
        ' '0' also matches unset rows.
        If parInspectFlag <> Nothing Then SqlStr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.inspect,PV.inspect),V2.inspect),V1.inspect), IsNull(V.inspect,'0'))=@parInspect "
        ' Matches the full amount of the deepest level present, which is the same amount the
        ' acvMoney column reports for this branch.
        If parAcvMoney <> 0 Then SqlStr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMoney,PV.acvMoney),V2.acvMoney),V1.acvMoney), IsNull(V.acvMoney,'0'))=@parAcvMoney "
        '------------------------------------------------------------------------------------
        SqlStr &= vbCrLf & "         UNION ALL  " & vbCrLf
        '--V-------------------------------------------------------------------------------
        SqlStr &= " Select  "
        ' Second branch: top-level V records that have at least one child, reporting the amount
        ' not yet drawn by ActVisa1, direct ActVisa2 and direct ActPayVisa rows.
        SqlStr &= "      E.acmYear, E.acmNo, E.acvNo"  'acmYear, acmNo, acvNo 案號及年度
        ' Resolves acmNoPrv by looking up the actMain number in the same year whose acmWordNum
        ' equals this record's top, source or own word number; DISTINCT collapses repeated matches
        ' of the same number.
        SqlStr &= " , ( Select Distinct acmNo From  actMain MD where MD.acmYear=E.acmYear And acmWordNum = (Select IsNull(IsNull(acmtopwordnum, acmsourwordnum), acmwordnum) as acmwordnum   From  actmain where acmyear=E.acmYear and acmno =E.acmNo)) As acmNoPrv"
        SqlStr &= "       , Null As acmNo1, Null As acvNo1 "
        SqlStr &= "        , Null As acmNo2, NULL AS acvNo2  " '立帳子& 孫案序號
        SqlStr &= "         , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  " 'acpPayYear, acpPayNo, acvSubNo  付款&付款檔立帳案號
        SqlStr &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        SqlStr &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " 'acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag
        ' Remainder example: V 1000, V1 subtotal 450 (amounts 500 plus adjustments -50), no direct
        ' V2, direct PV 100, so the row reports 1000-(450+0+100)=450. Missing subtotals count as
        ' 0.
        SqlStr &= "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " 'acvMoney
        SqlStr &= "       , 1 AS acvMoney_Kind " 'acvMoney_Kind
        ' Names the first child table that drew from this record, using the level codes 2 (V1), 3
        ' (V2) and 11 (payments); 11 is reached only when neither visa subtotal exists.
        SqlStr &= "      , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" 'acvMoney_resflag
        SqlStr &= "      , 0 AS acvAdjustMoney , acvMemo " 'acvAdjustMoney, acvMemo    
        SqlStr &= "       ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf '新增
        SqlStr &= "                               , Null As acpMarkDateP1 , acmMemo, acmPayName " & vbCrLf
        SqlStr &= " , Null As acvExchNo, inspect  " & vbCrLf
        SqlStr &= " FROM ("
        ' Inner query E gathers V's own columns plus one scalar subtotal per child table, so the
        ' outer query can subtract them and filter on the difference.
        SqlStr &= " SELECT V.acmYear, V.acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney , acvMemo , V.inspect "
        'Visa1
        SqlStr &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 "
        ' The subtotal uses the same date window as the outer rows, so only children dated inside
        ' the range are subtracted.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        ' SUM over no rows is Null, so acvMoney_Out_V1 stays Null when V has no V1 child; the
        ' outer WHERE relies on this to tell "no children" from "children summing to zero".
        SqlStr &= "       WHERE(V1.acmYear = V.acmYear And V1.acmNo = V.acmNo And V1.acvNo = V.acvNo)"
        SqlStr &= "  ) AS acvMoney_Out_V1"
        'visa2
        SqlStr &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= "        WHERE(V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo)"
        ' Only grandchildren attached directly to V are counted here; those under a V1 child are
        ' subtracted from that child in the next branch, not twice from V.
        SqlStr &= "  And V2.acmNo1=0 And V2.acvNo1=0"  '無子案
        SqlStr &= "  ) AS acvMoney_Out_V2"
        'Pav
        SqlStr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= "        WHERE(PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo)"
        ' Only payments attached directly to V are counted; payments under a child or grandchild
        ' are subtracted at that level.
        SqlStr &= "   AND PV.acmNo1=0 And PV.acvNo1=0"  '無付出
        SqlStr &= "   AND PV.acmNo2=0 And PV.acvNo2=0"  '無付出
        SqlStr &= "   ) AS acvMoney_Out_P"
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " ,   M.acmMemo, M.acmPayName  "
        Else
            SqlStr &= " , Null  As acmMemo, Null as acmPayName "
        End If
        SqlStr &= " FROM actVisa V "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        If acmYear > 0 Then
            SqlStr &= " WHERE V.acmYear=@acmYear "
        End If
        If parAcmBgtDepCode <> Nothing Then SqlStr &= "  And  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) =@parAcmBgtDepCode  "  ' 編列單位
        If parAcmWorkDepCode <> Nothing Then SqlStr &= "  And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "  ' 業務單位
        SqlStr &= "  ) E "
        ' Emits a row only when something was drawn and the total drawn differs from the record
        ' amount. Fully drawn records and records with no children produce no remainder row; the
        ' latter already appear in the first branch.
        SqlStr &= "    WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V1, 0) + ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V1 Is Not NULL Or E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        ' In this outer WHERE, column names refer to E's columns, not the SELECT aliases. acvMoney
        ' here is the record's full amount, not the remainder computed above.
        If parAcmWordNum <> Nothing Then SqlStr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )" ' or ..= 原或來源字號
        '目的：預算類別為zz時，抓取類別為"ZZ"及空白
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                SqlStr &= " And( acvOutlayCode Like @parOulCode Or " & _
                          " acvOutlayCode Like @parOulCode1 )  "
            Else
                SqlStr &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If
        If parPlanCode <> Nothing Then SqlStr &= " And acvPlanCode Like @parPlanCode  "  ' 傳入的計畫代號
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If parAcmMemo <> Nothing Then SqlStr &= " And  IsNull(acvMemo, acmMemo) Like @parAcmMemo "  ' 傳入的摘要
        Else
            ' Without a date window, E.acmMemo is the Null placed by the inner query.
            If parAcmMemo <> Nothing Then SqlStr &= " And  acmMemo Like @parAcmMemo "  ' 傳入的摘要
        End If

        If parInspectFlag <> Nothing Then SqlStr &= " And IsNull(Inspect,'0')=@parInspect "
        ' Compares E.acvMoney, the undrawn source amount, so a search by amount finds the parent
        ' record, not its remainder.
        If parAcvMoney <> 0 Then SqlStr &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        '------------------------------------------------------------------------------------
        SqlStr &= vbCrLf & "         UNION ALL  " & vbCrLf
        '--V1------------------------------------------------------------------------------
        SqlStr &= " Select " 'acmYear, acmNo, acvNo
        ' Third branch: each ActVisa1 child that has grandchildren or payments, reporting what is
        ' left after those draws.
        SqlStr &= " E.acmYear, E.acmNo, E.acvNo"
        SqlStr &= " ,  E.acmNoPrv "
        SqlStr &= " ,  E.acmNo1,  E.acvNo1  "
        SqlStr &= " , Null As acmNo2, Null AS acvNo2  "
        SqlStr &= " , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo "
        SqlStr &= " , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        SqlStr &= " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " 'acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag
        ' Example: V1 amount 400, grandchild subtotal 250, payment subtotal Null gives remainder
        ' 400-(250+0)=150.
        SqlStr &= "  , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " '立帳2、付出
        SqlStr &= "  , 2 AS acvMoney_Kind"
        ' 3 when grandchildren drew from this child, otherwise 11, meaning only payments did.
        SqlStr &= "    , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag " 'acvMoney_resflag
        SqlStr &= "     , 0 AS acvAdjustMoney , acvMemo "
        SqlStr &= "   ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf '新增
        SqlStr &= "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf
        SqlStr &= " ,  Null As acvExchNo, inspect  " & vbCrLf
        SqlStr &= " FROM ("
        ' Child attributes override the parent's, and a child with no stored previous number falls
        ' back to the parent's acmNo.
        SqlStr &= " SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear"
        SqlStr &= "   ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode"
        SqlStr &= "  ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode"
        SqlStr &= "  ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag "
        SqlStr &= "  ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv "
        SqlStr &= "  ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney "
        SqlStr &= "  , v1.acmNo1, v1.acvNo1, V1.inspect "
        'v2
        SqlStr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= "         WHERE(V2.acmYear = V1.acmYear And V2.acmNo = V1.acmNo And V2.acvNo = V1.acvNo)"
        ' Counts only grandchildren of this particular child, matched by its acmNo1 and acvNo1.
        SqlStr &= "    And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"  '依此子案
        SqlStr &= "  ) AS acvMoney_Out_v2"
        'pav
        SqlStr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= "         WHERE(PV.acmYear = V1.acmYear And PV.acmNo = V1.acmNo And PV.acvNo = V1.acvNo)"
        ' Payments under this child but not under one of its grandchildren; payments on
        ' grandchildren are handled by the fourth branch.
        SqlStr &= "   AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"  '依此子案
        SqlStr &= "   AND PV.acmNo2=0 And PV.acvNo2=0"  '無付出
        SqlStr &= "  ) AS acvMoney_Out_P "
        SqlStr &= "    , IsNull(V1.acvMemo, V.acvMemo) as acvMemo "
        SqlStr &= "       ,V.acvMoney as VMoney  "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " ,   M1.acmMemo, M1.acmPayName  "
        Else
            SqlStr &= " , Null  As acmMemo , Null as acmPayName "
        End If
        SqlStr &= "  FROM actVisa1 V1 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo) AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        ' Left join keeps a child whose parent V is missing; its inherited attributes and VMoney
        ' are then Null.
        SqlStr &= "       LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"
        If acmYear > 0 Then
            SqlStr &= " WHERE V1.acmYear=@acmYear "
        End If
        SqlStr &= "    ) E "
        ' Same rule as the second branch: a row appears only when something was drawn and the
        ' draws do not equal the child amount.
        SqlStr &= "        WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then SqlStr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )" ' or ..= 原或來源字號
        '目的：預算類別為zz時，抓取類別為"ZZ"或空白
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                SqlStr &= " And( acvOutlayCode Like @parOulCode Or " & _
                          " acvOutlayCode Like @parOulCode1 )  "
            Else
                SqlStr &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If
        If parPlanCode <> Nothing Then SqlStr &= " And acvPlanCode Like @parPlanCode  "  ' 傳入的計畫代號
        ' Unlike the second branch, the memo test here always coalesces acvMemo with acmMemo,
        ' whether or not a date window was given.
        If parAcmMemo <> Nothing Then SqlStr &= " And IsNull(acvMemo, acmMemo) Like @parAcmMemo "  ' 傳入的摘要
        If parInspectFlag <> Nothing Then SqlStr &= " And IsNull(Inspect,'0')=@parInspect "
        If parAcvMoney <> 0 Then SqlStr &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        '------------------------------------------------------------------------------------
        SqlStr &= vbCrLf & "         UNION ALL  " & vbCrLf
        '----V2----------------------------------------------------------------
        SqlStr &= "  Select "
        ' Fourth branch: each ActVisa2 grandchild with payments against it, reporting the undrawn
        ' part. Only payments can draw from this level, so the flag is always 11.
        SqlStr &= "  E.acmYear, E.acmNo, E.acvNo"
        SqlStr &= "         , E.acmNoPrv  "
        SqlStr &= "  , E.acmNo1, E.acvNo1,E.acmNo2, E.acvNo2 "
        SqlStr &= "         , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo "
        SqlStr &= "         , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        SqlStr &= "         , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" 'acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag
        ' Example: V2 amount 300 and payment subtotal 120 give 180; without payments acvMoney_Out
        ' is Null and the row is dropped by the WHERE below.
        SqlStr &= "         , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag" 'acvMoney_Kind, acvMoney_resflag
        SqlStr &= "          , 0 AS acvAdjustMoney ,acvMemo "
        SqlStr &= "        ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf '新增
        SqlStr &= "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf
        SqlStr &= "  , Null As acvExchNo, inspect " & vbCrLf
        SqlStr &= "  FROM ("
        SqlStr &= "   SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        SqlStr &= "  ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        SqlStr &= "  ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        ' Grandchild attributes override the child's, which override the top record's; the
        ' previous number falls back to V.acmNo last.
        SqlStr &= "        ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  "
        SqlStr &= "  ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney"
        SqlStr &= "  ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 , V2.inspect " & vbCrLf
        ' The prepay flag is the grandchild's own value, not coalesced with its parents as the
        ' other attributes are.
        SqlStr &= "   , V2.acvPrePayFlag  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= "         WHERE(PV.acmYear = V2.acmYear And PV.acmNo = V2.acmNo And PV.acvNo = V2.acvNo)"
        SqlStr &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1"  '依此子案
        ' Payments must match both child and grandchild keys, so each PV row is counted under
        ' exactly one grandchild.
        SqlStr &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"  '依此孫案
        SqlStr &= "   ) AS acvMoney_Out"
        SqlStr &= "  , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) as acvMemo "
        SqlStr &= "       ,V.acvMoney as VMoney,V1.acvMoney as V1Money "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " ,   M2.acmMemo, M2.acmPayName  "
        Else
            SqlStr &= " , Null  As acmMemo, Null as acmPayName "
        End If
        SqlStr &= "  FROM actVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If
        ' The V1 join includes acmNo1/acvNo1, so a grandchild with acmNo1 0 finds no V1 row and
        ' its inherited values come straight from V.
        SqlStr &= "       LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        SqlStr &= "       LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        If acmYear > 0 Then
            SqlStr &= " WHERE V2.acmYear=@acmYear "
        End If
        SqlStr &= ") E    "
        ' Only grandchildren with payments whose total differs from the grandchild amount are
        ' emitted.
        SqlStr &= "  WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then SqlStr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )" ' or ..= 原或來源字號
        If parPlanCode <> Nothing Then SqlStr &= " And acvPlanCode Like @parPlanCode  "  ' 傳入的計畫代號
        '目的：預算類別為zz時，抓取類別為"ZZ"或空白
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                SqlStr &= " And( acvOutlayCode Like @parOulCode Or " & _
                          " acvOutlayCode Like @parOulCode1 )  "
            Else
                SqlStr &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If
        If parAcmMemo <> Nothing Then SqlStr &= " And IsNull(acvMemo, acmMemo) LIke @parAcmMemo "  ' 傳入的摘要
        If parInspectFlag <> Nothing Then SqlStr &= " And IsNull(Inspect,'0')=@parInspect "
        If parAcvMoney <> 0 Then SqlStr &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        '------------------------------------------------------------------------------------
        SqlStr &= vbCrLf & "         UNION ALL  " & vbCrLf
        'Pav------------------------------------------------------------------------------'
        SqlStr &= "   Select "
        ' Fifth branch: each ActPayVisa payment row with payment-detail rows, reporting the part
        ' not covered by ActPayVisa1.
        SqlStr &= "  acmYear, acmNo, acvNo"
        SqlStr &= "        , acmNoPrv "
        SqlStr &= "        , acmNo1, acvNo1  "  '子案
        SqlStr &= "        , acmNo2, acvNo2  "  '孫案
        SqlStr &= "       , acpPayYear, acpPayNo, acvSubNo " 'acpPayYear, acpPayNo, acvSubNo  付款&付款檔立帳案號
        SqlStr &= "      , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        SqlStr &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " 'acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag
        SqlStr &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  "
        ' Kind 11 marks this as a payment-level amount; ResFlag 12 names the payment-detail table
        ' that drew from it.
        SqlStr &= "        , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag " 'acvMoney_Kind, acvMoney_resflag 。 acvMoney_resflag 為付款時，為12
        SqlStr &= "        , 0 AS acvAdjustMoney,acvMemo "
        SqlStr &= "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf '新增
        SqlStr &= "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf
        SqlStr &= "   , acvExchNo, inspect " & vbCrLf
        SqlStr &= "  FROM ("
        SqlStr &= "  SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode"
        SqlStr &= "   ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv "
        ' PV.acpPayYear is selected here, and acpPayNo and acvSubNo a few columns later, so the
        ' outer query can expose the payment key.
        SqlStr &= "  ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney "
        '付出檔+子、孫案號
        SqlStr &= "  ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  "
        SqlStr &= "  ,PV.acpPayNo, PV.acvSubNo "
        ' This subtotal is not joined to ActPay1, so SDate and EDate do not narrow the detail rows
        ' subtracted here, unlike the other branches' subtotals.
        SqlStr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa1 PV1 "
        '所有立帳的付出
        SqlStr &= "  WHERE(PV1.acmYear = PV.acmYear And PV1.acmNo = PV.acmNo And PV1.acvNo = PV.acvNo)"
        SqlStr &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"  '依此子案
        SqlStr &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"  '依此孫案
        ' Details must match the payment number and sub-number as well as the visa keys, so each
        ' ActPayVisa1 row reduces only its own payment line.
        SqlStr &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"  '依此付款
        SqlStr &= "  ) AS acvMoney_Out"
        SqlStr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo "
        SqlStr &= "  ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money " & vbCrLf
        SqlStr &= "   , ISNULL(ISNULL(ISNULL(PV.inspect,V2.inspect),V1.inspect),V.inspect) As inspect  "
        ' With a date window, memo and payee come from the ActPay header rather than the ActMain
        ' tables.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= " ,   P.acpMemo  As acmMemo, P.acpPayName As acmPayName "
        Else
            SqlStr &= " , Null  As acmMemo, Null as acmPayName  "
        End If
        SqlStr &= "    , PV.acvExchNo "
        SqlStr &= "      FROM "
        SqlStr &= "  ActPayVisa PV " & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SqlStr &= "  JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                SqlStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If
        SqlStr &= "  LEFT OUTER JOIN"
        SqlStr &= "  ActVisa2 V2 "
        SqlStr &= "  ON " & vbCrLf
        ' Year tests in the ON clauses only null out non-matching visa levels; the WHERE on PV
        ' below removes payments from other years.
        If acmYear > 0 Then
            SqlStr &= "   V2.acmYear=@acmYear And "
        End If
        SqlStr &= " PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        SqlStr &= "   LEFT OUTER JOIN "
        SqlStr &= "   ActVisa1 V1 "
        SqlStr &= "  ON " & vbCrLf
        If acmYear > 0 Then
            SqlStr &= "   V1.acmYear=@acmYear And "
        End If
        ' Keyed through acmNo1/acvNo1, so a payment with child key 0 finds no V1 row and inherits
        ' from V2 or V instead.
        SqlStr &= "    PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        SqlStr &= "  LEFT OUTER JOIN "
        SqlStr &= "  ActVisa V "
        SqlStr &= "  ON  " & vbCrLf
        If acmYear > 0 Then
            SqlStr &= "   V.acmYear=@acmYear And "
        End If
        SqlStr &= " PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        If acmYear > 0 Then
            SqlStr &= " WHERE PV.acmYear=@acmYear   "
        End If
        SqlStr &= "  ) E"
        ' As in the other remainder branches, a payment appears only when its details exist and do
        ' not add up to the payment amount.
        SqlStr &= "     WHERE(E.acvMoney <> ISNULL(E.acvMoney_Out, 0) And (E.acvMoney_Out Is Not NULL))"    '立出 vs 付出 金額不同
        If parAcmWordNum <> Nothing Then SqlStr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )" ' or ..= 原或來源字號
        If parPlanCode <> Nothing Then SqlStr &= " And acvPlanCode Like @parPlanCode  "  ' 傳入的計畫代號
        '目的：預算類別為zz時，抓取類別為"ZZ"或空白
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                SqlStr &= " And( acvOutlayCode Like @parOulCode Or " & _
                          " acvOutlayCode Like @parOulCode1 )  "
            Else
                SqlStr &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If
        If parAcmMemo <> Nothing Then SqlStr &= " And IsNull(acvMemo, acmMemo) LIke @parAcmMemo "  ' 傳入的摘要
        If parInspectFlag <> Nothing Then SqlStr &= " And IsNull(Inspect,'0')=@parInspect "
        ' Here acvMoney is E's full payment amount, not the reported remainder.
        If parAcvMoney <> 0 Then SqlStr &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        ' The caller must add every parameter the enabled clauses reference, including
        ' @parOulCode1 for "zz" and @parInspect for the inspection flag, before executing the
        ' returned text.
        Return SqlStr
    End Function

End Class
