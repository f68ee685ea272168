' Builds SQL Server text fragments that label the grouped rows of a report for one grouping
' dimension. A one-character key selects the dimension. When OutlayKind is below 9, the fragment
' opens with a WHEN ... THEN branch tested with GROUPING() and an indent of full-width spaces. It
' then adds the label expression: a code suffix with a name, a name looked up in a code table with
' the raw code as fallback, or a year text.
Imports System.Data.SqlClient

Imports ToolsFun.ComFun
Imports DB.ActBaseSQL.DAT.ComFun

Partial Public Class ReportFun
    ''' <summary>
    ''' Returns the fragment built up by appending to the function's own name; because the result
    ''' starts as Nothing, a key that no Case matches returns Nothing. OrderLevel is concatenated
    ''' into the SQL as a number, so it shifts every indent by that many spaces.
    ''' </summary>
    Public Shared Function GetGroupOrder_SQL(ByVal OrderStr As String, ByVal OrderLevel As Integer, _
            Optional ByVal CodeVerFlag As Boolean = False, _
            Optional ByVal OutlayKind As Integer = 1, _
            Optional ByVal SubPlanLevel As Integer = 0) As String

        ' Each branch follows the same pattern: an optional WHEN and indent, an optional
        ' year-version prefix, then the label. When OutlayKind is 9 or more, only the bare label
        ' expression is produced, with no WHEN and no indent.
        Select Case OrderStr
            Case "用"
                ' OutlayKind 1 tests only for a non-null code here, while other kinds below 9 also
                ' require GROUPING(oulOutlayCode)=0, meaning the column is part of that row's
                ' grouping rather than rolled up.
                If OutlayKind < 9 Then
                    If OutlayKind = 1 Then
                        GetGroupOrder_SQL &= "     WHEN oulOutlayCode IS NOT NULL THEN " & CrLf
                    Else
                        GetGroupOrder_SQL &= "     WHEN GROUPING(oulOutlayCode)=0 and oulOutlayCode IS NOT NULL THEN " & CrLf
                    End If
                    ' Indent width is OrderLevel plus the row's level minus 1. For example,
                    ' OrderLevel 2 and MAX(oulLevel) 3 give 4 full-width spaces; a NULL level
                    ' counts as 0.
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & "+(ISNULL(MAX(oulLevel),0))-1)+" & CrLf
                End If

                If CodeVerFlag Then
                    ' Prefixes the label with the outlay year in parentheses only when that year
                    ' differs from the row's latest acmYear.
                    GetGroupOrder_SQL &= "          (CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" & CrLf
                End If

                ' The label is the last two characters of the code followed by the alias, or the
                ' name when no alias exists.
                GetGroupOrder_SQL &= "          RIGHT(oulOutlayCode,2)+"
                GetGroupOrder_SQL &= "          MAX(ISNULL(oulAliasName,oulOutlayName))" & CrLf

            Case "計"
                If OutlayKind < 9 Then
                    If OutlayKind = 1 Then
                        GetGroupOrder_SQL &= "     WHEN GROUPING(CP.plnPlanCode)=0 and CP.plnPlanCode IS NOT NULL THEN " & CrLf
                    Else
                        GetGroupOrder_SQL &= "     WHEN CP.plnPlanCode IS NOT NULL THEN " & CrLf
                    End If
                    ' The subtracted offset is SubPlanLevel when it is positive, otherwise 1. For
                    ' example, OrderLevel 2, level 3 and SubPlanLevel 2 give 3 spaces.
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & "+(ISNULL(MAX(CP.plnLevel),0))-" _
                        & IIf(SubPlanLevel > 0, SubPlanLevel, 1) & ")+" & CrLf
                End If

                If CodeVerFlag Then
                    GetGroupOrder_SQL &= "          (CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" & CrLf
                End If

                GetGroupOrder_SQL &= "          RIGHT(CP.plnPlanCode,2)+"
                GetGroupOrder_SQL &= "          MAX(ISNULL(CP.plnAliasName,CP.plnPlanName))" & CrLf

            Case "工"
                If OutlayKind < 9 Then
                    If OutlayKind = 1 Then
                        GetGroupOrder_SQL &= "     WHEN GROUPING(CPA.plnPlanCode)=0 and CPA.plnPlanCode IS NOT NULL THEN " & CrLf
                    Else
                        GetGroupOrder_SQL &= "     WHEN CPA.plnPlanCode IS NOT NULL THEN " & CrLf
                    End If
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & "+(ISNULL(MAX(CPA.plnLevel),0))-1)+" & CrLf
                End If

                If CodeVerFlag Then
                    GetGroupOrder_SQL &= "          (CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" & CrLf
                End If

                GetGroupOrder_SQL &= "          RIGHT(CPA.plnPlanCode,2)+"
                GetGroupOrder_SQL &= "          MAX(ISNULL(CPA.plnAliasName,CPA.plnPlanName))" & CrLf
            Case "承"
                If OutlayKind < 9 Then
                    ' The flat dimensions below use a fixed indent of OrderLevel spaces, because
                    ' they have no level column.
                    GetGroupOrder_SQL &= "     WHEN GROUPING(acvBizCode)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                If CodeVerFlag Then
                    GetGroupOrder_SQL &= "(CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" & CrLf
                End If

                ' TOP 1 keeps the subquery scalar if several rows match. The match is on both the
                ' code version and the business code, and an unmatched code shows the raw code, or
                ' an empty string when that code is null.
                GetGroupOrder_SQL &= "          ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=acvOutlayYear AND Z.BizCode=acvBizCode),ISNULL(acvBizCode,''))" & CrLf

            Case "申"
                If OutlayKind < 9 Then
                    GetGroupOrder_SQL &= "     WHEN GROUPING(acmWorkUnitNo)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                ' Unit labels come from the department table by code alone, with no year filter
                ' and no year-version prefix.
                GetGroupOrder_SQL &= "          ISNULL((SELECT TOP 1 ISNULL(dptAliasName,dptName) FROM codDepartName Z WHERE Z.dptCode=acmWorkUnitNo),ISNULL(acmWorkUnitNo,''))" & CrLf

            Case "預"
                If OutlayKind < 9 Then
                    GetGroupOrder_SQL &= "     WHEN GROUPING(acmBgtUnitNo)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                GetGroupOrder_SQL &= "          ISNULL((SELECT TOP 1 ISNULL(dptAliasName,dptName) FROM codDepartName Z WHERE Z.dptCode=acmBgtUnitNo),ISNULL(acmBgtUnitNo,''))" & CrLf

            Case "門"
                If OutlayKind < 9 Then
                    GetGroupOrder_SQL &= "     WHEN GROUPING(acvAccKind)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                ' Uses the kind name directly, without an alias fallback.
                GetGroupOrder_SQL &= "          ISNULL((SELECT TOP 1 AccKindName FROM codAccKindName Z WHERE Z.AccKind=acvAccKind),ISNULL(acvAccKind,''))" & CrLf

            Case "來"
                If OutlayKind < 9 Then
                    GetGroupOrder_SQL &= "     WHEN GROUPING(acvBgtSourceCode)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                GetGroupOrder_SQL &= "          ISNULL((SELECT TOP 1 ISNULL(orgAliasName,orgName) FROM codBgtOrigin Z WHERE Z.orgCode=acvBgtSourceCode),ISNULL(acvBgtSourceCode,''))" & CrLf

            Case "帳"
                If OutlayKind < 9 Then
                    GetGroupOrder_SQL &= "     WHEN GROUPING(acmTeaCode)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                GetGroupOrder_SQL &= "          ISNULL((SELECT TOP 1 ISNULL(teaAliasName,teaName) FROM codTeamName Z WHERE Z.teaCode=acmTeaCode),ISNULL(acmTeaCode,''))" & CrLf

            Case "年"
                If OutlayKind < 9 Then
                    GetGroupOrder_SQL &= "WHEN GROUPING(acmYear)=0 THEN " & CrLf
                    GetGroupOrder_SQL &= "          REPLICATE('　'," & OrderLevel & ")+" & CrLf
                End If

                ' The year label is the trimmed year followed by the 年度 suffix.
                GetGroupOrder_SQL &= "          LTRIM(acmYear)+'年度'" & CrLf
        End Select

    End Function


End Class
