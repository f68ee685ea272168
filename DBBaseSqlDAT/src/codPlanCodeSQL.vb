Imports ToolsFun.WebDateFun
Imports ToolsFun.StrFun

''' <summary>
''' Builds, but does not run, a SELECT string listing plan codes that actVisa rows point to, through
''' actMain, when the entry year is above the outlay year. Joins are added first: A, then B for
''' descendants and C for the parent. Then every filter goes into one string, FltStr. That string
''' forms the WHERE clause, and for GetFlag 2 it is reused against B. Nothing and "" both count as
''' absent.
''' </summary>
Public Class codPlanCodeSQL
    '取得前次计划SQL(GetFlag: 0.只取最最下层 1.下层（默认） 2.所有)
    Public Shared Function GetPreviousPlanCodeSQL(
                                Optional ByVal WorkYear As Integer = 0,
                                Optional ByVal DepCode As String = Nothing, 
                                Optional ByVal TeamKind As String = Nothing, 
                                Optional ByVal OutlayCode As String = Nothing,
                                Optional ByVal LevelStr As String = Nothing,
                                Optional ByVal DateStr As String = Nothing,
                                Optional ByVal oulYear As Integer = 0, 
                                Optional ByVal Code As String = Nothing, 
                                Optional ByVal SelectField As String = Nothing,
                                Optional ByVal Filter As String = Nothing, 
                                Optional ByVal GetFlag As Integer = 1, 
                                Optional ByVal FullNameFlag As Boolean = False,
                                Optional ByVal JoinCodeFlag As String = ":") As String

        '计划编号加上项目编号一起出力的时候用于关键字段分割
        Dim SqlStr As String
        '所选定字段、都可以、当中没又设定计划单位的时候、
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            ' A SelectField not starting with a comma replaces the whole column list, and no
            ' Code/Name pair is produced. One starting with a comma is appended after Name.
            SqlStr = "SELECT " + SelectField
        Else
            '加上指定的文字为关键区切
            If JoinCodeFlag <> "" Then
                ' With a flag, version 12, plan 0101 and ":" give Code "12:0101" and Name "0101
                ' (12年度)" plus the plan name.
                SqlStr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                SqlStr = "SELECT DISTINCT "
            End If
            '带全称的时候加上最一层计划名称
            If FullNameFlag Then
                SqlStr = SqlStr + "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                SqlStr = SqlStr + "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            '特殊字段
            If SelectField <> Nothing Then SqlStr = SqlStr + SelectField
        End If
        ' A visa outlay year of 0 or an empty visa plan code matches any plan. Otherwise the plan
        ' code must be a prefix of the visa's code.
        SqlStr = SqlStr + " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A" _
                      & " ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B matches any longer code in the same version that starts with A's code. An A row
            ' with no B match therefore has no children.
            SqlStr += " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' When atoi gives a nonzero level, that level is a minimum. Otherwise LevelStr is
                ' inserted as raw comparison text.
                If atoi(LevelStr) <> 0 Then
                    SqlStr += " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    SqlStr += " AND A.plnLevel " + LevelStr + " "
                End If
            End If
        End If
        '关系表加上最一层计划名称
        If FullNameFlag Then
            SqlStr += " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        '条件
        Dim FltStr As String = ""
        If JoinCodeFlag <> "" Then
            Dim tmpYear As Integer = 0
            ' If Code or OutlayCode contains the flag, the number atoi reads from it overrides
            ' oulYear.
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = atoi(OutlayCode)
            End If
            if tmpYear <> 0 then oulYear = tmpYear 
        End If
        '年度
        if WorkYear = 0 then WorkYear =  GetWorkCYear(DateStr)
        FltStr = " W.acmYear=" & WorkYear
        If oulYear <> 0 Then FltStr += " AND A.codCodeVer=" & oulYear
        '时点
        If DateStr <> Nothing Then
            Dim StartDate As String
            Dim EndDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim tmp As String() = DateStr.Split(",")
                StartDate = StrToDate(tmp(0), 1)
                EndDate = StrToDate(tmp(1), 31)
            Else
                StartDate = StrToDate(DateStr, 1)
                EndDate = StrToDate(DateStr, 31)
            End If
            ' A plan counts if it was created by the end date and is either not stopped or stopped
            ' after the start date.
            FltStr = FltStr + "  AND (ISNULL( A.plnCreateDate,'')<='" & EndDate.Replace("'", "''") & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & StartDate.Replace("'", "''") & "')) "
        End If
        '计划部分
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ' Only the text after the flag becomes the LIKE pattern, with quotes doubled. The
                ' caller supplies any % wildcards.
                FltStr = FltStr + " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                FltStr = FltStr + " AND A.plnPlanCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                FltStr += " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                FltStr += " AND A.plnLevel " + LevelStr + " "
            End If
        End If
        '部署单位部分
        If DepCode <> Nothing Then
            ' The budget unit is used, falling back to the work unit when the budget unit is null
            ' or empty.
            FltStr += " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"
        End If
        '项目部分
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                FltStr += " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                FltStr += " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If
        If Filter <> Nothing Then FltStr = FltStr + " AND " & Filter
        If FltStr <> Nothing Then
            SqlStr = SqlStr & " WHERE (" + FltStr + ")"
        Else
            SqlStr = SqlStr + " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            ' Rewriting " A." to " B." adds rows whose descendant B meets the same filters.
            SqlStr = SqlStr + " OR (" + FltStr.Replace(" A.", " B.") + ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' This keeps leaves, and with FullNameFlag also any plan that has a parent.
                SqlStr += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                SqlStr += " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return SqlStr
    End Function
End Class
