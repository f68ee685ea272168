Imports ToolsFun.DbClass
Imports ToolsFun
Imports DB.ActBaseSQL.DAT
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.StrFun


Partial Public Class ReportFun

    ''' <summary>
    ''' 取得核定預算金額表
    ''' </summary>
    ''' <param name="acmYear">指定的預算年度</param>
    ''' <param name="acmTeaCode">指定的單位代碼(只含一層),若是含底下的單位,請在acmTeaCode加%在最後</param>
    ''' <param name="acvBgtSourceCode">經費來源</param>
    ''' <param name="acvAccKind">預算科目; 空白取全部 例如 DA</param>
    ''' <param name="acmBgtUnitNo">預算用途別代碼,含底下的單位</param>
    ''' <param name="acmWorkUnitNo">作業用途別代碼,含底下的單位</param>
    ''' <param name="plnPlanCode">計畫代碼,只找最下層的計畫</param>
    ''' <param name="oulOutlayCode">分支計畫代碼</param>
    ''' <param name="SelectField">傳回欄位</param>
    ''' <param name="JoinMainFlag">是否要將預算彙總檔與基本資料檔銜接</param>
    ''' <param name="Filter">過濾條件</param>
    ''' <param name="SQL">傳回SQL字串函數</param>
    ''' <param name="Params">傳參數變數 </param>
    ''' <param name="OwnDataKind">0:主旨, 1:附加檔, 2:附加檔下</param>
    ''' <returns>傳回DataTable</returns>
    Public Shared Function GetBudgetDT(Optional ByVal EDateStr As String = Nothing _
                             , Optional ByVal SDateStr As String = Nothing _
                             , Optional ByVal EMonth As Integer = -1 _
                             , Optional ByVal SMonth As Integer = -1 _
                             , Optional ByVal acmYear As Integer = 0 _
                             , Optional ByVal acmTeaCode As String = Nothing _
                             , Optional ByVal acvOutlayYear As Integer = 0 _
                             , Optional ByVal acvBgtSourceCode As String = Nothing _
                             , Optional ByVal acvAccKind As String = Nothing _
                             , Optional ByVal acmBgtUnitNo As String = Nothing _
                             , Optional ByVal acmWorkUnitNo As String = Nothing _
                             , Optional ByVal acvBizCode As String = Nothing _
                             , Optional ByVal plnPlanCode As String = Nothing _
                             , Optional ByVal oulOutlayCode As String = Nothing _
                             , Optional ByVal SelectField As String = Nothing _
                             , Optional ByVal JoinMainFlag As Boolean = False _
                             , Optional ByVal Filter As String = Nothing _
                             , Optional ByRef SQL As String = Nothing _
                             , Optional ByRef Params As IDataParameterCollection = Nothing _
                             , Optional ByVal OwnDataKind As Integer = 0 _
                             , Optional plnLevel As Integer = 0 _
                             , Optional oulLevel As Integer = 0 _
                             , Optional teaLevel As Integer = 0 _
                             , Optional ByRef Conn As SqlConnection = Nothing _
                             ) As System.Data.DataTable
        ' LocalFlag records whether this call owns the parameter collection. A caller that passes
        ' its own Params gets the parameters added to that collection and the SQL text back
        ' through SQL, and the method returns Nothing. A caller that passes none gets the query
        ' run here.
        Dim LocalFlag As Boolean
        If Params Is Nothing Then
            LocalFlag = True
            Params = New ToolsFun.DbClass.ParameterCollection
        Else
            LocalFlag = False
        End If

        ' EDate and SDate start as Nothing. The later tests use <> Nothing, which in VB also
        ' treats an empty string as Nothing, so a date that converts to "" binds no parameter.
        Dim EDate, SDate As String
        Dim myPar As IDataParameter
        Dim CodeYear As Integer

        ' The months default to -1. Only positive values bind @SMonth or @EMonth, so 0 adds no
        ' month parameter either.
        If SMonth > 0 Then
            myPar = New SqlParameter("@SMonth", SqlDbType.SmallInt, 0)
            myPar.Value = SMonth
            Params.Add(myPar)
        End If
        If EMonth > 0 Then
            myPar = New SqlParameter("@EMonth", SqlDbType.SmallInt, 0)
            myPar.Value = EMonth
            Params.Add(myPar)
        End If
        If SDateStr IsNot Nothing Then
            ' Only SDateStr is converted here. The resulting string is bound as the DateTime value
            ' of @SDate.
            SDate = StrToDate(SDateStr, 1)
        End If
        If SDate <> Nothing Then
            myPar = New SqlParameter("@SDate", SqlDbType.DateTime, 0)
            myPar.Value = SDate
            Params.Add(myPar)
        End If
        If EDateStr IsNot Nothing Then
            EDate = StrToDate(EDateStr, 31)
        End If
        If EDate <> Nothing Then
            myPar = New SqlParameter("@EDate", SqlDbType.DateTime, 0)
            myPar.Value = EDate
            Params.Add(myPar)
        End If

        ' An acmYear of -1 asks for the year derived from EDate through GetWorkCYear. The default
        ' 0 binds no @acmYear at all.
        If acmYear = -1 Then
            acmYear = GetWorkCYear(EDate, 0)
        End If
        If acmYear > 0 Then
            myPar = New SqlParameter("@acmYear", SqlDbType.SmallInt, 0)
            myPar.Value = acmYear
            Params.Add(myPar)
        End If

        ' Unlike the two unit numbers below, acmTeaCode is bound exactly as given, and no "%" is
        ' appended.
        If acmTeaCode <> Nothing Then
            myPar = New SqlParameter("@acmTeaCode", SqlDbType.VarChar, 0)
            myPar.Value = acmTeaCode
            Params.Add(myPar)
        End If
        If acvBgtSourceCode <> Nothing Then
            ' A code in the form year:code carries its own outlay year. atoi reads the whole
            ' string, and a positive result replaces acvOutlayYear. Split(":")(1) then keeps only
            ' the piece between the first and second colon. The same handling repeats for the
            ' business, plan and outlay codes in that order, so the last of them with a positive
            ' year wins.
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                CodeYear = atoi(acvBgtSourceCode)
                If CodeYear > 0 Then acvOutlayYear = CodeYear
                acvBgtSourceCode = acvBgtSourceCode.Split(":"c)(1)
            End If
            myPar = New SqlParameter("@acvBgtSourceCode", SqlDbType.VarChar, 0)
            myPar.Value = acvBgtSourceCode
            Params.Add(myPar)
        End If
        If acvAccKind <> Nothing Then
            myPar = New SqlParameter("@acvAccKind", SqlDbType.VarChar, 0)
            myPar.Value = acvAccKind
            Params.Add(myPar)
        End If
        ' A "%" is appended so the bound value can serve as a prefix pattern for this unit and the
        ' units beneath it.
        If acmBgtUnitNo <> Nothing Then
            myPar = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            myPar.Value = acmBgtUnitNo & "%"
            Params.Add(myPar)
        End If
        If acmWorkUnitNo <> Nothing Then
            myPar = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            myPar.Value = acmWorkUnitNo & "%"
            Params.Add(myPar)
        End If
        If acvBizCode <> Nothing Then
            If acvBizCode.IndexOf(":") >= 0 Then
                CodeYear = atoi(acvBizCode)
                If CodeYear > 0 Then acvOutlayYear = CodeYear
                acvBizCode = acvBizCode.Split(":"c)(1)
            End If
            myPar = New SqlParameter("@acvBizCode", SqlDbType.VarChar, 0)
            myPar.Value = acvBizCode
            Params.Add(myPar)
        End If
        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                CodeYear = atoi(plnPlanCode)
                If CodeYear > 0 Then acvOutlayYear = CodeYear
                plnPlanCode = plnPlanCode.Split(":"c)(1)
            End If
            myPar = New SqlParameter("@plnPlanCode", SqlDbType.VarChar, 0)
            myPar.Value = plnPlanCode
            Params.Add(myPar)
        End If
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                CodeYear = atoi(oulOutlayCode)
                If CodeYear > 0 Then acvOutlayYear = CodeYear
                oulOutlayCode = oulOutlayCode.Split(":"c)(1)
            End If
            myPar = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar, 0)
            myPar.Value = oulOutlayCode
            Params.Add(myPar)
        End If
        ' IsNot Nothing is used here, so an empty-string code also triggers the fallback. A -1
        ' outlay year then becomes acmYear when that is positive, and otherwise the year derived
        ' from EDate.
        If acvOutlayYear = -1 AndAlso (plnPlanCode IsNot Nothing OrElse oulOutlayCode IsNot Nothing OrElse acvBizCode IsNot Nothing) Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = GetWorkCYear(EDate, 0)
            End If
        End If
        ' @acvOutlayYear is bound whenever any code is set, even if the year is still 0 or -1. It
        ' is also bound when the year is positive with no codes.
        If acvOutlayYear > 0 OrElse acvBizCode <> Nothing OrElse plnPlanCode <> Nothing OrElse oulOutlayCode <> Nothing Then
            myPar = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt, 0)
            myPar.Value = acvOutlayYear
            Params.Add(myPar)
        End If

        ' With no SelectField, a default report column set is built. The original budget sums
        ' bgtMoney for the listed source codes, where a NULL code counts as '0', and kinds '1',
        ' '2' and '4' are excluded. The outflow keeps its sign, so 原預算之流出 is zero or negative. The
        ' percentage and allocation columns are constant 0.0. The note column reads B.bgtMemo and
        ' BS.bgsMemo, and JoinMainFlag is set with it.
        If SelectField = Nothing Then
            SelectField &= "SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 原預算" & vbCrLf
            SelectField &= ",SUM(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) AS 原預算之流入" & vbCrLf
            SelectField &= ",0.0 AS 流入百分比" & vbCrLf
            SelectField &= ",SUM(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) AS 原預算之流出" & vbCrLf
            SelectField &= ",0.0 AS 流出百分比,0.0 AS 流用後分配預算數" & vbCrLf
            SelectField &= ",MAX((CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN ISNULL(B.bgtMemo,BS.bgsMemo) END)) AS 流用說明欄" & vbCrLf
            JoinMainFlag = True
        End If
        ' SQL is ByRef, so every caller receives the built text, including callers that run it
        ' themselves.
        SQL = GetBudgetSQL(EDate, SDate, EMonth, SMonth, acmYear, acmTeaCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acmBgtUnitNo, acmWorkUnitNo, acvBizCode, plnPlanCode, oulOutlayCode, SelectField, JoinMainFlag, OwnDataKind, plnLevel, oulLevel, teaLevel)
        If Filter <> Nothing Then
            ' A Filter that begins with ORDER BY, after leading spaces and in any letter case, is
            ' appended as it stands. Any other filter is joined with AND. Because of this, a
            ' filter holding both a condition and an ordering must put the condition first.
            If InStr(LTrim(Filter), "ORDER BY ", CompareMethod.Text) = 1 Then
                SQL &= " " & Filter
            Else
                SQL &= " AND " & Filter
            End If
        End If
        ' Only a locally created parameter set leads to execution, through GetDbTable on Conn.
        ' Conn may be Nothing.
        If LocalFlag Then
            Return GetDbTable(SQL, Params, Conn, Nothing, -1)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' 1.年度收支餘絀數
    ''' </summary>
    ''' <param name="EDateStr">截止日期</param>
    ''' <param name="SDateStr">起始日期</param>
    ''' <param name="EMonth">截止月份</param>
    ''' <param name="SMonth">起始月份</param>
    ''' <param name="acmYear">預算年度 未賦值採EDateStr算值</param>
    ''' <param name="acmTeaCode">單位代碼 帶角色權限</param>
    ''' <param name="acvOutlayYear">列印年度</param>
    ''' <param name="acvBgtSourceCode">經費來源</param>
    ''' <param name="acvAccKind">科目</param>
    ''' <param name="acmBgtUnitNo">用途別</param>
    ''' <param name="acmWorkUnitNo">作業別</param>
    ''' <param name="plnPlanCode">計畫</param>
    ''' <param name="oulOutlayCode">分支計畫</param>
    ''' <param name="Filter">過濾條件</param>
    ''' <param name="OwnDataKind">所屬資料合計方式</param>
    Public Shared Function GetBudgetVal(Optional ByVal EDateStr As String = Nothing _
                    , Optional ByVal SDateStr As String = Nothing _
                    , Optional ByVal EMonth As Integer = -1 _
                    , Optional ByVal SMonth As Integer = -1 _
                    , Optional ByVal acmYear As Integer = 0 _
                    , Optional ByVal acmTeaCode As String = Nothing _
                    , Optional ByVal acvOutlayYear As Integer = 0 _
                    , Optional ByVal acvBgtSourceCode As String = Nothing _
                    , Optional ByVal acvAccKind As String = Nothing _
                    , Optional ByVal acmBgtUnitNo As String = Nothing _
                    , Optional ByVal acmWorkUnitNo As String = Nothing _
                    , Optional ByVal acvBizCode As String = Nothing _
                    , Optional ByVal plnPlanCode As String = Nothing _
                    , Optional ByVal oulOutlayCode As String = Nothing _
                    , Optional ByVal Filter As String = Nothing _
                    , Optional ByVal OwnDataKind As Integer = 0 _
                    , Optional plnLevel As Integer = 0 _
                    , Optional oulLevel As Integer = 0 _
                    , Optional teaLevel As Integer = 0 _
                    ) As Double
        ' Month mode is on when either month is 0 or more. This is looser than GetBudgetDT, which
        ' binds a month only when it is above 0.
        Dim MonFlag As Integer
        If SMonth >= 0 OrElse EMonth >= 0 Then
            MonFlag = 1
        End If
        Dim SelectField, KeepField As String
        ' MonFlag is an Integer tested as a Boolean, and any nonzero value counts as True. Month
        ' mode sums bgtmMoney and otherwise bgtMoney. In both modes kinds '1' and '2' give 0, and
        ' a NULL kind counts as '0' and is included.
        If MonFlag Then
            SelectField = "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtmMoney ELSE 0 END) AS Val "
        Else
            SelectField = "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS Val "
        End If
        ' Passing a SelectField skips GetBudgetDT's default column list, and JoinMainFlag stays
        ' False. KeepField only receives the SQL text and is not used afterwards. Params is
        ' Nothing, so GetBudgetDT creates its own collection and runs the query. Conn is not
        ' passed, so GetDbTable receives Nothing for the connection.
        Dim RetDt As DataTable = GetBudgetDT(EDateStr _
                                             , SDateStr _
                                             , EMonth _
                                             , SMonth _
                                             , acmYear _
                                             , acmTeaCode _
                                             , acvOutlayYear _
                                             , acvBgtSourceCode _
                                             , acvAccKind _
                                             , acmBgtUnitNo _
                                             , acmWorkUnitNo _
                                             , acvBizCode _
                                             , plnPlanCode _
                                             , oulOutlayCode _
                                             , SelectField _
                                             , False _
                                             , Filter _
                                             , KeepField _
                                             , Nothing _
                                             , OwnDataKind _
                                             , plnLevel _
                                             , oulLevel _
                                             , teaLevel _
                                             )
        ' Only the first column of the first row is read. No table, no rows, or a NULL sum, as
        ' when nothing matches, all return 0.
        If RetDt IsNot Nothing AndAlso RetDt.Rows.Count > 0 AndAlso Not IsDBNull(RetDt.Rows(0)(0)) Then
            Return CType(RetDt.Rows(0)(0), Double)
        Else
            Return 0
        End If
    End Function


End Class
