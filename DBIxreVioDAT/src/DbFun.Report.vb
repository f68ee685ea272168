' Computes the budget amount already allocated for a month range by stepping from the most
' specific combination of codes to broader ones until a nonzero sum appears. GetHaveBgtVal turns
' each code dimension into a list of levels: the given code, its shorter ancestor codes, and
' finally an empty code. GetBudgetDT or GetUpYearVal then builds one summing query with
' parameters. That same command is rerun while a binary search over a combined generality level
' rewrites the parameter values. NewCodeParameter supplies the @Code parameter for each ancestor
' lookup. The dates, the outlay year and, on success, the codes are ByRef and are rewritten for
' the caller.
Imports ToolsFun
Imports ToolsFun.StrFun

Partial Public Class ReportFun
    ''' <summary>
    ''' 取得範圍內月份已分配預算數
    ''' </summary>
    Public Shared Function GetHaveBgtVal(Optional ByRef EDateStr As String = Nothing, Optional ByRef SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0,
            Optional ByRef acmTeaCode As String = Nothing, Optional ByRef acvOutlayYear As Integer = 0, Optional ByRef acvBgtSourceCode As String = Nothing, Optional ByRef acvAccKind As String = Nothing,
            Optional ByRef acmBgtUnitNo As String = Nothing, Optional ByRef acmWorkUnitNo As String = Nothing, Optional ByRef base_acvBizCode As String = Nothing,
            Optional ByRef base_plnPlanCode As String = Nothing, Optional ByRef base_oulOutlayCode As String = Nothing, Optional ByVal GetParentFlag As Boolean = False, Optional ByVal CheckOrder As String = Nothing) As Double
        Dim SQLStr As String
        Dim cn = SqlDbHelper.NewConn(Nothing, Nothing)
        Dim AccKindLevels, BizLevels, OutlayLevels, SourceLevels, PlanLevels, WorkUnitLevels, BgtUnitLevels, TeaLevels As String()
        Dim arPmt As IDataParameterCollection
        Dim Cmd As SqlClient.SqlCommand
        Dim CmdTimeOut As Integer
        Dim vlen2() As Integer

        Dim L As Integer
        Dim vItemLen() As Integer
        Dim vKey As Integer
        Dim Av As Integer
        Dim Var_Low As Integer
        Dim Var_High As Integer
        Dim Var_Mid As Integer
        Dim Var_Sum As Double
        Dim Vc As Double

        Dim Trans As SqlClient.SqlTransaction


        '如果輸入年是規劃單位,按科目設定年換成當年度的新科目代表
        Dim itmp As Integer
        ' Biz, plan and outlay codes may arrive as "year:code". A positive leading year from atoi
        ' overrides acvOutlayYear, and only the part after the colon is used afterwards. Later
        ' checks win, so an outlay year beats a plan year, which beats a biz year.
        Dim BizCode As String = base_acvBizCode
        If BizCode <> Nothing Then
            If BizCode.IndexOf(":") >= 0 Then
                itmp = atoi(BizCode)
                If itmp > 0 Then acvOutlayYear = itmp
                BizCode = BizCode.Split(":")(1)
            End If
        End If
        Dim PlanCode As String = base_plnPlanCode
        If PlanCode <> Nothing Then
            If PlanCode.IndexOf(":") >= 0 Then
                itmp = atoi(PlanCode)
                If itmp > 0 Then acvOutlayYear = itmp
                PlanCode = PlanCode.Split(":")(1)
            End If
        End If
        Dim OutlayCode As String = base_oulOutlayCode
        If OutlayCode <> Nothing Then
            If OutlayCode.IndexOf(":") >= 0 Then
                itmp = atoi(OutlayCode)
                If itmp > 0 Then acvOutlayYear = itmp
                OutlayCode = OutlayCode.Split(":")(1)
            End If
        End If

        ' With no year from the codes, fall back to acmYear, then to the work year derived from
        ' EDateStr.
        If acvOutlayYear <= 0 Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = WebDateFun.GetWorkCYear(EDateStr, 0)
            End If
        End If

        ' Both dates are ByRef, so the caller receives the converted strings; the start is
        ' converted with 1 and the end with 31.
        If SDateStr IsNot Nothing Then SDateStr = WebDateFun.StrToDate(SDateStr, 1)
        If EDateStr IsNot Nothing Then EDateStr = WebDateFun.StrToDate(EDateStr, 31)
        '準備查詢的科目版本

        If OutlayCode = "" Then
            OutlayLevels = (OutlayCode & "").Split(";")
        Else '傳回的是數組
            Dim CodeSQL As String = "SELECT oulOutlayCode FROM codOutlayCode " &
                    "WHERE codCodeVer=" & acvOutlayYear & " AND @Code LIKE oulOutlayCode+'%' " &
                    "ORDER BY 1 DESC "
            ' Trans is reset before every lookup so each query runs without a transaction.
            Trans = Nothing
            OutlayLevels = (DTToStr(SqlDbHelper.GetDbTable(CodeSQL, NewCodeParameter(OutlayCode), cn, Trans, -1), Nothing, ";", ",", False) & IIf(OutlayCode = "", "", ";")).Split(";")
        End If
        ' Account kinds are not looked up: "1;2" becomes {"1","2",""} and an empty value becomes
        ' {""}; source codes below work the same way.
        AccKindLevels = (acvAccKind & IIf(acvAccKind = "", "", ";")).Split(";")

        If BizCode = "" Then
            BizLevels = (BizCode & "").Split(";")
        Else '傳回的是數組
            Dim CodeSQL As String = "SELECT BizCode FROM codBizName " &
                    "WHERE codCodeVer=" & acvOutlayYear & " AND @Code LIKE BizCode+'%' " &
                    "ORDER BY 1 DESC "
            Trans = Nothing
            BizLevels = (DTToStr(SqlDbHelper.GetDbTable(CodeSQL, NewCodeParameter(BizCode), cn, Trans, -1), Nothing, ";", ",", False) & IIf(BizCode = "", "", ";")).Split(";")
        End If

        If PlanCode = "" Then
            PlanLevels = (PlanCode & "").Split(";")
        Else '傳回的是數組
            Dim CodeSQL As String = "SELECT plnPlanCode FROM codPlanCode " &
                     "WHERE codCodeVer=" & acvOutlayYear & " AND @Code LIKE plnPlanCode+'%' ORDER BY 1 DESC "
            Trans = Nothing
            PlanLevels = (DTToStr(SqlDbHelper.GetDbTable(CodeSQL, NewCodeParameter(PlanCode), cn, Trans, -1), Nothing, ";", ",", False) & IIf(PlanCode = "", "", ";")).Split(";")
        End If

        SourceLevels = (acvBgtSourceCode & IIf(acvBgtSourceCode = "", "", ";")).Split(";")

        ' Department and team lookups have no codCodeVer filter, unlike the three versioned code
        ' tables above.
        If acmWorkUnitNo = "" Then
            WorkUnitLevels = (acmWorkUnitNo & "").Split(";")
        Else '傳回的是數組
            Dim CodeSQL As String = "SELECT dptCode FROM codDepartName " &
                  "WHERE @Code LIKE dptCode+'%' ORDER BY 1 DESC "
            Trans = Nothing
            WorkUnitLevels = (DTToStr(SqlDbHelper.GetDbTable(CodeSQL, NewCodeParameter(acmWorkUnitNo), cn, Trans, -1), Nothing, ";", ",", False) & IIf(acmWorkUnitNo = "", "", ";")).Split(";")
        End If

        If acmBgtUnitNo = "" Then
            BgtUnitLevels = (acmBgtUnitNo & "").Split(";")
        Else '傳回的是數組
            Dim CodeSQL As String = "SELECT dptCode FROM codDepartName " &
                  "WHERE @Code LIKE dptCode+'%' ORDER BY 1 DESC "
            Trans = Nothing
            BgtUnitLevels = (DTToStr(SqlDbHelper.GetDbTable(CodeSQL, NewCodeParameter(acmBgtUnitNo), cn, Trans, -1), Nothing, ";", ",", False) & IIf(acmBgtUnitNo = "", "", ";")).Split(";")
        End If

        If acmTeaCode = "" Then
            TeaLevels = (acmTeaCode & "").Split(";")
        Else '傳回的是數組
            Dim CodeSQL As String = "SELECT teaCode FROM codTeamName " &
                    "WHERE @Code LIKE teaCode+'%' ORDER BY 1 DESC "
            Trans = Nothing
            TeaLevels = (DTToStr(SqlDbHelper.GetDbTable(CodeSQL, NewCodeParameter(acmTeaCode), cn, Trans, -1), Nothing, ";", ",", False) & IIf(acmTeaCode = "", "", ";")).Split(";")
        End If

        arPmt = New DbClass.ParameterCollection

        ' An outlay year earlier than acmYear switches to the GetUpYearVal query. Either builder
        ' gets only level 0, the most specific entry, of each list and fills SQLStr and arPmt; the
        ' search loop later overwrites the parameter values.
        If (acvOutlayYear < acmYear) And (acvOutlayYear > 0) Then

            GetUpYearVal(acmYear, TeaLevels(0), acvOutlayYear, SourceLevels(0), AccKindLevels(0), BgtUnitLevels(0), WorkUnitLevels(0), BizLevels(0), PlanLevels(0), OutlayLevels(0), EMonth, SMonth, Nothing, SQLStr, arPmt)
        Else

            GetBudgetDT(EDateStr, SDateStr, EMonth, SMonth, acmYear, TeaLevels(0), acvOutlayYear, SourceLevels(0), AccKindLevels(0), BgtUnitLevels(0), WorkUnitLevels(0), BizLevels(0), PlanLevels(0), OutlayLevels(0),
"SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算", False, "", SQLStr, arPmt, 0, 0, 0, 0, Nothing)
        End If


        If cn.State <> ConnectionState.Open Then cn.Open()
        Cmd = New SqlClient.SqlCommand(SQLStr, cn)
        '設定SQL連結參數
        CmdTimeOut = DbHelper.GetCmdTimeOut(cn.ConnectionString)
        If CmdTimeOut >= 0 Then Cmd.CommandTimeout = CmdTimeOut
        '設定參數
        If arPmt IsNot Nothing Then
            Dim pm As SqlClient.SqlParameter
            For Each pm In arPmt
                Cmd.Parameters.Add(pm)
            Next
        End If
        ' From here arPmt refers to the command's own parameters, so setting a value in the loop
        ' changes what the next execution sends.
        arPmt = Cmd.Parameters
        ' Each character of CheckOrder selects one dimension, and its position fixes the order in
        ' which dimensions are generalized; unknown characters are skipped.
        If CheckOrder = "" Then CheckOrder = "用門承計來申預帳"

        ' At most 14 dimensions are taken; the arrays have one spare slot.
        Dim Ilen As Integer = 14
        Dim Item(Ilen)
        Dim NowItem(Ilen)

        '初始分組數
        Dim Pr(Ilen) As String
        Dim PrIndex = 0

        Dim vCheckIndex(Ilen) As Integer
        ' Per dimension, Item holds the level list, NowItem the original argument and Pr the
        ' parameter name. vCheckIndex records the positions of the versioned outlay, biz and plan
        ' dimensions, counted by PrIndex.
        Dim c = 0
        For L = 0 To CheckOrder.Length - 1
            Select Case CheckOrder.Chars(L)
                Case "用"
                    vCheckIndex(PrIndex) = c
                    PrIndex = PrIndex + 1
                    Item(c) = OutlayLevels
                    NowItem(c) = base_oulOutlayCode : Pr(c) = "@oulOutlayCode" : c = c + 1
                Case "門"
                    Item(c) = AccKindLevels
                    NowItem(c) = acvAccKind : Pr(c) = "@acvAccKind" : c = c + 1
                Case "承"
                    vCheckIndex(PrIndex) = c
                    PrIndex = PrIndex + 1
                    Item(c) = BizLevels
                    NowItem(c) = base_acvBizCode : Pr(c) = "@acvBizCode" : c = c + 1
                Case "計"
                    vCheckIndex(PrIndex) = c
                    PrIndex = PrIndex + 1
                    Item(c) = PlanLevels
                    NowItem(c) = base_plnPlanCode : Pr(c) = "@plnPlanCode" : c = c + 1
                Case "來"
                    Item(c) = SourceLevels
                    NowItem(c) = acvBgtSourceCode : Pr(c) = "@acvBgtSourceCode" : c = c + 1
                Case "申"
                    Item(c) = WorkUnitLevels
                    NowItem(c) = acmWorkUnitNo : Pr(c) = "@acmWorkUnitNo" : c = c + 1
                Case "預"
                    Item(c) = BgtUnitLevels
                    NowItem(c) = acmBgtUnitNo : Pr(c) = "@acmBgtUnitNo" : c = c + 1
                Case "帳"
                    Item(c) = TeaLevels
                    NowItem(c) = acmTeaCode : Pr(c) = "@acmTeaCode" : c = c + 1
            End Select
            If c >= Ilen Then Exit For
        Next L
        '測試有無指定分組數
        If c = 0 Then '指定的關鍵組數為0組,傳回0
            Cmd.Dispose()
            Cmd = Nothing
            SqlDbHelper.CloseConn(cn)
            Return 0
        End If

        ' Each length is at least 1, since Split always returns an element.
        ReDim vlen2(c - 1)
        For L = 0 To c - 1
            vlen2(L) = Item(L).Length
        Next L


        ' vKey is the total number of generalization steps. Lengths {3,1,2} give 2+0+1 = 3, so
        ' levels 0 to 3 exist: level 0 puts every dimension at its most specific code, and level 3
        ' empties them all.
        vKey = 0 : For L = 0 To UBound(vlen2) : vKey = vKey + (vlen2(L) - 1) : Next L

        ' Levels 0 to vKey are probed. With GetParentFlag the range starts at 1, so level 0, the
        ' item's own codes, is skipped.
        Var_Low = 0 : Var_High = vKey
        ReDim vItemLen(UBound(vlen2))

        '二分逐次比較

        Vc = 0 : Var_Sum = 0
        If GetParentFlag Then Var_Low = Var_Low + 1

        ' Binary search for the lowest level with a nonzero sum, relying on broader levels staying
        ' nonzero once a narrower one is. A zero moves Var_Low up; a nonzero value is kept and
        ' moves Var_High down, so the final Var_Sum comes from the narrowest nonzero level probed.
        Do While Var_Low <= Var_High
            ' With GetParentFlag the first probe is exactly level 1 rather than a midpoint; a
            ' nonzero result there ends the search at once.
            If GetParentFlag Then
                Var_Mid = Var_Low
                GetParentFlag = False
            Else
                Var_Mid = CInt(Int((Var_Low + Var_High) / 2))
            End If
            Av = Var_Mid

            ' Spread level Av across dimensions in CheckOrder order, exhausting earlier ones
            ' first. With lengths {3,1,2}, Av=1 gives indexes {1,0,0}, Av=2 gives {2,0,0} and Av=3
            ' gives {2,0,1}.
            For L = 0 To UBound(vlen2)
                If Av >= vlen2(L) Then
                    vItemLen(L) = vlen2(L) - 1
                Else
                    vItemLen(L) = Av
                End If
                Av = Av - vItemLen(L)
            Next
            '設定參數

            For L = 0 To c - 1
                ' Only parameters the built query declares are set.
                If arPmt.IndexOf(Pr(L)) >= 0 Then arPmt.Item(Pr(L)).value = Item(L)(vItemLen(L))
            Next

            ' The year filter keeps acvOutlayYear while any versioned dimension still has a
            ' nonempty code at this level; once all are empty it becomes 0.
            If arPmt.IndexOf("@acvOutlayYear") >= 0 Then
                Dim TmpYear As Integer = 0
                For L = 0 To PrIndex - 1
                    If Item(vCheckIndex(L))(vItemLen(vCheckIndex(L))) <> "" Then
                        TmpYear = acvOutlayYear
                        Exit For
                    End If
                Next
                arPmt.Item("@acvOutlayYear").value = TmpYear
            End If

            Try
                ' The same command runs on every probe with the values just set.
                Vc = GetDef(SqlDbHelper.GetDbVal(Cmd, Nothing, Nothing, -1), 0)
                '取果是零值則移至符合年度的右邊外緣
                If Vc = 0 Then
                    Var_Low = Var_Mid + 1
                Else
                    For L = 0 To c - 1
                        NowItem(L) = Item(L)(vItemLen(L))
                    Next
                    Var_Sum = Vc
                    Var_High = Var_Mid - 1
                End If
            Catch ex As Exception
                ' On a failure the command and connection are released before the original
                ' exception is rethrown.
                Cmd.Dispose()
                Cmd = Nothing
                SqlDbHelper.CloseConn(cn)
                Throw
            End Try

        Loop
        Cmd.Dispose()
        Cmd = Nothing
        SqlDbHelper.CloseConn(cn)

        ' No level produced a sum, so the ByRef codes stay as received.
        If Var_Sum = 0 Then Return 0
        ' On success each nonempty ByRef code comes back as acvOutlayYear, ":" and the stripped
        ' input code. The matched broader level is not returned: "P01" stays "P01" after the
        ' colon.
        If acvOutlayYear > 0 Then
            If base_plnPlanCode <> "" Then base_plnPlanCode = acvOutlayYear & ":" & PlanCode
            If base_oulOutlayCode <> "" Then base_oulOutlayCode = acvOutlayYear & ":" & OutlayCode
            If base_acvBizCode <> "" Then base_acvBizCode = acvOutlayYear & ":" & BizCode
        End If

        Return Var_Sum
    End Function

    Private Shared Function NewCodeParameter(ByVal Code As String) As IDataParameterCollection
        Dim pmt As IDataParameterCollection = New DbClass.ParameterCollection
        pmt.Add(New SqlClient.SqlParameter("@Code", Code))
        Return pmt
    End Function

End Class
