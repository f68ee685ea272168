' Builds a T-SQL fragment that gives a display label for one level of a grouped report, chosen by
' a one-character key. Each branch emits a WHEN ... THEN clause for use inside a CASE expression,
' followed by an indent, an optional year tag and a code or name expression. The fragment uses
' GROUPING and MAX, so it only fits a GROUP BY query with ROLLUP, CUBE or grouping sets.
' OrderLevel and the row's stored level set the indent depth, and config settings or arguments
' adjust the code shown.
Imports System.Configuration
Imports System.Data.SqlClient
Imports ToolsFun.GeneralFun

Partial Public Class ReportFun
#Region "群組排序"
    ''' <param name="CodeVerFlag">是否顯示編碼版本編號</param>
    Public Shared Function GetGroupOrder_SQL(ByVal OrderStr As String, ByVal OrderLevel As Integer, _
                            Optional ByVal CodeVerFlag As Boolean = False, Optional ByVal OutlayKind As Integer = 1,
                            Optional ByVal SubPlanLevel As Integer = 0) As String
        ' Left as Nothing until a branch appends to it, so a key that matches no case returns
        ' Nothing.
        Dim tmpStr As String
        Select Case OrderStr
            Case "用" '決算年度
                ' When OutlayKind is 9 or more, no WHEN test or indent is emitted, leaving only
                ' the bare label expression.
                If OutlayKind < 9 Then
                    ' Here kind 1 tests only for NOT NULL, while other kinds also require
                    ' GROUPING(...)=0, which keeps only rows where that column is not rolled up.
                    ' The plan branches below use the opposite pairing.
                    If OutlayKind = 1 Then
                        tmpStr += "     WHEN oulOutlayCode IS NOT NULL THEN " + vbCrLf
                    Else
                        tmpStr += "     WHEN GROUPING(oulOutlayCode)=0 and oulOutlayCode IS NOT NULL THEN " + vbCrLf
                    End If
                    ' Indent uses full-width spaces, one per level: OrderLevel 1 with
                    ' MAX(oulLevel) 3 gives 1+3-1 = 3 spaces. A NULL level counts as 0.
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + "+(ISNULL(MAX(oulLevel),0))-1)+" + vbCrLf
                End If
                ' When the row's outlay year differs from the latest report year, a '(year年度)' tag
                ' goes before the code.
                If CodeVerFlag Then
                    tmpStr += "          (CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" + vbCrLf
                End If
                ' Appending "" turns a missing setting into an empty string, which Val reads as 0.
                Dim ShowOulCodeLenFromRight As Integer = Val(ConfigurationManager.AppSettings("ShowOulCodeLenFromRight") & "")
                ' Zero, whether the setting is missing, blank or non-numeric, falls back to the
                ' last 2 characters of the code. A setting of 4 gives RIGHT(oulOutlayCode,4).
                If ShowOulCodeLenFromRight = 0 Then ShowOulCodeLenFromRight = 2
                tmpStr += "          RIGHT(oulOutlayCode," & ShowOulCodeLenFromRight & ")+"
                tmpStr += "          MAX(ISNULL(oulAliasName,oulOutlayName))" + vbCrLf
            Case "計" '計畫
                If OutlayKind < 9 Then
                    If OutlayKind = 1 Then
                        tmpStr += "     WHEN GROUPING(CP.plnPlanCode)=0 and CP.plnPlanCode IS NOT NULL THEN " + vbCrLf
                    Else
                        tmpStr += "     WHEN CP.plnPlanCode IS NOT NULL THEN " + vbCrLf
                    End If
                    ' Subtracts SubPlanLevel when it is positive, otherwise 1. For example,
                    ' OrderLevel 1 with plnLevel 3 and SubPlanLevel 2 gives 1+3-2 = 2 spaces.
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + "+(ISNULL(MAX(CP.plnLevel),0))-" & IIf(SubPlanLevel > 0, SubPlanLevel, 1) & ")+" + vbCrLf
                End If
                If CodeVerFlag Then
                    tmpStr += "          (CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" + vbCrLf
                End If
                tmpStr += "          RIGHT(CP.plnPlanCode,2)+"
                tmpStr += "          MAX(ISNULL(CP.plnAliasName,CP.plnPlanName))" + vbCrLf
            Case "工" '工作計畫
                If OutlayKind < 9 Then
                    If OutlayKind = 1 Then
                        tmpStr += "     WHEN GROUPING(CPA.plnPlanCode)=0 and CPA.plnPlanCode IS NOT NULL THEN " + vbCrLf
                    Else
                        tmpStr += "     WHEN CPA.plnPlanCode IS NOT NULL THEN " + vbCrLf
                    End If
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + "+(ISNULL(MAX(CPA.plnLevel),0))-1)+" + vbCrLf
                End If
                If CodeVerFlag Then
                    tmpStr += "          (CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" + vbCrLf
                End If
                tmpStr += "          RIGHT(CPA.plnPlanCode,2)+"
                tmpStr += "          MAX(ISNULL(CPA.plnAliasName,CPA.plnPlanName))" + vbCrLf
            Case "承" '承辦單位
                If OutlayKind < 9 Then
                    ' Unit-type levels use a fixed indent of OrderLevel spaces, because no stored
                    ' level depth is used here.
                    tmpStr += "     WHEN GROUPING(acvBizCode)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                If CodeVerFlag Then
                    tmpStr += "(CASE WHEN acvOutlayYear<>MAX(acmYear) THEN '('+LTRIM(acvOutlayYear)+'年度)' ELSE '' END)+" + vbCrLf
                End If
                ' Looks up the alias, or else the name, for this year's code version. It falls
                ' back to the raw code, and then to '' when the code is NULL.
                tmpStr += "          ISNULL((SELECT TOP 1 ISNULL(bizAliasName,BizName) FROM codBizName Z WHERE Z.codCodeVer=acvOutlayYear AND Z.BizCode=acvBizCode),ISNULL(acvBizCode,''))" + vbCrLf
            Case "申" '申請單位
                If OutlayKind < 9 Then
                    tmpStr += "     WHEN GROUPING(acmWorkUnitNo)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                ' The department lookup has no year filter and no CodeVerFlag tag, and the same
                ' holds for the branches that follow.
                tmpStr += "          ISNULL((SELECT TOP 1 ISNULL(dptAliasName,dptName) FROM codDepartName Z WHERE Z.dptCode=acmWorkUnitNo),ISNULL(acmWorkUnitNo,''))" + vbCrLf
            Case "預" '預算單位
                If OutlayKind < 9 Then
                    tmpStr += "     WHEN GROUPING(acmBgtUnitNo)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                tmpStr += "          ISNULL((SELECT TOP 1 ISNULL(dptAliasName,dptName) FROM codDepartName Z WHERE Z.dptCode=acmBgtUnitNo),ISNULL(acmBgtUnitNo,''))" + vbCrLf
            Case "門" '門號分類
                If OutlayKind < 9 Then
                    tmpStr += "     WHEN GROUPING(acvAccKind)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                tmpStr += "          ISNULL((SELECT TOP 1 AccKindName FROM codAccKindName Z WHERE Z.AccKind=acvAccKind),ISNULL(acvAccKind,''))" + vbCrLf
            Case "來" '作業基金來源
                If OutlayKind < 9 Then
                    tmpStr += "     WHEN GROUPING(acvBgtSourceCode)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                tmpStr += "          ISNULL((SELECT TOP 1 ISNULL(orgAliasName,orgName) FROM codBgtOrigin Z WHERE Z.orgCode=acvBgtSourceCode),ISNULL(acvBgtSourceCode,''))" + vbCrLf
            Case "帳" '帳務單位
                If OutlayKind < 9 Then
                    tmpStr += "     WHEN GROUPING(acmTeaCode)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                tmpStr += "          ISNULL((SELECT TOP 1 ISNULL(teaAliasName,teaName) FROM codTeamName Z WHERE Z.teaCode=acmTeaCode),ISNULL(acmTeaCode,''))" + vbCrLf
            Case "年" '年度
                If OutlayKind < 9 Then
                    tmpStr += "WHEN GROUPING(acmYear)=0 THEN " + vbCrLf
                    tmpStr += "          REPLICATE('　'," + CStr(OrderLevel) + ")+" + vbCrLf
                End If
                ' The year label is the trimmed year followed by the suffix 年度.
                tmpStr += "          LTRIM(acmYear)+'年度'" + vbCrLf
        End Select
        ' The caller receives the fragment text as is, with each section ending in a CRLF.
        Return tmpStr
    End Function
#End Region

End Class
