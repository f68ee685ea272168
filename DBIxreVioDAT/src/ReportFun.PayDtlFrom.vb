' Builds the SQL text for a payment-detail report that chains five record stages, each read
' through a view alias joined to its master alias. GetPayDtlPassDateSQL turns a start date, an end
' date, an optional year and a comma-separated PassMode list into per-stage AND clauses. By
' default it hands those clauses to GetPayDtlBaseSQL, which assembles the stages into one
' statement of successive LEFT OUTER JOINs. Dates and the year are never inlined: the text refers
' to @SDate, @EDate and @acmYear, so the command that runs it must define those parameters.
' SumResFlag is read as two base-3 digits that decide whether each stage gets a residual subquery
' and a duplicated balance row.
Imports System.Web
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.FileFun
Imports ToolsFun.GovFun

Imports DB.BasicData.DAT
Imports DB.DbSum.DAT
Partial Public Class ReportFun

    ''' <summary>
    ''' Setting any of the five master aliases to Nothing suppresses that stage's clause. The ByRef
    ''' filters serve two roles: when RetKind is 0 they are appended after the generated clauses,
    ''' and for any other RetKind they are overwritten with the generated clauses.
    ''' </summary>
    Public Shared Function GetPayDtlPassDateSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, _
            Optional ByVal PassMode As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal SumResFlag As Integer = 3 + 2, _
            Optional ByRef MFilter As String = Nothing, _
            Optional ByRef M1Filter As String = Nothing, _
            Optional ByRef M2Filter As String = Nothing, _
            Optional ByRef PFilter As String = Nothing, _
            Optional ByRef P1Filter As String = Nothing, _
            Optional ByVal RetKind As Integer = 0, _
            Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, _
            Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, _
            Optional ByVal M As String = "M", Optional ByVal M1 As String = "M1", Optional ByVal M2 As String = "M2", Optional ByVal P As String = "P", Optional ByVal P1 As String = "P1") As String
        ' When a year is given, a bound at or beyond that year's edge is dropped. For example,
        ' acmYear 112 gives the limits 2023/12/31 and 2023/01/01, so an EDate normalized to
        ' 2024/01/15 is not below the first limit and EDate becomes Nothing. Below this point only
        ' whether SDate or EDate is Nothing matters, since their text never enters the SQL.
        If acmYear > 0 Then
            If EDate <> Nothing Then
                Dim DateStr As String = WebDateFun.StrToDate(EDate, 31)
                ' This is a string comparison, so it orders dates correctly only for text in the
                ' same zero-padded year/month/day layout as the literal. A date falling exactly on
                ' the year's last day is also dropped.
                If Not DateStr < (acmYear + 1911) & "/12/31" Then
                    EDate = Nothing
                End If
            End If
            If SDate <> Nothing Then
                Dim DateStr As String = WebDateFun.StrToDate(SDate, 1)
                If Not DateStr > (acmYear + 1911) & "/01/01" Then
                    SDate = Nothing
                End If
            End If
        End If

        ' Each Kind variable stays Nothing unless PassMode names it. Nothing means no flag filter,
        ' while "0" or "1" is compared with the stage's flag column, and "1" also moves the date
        ' range onto a pass-date column.
        Dim Kind1Date As String = Nothing
        Dim Kind2Date As String = Nothing
        Dim Kind1PassDate As String = Nothing
        Dim Kind2PassDate As String = Nothing
        Dim Kind3PassDate As String = Nothing
        Dim Kind11PassDate As String = Nothing
        Dim Kind12PassDate As String = Nothing

        If PassMode <> Nothing Then
            Dim PMArr() As String = PassMode.Split(",")
            For Cnt As Integer = 0 To PMArr.Length - 1
                ' Codes are trimmed and matched in list order, and unknown codes are ignored. A
                ' later code for the same stage overwrites an earlier one: for example, "1,11"
                ' leaves Kind1PassDate "1" and Kind1Date "0".
                Select Case Trim(PMArr(Cnt))
                    Case "11"
                        Kind1Date = "0"
                    Case "12"
                        Kind1Date = "1"
                    Case "10"
                        Kind1PassDate = "0"
                        ' Code 10 gives a mixed result. The flag filter tests acmPassFlag='0', but
                        ' because Kind1PassDate is not "1", the date range falls through to the
                        ' acmUnitPassDate branch.
                        Kind1Date = "1"
                    Case "1"
                        Kind1PassDate = "1"
                        Kind1Date = "1"
                    Case "21"
                        Kind2Date = "0"
                    Case "22"
                        Kind2Date = "1"
                    Case "20"
                        Kind2PassDate = "0"
                        Kind2Date = "1"
                    Case "2"
                        Kind2PassDate = "1"
                        Kind2Date = "1"
                    Case "30"
                        Kind3PassDate = "0"
                    Case "3"
                        Kind3PassDate = "1"
                    Case "60"
                        Kind11PassDate = "0"
                    Case "6"
                        Kind11PassDate = "1"
                    Case "70"
                        Kind12PassDate = "0"
                    Case "7"
                        Kind12PassDate = "1"
                End Select
            Next
        End If

        Dim M_Filter As String = Nothing
        Dim M1_Filter As String = Nothing
        Dim M2_Filter As String = Nothing
        Dim P_Filter As String = Nothing
        Dim P1_Filter As String = Nothing

        If M <> Nothing Then
            ' The pass flag takes precedence over the unit-pass flag, so at most one flag clause
            ' is emitted. A NULL flag counts as '0' through ISNULL.
            If Kind1PassDate <> Nothing Then
                M_Filter &= " AND ISNULL(" & M & ".acmPassFlag,'0')='" & Kind1PassDate & "' " & vbCrLf
            ElseIf Kind1Date <> Nothing Then
                M_Filter &= " AND ISNULL(" & M & ".acmUnitPassFlag,'0')='" & Kind1Date & "' " & vbCrLf
            End If

            If Kind1PassDate = "1" Then
                If SDate <> Nothing Then
                    M_Filter &= " AND " & M & ".acmPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M_Filter &= "AND " & M & ".acmPassDate<=@EDate " & vbCrLf
                End If
            ElseIf Kind1Date = "1" Then
                If SDate <> Nothing Then
                    M_Filter &= " AND " & M & ".acmUnitPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M_Filter &= " AND " & M & ".acmUnitPassDate<=@EDate " & vbCrLf
                End If
            Else
                ' Without a pass-date mode, the range uses acmDate. When acmDate is NULL, it uses
                ' a text date built from acmYear+1911, acmMonth and acmDay (day defaulting to 1),
                ' each part padded to two digits. For example, year 112, month 3 and a NULL day
                ' give '2023/03/01', which is compared as text with the parameter.
                If SDate <> Nothing Then
                    M_Filter &= " AND (" & M & ".acmDate>=@SDate OR (" & M & ".acmDate IS NULL AND (LTRIM(" & M & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M & ".acmDay,1)),2))>=@SDate)) " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M_Filter &= " AND (" & M & ".acmDate<=@EDate OR (" & M & ".acmDate IS NULL AND  (LTRIM(" & M & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M & ".acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If
        End If

        ' The M1 stage follows the same rules, driven by the Kind2 codes 2, 20, 21 and 22.
        If M1 <> Nothing Then
            If Kind2PassDate <> Nothing Then
                M1_Filter &= " AND ISNULL(" & M1 & ".acmPassFlag,'0')='" & Kind2PassDate & "' " & vbCrLf
            ElseIf Kind2Date <> Nothing Then
                M1_Filter &= " AND ISNULL(" & M1 & ".acmUnitPassFlag,'0')='" & Kind2Date & "' " & vbCrLf
            End If

            If Kind2PassDate = "1" Then
                If SDate <> Nothing Then
                    M1_Filter &= " AND " & M1 & ".acmPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M1_Filter &= " AND " & M1 & ".acmPassDate<=@EDate " & vbCrLf
                End If
            ElseIf Kind2Date = "1" Then
                If SDate <> Nothing Then
                    M1_Filter &= " AND " & M1 & ".acmUnitPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M1_Filter &= " AND " & M1 & ".acmUnitPassDate<=@EDate " & vbCrLf
                End If
            Else
                If SDate <> Nothing Then
                    M1_Filter &= " AND (" & M1 & ".acmDate>=@SDate OR (" & M1 & ".acmDate IS NULL AND (LTRIM(" & M1 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M1 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M1 & ".acmDay,1)),2))>=@SDate)) " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M1_Filter &= " AND (" & M1 & ".acmDate<=@EDate OR (" & M1 & ".acmDate IS NULL AND  (LTRIM(" & M1 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M1 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M1 & ".acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If
        End If

        ' The M2 stage has only a pass flag (codes 3 and 30), so it has no unit-pass branch.
        If M2 <> Nothing Then
            If Kind3PassDate <> Nothing Then
                M2_Filter &= " AND ISNULL(" & M2 & ".acmPassFlag,'0')='" & Kind3PassDate & "' " & vbCrLf
            End If

            If Kind3PassDate = "1" Then
                If SDate <> Nothing Then
                    M2_Filter &= " AND " & M2 & ".acmPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M2_Filter &= " AND " & M2 & ".acmPassDate<=@EDate " & vbCrLf
                End If
            Else
                If SDate <> Nothing Then
                    M2_Filter &= " AND (" & M2 & ".acmDate>=@SDate OR (" & M2 & ".acmDate IS NULL AND (LTRIM(" & M2 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M2 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M2 & ".acmDay,1)),2))>=@SDate)) " & vbCrLf
                End If

                If EDate <> Nothing Then
                    M2_Filter &= " AND (" & M2 & ".acmDate<=@EDate OR (" & M2 & ".acmDate IS NULL AND  (LTRIM(" & M2 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M2 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M2 & ".acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If
        End If


        ' P rows use the acp-prefixed pass columns (codes 6 and 60). The fallback date still reads
        ' P.acmDate first, and only when it is NULL builds a text date from acpPayYear,
        ' acpPayMonth and acpPayDay.
        If P <> Nothing Then
            If Kind11PassDate <> Nothing Then
                P_Filter &= " AND ISNULL(" & P & ".acpPassFlag,'0')='" & Kind11PassDate & "' " & vbCrLf
            End If
            If Kind11PassDate = "1" Then
                If SDate <> Nothing Then
                    P_Filter &= " AND " & P & ".acpPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    P_Filter &= " AND " & P & ".acpPassDate<=@EDate " & vbCrLf
                End If
            Else
                If SDate <> Nothing Then
                    ' Unlike the M stages, acpPayDay gets no default here. A NULL day makes the
                    ' built text NULL, so that row fails the range comparison.
                    P_Filter &= " AND (" & P & ".acmDate>=@SDate OR (" & P & ".acmDate IS NULL AND (LTRIM(" & P & ".acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayDay),2))>=@SDate)) " & vbCrLf
                End If

                If EDate <> Nothing Then
                    P_Filter &= " AND (" & P & ".acmDate<=@EDate OR (" & P & ".acmDate IS NULL AND (LTRIM(" & P & ".acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If
        End If

        ' P1 uses codes 7 and 70. Its fallback year takes acpPayYear1 when present and acpPayYear
        ' otherwise.
        If P1 <> Nothing Then
            If Kind12PassDate <> Nothing Then
                P1_Filter &= " AND ISNULL(" & P1 & ".acpPassFlag,'0')='" & Kind12PassDate & "' " & vbCrLf
            End If
            If Kind12PassDate = "1" Then
                If SDate <> Nothing Then
                    P1_Filter &= " AND " & P1 & ".acpPassDate>=@SDate " & vbCrLf
                End If

                If EDate <> Nothing Then
                    P1_Filter &= " AND " & P1 & ".acpPassDate<=@EDate " & vbCrLf
                End If
            Else
                If SDate <> Nothing Then
                    P1_Filter &= " AND (" & P1 & ".acmDate>=@SDate OR (" & P1 & ".acmDate IS NULL AND (LTRIM(IsNull(" & P1 & ".acpPayYear1, " & P1 & ".acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayDay),2))>=@SDate)) " & vbCrLf
                End If

                If EDate <> Nothing Then
                    P1_Filter &= " AND (" & P1 & ".acmDate<=@EDate OR (" & P1 & ".acmDate IS NULL AND (LTRIM(IsNull(" & P1 & ".acpPayYear1, " & P1 & ".acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayDay),2))<=@EDate)) " & vbCrLf
                End If
            End If
        End If

        ' Each caller-supplied filter is appended after the generated one. The fixed view aliases
        ' V, V1, V2, PV and PV1 are passed together with the caller's master aliases.
        If RetKind = 0 Then
            Return GetPayDtlBaseSQL(acmYear, SumResFlag, M_Filter & MFilter, M1_Filter & M1Filter, M2_Filter & M2Filter, P_Filter & PFilter, P1_Filter & P1Filter, _
                                            Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, _
                                            "V", "V1", "V2", "PV", "PV1", M, M1, M2, P, P1)
        Else
            ' Whatever the caller passed in is discarded, and all five generated clauses become
            ' available through the ByRef parameters.
            MFilter = M_Filter
            M1Filter = M1_Filter
            M2Filter = M2_Filter
            PFilter = P_Filter
            P1Filter = P1_Filter
            ' The return value picks one clause by stage number: 2, 3, 11 and 12 map to M1, M2, P
            ' and P1. Any other value, including 1, returns the M clause.
            Select Case RetKind
                Case 2
                    Return M1_Filter
                Case 3
                    Return M2_Filter
                Case 11
                    Return P_Filter
                Case 12
                    Return P1_Filter
                Case Else
                    Return M_Filter
            End Select
        End If
    End Function
    ''' <summary>
    ''' 建立結報明細資料 SQL 語法
    ''' </summary>
    ''' <param name="acmYear">作業年度</param>
    Public Shared Function GetPayDtlBaseSQL(Optional ByVal acmYear As Integer = 0, Optional ByVal SumResFlag As Integer = 3 + 2, Optional ByVal MFilterSQL As String = Nothing, _
            Optional ByVal M1FilterSQL As String = Nothing, Optional ByVal M2FilterSQL As String = Nothing, Optional ByVal PFilterSQL As String = Nothing, Optional ByVal P1FilterSQL As String = Nothing, _
            Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, _
            Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, _
            Optional ByVal V As String = "V", Optional ByVal V1 As String = "V1", Optional ByVal V2 As String = "V2", Optional ByVal PV As String = "PV", Optional ByVal PV1 As String = "PV1", _
            Optional ByVal M As String = "M", Optional ByVal M1 As String = "M1", Optional ByVal M2 As String = "M2", Optional ByVal P As String = "P", Optional ByVal P1 As String = "P1") As String
        ' rtSQL accumulates the stages in the order V, V1, V2, PV, PV1. The first stage present is
        ' emitted bare, and each later one is attached as a LEFT OUTER JOIN subquery, so a stage
        ' whose alias is Nothing is left out of the chain.
        Dim rtSQL As New System.Text.StringBuilder

        ' VResSQL is shared across stages but reassigned in each stage's branch before use, so no
        ' stage reuses another stage's residual text.
        Dim VResSQL As String = ""
        Dim LeftOuterJoinS As String
        Dim VSQL_str As String

        If V <> Nothing Then
            ' SumResFlag is split into SumResFlag \ 3 (the high part) and SumResFlag Mod 3 (the
            ' low part). The residual subquery is built when the high part is at least 1 or the
            ' low part is at least 2. Its Boolean argument is True only when the high part is at
            ' least 2. For example, the default 5 gives 1 and 2, so the subquery is built with
            ' False.
            If (SumResFlag \ 3 >= 1) OrElse (SumResFlag Mod 3 >= 2) Then
                VResSQL = actVResSQL(MFilterSQL, M1FilterSQL, M2FilterSQL, PFilterSQL, P1FilterSQL, _
                                  IIf(SumResFlag \ 3 >= 2, True, False), V)
            Else
                VResSQL = ""
            End If
            VSQL_str = "--簽證--" & vbCrLf
            VSQL_str &= actVJoinMSQL(VResSQL, Nothing, V, M, Nothing)
            ' The year clause and MFilterSQL both begin with AND. They are appended straight after
            ' the text from actVJoinMSQL and continue its condition.
            If acmYear > 0 Then VSQL_str &= " AND " & V & ".acmYear=@acmYear " & vbCrLf
            VSQL_str &= MFilterSQL & vbCrLf

            ' A low part of 1 or more joins each V row with a two-row set whose ResKind is NULL or
            ' '1', producing a detail row and a possible balance row. With a low part of 0, this
            ' stage adds no ResKind column.
            If SumResFlag Mod 3 >= 1 Then
                LeftOuterJoinS = "JOIN (SELECT NULL as ResKind UNION SELECT '1' as ResKind) R" & V & vbCrLf
                ' With a low part of 2, the NULL row always passes, because ISNULL turns it into
                ' '', which differs from '1'. The '1' row survives only when the OR clause holds,
                ' so without Kind1Res2_3_11Flag it never joins.
                If SumResFlag Mod 3 >= 2 Then
                    LeftOuterJoinS &= " ON ISNULL(R" & V & ".ResKind,'')<>'1'" & vbCrLf
                    ' The CASE is NULL when all three out amounts are NULL; the comparison is then
                    ' unknown and the balance row is dropped. Otherwise missing amounts count as
                    ' 0. For example, Out_V1 400, Out_PV NULL, Out_V2 NULL and acvMoney 1000 give
                    ' 400 < 1000, so the balance row is kept.
                    If Kind1Res2_3_11Flag = True Then
                        LeftOuterJoinS &= "    OR (CASE WHEN " & V & ".acvMoney_Out_PV IS NOT NULL OR " & V & ".acvMoney_Out_V2 IS NOT NULL OR " & V & ".acvMoney_Out_V1 IS NOT NULL THEN " & _
                                            "ISNULL(" & V & ".acvMoney_Out_PV,0)+ISNULL(" & V & ".acvMoney_Out_V2,0)+ISNULL(" & V & ".acvMoney_Out_V1,0) END) < " & V & ".acvMoney " & vbCrLf
                    End If
                Else
                    ' A low part of 1 keeps both rows for every V record without any condition.
                    LeftOuterJoinS &= " ON 1=1 " & vbCrLf
                End If

                VSQL_str &= "--餘額--" & vbCrLf
                VSQL_str &= LeftOuterJoinS
            End If
            rtSQL.Append("--簽證資料--" & vbCrLf)
            rtSQL.Append(VSQL_str)
        End If

        ' The V1 stage repeats the pattern with ResKind '2' and sums only the PV and V2 out
        ' amounts.
        If V1 <> Nothing Then
            If (SumResFlag \ 3 >= 1) OrElse (SumResFlag Mod 3 >= 2) Then
                VResSQL = actV1ResSQL(M1FilterSQL, M2FilterSQL, PFilterSQL, P1FilterSQL, _
                                  IIf(SumResFlag \ 3 >= 2, True, False), V1)
            Else
                VResSQL = ""
            End If

            VSQL_str = "--再簽--" & vbCrLf
            VSQL_str &= actV1JoinM1SQL(VResSQL, Nothing, V1, M1, Nothing)
            If acmYear > 0 Then VSQL_str &= " AND " & V1 & ".acmYear=@acmYear " & vbCrLf
            VSQL_str &= M1FilterSQL & vbCrLf

            If SumResFlag Mod 3 >= 1 Then
                LeftOuterJoinS = "JOIN (SELECT NULL as ResKind UNION SELECT '2' as ResKind) R" & V1 & vbCrLf
                If SumResFlag Mod 3 >= 2 Then
                    LeftOuterJoinS &= " ON ISNULL(R" & V1 & ".ResKind,'')<>'2'" & vbCrLf
                    If Kind2Res3_11Flag = True Then
                        LeftOuterJoinS &= "    OR (CASE WHEN " & V1 & ".acvMoney_Out_PV IS NOT NULL OR " & V1 & ".acvMoney_Out_V2 IS NOT NULL THEN ISNULL(" & V1 & ".acvMoney_Out_PV,0)+ISNULL(" & V1 & ".acvMoney_Out_V2,0) END) < " & V1 & ".acvMoney" & vbCrLf
                    End If
                Else
                    LeftOuterJoinS &= " ON 1=1 " & vbCrLf
                End If

                VSQL_str &= "--餘額--" & vbCrLf
                VSQL_str &= LeftOuterJoinS
            End If

            rtSQL.Append("--再簽資料--" & vbCrLf)

            ' When a V stage exists, V1 is attached on the key text from actVKeySQL. actResKindSQL
            ' is appended only when ResKind rows were generated.
            If V <> Nothing Then
                rtSQL.Append("LEFT OUTER JOIN" & vbCrLf)
                rtSQL.Append("(" & VSQL_str & vbCrLf & _
                    ")" & vbCrLf)
                rtSQL.Append("ON" & actVKeySQL(V1, V))
                If SumResFlag Mod 3 >= 1 Then rtSQL.Append(actResKindSQL(V, Nothing, Nothing, Nothing))
            Else
                rtSQL.Append(VSQL_str)
            End If
        End If

        ' The V2 stage uses ResKind '3'. Its balance test compares a single out amount, so a NULL
        ' acvMoney_Out_PV yields no balance row.
        If V2 <> Nothing Then
            If (SumResFlag \ 3 >= 1) OrElse (SumResFlag Mod 3 >= 2) Then
                VResSQL = actV2ResSQL(M2FilterSQL, PFilterSQL, P1FilterSQL, _
                                  IIf(SumResFlag \ 3 >= 2, True, False), V2)
            Else
                VResSQL = ""
            End If

            VSQL_str = "--決標--" & vbCrLf
            VSQL_str &= actV2JoinM2SQL(VResSQL, Nothing, V2, M2, Nothing)
            If acmYear > 0 Then VSQL_str &= " AND " & V2 & ".acmYear=@acmYear " & vbCrLf
            VSQL_str &= M2FilterSQL & vbCrLf

            If SumResFlag Mod 3 >= 1 Then
                LeftOuterJoinS = "JOIN (SELECT NULL as ResKind UNION SELECT '3' as ResKind) R" & V2 & vbCrLf
                If SumResFlag Mod 3 >= 2 Then
                    LeftOuterJoinS &= " ON ISNULL(R" & V2 & ".ResKind,'')<>'3'" & vbCrLf
                    If Kind3Res11Flag = True Then
                        LeftOuterJoinS &= "    OR " & V2 & ".acvMoney_Out_PV < " & V2 & ".acvMoney" & vbCrLf
                    End If
                Else
                    LeftOuterJoinS &= " ON 1=1 " & vbCrLf
                End If

                VSQL_str &= "--餘額--" & vbCrLf
                VSQL_str &= LeftOuterJoinS
            End If

            rtSQL.Append("--決標資料--" & vbCrLf)

            ' V2 is joined when any earlier stage exists. actV1KeySQL receives both earlier
            ' aliases, either of which may be Nothing.
            If V <> Nothing OrElse V1 <> Nothing Then
                rtSQL.Append("LEFT OUTER JOIN" & vbCrLf)
                rtSQL.Append("(" & VSQL_str & vbCrLf & _
                    ")" & vbCrLf)
                rtSQL.Append("ON" & actV1KeySQL(V2, V1, V))
                If SumResFlag Mod 3 >= 1 Then rtSQL.Append(actResKindSQL(V, V1, Nothing, Nothing))
            Else
                rtSQL.Append(VSQL_str)
            End If
        End If


        ' The PV stage uses ResKind '11', and its balance test compares acvMoney_Out_PV1 with
        ' acvMoney.
        If PV <> Nothing Then
            If (SumResFlag \ 3 >= 1) OrElse (SumResFlag Mod 3 >= 2) Then
                VResSQL = actPVResSQL(PFilterSQL, P1FilterSQL, _
                                  IIf(SumResFlag \ 3 >= 2, True, False), PV)
            Else
                VResSQL = ""
            End If

            VSQL_str = "--報支--" & vbCrLf
            VSQL_str &= actPVJoinPSQL(VResSQL, Nothing, PV, P, Nothing)
            If acmYear > 0 Then VSQL_str &= " AND " & PV & ".acmYear=@acmYear "
            VSQL_str &= PFilterSQL & vbCrLf

            If SumResFlag Mod 3 >= 1 Then
                LeftOuterJoinS = "JOIN (SELECT NULL as ResKind UNION SELECT '11' as ResKind) R" & PV & vbCrLf
                If SumResFlag Mod 3 >= 2 Then
                    LeftOuterJoinS &= " ON ISNULL(R" & PV & ".ResKind,'')<>'11'" & vbCrLf
                    If Kind11Res12Flag = True Then
                        LeftOuterJoinS &= "    OR " & PV & ".acvMoney_Out_PV1 < " & PV & ".acvMoney" & vbCrLf
                    End If
                Else
                    LeftOuterJoinS &= " ON 1=1 " & vbCrLf
                End If

                VSQL_str &= "--餘額--" & vbCrLf
                VSQL_str &= LeftOuterJoinS & vbCrLf
            End If

            rtSQL.Append("--報支資料--" & vbCrLf)
            ' PV is joined when any of V, V1 or V2 exists, and all three aliases are passed to
            ' actV2KeySQL.
            If V <> Nothing OrElse V1 <> Nothing OrElse V2 <> Nothing Then
                rtSQL.Append("LEFT OUTER JOIN" & vbCrLf)
                rtSQL.Append("(" & VSQL_str & vbCrLf & _
                    ")" & vbCrLf)
                rtSQL.Append("ON" & actV2KeySQL(PV, V2, V1, V))
                If SumResFlag Mod 3 >= 1 Then rtSQL.Append(actResKindSQL(V, V1, V2, Nothing))
            Else
                rtSQL.Append(VSQL_str)
            End If
        End If

        ' PV1 is the last stage and builds no residual subquery or ResKind rows of its own; it
        ' passes Nothing where the other stages pass VResSQL. Its join still carries the earlier
        ' stages' ResKind conditions when SumResFlag Mod 3 is at least 1.
        If PV1 <> Nothing Then
            VSQL_str = "--轉正--" & vbCrLf
            VSQL_str &= actPV1JoinP1SQL(Nothing, Nothing, PV1, P1, Nothing)
            If acmYear > 0 Then VSQL_str &= " AND " & PV1 & ".acmYear=@acmYear "
            VSQL_str &= P1FilterSQL & vbCrLf

            rtSQL.Append("--轉正資料--" & vbCrLf)
            If V <> Nothing OrElse V1 <> Nothing OrElse V2 <> Nothing OrElse PV <> Nothing Then
                rtSQL.Append("LEFT OUTER JOIN" & vbCrLf)
                rtSQL.Append("(" & VSQL_str & vbCrLf & _
                    ")" & vbCrLf)
                rtSQL.Append("ON" & actPVKeySQL(PV1, PV, V2, V1, V))
                If SumResFlag Mod 3 >= 1 Then rtSQL.Append(actResKindSQL(V, V1, V2, PV))
            Else
                rtSQL.Append(VSQL_str)
            End If
        End If

        Return rtSQL.ToString
    End Function

End Class
