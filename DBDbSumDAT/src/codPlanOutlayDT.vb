' Turns the SQL built by codPlanOutlay into plan and outlay code tables or single names, running
' each query through GetDbTable or GetDbVal on the caller's optional connection. The two
' account-mapping methods first query the year-and-department mapping and then fall back to the
' plain code definitions. GetAccOutlayCodeDT keeps session key _actAccCodeFlag: once it is 0,
' later calls skip the mapping query and run only the plain outlay query. All members are Shared,
' and that session value is the only state they share.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun

Public Class codPlanOutlayDT

    '新增一模型(以前都是用GetDataTable，此处增加另一模型)
    Public Shared Function GetOutlayCodeDT( _
        Optional ByVal LevelStr As String = Nothing, _
        Optional ByVal DateStr As String = Nothing, _
        Optional ByVal oulYear As Integer = Nothing, _
        Optional ByVal Code As String = Nothing, _
        Optional ByVal SelectField As String = Nothing, _
        Optional ByVal Filter As String = Nothing, _
        Optional ByVal GetFlag As Integer = 2, _
        Optional ByVal FullNameFlag As Boolean = True, _
        Optional ByVal JoinCodeFlag As String = ":", _
            Optional ByRef Conn As SqlClient.SqlConnection = Nothing _
        ) As DataTable
        '可获得子编码
        Dim SQL As String = codPlanOutlay.GetOutlayCodeSQL( _
            LevelStr, DateStr, oulYear, _
            Code, SelectField, Filter, _
            GetFlag, FullNameFlag, JoinCodeFlag, Nothing, Nothing _
        )
        ' The built SQL already ends in ORDER BY 1, which sorts on the first selected column.
        Return GetDbTable(SQL, Nothing, Conn, Nothing, -1)
    End Function

    '新增一模型(以前都是用GetDataTable，此处增加另一模型)
    Public Shared Function GetPlanCodeDT( _
        Optional ByVal LevelStr As String = Nothing, _
        Optional ByVal DateStr As String = Nothing, _
        Optional ByVal oulYear As Integer = Nothing, _
        Optional ByVal Code As String = Nothing, _
        Optional ByVal SelectField As String = Nothing, _
        Optional ByVal Filter As String = Nothing, _
        Optional ByVal GetFlag As Integer = 1, _
        Optional ByVal FullNameFlag As Boolean = False, _
        Optional ByVal JoinCodeFlag As String = ":", _
            Optional ByRef Conn As SqlClient.SqlConnection = Nothing _
        ) As DataTable
        '可获得子编码
        Dim SQL As String = codPlanOutlay.GetPlanCodeSQL( _
            LevelStr, DateStr, oulYear, _
            Code, SelectField, Filter, _
            GetFlag, FullNameFlag, JoinCodeFlag, "0" _
        ) & " ORDER BY 1"
        ' The sort is added here because this caller appends ORDER BY 1 to what GetPlanCodeSQL
        ' returns; rows come back ordered by the first selected column.
        Return GetDbTable(SQL, Nothing, Conn, Nothing, -1)
    End Function

    '从符合条件的年度优先获取科目定义关系（包含支出科目层次名称）
    Public Shared Function GetAccPlanCodeDT( _
        Optional ByVal DepCode As String = Nothing, _
        Optional ByVal TeamKind As String = Nothing, _
        Optional ByVal OutlayCode As String = Nothing, _
        Optional ByVal LevelStr As String = Nothing, _
        Optional ByVal DateStr As String = Nothing, _
        Optional ByVal oulYear As Integer = Nothing, _
        Optional ByVal Code As String = Nothing, _
        Optional ByVal SelectField As String = Nothing, _
        Optional ByVal Filter As String = Nothing, _
        Optional ByVal GetFlag As Integer = 1, _
        Optional ByVal FullNameFlag As Boolean = False, _
        Optional ByVal JoinCodeFlag As String = ":", _
            Optional ByRef Conn As SqlClient.SqlConnection = Nothing _
        ) As DataTable
        '优先获取指定年度与单位匹配的科目对应关系
        Dim SQL As String = codPlanOutlay.GetAccPlanCodeSQL( _
        DepCode, TeamKind, OutlayCode, _
        LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, "0" _
        ) & " ORDER BY 1"
        ' Assigning to the function name sets the return value but lets the fallback check below
        ' replace it.
        GetAccPlanCodeDT = GetDbTable(SQL, Nothing, Conn, Nothing, -1)

        '当获取不到科目对应关系时，取基本支出科目定义表，获取不同年度的定义内容
        If GetAccPlanCodeDT IsNot Nothing AndAlso GetAccPlanCodeDT.Rows.Count = 0 Then
            ' The fallback runs only when the first query gave a table with zero rows; a Nothing
            ' table is returned unchanged. It reuses the same arguments except DepCode, TeamKind
            ' and OutlayCode.
            SQL = codPlanOutlay.GetPlanCodeSQL( _
            LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag, "0" _
            ) & " ORDER BY 1"
            GetAccPlanCodeDT = GetDbTable(SQL, Nothing, Conn, Nothing, -1)
        End If
    End Function


    '从符合条件的年度优先获取科目定义关系（包含支出科目层次名称）
    Public Shared Function GetAccOutlayCodeDT( _
        Optional ByVal DepCode As String = Nothing, _
        Optional ByVal TeamKind As String = Nothing, _
        Optional ByVal PlanCode As String = Nothing, _
        Optional ByVal LevelStr As String = Nothing, _
        Optional ByVal DateStr As String = Nothing, _
        Optional ByVal oulYear As Integer = Nothing, _
        Optional ByVal Code As String = Nothing, _
        Optional ByVal SelectField As String = Nothing, _
        Optional ByVal Filter As String = Nothing, _
        Optional ByVal GetFlag As Integer = 2, _
        Optional ByVal FullNameFlag As Boolean = True, _
        Optional ByVal JoinCodeFlag As String = ":", _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing, _
            Optional ByRef Conn As SqlClient.SqlConnection = Nothing _
        ) As DataTable
        ' SQL is set only on the fallback path.
        Dim SQL As String = Nothing
        ' The mapping query runs on the first call in a session (flag unset) or while the stored
        ' flag is above 0; a stored 0 skips it, leaving the result Nothing so the fallback below
        ' runs.
        If HttpContext.Current.Session("_actAccCodeFlag") Is Nothing OrElse HttpContext.Current.Session("_actAccCodeFlag") > 0 Then
            '优先获取指定年度与单位匹配的科目对应关系
            GetAccOutlayCodeDT = GetDbTable(codPlanOutlay.GetAccOutlayCodeSQL( _
            DepCode, TeamKind, PlanCode, _
            LevelStr, DateStr, oulYear, Code, SelectField, Filter, GetFlag, FullNameFlag, JoinCodeFlag _
            , parWhereTxt, parOrderTxt), Nothing, Conn, Nothing, -1)
        End If

        '当获取不到科目对应关系时，取基本支出科目定义表，获取不同年度的定义内容
        If GetAccOutlayCodeDT Is Nothing OrElse GetAccOutlayCodeDT.Rows.Count = 0 Then
            ' With no year given and a non-empty separator, a year is taken from the code text,
            ' trying Code before PlanCode. A value is used only when it contains JoinCodeFlag.
            If oulYear = 0 AndAlso JoinCodeFlag <> "" Then
                Dim intPlan As Integer = 0
                If Not (Code = Nothing OrElse Code.IndexOf(JoinCodeFlag) < 0) Then
                    ' Whatever number atoi reads from Code becomes the candidate year.
                    intPlan = atoi(Code)
                ElseIf Not (PlanCode = Nothing OrElse PlanCode.IndexOf(JoinCodeFlag) < 0) Then
                    intPlan = atoi(PlanCode)
                End If
                ' A zero reading leaves oulYear at 0, so the working year is used below.
                If intPlan <> 0 Then oulYear = intPlan
            End If
            ' The flag is worked out once per session; later calls reuse it even when they ask for
            ' another year.
            If HttpContext.Current.Session("_actAccCodeFlag") Is Nothing Then
                ' GetWorkCYear supplies the year when neither the arguments nor the codes gave
                ' one.
                If oulYear = 0 Then oulYear = GetWorkCYear(Nothing, 0)
                ' Appending "" turns a missing row into an empty string, which Val reads as 0. The
                ' flag therefore holds the matching accCodeVer when actAccCode has a row for that
                ' year, and 0 when it has none.
                HttpContext.Current.Session("_actAccCodeFlag") = Val(GetDbVal("Select Top 1 accCodeVer From actAccCode Where accCodeVer=" & oulYear, Nothing, Nothing, Nothing, -1) & "")
            End If
            ' Only a 0 flag leads to the plain outlay query; a positive flag with an empty mapping
            ' result returns that empty table.
            If HttpContext.Current.Session("_actAccCodeFlag") = 0 Then
                SQL = codPlanOutlay.GetOutlayCodeSQL( _
                LevelStr, DateStr, oulYear, _
                Code, SelectField, Filter, _
                GetFlag, FullNameFlag, JoinCodeFlag, parWhereTxt, parOrderTxt _
                )
                ' Unlike GetOutlayCodeDT, this path passes parWhereTxt and parOrderTxt on to the
                ' SQL builder.
                GetAccOutlayCodeDT = GetDbTable(SQL, Nothing, Conn, Nothing, -1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up one plan name for Code. It asks GetPlanCodeSQL for A.plnPlanName with GetFlag 0 and
    ''' no level, date or filter.
    ''' </summary>
    Public Shared Function GetPlanName(ByVal Code As String, _
            Optional ByVal oulYear As Integer = Nothing, _
            Optional ByVal FullNameFlag As Boolean = False, _
            Optional ByVal JoinCodeFlag As String = ":", _
            Optional ByRef Conn As SqlClient.SqlConnection = Nothing _
        ) As String
        ' In Visual Basic an empty string equals Nothing, so both "" and Nothing return Nothing
        ' without touching the database.
        If Code = Nothing Then Return Nothing
        Dim SQL As String = codPlanOutlay.GetPlanCodeSQL( _
            Nothing, Nothing, oulYear, _
            Code, "A.plnPlanName", Nothing, _
            0, FullNameFlag, JoinCodeFlag, "0" _
        )
        ' The value from GetDbVal is returned as the name.
        Return GetDbVal(SQL, Nothing, Conn, Nothing, -1)
    End Function

    ''' <summary>
    ''' Looks up one outlay name for Code through GetOutlayCodeSQL, selecting A.oulOutlayName with
    ''' GetFlag 0.
    ''' </summary>
    Public Shared Function GetOutlayName(ByVal Code As String, _
            Optional ByVal oulYear As Integer = Nothing, _
            Optional ByVal FullNameFlag As Boolean = False, _
            Optional ByVal JoinCodeFlag As String = ":", _
            Optional ByRef Conn As SqlClient.SqlConnection = Nothing _
        ) As String
        ' An empty or Nothing Code returns Nothing before any query.
        If Code = Nothing Then Return Nothing
        ' Nothing is passed for both trailing builder arguments, as in GetOutlayCodeDT.
        Dim SQL As String = codPlanOutlay.GetOutlayCodeSQL( _
            Nothing, Nothing, oulYear, _
            Code, "A.oulOutlayName", Nothing, _
            0, FullNameFlag, JoinCodeFlag, Nothing, Nothing _
        )
        ' The value from GetDbVal is returned as the name.
        Return GetDbVal(SQL, Nothing, Conn, Nothing, -1)
    End Function

End Class
