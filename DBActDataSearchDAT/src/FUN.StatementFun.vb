' Builds T-SQL text for a payment-detail report that chains five levels of records: actVisa with
' actMain, actVisa1 with actMain1, actVisa2 with actMain2, actPayVisa with actPay, and a fifth
' level produced by actPV1JoinP1SQL. GetPayDtlBaseSQL uses the first level whose alias is
' non-empty as the base table and LEFT OUTER JOINs each later level onto it, with the ON clauses
' built by the key and ResKind helpers. The act*ResSQL functions wrap a level's table in a SELECT
' that adds correlated sums of money already carried into later levels. The act*Join*SQL functions
' attach each visa table to its header table. Caller filter fragments are pasted in as given, and
' @acmYear must be supplied as a parameter when acmYear is positive.
Option Strict Off
Option Explicit On


Imports System.Data.SqlClient
Imports DB.ActBillingRM.Log
Imports DB.ActBillingRM.Log.DB
Imports DB.CommonSet.Fun
Imports DB.Fun
Imports DB.ToolsFun
Imports DB.ActDataSearch.Log
Imports DB.ActDataSearch.Log.DB


Partial Public Class ReportFun

#Region "報表 Base SQL1"
    '--簽證資料--
    '--再簽資料--
    '--決標資料--
    '--報支資料--
    '--轉正資料--
    Public Shared Function GetPayDtlBaseSQL(Optional ByVal acmYear As Int32 = 0,
                                   Optional ByVal SumResFlag As Integer = 5,
                                   Optional ByVal MFilterSQL As String = Nothing,
                                   Optional ByVal M1FilterSQL As String = Nothing,
                                   Optional ByVal M2FilterSQL As String = Nothing,
                                   Optional ByVal PFilterSQL As String = Nothing,
                                   Optional ByVal P1FilterSQL As String = Nothing,
                                   Optional ByVal Kind1Res2_3_11Flag As Boolean = True,
                                   Optional ByVal Kind2Res3_11Flag As Boolean = True,
                                   Optional ByVal Kind3Res11Flag As Boolean = True,
                                   Optional ByVal Kind11Res12Flag As Boolean = True,
                                   Optional ByVal V As String = "V",
                                   Optional ByVal V1 As String = "V1",
                                   Optional ByVal V2 As String = "V2",
                                   Optional ByVal PV As String = "PV",
                                   Optional ByVal PV1 As String = "PV1",
                                   Optional ByVal M As String = "M",
                                   Optional ByVal M1 As String = "M1",
                                   Optional ByVal M2 As String = "M2",
                                   Optional ByVal P As String = "P",
                                   Optional ByVal P1 As String = "P1"
                                   ) As String


        ' SumResFlag is read as two base-3 digits. SumResFlag Mod 3 picks the residual-row mode: 0
        ' is none, 1 doubles every row with a ResKind copy, and 2 keeps the copy only where money
        ' remains. SumResFlag \ 3 picks the sums: 1 gives outgoing sums, and 2 or more also adds
        ' adjustment sums. The default 5 gives 5 \ 3 = 1 and 5 Mod 3 = 2, so it has outgoing sums
        ' and filtered residual rows but no adjustment sums. Passing Nothing or an empty alias
        ' drops that level.
        GetPayDtlBaseSQL = ""

        Dim SBSQL As String = ""
        Dim ResSQL As String = ""
        Dim SBJoinSQL As String = ""

        Dim SumRes0Flag As Boolean

        ' When the visa level is present it is always the base table, and each later level is
        ' joined onto whichever earlier levels exist.
        If V <> Nothing Then
            ' Mode 2 compares against the acvMoney_Out_* columns, so the sums subquery is built
            ' whenever either digit needs it. For example, SumResFlag 2 gives 0 \ 3 = 0 but 2 Mod
            ' 3 = 2, so sums are still built. SumResFlag 0 or 1 reads the raw table.
            SumRes0Flag = If(SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2, True, False)
            If SumRes0Flag Then
                ' Adjustment-only sums are added only when the high digit is 2 or more.
                ResSQL = actVResSQL(MFilterSQL, M1FilterSQL, M2FilterSQL, PFilterSQL, P1FilterSQL, If(SumResFlag \ 3 >= 2, True, False), V)
            Else
                ResSQL = ""
            End If

            ' The label lines are T-SQL line comments, so each one ends with a newline before any
            ' further SQL.
            SBSQL = "--簽證--" + vbNewLine

            ' In VB string comparison an empty ResSQL equals Nothing, so actVJoinMSQL falls back
            ' to the plain ActVisa table.
            SBSQL += actVJoinMSQL(ResSQL, Nothing, V, M, Nothing)
            ' This AND and the caller's filter are appended right after the actMain join
            ' condition, so both are read as part of that ON clause.
            If acmYear > 0 Then
                SBSQL += " AND " + V + ".acmYear=@acmYear " + vbNewLine
            End If
            SBSQL += MFilterSQL + vbNewLine

            If SumResFlag Mod 3 >= 1 Then

                ' This cross-join with a two-row set lets each visa row appear twice: once with a
                ' NULL ResKind as the normal row and once tagged '1' as a residual row.
                SBJoinSQL = "JOIN (SELECT NULL as ResKind UNION SELECT '1' as ResKind) R" + V + vbNewLine

                If SumResFlag Mod 3 >= 2 Then

                    ' The NULL-tagged copy always passes this test, while the '1' copy can pass
                    ' only through the OR added below.
                    SBJoinSQL += " ON ISNULL(R" + V + ".ResKind,'')<>'1'" + vbNewLine

                    If Kind1Res2_3_11Flag Then
                        ' The CASE is NULL when all three outgoing sums are NULL, so a visa with
                        ' no later records gets no residual row; otherwise NULL sums count as 0.
                        ' For example, acvMoney 100 with V1 30, V2 NULL and PV 50 gives 80 < 100,
                        ' so the '1' copy is kept. When the flag is False, every '1' copy is
                        ' rejected.
                        SBJoinSQL += "    OR (CASE WHEN " + V + ".acvMoney_Out_PV IS NOT NULL OR " + V + ".acvMoney_Out_V2 IS NOT NULL OR " + V + ".acvMoney_Out_V1 IS NOT NULL THEN ISNULL(" + V + ".acvMoney_Out_PV,0)+ISNULL(" + V + ".acvMoney_Out_V2,0)+ISNULL(" + V + ".acvMoney_Out_V1,0) END) < " + V + ".acvMoney " + vbNewLine
                    End If

                Else
                    ' Mode 1 keeps both copies of every row unconditionally.
                    SBJoinSQL += " ON 1=1 " + vbNewLine
                End If

                SBSQL += "--餘額--" + vbNewLine
                SBSQL += SBJoinSQL

            End If

            GetPayDtlBaseSQL += "--簽證資料--" + vbNewLine
            GetPayDtlBaseSQL += SBSQL


        End If

        ' The re-signing level has the same shape as the visa level, but uses ResKind '2' and only
        ' the V2 and PV outgoing sums, because actV1ResSQL builds no V1 column.
        If V1 <> Nothing Then
            SumRes0Flag = If(SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2, True, False)
            If SumRes0Flag Then
                ResSQL = actV1ResSQL(M1FilterSQL, M2FilterSQL, PFilterSQL, P1FilterSQL, If(SumResFlag \ 3 >= 2, True, False), V1)
            Else
                ResSQL = ""
            End If

            SBSQL = "--再簽--" + vbNewLine

            SBSQL += actV1JoinM1SQL(ResSQL, Nothing, V1, M1, Nothing)
            If acmYear > 0 Then
                SBSQL += " AND " + V1 + ".acmYear=@acmYear " + vbNewLine
            End If
            SBSQL += M1FilterSQL + vbNewLine

            If SumResFlag Mod 3 >= 1 Then

                SBJoinSQL = "JOIN (SELECT NULL as ResKind UNION SELECT '2' as ResKind) R" + V1 + vbNewLine

                If SumResFlag Mod 3 >= 2 Then

                    SBJoinSQL += " ON ISNULL(R" + V1 + ".ResKind,'')<>'2'" + vbNewLine

                    If Kind2Res3_11Flag Then
                        SBJoinSQL += "    OR (CASE WHEN " + V1 + ".acvMoney_Out_PV IS NOT NULL OR " + V1 + ".acvMoney_Out_V2 IS NOT NULL THEN ISNULL(" + V1 + ".acvMoney_Out_PV,0)+ISNULL(" + V1 + ".acvMoney_Out_V2,0) END) < " + V1 + ".acvMoney" + vbNewLine
                    End If

                Else
                    SBJoinSQL += " ON 1=1 " + vbNewLine
                End If

                SBSQL += "--餘額--" + vbNewLine
                SBSQL += SBJoinSQL

            End If

            GetPayDtlBaseSQL += "--再簽資料--" + vbNewLine

            '如果有簽證則加上再簽依附於簽證，該情況不會發生在簽證為空(Nothing)的情況。
            If V <> Nothing Then
                ' The parentheses wrap a joined-table expression rather than a derived table. The
                ' inner aliases such as V1, M1 and RV1 therefore stay visible to this ON clause
                ' and to the outer select list.
                GetPayDtlBaseSQL += "LEFT OUTER JOIN" + vbNewLine
                GetPayDtlBaseSQL += "(" + SBSQL + vbNewLine + ")" + vbNewLine
                GetPayDtlBaseSQL += "ON" + actVKeySQL(V1, V)
                ' actResKindSQL receives the earlier levels' aliases and is appended to the ON
                ' clause only when ResKind copies were generated.
                If SumResFlag Mod 3 >= 1 Then
                    GetPayDtlBaseSQL += actResKindSQL(V, Nothing, Nothing, Nothing)
                End If
            Else
                GetPayDtlBaseSQL += SBSQL
            End If

        End If

        ' The award level uses ResKind '3', and its residual test reads only the PV outgoing sum.
        If V2 <> Nothing Then
            SumRes0Flag = If(SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2, True, False)
            If SumRes0Flag Then
                ResSQL = actV2ResSQL(M2FilterSQL, PFilterSQL, P1FilterSQL, If(SumResFlag \ 3 >= 2, True, False), V2)
            Else
                ResSQL = ""
            End If

            SBSQL = "--決標--" + vbNewLine

            SBSQL += actV2JoinM2SQL(ResSQL, Nothing, V2, M2, Nothing)
            If acmYear > 0 Then
                SBSQL += " AND " + V2 + ".acmYear=@acmYear " + vbNewLine
            End If
            SBSQL += M2FilterSQL + vbNewLine

            If SumResFlag Mod 3 >= 1 Then

                SBJoinSQL = "JOIN (SELECT NULL as ResKind UNION SELECT '3' as ResKind) R" + V2 + vbNewLine

                If SumResFlag Mod 3 >= 2 Then

                    SBJoinSQL += " ON ISNULL(R" + V2 + ".ResKind,'')<>'3'" + vbNewLine

                    If Kind3Res11Flag Then
                        ' A NULL acvMoney_Out_PV makes this comparison unknown, so an award with
                        ' no pay-visa rows gets no '3' copy.
                        SBJoinSQL += "    OR " + V2 + ".acvMoney_Out_PV < " + V2 + ".acvMoney" + vbNewLine
                    End If

                Else
                    SBJoinSQL += " ON 1=1 " + vbNewLine
                End If

                SBSQL += "--餘額--" + vbNewLine
                SBSQL += SBJoinSQL

            End If

            GetPayDtlBaseSQL += "--決標資料--" + vbNewLine
            ' This level is joined onto whichever of V or V1 exists, and actV1KeySQL receives both
            ' aliases even when one of them is Nothing.
            If V <> Nothing OrElse V1 <> Nothing Then
                GetPayDtlBaseSQL += "LEFT OUTER JOIN" + vbNewLine
                GetPayDtlBaseSQL += "(" + SBSQL + vbNewLine + ")" + vbNewLine
                GetPayDtlBaseSQL += "ON" + actV1KeySQL(V2, V1, V)
                If SumResFlag Mod 3 >= 1 Then
                    GetPayDtlBaseSQL += actResKindSQL(V, V1, Nothing, Nothing)
                End If
            Else
                GetPayDtlBaseSQL += SBSQL
            End If

        End If

        ' The pay-visa level follows the same steps, with ResKind '11', and its sums come from
        ' actPVResSQL.
        If PV <> Nothing Then
            SumRes0Flag = If(SumResFlag \ 3 >= 1 OrElse SumResFlag Mod 3 >= 2, True, False)
            If SumRes0Flag Then
                ResSQL = actPVResSQL(PFilterSQL, P1FilterSQL, If(SumResFlag \ 3 >= 2, True, False), PV)
            Else
                ResSQL = ""
            End If

            SBSQL = "--報支--" + vbNewLine

            SBSQL += actPVJoinPSQL(ResSQL, Nothing, PV, P, Nothing)
            If acmYear > 0 Then
                SBSQL += " AND " + PV + ".acmYear=@acmYear "
            End If
            SBSQL += PFilterSQL + vbNewLine

            If SumResFlag Mod 3 >= 1 Then

                ' The ISNULL(...,'') below lets the NULL copy pass the <> '11' test.
                SBJoinSQL = "JOIN (SELECT NULL as ResKind UNION SELECT '11' as ResKind) R" + PV + vbNewLine

                If SumResFlag Mod 3 >= 2 Then

                    SBJoinSQL += " ON ISNULL(R" + PV + ".ResKind,'')<>'11'" + vbNewLine

                    If Kind11Res12Flag Then
                        ' Here the remaining money is measured against the conversion-level sum,
                        ' so the '11' copy survives only while acvMoney_Out_PV1 is non-NULL and
                        ' below acvMoney.
                        SBJoinSQL += "    OR " + PV + ".acvMoney_Out_PV1 < " + PV + ".acvMoney" + vbNewLine
                    End If

                Else
                    SBJoinSQL += " ON 1=1 " + vbNewLine
                End If

                SBSQL += "--餘額--" + vbNewLine
                SBSQL += SBJoinSQL + vbNewLine

            End If

            GetPayDtlBaseSQL += "--報支資料--" + vbNewLine
            If V <> Nothing OrElse V1 <> Nothing OrElse V2 <> Nothing Then
                GetPayDtlBaseSQL += "LEFT OUTER JOIN" + vbNewLine
                GetPayDtlBaseSQL += "(" + SBSQL + vbNewLine + ")" + vbNewLine
                GetPayDtlBaseSQL += "ON" + actV2KeySQL(PV, V2, V1, V)
                If SumResFlag Mod 3 >= 1 Then
                    GetPayDtlBaseSQL += actResKindSQL(V, V1, V2, Nothing)
                End If
            Else
                GetPayDtlBaseSQL += SBSQL
            End If

        End If

        ' The conversion level has no sums subquery and no ResKind copies. It is only
        ' year-filtered, caller-filtered and joined, and its ON clause is given all four earlier
        ' aliases.
        If PV1 <> Nothing Then

            SBSQL = "--轉正--" + vbNewLine

            SBSQL += actPV1JoinP1SQL(Nothing, Nothing, PV1, P1, Nothing)
            If acmYear > 0 Then
                SBSQL += " AND " + PV1 + ".acmYear=@acmYear "
            End If
            SBSQL += P1FilterSQL + vbNewLine

            GetPayDtlBaseSQL += "--轉正資料--" + vbNewLine
            If V <> Nothing OrElse V1 <> Nothing OrElse V2 <> Nothing OrElse PV <> Nothing Then
                GetPayDtlBaseSQL += "LEFT OUTER JOIN" + vbNewLine
                GetPayDtlBaseSQL += "(" + SBSQL + vbNewLine + ")" + vbNewLine
                GetPayDtlBaseSQL += "ON" + actPVKeySQL(PV1, PV, V2, V1, V)
                If SumResFlag Mod 3 >= 1 Then
                    GetPayDtlBaseSQL += actResKindSQL(V, V1, V2, PV)
                End If
            Else
                GetPayDtlBaseSQL += SBSQL
            End If

        End If

    End Function
#End Region

    ''' <summary>
    ''' Returns a SELECT over actVisa that adds, for each visa row, the total money (acvMoney plus
    ''' adjustments) carried into actVisa1, actVisa2 and actPayVisa, as acvMoney_Out_V1,
    ''' acvMoney_Out_V2 and acvMoney_Out_PV. With SumAdjFlag it also adds adjustment-only totals,
    ''' including those of the PV1 level. GetPayDtlBaseSQL passes this text as the table to
    ''' actVJoinMSQL, so the residual test can read these columns.
    ''' </summary>
    Public Shared Function actVResSQL(Optional ByVal MFilterSQL As String = Nothing,
                      Optional ByVal M1FilterSQL As String = Nothing,
                      Optional ByVal M2FilterSQL As String = Nothing,
                      Optional ByVal PFilterSQL As String = Nothing,
                      Optional ByVal P1FilterSQL As String = Nothing,
                      Optional SumAdjFlag As Boolean = False,
                      Optional ByVal V As String = "V") As String

        If V = "" Then V = "V"

        actVResSQL = ""

        Dim SBSQL, ASQL As String
        ' ISNULL guards only the adjustment sum. When a subquery matches no rows, SUM(acvMoney) is
        ' NULL and the whole column is NULL, which is the case the residual CASE tests for. For
        ' example, rows of 40 and 60 with adjustments NULL and -5 give 100 + (-5) = 95.
        ASQL = ",(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) as acvMoney_Out FROM "
        SBSQL = "SELECT *" + vbNewLine
        SBSQL += ASQL

        ' The header table is joined only when a filter is given. VB treats Nothing <> "" as
        ' False, so a Nothing filter also skips the join.
        SBSQL += actV1JoinM1SQL(Nothing, Nothing, "V1", If(M1FilterSQL <> "", "M1", ""), M1FilterSQL)
        ' Each WHERE correlates its subquery to the outer row, whose alias V is declared by the
        ' FROM at the end of this statement.
        SBSQL += "  WHERE " + actVKeySQL("V1", V)
        SBSQL += ") as acvMoney_Out_V1" + vbNewLine

        SBSQL += ASQL

        SBSQL += actV2JoinM2SQL(Nothing, Nothing, "V2", If(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
        SBSQL += "  WHERE " + actV1KeySQL("V2", "-", V)
        SBSQL += ") as acvMoney_Out_V2" + vbNewLine

        SBSQL += ASQL

        SBSQL += actPVJoinPSQL(Nothing, Nothing, "PV", If(PFilterSQL <> "", "P", ""), PFilterSQL)
        SBSQL += "  WHERE " + actV2KeySQL("PV", "-", "-", V)
        SBSQL += ") as acvMoney_Out_PV" + vbNewLine

        If SumAdjFlag Then

            ASQL = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            SBSQL += ASQL

            SBSQL += actV1JoinM1SQL(Nothing, Nothing, "V1", If(M1FilterSQL <> "", "M1", ""), M1FilterSQL)
            SBSQL += "  WHERE " + actVKeySQL("V1", V)
            SBSQL += ") as acvMoney_Adj_V1" + vbNewLine

            SBSQL += ASQL

            SBSQL += actV2JoinM2SQL(Nothing, Nothing, "V2", If(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
            SBSQL += "  WHERE " + actVKeySQL("V2", V)
            SBSQL += ") as acvMoney_Adj_V2" + vbNewLine

            SBSQL += ASQL

            SBSQL += actPVJoinPSQL(Nothing, Nothing, "PV", If(PFilterSQL <> "", "P", ""), PFilterSQL)
            SBSQL += "  WHERE " + actVKeySQL("PV", V)
            SBSQL += ") as acvMoney_Adj_PV" + vbNewLine

            SBSQL += ASQL

            SBSQL += actPV1JoinP1SQL(Nothing, Nothing, "PV1", If(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            SBSQL += "  WHERE " + actVKeySQL("PV1", V)
            SBSQL += ") as acvMoney_Adj_PV1" + vbNewLine


        End If

        ' The outer alias comes from the parameter, while the aliases inside the subqueries are
        ' fixed as V1, V2, PV and PV1.
        SBSQL += "FROM actVisa " + V + vbNewLine

        actVResSQL = SBSQL
    End Function

    ''' <summary>
    ''' This applies the same pattern one level down. It sums actVisa2 and actPayVisa rows
    ''' correlated to each actVisa1 row, and adds the PV1 adjustment-only total when SumAdjFlag is
    ''' set.
    ''' </summary>
    Public Shared Function actV1ResSQL(Optional ByVal M1FilterSQL As String = Nothing,
                       Optional ByVal M2FilterSQL As String = Nothing,
                       Optional ByVal PFilterSQL As String = Nothing,
                       Optional ByVal P1FilterSQL As String = Nothing,
                       Optional SumAdjFlag As Boolean = False,
                       Optional ByVal V1 As String = "V1") As String

        '   M1.acmYear=V1.acmYear AND M1.acmNo=ISNULL(V1.acmNoPrv,V1.acmNo) AND M1.acmNo1=V1.acmNo1

        If V1 = "" Then V1 = "V1"

        actV1ResSQL = ""

        Dim SBSQL, ASQL As String
        ASQL = ",(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) as acvMoney_Out FROM "
        SBSQL = "SELECT *" + vbNewLine
        SBSQL += ASQL

        SBSQL += actV2JoinM2SQL(Nothing, Nothing, "V2", If(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
        SBSQL += "  WHERE " + actV1KeySQL("V2", V1, Nothing)
        SBSQL += "  ) as acvMoney_Out_V2" + vbNewLine

        SBSQL += ASQL

        SBSQL += actPVJoinPSQL(Nothing, Nothing, "PV", If(PFilterSQL <> "", "P", ""), PFilterSQL)
        SBSQL += "  WHERE " + actV2KeySQL("PV", "-", V1, Nothing)
        SBSQL += " ) as acvMoney_Out_PV" + vbNewLine

        If SumAdjFlag Then

            ASQL = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            SBSQL += ASQL

            SBSQL += actV2JoinM2SQL(Nothing, Nothing, "V2", If(M2FilterSQL <> "", "M2", ""), M2FilterSQL)
            SBSQL += "  WHERE " + actV1KeySQL("V2", V1, Nothing)
            SBSQL += "  ) as acvMoney_Adj_V2" + vbNewLine

            SBSQL += ASQL

            SBSQL += actPVJoinPSQL(Nothing, Nothing, "PV", If(PFilterSQL <> "", "P", ""), PFilterSQL)
            SBSQL += "  WHERE " + actV1KeySQL("PV", V1, Nothing)
            SBSQL += " ) as acvMoney_Adj_PV" + vbNewLine

            SBSQL += ASQL

            SBSQL += actPV1JoinP1SQL(Nothing, Nothing, "PV1", If(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            SBSQL += "  WHERE " + actV1KeySQL("PV1", V1, Nothing)
            SBSQL += ") as acvMoney_Adj_PV1" + vbNewLine

        End If

        SBSQL += "FROM actVisa1 " + V1 + vbNewLine

        actV1ResSQL = SBSQL
    End Function

    ''' <summary>
    ''' This award-level version has only the actPayVisa outgoing sum, plus PV and PV1 adjustment
    ''' totals when SumAdjFlag is set.
    ''' </summary>
    Public Shared Function actV2ResSQL(Optional ByVal M2FilterSQL As String = Nothing,
                       Optional ByVal PFilterSQL As String = Nothing,
                       Optional ByVal P1FilterSQL As String = Nothing,
                       Optional SumAdjFlag As Boolean = False,
                       Optional ByVal V2 As String = "V2") As String

        If V2 = "" Then V2 = "V2"

        actV2ResSQL = ""

        Dim SBSQL, ASQL As String
        ASQL = ",(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) as acvMoney_Out FROM "
        SBSQL = "SELECT *" + vbNewLine
        SBSQL += ASQL

        SBSQL += actPVJoinPSQL(Nothing, Nothing, "PV", If(PFilterSQL <> "", "P", ""), PFilterSQL)
        SBSQL += "  WHERE " + actV2KeySQL("PV", V2, Nothing, Nothing)
        SBSQL += " ) as acvMoney_Out_PV" + vbNewLine

        If SumAdjFlag Then
            ASQL = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            SBSQL += ASQL

            SBSQL += actPVJoinPSQL(Nothing, Nothing, "PV", If(PFilterSQL <> "", "P", ""), PFilterSQL)
            SBSQL += "  WHERE " + actV2KeySQL("PV", V2, Nothing, Nothing)
            SBSQL += " ) as acvMoney_Adj_PV" + vbNewLine

            SBSQL += ASQL

            SBSQL += actPV1JoinP1SQL(Nothing, Nothing, "PV1", If(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            SBSQL += "  WHERE " + actV2KeySQL("PV1", V2, Nothing, Nothing)
            SBSQL += ") as acvMoney_Adj_PV1" + vbNewLine

        End If

        SBSQL += "FROM actVisa2 " + V2 + vbNewLine

        actV2ResSQL = SBSQL
    End Function

    ''' <summary>
    ''' In this pay-visa version, the single outgoing sum comes from the conversion level through
    ''' actPV1JoinP1SQL and feeds the '11' residual test.
    ''' </summary>
    Public Shared Function actPVResSQL(Optional ByVal PFilterSQL As String = Nothing,
                           Optional ByVal P1FilterSQL As String = Nothing,
                           Optional SumAdjFlag As Boolean = False,
                           Optional ByVal PV As String = "PV") As String

        If PV = "" Then PV = "PV"

        actPVResSQL = ""

        Dim SBSQL, ASQL As String
        ASQL = ",(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) as acvMoney_Out FROM "
        SBSQL = "SELECT *" + vbNewLine
        SBSQL += ASQL

        SBSQL += actPV1JoinP1SQL(Nothing, Nothing, "PV1", If(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
        SBSQL += "  WHERE " + actPVKeySQL("PV1", PV, Nothing, Nothing, Nothing)
        SBSQL += ") as acvMoney_Out_PV1" + vbNewLine

        If SumAdjFlag Then
            ASQL = ",(SELECT SUM(acvAdjustMoney) as acvMoney_Adj FROM "
            SBSQL += ASQL

            SBSQL += actPV1JoinP1SQL(Nothing, Nothing, "PV1", If(P1FilterSQL <> "", "P1", ""), P1FilterSQL)
            SBSQL += "  WHERE " + actPVKeySQL("PV1", PV, Nothing, Nothing, Nothing)
            SBSQL += ") as acvMoney_Adj_PV1" + vbNewLine

        End If

        SBSQL += "  FROM actPayVisa " + PV + vbNewLine

        actPVResSQL = SBSQL
    End Function


#Region "Base SQL1"

    ''' <summary>
    ''' Produces FROM text for a visa level: the raw ActVisa table or a parenthesised query, aliased
    ''' V, then any extra JoinSQL, then a join to actMain on year and number.
    ''' </summary>
    Public Shared Function actVJoinMSQL(Optional ByVal actVisaTBSQL As String = Nothing, Optional JoinSQL As String = Nothing,
                           Optional ByVal V As String = "V",
                           Optional ByVal M As String = "M",
                           Optional ByVal MFilterSQL As String = Nothing) As String

        If V = "" Then V = "V"

        actVJoinMSQL = ""
        If actVisaTBSQL = Nothing Then
            actVJoinMSQL += "ActVisa"
        Else
            actVJoinMSQL += "(" + actVisaTBSQL + vbNewLine + ")"
        End If

        actVJoinMSQL += " " + V + vbNewLine

        If JoinSQL <> "" Then
            actVJoinMSQL += JoinSQL + vbNewLine
        End If

        ' If no header alias is given but a filter is, the alias is forced to M so the filter has
        ' a join to extend. With neither, no actMain join is emitted.
        If M <> "" OrElse MFilterSQL = Nothing Then

        Else
            M = "M"
        End If

        If M <> "" Then
            actVJoinMSQL += "JOIN actMain " + M + vbNewLine
            actVJoinMSQL += " ON " + M + ".acmYear=" + V + ".acmYear AND " + M + ".acmNo=" + V + ".acmNo" + vbNewLine
            ' The filter follows the ON condition directly, so it becomes part of that condition.
            actVJoinMSQL += MFilterSQL
        End If

    End Function

    Public Shared Function actV1JoinM1SQL(Optional ByVal actVisaTBSQL As String = Nothing, Optional JoinSQL As String = Nothing,
                           Optional ByVal V1 As String = "V1",
                           Optional ByVal M1 As String = "M1",
                           Optional ByVal M1FilterSQL As String = Nothing) As String

        If V1 = "" Then V1 = "V1"

        actV1JoinM1SQL = ""
        If actVisaTBSQL = Nothing Then
            actV1JoinM1SQL += "ActVisa1"
        Else
            actV1JoinM1SQL += "(" + actVisaTBSQL + vbNewLine + ")"
        End If

        actV1JoinM1SQL += " " + V1 + vbNewLine

        If JoinSQL <> "" Then
            actV1JoinM1SQL += JoinSQL + vbNewLine
        End If

        If M1 <> "" OrElse M1FilterSQL = Nothing Then

        Else
            M1 = "M1"
        End If

        If M1 <> "" Then
            actV1JoinM1SQL += "JOIN actMain1 " + M1 + vbNewLine
            ' actMain1 is matched on acmNoPrv when that column is set, otherwise on acmNo,
            ' together with acmNo1.
            actV1JoinM1SQL += " ON " + M1 + ".acmYear=" + V1 + ".acmYear AND " + M1 + ".acmNo=ISNULL(" + V1 + ".acmNoPrv," + V1 + ".acmNo) AND " + M1 + ".acmNo1=" + V1 + ".acmNo1" + vbNewLine
            actV1JoinM1SQL += M1FilterSQL
        End If


    End Function

    Public Shared Function actV2JoinM2SQL(Optional ByVal actVisaTBSQL As String = Nothing, Optional JoinSQL As String = Nothing,
                           Optional ByVal V2 As String = "V2", Optional ByVal M2 As String = "M2",
                           Optional ByVal M2FilterSQL As String = Nothing) As String

        If V2 = "" Then V2 = "V2"

        actV2JoinM2SQL = ""
        If actVisaTBSQL = Nothing Then
            actV2JoinM2SQL += "ActVisa2"
        Else
            actV2JoinM2SQL += "(" + actVisaTBSQL + vbNewLine + ")"
        End If

        actV2JoinM2SQL += " " + V2 + vbNewLine

        If JoinSQL <> "" Then
            actV2JoinM2SQL += JoinSQL + vbNewLine
        End If

        If M2 <> "" OrElse M2FilterSQL = Nothing Then

        Else
            M2 = "M2"
        End If

        If M2 <> "" Then
            actV2JoinM2SQL += "JOIN actMain2 " + M2 + vbNewLine
            ' This adds acmNo2 to the actMain1 pattern and uses the same previous-number fallback.
            actV2JoinM2SQL += " ON " + M2 + ".acmYear=" + V2 + ".acmYear AND " + M2 + ".acmNo=ISNULL(" + V2 + ".acmNoPrv," + V2 + ".acmNo) AND " + M2 + ".acmNo1=" + V2 + ".acmNo1 AND " + M2 + ".acmNo2=" + V2 + ".acmNo2" + vbNewLine
            actV2JoinM2SQL += M2FilterSQL
        End If

    End Function

    Public Shared Function actPVJoinPSQL(Optional ByVal actVisaTBSQL As String = Nothing, Optional JoinSQL As String = Nothing,
                           Optional ByVal PV As String = "PV", Optional ByVal P As String = "P",
                           Optional ByVal PFilterSQL As String = Nothing) As String

        If PV = "" Then PV = "PV"

        If actVisaTBSQL = Nothing Then
            actPVJoinPSQL += "ActPayVisa"
        Else
            actPVJoinPSQL += "(" + actVisaTBSQL + vbNewLine + ")"
        End If

        actPVJoinPSQL += " " + PV + vbNewLine

        If JoinSQL <> "" Then
            actPVJoinPSQL += JoinSQL + vbNewLine
        End If

        If P <> "" OrElse PFilterSQL = Nothing Then

        Else
            P = "P"
        End If

        If P <> "" Then
            actPVJoinPSQL += "JOIN actPay " + P + vbNewLine
            ' actPay is matched by year, by previous-or-current number, and by pay year and pay
            ' number. The caller's filter then continues this condition.
            actPVJoinPSQL += " ON " + P + ".acmYear=" + PV + ".acmYear AND " + P + ".acmNo=IsNull(" + PV + ".acmNoPrv, " + PV + ".acmNo) And " +
                P + ".acpPayYear=" + PV + ".acpPayYear And " + P + ".acpPayNo=" + PV + ".acpPayNo" + vbNewLine
            actPVJoinPSQL += PFilterSQL
        End If
    End Function

#End Region

End Class
