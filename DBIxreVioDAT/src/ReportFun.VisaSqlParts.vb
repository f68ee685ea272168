Partial Public Class ReportFun

#Region "sql中使用到的函数，应注意在SQLRes中,如果有输出项中使用sum函数的，应使用GROUP BY"

    ''' <summary>
    ''' Builds a query over actVisa rows (alias V by default) that returns every visa column plus
    ''' correlated subquery totals from the lower levels. acvMoney_Out_V1 comes from actVisa1,
    ''' acvMoney_Out_V2 from actVisa2 rows with no level-1 numbers, and acvMoney_Out_PV from
    ''' actPayVisa rows with neither level-1 nor level-2 numbers. Each total adds acvMoney and
    ''' acvAdjustMoney with nulls as 0. A subquery that matches no rows yields NULL.
    ''' </summary>
    Public Shared Function actVResSQL(Optional MFilterSQL As String = Nothing, _
                                      Optional M1FilterSQL As String = Nothing, _
                                      Optional M2FilterSQL As String = Nothing, _
                                      Optional PFilterSQL As String = Nothing, _
                                      Optional P1FilterSQL As String = Nothing, _
                                      Optional SumAdjFlag As Boolean = False, Optional V As String = "V") As String
        ' The alias names the outer table in FROM and is the parent side of every subquery's key
        ' condition, so an empty value falls back to the default rather than leaving those
        ' references without a table name.
        If V = "" Then V = "V"
        Dim StrSQL As String = ""
        ' Starts with a comma because each subquery becomes one more output column after "SELECT
        ' *".
        Dim SqlF1 As String = ",(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) as acvMoney_Out FROM "
        StrSQL = "SELECT *" & vbCrLf
        '不分一级、二级科目，直接采购员冲差价后的信息
        StrSQL = StrSQL & SqlF1
        ' The main-table alias is passed only when a filter is supplied. In VB, Nothing <> "" is
        ' False, so with no filter the alias is "" and actV1JoinM1SQL leaves out both the actMain1
        ' join and the filter.
        StrSQL = StrSQL & actV1JoinM1SQL(, , "V1", IIf(M1FilterSQL <> "", "M1", ""), M1FilterSQL)
        StrSQL = StrSQL & "  WHERE " & actVKeySQL("V1", V)
        StrSQL = StrSQL & ") as acvMoney_Out_V1" & vbCrLf '所有经过结算的一级科目汇总
        '分1级、2级科目，2级科目结算金额
        StrSQL = StrSQL & SqlF1
        StrSQL = StrSQL & actV2JoinM2SQL(, , "V2", IIf(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
        ' "-" does not start with a letter or underscore, so actV1KeySQL reads it as a marker. It
        ' links V2 to V on acmYear, acmNo and acvNo and requires V2's acmNo1 and acvNo1 to be null
        ' or 0, so only V2 rows attached straight to V are summed.
        StrSQL = StrSQL & "  WHERE " & actV1KeySQL("V2", "-", V)
        StrSQL = StrSQL & ") as acvMoney_Out_V2" & vbCrLf
        '兑付核销金额
        StrSQL = StrSQL & SqlF1
        StrSQL = StrSQL & actPVJoinPSQL(, , "PV", IIf(PFilterSQL <> "", "P", ""), PFilterSQL)
        ' Passing "-" for both the level-2 and level-1 alias applies the marker rule twice. PV is
        ' keyed to V and its acmNo1, acvNo1, acmNo2 and acvNo2 must all be null or 0.
        StrSQL = StrSQL & "  WHERE " & actV2KeySQL("PV", "-", "-", V)
        StrSQL = StrSQL & ") as acvMoney_Out_PV" & vbCrLf
        '冲差价
        If SumAdjFlag Then
            ' The adjustment columns sum acvAdjustMoney alone, and their WHERE clauses use only
            ' actVKeySQL. They therefore cover every V1, V2, PV and PV1 row under V whatever its
            ' lower-level numbers, unlike the _Out columns above.
            SqlF1 = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actV1JoinM1SQL(, , "V1", IIf(M1FilterSQL <> "", "M1", ""), M1FilterSQL)
            StrSQL = StrSQL & "  WHERE " & actVKeySQL("V1", V)
            StrSQL = StrSQL & ") as acvMoney_Adj_V1" & vbCrLf
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actV2JoinM2SQL(, , "V2", IIf(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
            StrSQL = StrSQL & "  WHERE " & actVKeySQL("V2", V)
            StrSQL = StrSQL & ") as acvMoney_Adj_V2" & vbCrLf
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actPVJoinPSQL(, , "PV", IIf(PFilterSQL <> "", "P", ""), PFilterSQL)
            StrSQL = StrSQL & "  WHERE " & actVKeySQL("PV", V)
            StrSQL = StrSQL & ") as acvMoney_Adj_PV" & vbCrLf
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actPV1JoinP1SQL(, , "PV1", IIf(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            StrSQL = StrSQL & "  WHERE " & actVKeySQL("PV1", V)
            StrSQL = StrSQL & ") as acvMoney_Adj_PV1" & vbCrLf

        End If
        ' This is the alias that every subquery's key condition points at. No WHERE is added, so
        ' the caller appends its own.
        StrSQL = StrSQL & "FROM actVisa " & V & vbCrLf

        Return StrSQL
    End Function
    ''' <summary>
    ''' 此处指结算金额
    ''' </summary>
    Public Shared Function actV1ResSQL(Optional M1FilterSQL As String = Nothing, _
                                       Optional M2FilterSQL As String = Nothing, _
                                       Optional PFilterSQL As String = Nothing, _
                                       Optional P1FilterSQL As String = Nothing, _
                                       Optional SumAdjFlag As Boolean = False, _
                                       Optional V1 As String = "V1") As String
        ' Same layout as actVResSQL one level down. Outer rows come from actVisa1 as V1. Totals
        ' come from actVisa2 rows matching V1 on the full level-1 key and from actPayVisa rows
        ' under V1 whose acmNo2 and acvNo2 are null or 0.
        If V1 = "" Then V1 = "V1"
        Dim StrSQL As String = ""
        Dim SqlF1 As String = ",(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) as acvMoney_Out FROM "
        StrSQL = "SELECT *" & vbCrLf
        '分1、2级科目，2级科目结算金额
        StrSQL = StrSQL & SqlF1
        StrSQL = StrSQL & actV2JoinM2SQL(, , "V2", IIf(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
        ' V1 is a real alias here, so actV1KeySQL compares acmYear, acmNo and acvNo. It also
        ' compares ISNULL(acmNo1,0) and ISNULL(acvNo1,0) between V2 and V1.
        StrSQL = StrSQL & "  WHERE " & actV1KeySQL("V2", V1)
        StrSQL = StrSQL & "  ) as acvMoney_Out_V2" & vbCrLf
        '兑付核销金额
        StrSQL = StrSQL & SqlF1
        StrSQL = StrSQL & actPVJoinPSQL(, , "PV", IIf(PFilterSQL <> "", "P", ""), PFilterSQL)
        ' "-" as the level-2 argument makes actV2KeySQL demand zero level-2 numbers. V1, passed as
        ' the level-1 alias, supplies both the base key and the level-1 key.
        StrSQL = StrSQL & "  WHERE " & actV2KeySQL("PV", "-", V1)
        StrSQL = StrSQL & " ) as acvMoney_Out_PV" & vbCrLf
        '冲差价
        If SumAdjFlag Then
            SqlF1 = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actV2JoinM2SQL(, , "V2", IIf(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
            StrSQL = StrSQL & "  WHERE " & actV1KeySQL("V2", V1)
            StrSQL = StrSQL & "  ) as acvMoney_Adj_V2" & vbCrLf
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actPVJoinPSQL(, , "PV", IIf(PFilterSQL <> "", "P", ""), PFilterSQL)
            ' Keyed with actV1KeySQL only, so adjustments are summed over all PV and PV1 rows
            ' under this V1, including rows that also carry level-2 numbers.
            StrSQL = StrSQL & "  WHERE " & actV1KeySQL("PV", V1)
            StrSQL = StrSQL & " ) as acvMoney_Adj_PV" & vbCrLf
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actPV1JoinP1SQL(, , "PV1", IIf(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            StrSQL = StrSQL & "  WHERE " & actV1KeySQL("PV1", V1)
            StrSQL = StrSQL & ") as acvMoney_Adj_PV1" & vbCrLf
        End If
        ' Declares the outer alias that the subqueries above correlate with.
        StrSQL = StrSQL & "FROM actVisa1 " & V1 & vbCrLf

        Return StrSQL
    End Function

    Public Shared Function actV2ResSQL(Optional M2FilterSQL As String = Nothing, _
                                       Optional PFilterSQL As String = Nothing, _
                                       Optional P1FilterSQL As String = Nothing, _
                                       Optional SumAdjFlag As Boolean = False, Optional V2 As String = "V2") As String
        ' Outer rows come from actVisa2 as V2, and only payment-visa totals remain at this level.
        If V2 = "" Then V2 = "V2"
        Dim StrSQL As String = ""
        Dim SqlF1 As String = ",(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) as acvMoney_Out FROM "
        StrSQL = "SELECT *" & vbCrLf
        '兑付核销金额
        StrSQL = StrSQL & SqlF1
        StrSQL = StrSQL & actPVJoinPSQL(, , "PV", IIf(PFilterSQL <> "", "P", ""), PFilterSQL)
        ' Given only the V2 alias, actV2KeySQL passes it down as the level-1 and base alias too.
        ' The result compares the base key, acmNo1/acvNo1 and acmNo2/acvNo2 between PV and V2, all
        ' taken from the V2 row.
        StrSQL = StrSQL & "  WHERE " & actV2KeySQL("PV", V2)
        StrSQL = StrSQL & " ) as acvMoney_Out_PV" & vbCrLf
        '冲差价
        If SumAdjFlag Then
            SqlF1 = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            StrSQL = StrSQL & SqlF1
            '这里不要放,actVJoinM1JoinM2,速度会很慢
            StrSQL = StrSQL & actPVJoinPSQL(, , "PV", IIf(PFilterSQL <> "", "P", ""), PFilterSQL)
            StrSQL = StrSQL & "  WHERE " & actV2KeySQL("PV", V2)
            StrSQL = StrSQL & " ) as acvMoney_Adj_PV" & vbCrLf
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actPV1JoinP1SQL(, , "PV1", IIf(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            ' PV1 is keyed to V2 through the same chain, so adjustments from every PV1 row under
            ' this V2 are included.
            StrSQL = StrSQL & "  WHERE " & actV2KeySQL("PV1", V2)
            StrSQL = StrSQL & ") as acvMoney_Adj_PV1" & vbCrLf
        End If
        StrSQL = StrSQL & "FROM actVisa2 " & V2 & vbCrLf

        Return StrSQL
    End Function

    Public Shared Function actPVResSQL(Optional PFilterSQL As String = Nothing, _
                                       Optional P1FilterSQL As String = Nothing, _
                                       Optional SumAdjFlag As Boolean = False, Optional PV As String = "PV") As String
        ' Outer rows are actPayVisa as PV, and the totals come from actPayVisa1 rows.
        If PV = "" Then PV = "PV"
        Dim StrSQL As String = ""
        Dim SqlF1 As String = ",(SELECT Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0)) as acvMoney_Out FROM "
        StrSQL = "SELECT *" & vbCrLf
        StrSQL = StrSQL & SqlF1
        StrSQL = StrSQL & actPV1JoinP1SQL(, , "PV1", IIf(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
        ' With a real alias, actPVKeySQL hands PV down through actV2KeySQL and actV1KeySQL. PV1
        ' must match PV on the base, level-1 and level-2 keys and also on acpPayYear, acpPayNo and
        ' acvSubNo.
        StrSQL = StrSQL & "  WHERE " & actPVKeySQL("PV1", PV)
        StrSQL = StrSQL & ") as acvMoney_Out_PV1" & vbCrLf
        '冲差价
        If SumAdjFlag Then
            SqlF1 = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            StrSQL = StrSQL & SqlF1
            StrSQL = StrSQL & actPV1JoinP1SQL(, , "PV1", IIf(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            StrSQL = StrSQL & "  WHERE " & actPVKeySQL("PV1", PV)
            StrSQL = StrSQL & ") as acvMoney_Adj_PV1" & vbCrLf
        End If
        StrSQL = StrSQL & "  FROM actPayVisa " & PV & vbCrLf

        Return StrSQL
    End Function

    ''' <summary>
    ''' join 新铁路结算凭证(actVisa)、结算交通费用(actMain)
    ''' </summary>
    Public Shared Function actVJoinMSQL(Optional actVisaTBSQL As String = Nothing, _
                                        Optional JoinSQL As String = Nothing, _
                                        Optional V As String = "V", _
                                        Optional M As String = "M", _
                                        Optional MFilterSQL As String = Nothing) As String
        ' Returns a FROM fragment, not a full query. It holds the visa source with its alias, any
        ' caller join text, then an optional join to actMain on acmYear and acmNo.
        If V = "" Then V = "V"
        Dim StrSQL As String = ""

        '如果不输入例，actVisaTBSQL视为actVisa
        If actVisaTBSQL = Nothing Then
            ' In VB a string compared "= Nothing" is also True for "", so an empty table SQL uses
            ' the ActVisa table as well. Any other text is wrapped as a derived table and must be
            ' a complete SELECT.
            StrSQL = StrSQL & "ActVisa"
        Else
            StrSQL = StrSQL & "(" & actVisaTBSQL & vbCrLf & ")"
        End If
        StrSQL = StrSQL & " " & V & vbCrLf
        If JoinSQL <> "" Then
            StrSQL = StrSQL & JoinSQL & vbCrLf
        End If

        ' An explicit "" alias normally drops the join. A supplied filter restores the default
        ' alias, so the filter still has a table to refer to.
        If M = "" And MFilterSQL <> "" Then M = "M"
        'M为JOIN有关的结算信息
        If M <> "" Then
            StrSQL = StrSQL & "JOIN actMain " & M & vbCrLf
            '需要连接M的编号
            StrSQL = StrSQL & " ON " & M & ".acmYear=" & V & ".acmYear AND " & _
                                       M & ".acmNo=" & V & ".acmNo" & vbCrLf
            ' The filter follows the ON condition with no separator. It must therefore begin with
            ' AND, extending the ON, or with further JOIN text.
            StrSQL = StrSQL & MFilterSQL
        End If
        Return StrSQL
    End Function
    ''' <summary>
    ''' join 新铁路结算凭证(actVisa1)、结算交通费用(actMain1)
    ''' </summary>
    Public Shared Function actV1JoinM1SQL(Optional actVisaTBSQL As String = Nothing, _
                                        Optional JoinSQL As String = Nothing, _
                                        Optional V1 As String = "V1", _
                                        Optional M1 As String = "M1", _
                                        Optional M1FilterSQL As String = Nothing) As String
        ' Same shape as actVJoinMSQL for actVisa1 and actMain1, with acmNo1 added to the join key.
        If V1 = "" Then V1 = "V1"
        Dim StrSQL As String = ""
        If actVisaTBSQL = Nothing Then
            StrSQL = StrSQL & "ActVisa1"
        Else
            StrSQL = StrSQL & "(" & actVisaTBSQL & vbCrLf & ")"
        End If
        StrSQL = StrSQL & " " & V1 & vbCrLf
        If JoinSQL <> "" Then
            StrSQL = StrSQL & JoinSQL & vbCrLf
        End If
        If M1 = "" And M1FilterSQL <> "" Then M1 = "M1"
        If M1 <> "" Then
            StrSQL = StrSQL & "JOIN actMain1 " & M1 & vbCrLf
            ' The main row is found by acmNoPrv when that is set and by acmNo otherwise. For
            ' example, a V1 row with acmNoPrv=5 and acmNo=9 joins the actMain1 row whose acmNo is
            ' 5.
            StrSQL = StrSQL & " ON " & M1 & ".acmYear=" & V1 & ".acmYear AND " & _
                                       M1 & ".acmNo=ISNULL(" & V1 & ".acmNoPrv," & V1 & ".acmNo) AND " & _
                                       M1 & ".acmNo1=" & V1 & ".acmNo1" & vbCrLf
            StrSQL = StrSQL & M1FilterSQL
        End If
        Return StrSQL
    End Function
    Public Shared Function actV2JoinM2SQL(Optional actVisaTBSQL As String = Nothing, _
                                        Optional JoinSQL As String = Nothing, _
                                        Optional V2 As String = "V2", _
                                        Optional M2 As String = "M2", _
                                        Optional M2FilterSQL As String = Nothing) As String
        ' Like actV1JoinM1SQL, with acmNo2 added to the key for actMain2.
        If V2 = "" Then V2 = "V2"
        Dim StrSQL As String = ""
        If actVisaTBSQL = Nothing Then
            StrSQL = StrSQL & "ActVisa2"
        Else
            StrSQL = StrSQL & "(" & actVisaTBSQL & vbCrLf & ")"
        End If
        StrSQL = StrSQL & " " & V2 & vbCrLf
        If JoinSQL <> "" Then
            StrSQL = StrSQL & JoinSQL & vbCrLf
        End If
        If M2 = "" And M2FilterSQL <> "" Then M2 = "M2"
        If M2 <> "" Then
            StrSQL = StrSQL & "JOIN actMain2 " & M2 & vbCrLf
            StrSQL = StrSQL & " ON " & M2 & ".acmYear=" & V2 & ".acmYear AND " & _
                                       M2 & ".acmNo=ISNULL(" & V2 & ".acmNoPrv," & V2 & ".acmNo) AND " & _
                                       M2 & ".acmNo1=" & V2 & ".acmNo1 AND " & _
                                       M2 & ".acmNo2=" & V2 & ".acmNo2" & vbCrLf
            StrSQL = StrSQL & M2FilterSQL
        End If
        Return StrSQL
    End Function
    Public Shared Function actPVJoinPSQL(Optional actVisaTBSQL As String = Nothing, _
                                        Optional JoinSQL As String = Nothing, _
                                        Optional PV As String = "PV", _
                                        Optional P As String = "P", _
                                        Optional PFilterSQL As String = Nothing) As String
        ' Joins actPayVisa to actPay. acpPayYear and acpPayNo are matched directly, while acmNo
        ' uses the same acmNoPrv fallback as the visa joins.
        If PV = "" Then PV = "PV"
        Dim StrSQL As String
        If actVisaTBSQL = Nothing Then
            StrSQL = StrSQL & "ActPayVisa"
        Else
            StrSQL = StrSQL & "(" & actVisaTBSQL & vbCrLf & ")"
        End If
        StrSQL = StrSQL & " " & PV & vbCrLf
        If JoinSQL <> "" Then
            StrSQL = StrSQL & JoinSQL & vbCrLf
        End If
        If P = "" And PFilterSQL <> "" Then P = "P"
        If P <> "" Then
            StrSQL = StrSQL & "JOIN actPay " & P & vbCrLf
            StrSQL = StrSQL & " ON " & P & ".acmYear=" & PV & ".acmYear AND " & _
                                       P & ".acmNo=IsNull(" & PV & ".acmNoPrv, " & PV & ".acmNo) And " & _
                                       P & ".acpPayYear=" & PV & ".acpPayYear And " & _
                                       P & ".acpPayNo=" & PV & ".acpPayNo" & vbCrLf
            StrSQL = StrSQL & PFilterSQL
        End If
        Return StrSQL
    End Function
    Public Shared Function actPV1JoinP1SQL(Optional actVisaTBSQL As String = Nothing, _
                                           Optional JoinSQL As String = Nothing, _
                                           Optional PV1 As String = "PV1", _
                                           Optional P1 As String = "P1", _
                                           Optional P1FilterSQL As String = Nothing) As String
        ' Joins actPayVisa1 to actPay1 on the pay key plus acpPayNo1 and acpPayNoPrv.
        If PV1 = "" Then PV1 = "PV1"
        Dim StrSQL As String = ""
        If actVisaTBSQL = Nothing Then
            StrSQL = StrSQL & "ActPayVisa1"
        Else
            StrSQL = StrSQL & "(" & actVisaTBSQL & vbCrLf & ")"
        End If
        StrSQL = StrSQL & " " & PV1 & vbCrLf
        If JoinSQL <> "" Then
            StrSQL = StrSQL & JoinSQL & vbCrLf
        End If
        If P1 = "" And P1FilterSQL <> "" Then P1 = "P1"
        If P1 <> "" Then
            StrSQL = StrSQL & "JOIN actPay1 " & P1 & vbCrLf
            StrSQL = StrSQL & " ON " & P1 & ".acmYear=" & PV1 & ".acmYear AND " & _
                                       P1 & ".acmNo=IsNull(" & PV1 & ".acmNoPrv, " & PV1 & ".acmNo) And " & _
                                       P1 & ".acpPayYear=" & PV1 & ".acpPayYear " & vbCrLf & " And " & _
                                       P1 & ".acpPayNo=" & PV1 & ".acpPayNo And " & _
                                       P1 & ".acpPayNo1=" & PV1 & ".acpPayNo1" & vbCrLf
            ' Null and 0 count as equal on both sides, so a P1 row with a null acpPayNoPrv still
            ' matches a PV1 row whose acpPayNoPrv is 0 or null. A plain "=" would not match nulls.
            StrSQL = StrSQL & " And IsNull(" & P1 & ".acpPayNoPrv,0)=ISNULL(" & PV1 & ".acpPayNoPrv,0)" & vbCrLf
            StrSQL = StrSQL & P1FilterSQL
        End If
        Return StrSQL
    End Function


    ''' <summary>
    ''' Base key used at every level: child alias V1 (default "V1") matches parent V on acmYear,
    ''' acmNo and acvNo. An empty parent returns an empty string.
    ''' </summary>
    Public Shared Function actVKeySQL(V1 As String, V As String) As String
        If V = "" Then Return ""
        If V1 = "" Then V1 = "V1"
        Return " " & V1 & ".acmYear=" & V & ".acmYear AND " & V1 & ".acmNo=" & V & ".acmNo AND " & _
                              V1 & ".acvNo=" & V & ".acvNo " & vbCrLf
    End Function
    ''' <summary>
    ''' Adds the level-1 numbers to the base key, and V1 is read three ways. A name starting with a
    ''' letter or underscore is an alias (X=1), and the child's acmNo1/acvNo1 must equal its own,
    ''' nulls as 0. Any other non-empty text such as "-" is a marker (X=2), and the child's level-1
    ''' numbers must be null or 0. An empty value (X=0) adds nothing.
    ''' </summary>
    Public Shared Function actV1KeySQL(V2 As String, V1 As String, Optional V As String = Nothing) As String
        If V2 = "" Then V2 = "V2"
        Dim X As Byte
        If V1 <> "" Then
            If Char.IsLetter(V1.Chars(0)) OrElse V1.Chars(0) = "_" Then
                X = 1
            Else
                X = 2
                V1 = ""
            End If
        Else
            X = 0
        End If
        ' The base key uses V when given, otherwise V1, so one alias can serve both roles. In the
        ' marker case V1 has been cleared, so only V can supply the parent.
        Dim StrSQL As String = actVKeySQL(V2, IIf(V <> "", V, V1))
        If X = 1 Then
            StrSQL = StrSQL & _
                     " AND ISNULL(" & V2 & ".acmNo1,0)=ISNULL(" & V1 & ".acmNo1,0) AND " & _
                              "ISNULL(" & V2 & ".acvNo1,0)=ISNULL(" & V1 & ".acvNo1,0)" & vbCrLf
        ElseIf X = 2 Then
            StrSQL = StrSQL & _
                     " AND ISNULL(" & V2 & ".acmNo1,0)=0 AND " & _
                              "ISNULL(" & V2 & ".acvNo1,0)=0" & vbCrLf
        End If
        Return StrSQL
    End Function
    ''' <summary>
    ''' Same three-way reading for the level-2 alias, adding acmNo2/acvNo2. Unlike actV1KeySQL, an
    ''' empty V2 (X=0) returns "" for the whole condition, not just the base part.
    ''' </summary>
    Public Shared Function actV2KeySQL(PV As String, V2 As String, Optional V1 As String = Nothing, Optional V As String = Nothing) As String
        If PV = "" Then PV = "PV"
        Dim X As Byte
        If V2 <> "" Then
            If Char.IsLetter(V2.Chars(0)) OrElse V2.Chars(0) = "_" Then
                X = 1
            Else
                X = 2
                V2 = ""
            End If
        Else
            X = 0
        End If
        ' The level-1 alias defaults to V2, so a single alias builds the whole chain against it.
        ' After a marker V2 is cleared, and V1 (possibly another marker) decides the level-1 part.
        ' Example: ("PV","-","-","V") gives PV's base key against V plus four zero checks.
        Dim StrSQL As String = actV1KeySQL(PV, IIf(V1 <> "", V1, V2), V)
        If X = 1 Then
            StrSQL = StrSQL & " AND ISNULL(" & PV & ".acmNo2,0)=ISNULL(" & V2 & ".acmNo2,0) AND " & _
                                    "ISNULL(" & PV & ".acvNo2,0)=ISNULL(" & V2 & ".acvNo2,0)" & vbCrLf
        ElseIf X = 2 Then
            StrSQL = StrSQL & _
                     " AND ISNULL(" & PV & ".acmNo2,0)=0 AND " & _
                              "ISNULL(" & PV & ".acvNo2,0)=0" & vbCrLf
        Else
            Return ""
        End If
        Return StrSQL
    End Function
    '----核销记录,核销凭证
    Public Shared Function actPVKeySQL(PV1 As String, PV As String, Optional V2 As String = Nothing, Optional V1 As String = Nothing, Optional V As String = Nothing) As String
        ' Top of the chain for payment visas. PV1 is the child, PV the parent alias or marker, and
        ' V2, V1 and V optionally name higher-level parents when they differ from PV.
        If PV1 = "" Then PV1 = "PV1"
        Dim X As Byte
        If PV <> "" Then
            If Char.IsLetter(PV.Chars(0)) OrElse PV.Chars(0) = "_" Then
                X = 1
            Else
                X = 2
                PV = ""
            End If
        Else
            X = 0
        End If
        Dim StrSQL As String = actV2KeySQL(PV1, IIf(V2 <> "", V2, PV), V1, V)
        If X = 1 Then
            ' With a real alias, acpPayYear, acpPayNo and acvSubNo must match. With a marker the
            ' child's values must equal 0, and a null does not count as 0 here because ISNULL is
            ' not applied.
            StrSQL = StrSQL & " AND " & PV1 & ".acpPayYear=" & PV & ".acpPayYear AND " & _
                                        PV1 & ".acpPayNo=" & PV & ".acpPayNo AND " & _
                                        PV1 & ".acvSubNo=" & PV & ".acvSubNo" & vbCrLf
        ElseIf X = 2 Then
            StrSQL = StrSQL & " AND " & PV1 & ".acpPayYear=0 AND " & _
                                        PV1 & ".acpPayNo=0 AND " & _
                                        PV1 & ".acvSubNo=0" & vbCrLf
        Else
            ' An empty PV returns "" for the whole condition, as in actV2KeySQL.
            Return ""
        End If
        Return StrSQL
    End Function

    ''' <summary>
    ''' Builds " AND &lt;expr&gt;=''" where &lt;expr&gt; is the first non-null ResKind from tables
    ''' aliased "R" plus each given alias, which the caller must join. Each later wrap goes outside,
    ''' so PV is checked first, then V2, V1 and V. Example: V="V" and PV="PV" give
    ''' ISNULL(RPV.ResKind,ISNULL(RV.ResKind,''))=''. With no alias it returns "".
    ''' </summary>
    Public Shared Function actResKindSQL(Optional V As String = Nothing, Optional V1 As String = Nothing, Optional V2 As String = Nothing, Optional PV As String = Nothing) As String
        Dim ResKindSQL As String
        ResKindSQL = "''"
        If V <> "" Then
            ResKindSQL = "ISNULL(R" & V & ".ResKind," & ResKindSQL & ")"
        End If
        If V1 <> "" Then
            ResKindSQL = "ISNULL(R" & V1 & ".ResKind," & ResKindSQL & ")"
        End If
        If V2 <> "" Then
            ResKindSQL = "ISNULL(R" & V2 & ".ResKind," & ResKindSQL & ")"
        End If
        If PV <> "" Then
            ResKindSQL = "ISNULL(R" & PV & ".ResKind," & ResKindSQL & ")"
        End If
        If ResKindSQL = "''" Then Return ""
        Return " AND " & ResKindSQL & "=''" & vbCrLf
    End Function
    ''' <summary>
    ''' Returns a FULL OUTER JOIN of bgtBudget as B that expects the surrounding query to define
    ''' aliases M, V, PV and PV1. Budget attributes are matched against PV1's value, falling back to
    ''' PV's, then V's. Department and work unit each fall back to the other M column.
    ''' </summary>
    Public Shared Function GetBgtDtlBaseSQL(Optional EDate As String = Nothing, _
                                            Optional SDate As String = Nothing, _
                                            Optional bgtKind As String = Nothing) As String
        Dim StrSQL As String = ""
        StrSQL &= " FULL OUTER JOIN bgtBudget B" & vbCrLf
        StrSQL &= "ON  B.bgtYear=M.acmYear" & vbCrLf
        StrSQL &= "AND B.bgtTeaCode=M.acmTeaCode" & vbCrLf
        StrSQL &= "AND B.bgtDepCode=ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo)" & vbCrLf
        StrSQL &= "AND B.bgtWorkUnitNo=ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo)" & vbCrLf
        StrSQL &= "AND B.bgtOutlayYear=ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V.acvOutlayYear)" & vbCrLf
        StrSQL &= "AND B.bgtPlanCode=ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V.acvPlanCode)" & vbCrLf
        StrSQL &= "AND B.bgtOutlayCode=ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V.acvOutlayCode)" & vbCrLf
        StrSQL &= "AND B.bgtBgtSourceCode=ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V.acvBgtSourceCode)" & vbCrLf
        StrSQL &= "AND B.bgtAccKind=ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V.acvAccKind)" & vbCrLf
        StrSQL &= "AND B.bgtBizCode=ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V.acvBizCode)" & vbCrLf
        ' Date limits are written as the parameters @SDate and @EDate, so the caller must add them
        ' whenever it passes the matching argument. The argument's own value only decides whether
        ' the condition appears.
        If SDate <> Nothing Then
            StrSQL &= "AND B.bgtDate>=@SDate " & vbCrLf
        End If
        If EDate <> Nothing Then
            StrSQL &= "AND B.bgtDate<=@EDate " & vbCrLf
        End If
        ' Only budget rows with a non-empty plan code or outlay code take part in the join.
        StrSQL &= "AND (ISNULL(B.bgtPlanCode,'')<>'' OR ISNULL(B.bgtOutlayCode,'')<>'') "
        ' A bgtKind of Nothing or "" adds no condition. A non-numeric value, or a numeric one that
        ' CBool makes True (any non-zero, for example "2"), filters to that exact kind. A numeric
        ' zero such as "0" instead excludes kinds '1' and '2', treating a null kind as '0'.
        If bgtKind = Nothing Then
            ' No budget kind means no restriction.
        ElseIf Not IsNumeric(bgtKind) OrElse CBool(bgtKind) Then
            StrSQL &= "AND B.bgtKind IN ('" & bgtKind & "') " & vbCrLf
        Else
            StrSQL &= "AND ISNULL(B.bgtKind,'0') NOT IN ('1','2')" & vbCrLf
        End If
        Return StrSQL
    End Function

#End Region


End Class
