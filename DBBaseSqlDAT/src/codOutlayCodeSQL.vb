Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports System.Data.SqlClient
Imports ToolsFun

'****************************************************
' DAT name: codOutlayCode
' Description : 科目
'****************************************************
Public Class codOutlayCodeSQL

    Public Shared Function GetOutlayCodeDataSql() As String
        Dim sql As String
        Return sql
    End Function


    ''' <summary>
    ''' Builds, as text, a query for outlay codes referenced by earlier-year spending or budget rows
    ''' of a work year (W), each returned as Code and Name. GetFlag picks which rows are returned: 0
    ''' adds no child test, 1 keeps codes without children, and 2 also admits codes whose child
    ''' meets the filter. Most values are inlined as literals, with single quotes doubled.
    ''' </summary>
    Public Shared Function GetPreviousOulCodeSQL(Optional ByVal WorkYear As Integer = 0, Optional ByVal DepCode As String = Nothing, _
                                       Optional ByVal TeamKind As String = Nothing, _
                                       Optional ByVal OutlayCode As String = Nothing, _
                                       Optional ByVal LevelStr As String = Nothing, _
                                       Optional ByVal DateStr As String = Nothing, _
                                       Optional ByVal oulYear As Integer = 0, _
                                       Optional ByVal Code As String = Nothing, _
                                       Optional ByVal SelectField As String = Nothing, _
                                       Optional ByVal Filter As String = Nothing, _
                                       Optional ByVal GetFlag As Integer = 1, _
                                       Optional ByVal FullNameFlag As Boolean = False, _
                                       Optional ByVal JoinCodeFlag As String = ":") As String
        Dim sql, ExistFilter As String

        ' A SelectField that does not start with "," replaces the whole select list; one that
        ' starts with "," is appended after the default Code and Name columns.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            sql = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' Prefixes Code with the code version and the join flag, so with the default flag,
                ' version V and code X yield "V:X". Doubling the quotes keeps the flag inside the
                ' SQL literal.
                sql = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag.Replace("'", "''") & "'+"
            Else
                sql = "SELECT DISTINCT "
            End If

            ' With FullNameFlag, the name is led by the parent's name from join C whenever a
            ' parent exists.
            If FullNameFlag Then
                sql = sql & "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                sql = sql & "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If

            If SelectField <> Nothing Then
                sql = sql & SelectField
            End If
        End If

        ' When WorkYear is 0, the year comes from DateStr through WebDateFun.GetWorkCYear.
        sql = sql & " FROM  ( " & vbCrLf & _
                    "       " & GetBasePreviousSql(CInt(IIf(WorkYear = 0, WebDateFun.GetWorkCYear(DateStr, 0), WorkYear))) & vbCrLf & _
                    "       ) W " & vbCrLf

        ' A W row with year 0 matches every version, and a W row with an empty code matches every
        ' code. Otherwise A joins each code of the same version that W's code starts with, so a W
        ' code and all its prefix codes are returned.
        sql = sql & " JOIN codOutlayCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"

        If GetFlag > 0 Then
            ' B is any code of the same version that extends A's code by at least one character,
            ' that is, a descendant. The GetFlag 1 and 2 conditions below rely on this join.
            sql = sql & " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"

            If LevelStr <> Nothing Then
                ' A LevelStr that StrFun.atoi reads as non-zero becomes a minimum level. Otherwise
                ' it is appended verbatim and must carry its own comparison operator.
                If StrFun.atoi(LevelStr) <> 0 Then
                    sql = sql & " AND A.oulLevel >=" & StrFun.atoi(LevelStr) & " "
                Else
                    sql = sql & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If

        If FullNameFlag Then
            ' C is the direct parent: a prefix of A's code exactly one level up.
            sql = sql & " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If

        ExistFilter = ""

        If JoinCodeFlag <> "" Then
            Dim oulCode As Integer = 0

            ' When Code or OutlayCode carries the join flag, as values from this query's own Code
            ' column do, the number StrFun.atoi reads from it replaces oulYear. This restricts A
            ' to that version.
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                oulCode = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                oulCode = StrFun.atoi(OutlayCode)
            End If

            If oulCode <> 0 Then oulYear = oulCode
        End If

        If WorkYear = 0 Then
            WorkYear = WebDateFun.GetWorkCYear(DateStr, 0)
        End If

        ' ExistFilter always starts with the year condition, so the WHERE below always carries it.
        ExistFilter = " W.acmYear=" & WorkYear

        If oulYear <> 0 Then
            ExistFilter = ExistFilter & " AND A.codCodeVer=" & oulYear
        End If


        ' A "start,end" value sets both ends of the range, while a single value feeds d1 and d2
        ' from the same text. Codes pass when they were created by d2 and either are not flagged
        ' 'Y' or stopped after d1.
        If DateStr <> Nothing Then
            Dim d1, d2 As String

            If DateStr.IndexOf(",") >= 0 Then
                Dim ds() As String = DateStr.Split(","c)

                d1 = WebDateFun.StrToDate(ds(0), 1)
                d2 = WebDateFun.StrToDate(ds(1), 31)
            Else
                d1 = WebDateFun.StrToDate(DateStr, 1)
                d2 = WebDateFun.StrToDate(DateStr, 31)
            End If

            ExistFilter = ExistFilter & "  AND (ISNULL( A.oulCreateDate,'')" & "<=" & "'" & d2 & "' AND ( ISNULL(A.oulStopFlag,'')" & "<>" & "'Y' OR A.joulStopDate>'" & d1 & "')) "
        End If

        If Code <> Nothing Then
            ' Only the text after the join flag is used in Like, so "V:X" filters on X. The caller
            ' may include "%" wildcards.
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ExistFilter = ExistFilter & " AND A.oulOutlayCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                ExistFilter = ExistFilter & " AND A.oulOutlayCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                ExistFilter = ExistFilter & " AND A.oulLevel >=" & StrFun.atoi(LevelStr) & " "
            Else
                ExistFilter = ExistFilter & " AND A.oulLevel " & LevelStr & " "
            End If
        End If

        If DepCode <> Nothing Then
            ' Matches the budget unit, or the work unit when the budget unit is empty or null.
            ExistFilter = ExistFilter & " AND (IsNull(NullIF(w.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"
        End If

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                ExistFilter = ExistFilter & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                ExistFilter = ExistFilter & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If

        If Filter <> Nothing Then
            ' Filter is appended raw after AND, so it must be a complete condition.
            ExistFilter = ExistFilter & " AND " & Filter
        End If

        If ExistFilter <> Nothing Then
            ' The parentheses keep the whole filter as one term for the OR that is added when
            ' GetFlag is 2.
            sql = sql & " WHERE (" & ExistFilter & ")"
        Else
            sql = sql & " WHERE 1=1 "
        End If

        If GetFlag = 2 Then
            ' Renaming " A." to " B." repeats the filter against the child join, so a code is also
            ' returned when one of its descendants meets the conditions.
            sql = sql & " OR (" & ExistFilter.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            ' Keeps only leaf codes; with FullNameFlag, codes that have a parent pass too.
            If FullNameFlag Then
                sql = sql & " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                sql = sql & " AND B.oulOutlayCode IS NULL"
            End If
        End If

        sql = sql & " Order By 1 "

        Return sql
    End Function

    ''' <summary>
    ''' Wraps GetBasePreviousSql in a distinct select so it can be queried as the derived table DS.
    ''' </summary>
    Public Shared Function GetBasePreviousData(ByVal parAcmYear As Integer)
        Return " Select Distinct " & vbCrLf & _
           "               *    " & vbCrLf & _
           "           From (  " & vbCrLf & _
           "                " & GetBasePreviousSql(parAcmYear) & vbCrLf & _
           "                 ) DS "
    End Function

    ''' <summary>
    ''' Unions visa rows joined to their main record with budget rows of parAcmYear, in both cases
    ''' only where the outlay year is earlier than that year. Union removes duplicate rows and takes
    ''' its column names from the first Select. The budget unit falls back to the work unit when it
    ''' is null.
    ''' </summary>
    Public Shared Function GetBasePreviousSql(ByVal parAcmYear As Integer)
        Return "                Select " & vbCrLf & _
              "                      IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf & _
              "                    , IsNull(M.acmWorkUnitNo,'') As acmWorkUnitNo " & vbCrLf & _
              "                    , V.acvOutlayYear, V.acvPlanCode, V.acvOutlayCode " & vbCrLf & _
              "                    , V.acvBizCode, V.acvBgtSourceCode, V.acvAccKind, V.acmYear " & vbCrLf & _
              "                From actVisa V Join actMain M On M.acmYear=" & parAcmYear & " And M.acmYear=V.acmYear and M.acmNo=V.acmNo And V.acvOutlayYear < V.acmYear " & vbCrLf & _
              "                Union      " & vbCrLf & _
              "                Select    " & vbCrLf & _
              "                      B.bgtDepCode As acmBgtUnitNo, IsNull(B.bgtWorkUnitNo, B.bgtDepCode) As acmWorkUnitNo " & vbCrLf & _
              "                    , B.bgtOutlayYear As acvOutlayYear, B.bgtPlanCode As acvPlanCdoe, B.bgtOutlayCode As acvOutlayCode " & vbCrLf & _
              "                    , B.bgtBizCode As acvBizCode, B.bgtBgtSourceCode As acvBgtSourceCode, B.BgtAccKind As acvAccKind, B.bgtYear As acmYear " & vbCrLf & _
              "                From bgtBudget B " & vbCrLf & _
              "                Where B.bgtYear =" & parAcmYear & " And B.bgtOutlayYear < B.bgtYear " & vbCrLf
    End Function
End Class
