' Looks up a budget total for a set of accounting filters and falls back to broader codes when the
' exact combination has none. It first strips any "year:" prefix from the caller's codes. It then
' expands each hierarchical code into a list that runs from the code itself through each stored
' prefix of it, ending in an empty entry meaning no filter. One SQL command is built from the most
' specific values, and its parameters are rebound while a binary search over combined broadening
' steps looks for the earliest step with a non-zero total. A single connection serves the prefix
' lookups, the command and the search, and is closed once the search finishes or a probe fails.
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports DB.ActBaseSQL.DAT
Partial Public Class ReportFun
    ''' <summary>
    ''' Finds the first non-zero budget total by trying each code and then its broader parent codes.
    ''' On success the ByRef biz, plan and outlay codes come back prefixed with the fiscal year as
    ''' "year:code". Returns 0 if nothing matches; a failed query throws.
    ''' </summary>
    Overloads Shared Function GetHaveBgtVal(Optional ByRef EDateStr As String = Nothing, Optional ByRef SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0, Optional ByRef acmTeaCode As String = Nothing, Optional ByRef acvOutlayYear As Integer = 0, Optional ByRef acvBgtSourceCode As String = Nothing, Optional ByRef acvAccKind As String = Nothing, Optional ByRef acmBgtUnitNo As String = Nothing, Optional ByRef acmWorkUnitNo As String = Nothing, Optional ByRef base_acvBizCode As String = Nothing, Optional ByRef base_plnPlanCode As String = Nothing, Optional ByRef base_oulOutlayCode As String = Nothing, Optional ByVal GetParentFlag As Boolean = False, Optional ByVal CheckOrder As String = Nothing) As Double
        ' This connection is shared by the prefix lookups below, the budget command and every
        ' probe of the search, so it stays open until the search ends.
        Dim selfConn As SqlConnection = NewConn(Nothing, Nothing)
        '* 取得variable的有效值
        Dim acvBizCode As String = base_acvBizCode
        Dim plnPlanCode As String = base_plnPlanCode
        Dim oulOutlayCode As String = base_oulOutlayCode
        ' A code given as "year:code" supplies the fiscal year when its leading number is above 0,
        ' and is cut to the text after the first colon; if several codes carry a year, the outlay
        ' code, handled last, wins. Nothing and "" both compare equal to Nothing, so neither
        ' enters this step.
        If acvBizCode <> Nothing Then
            If acvBizCode.IndexOf(":") >= 0 Then
                Dim IRTmp As Integer = atoi(acvBizCode)
                If IRTmp > 0 Then acvOutlayYear = IRTmp
                acvBizCode = acvBizCode.Split(":")(1)
            End If
        End If
        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                Dim IRTmp As Integer = atoi(plnPlanCode)
                If IRTmp > 0 Then acvOutlayYear = IRTmp
                plnPlanCode = plnPlanCode.Split(":")(1)
            End If
        End If
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                Dim IRTmp As Integer = atoi(oulOutlayCode)
                If IRTmp > 0 Then acvOutlayYear = IRTmp
                oulOutlayCode = oulOutlayCode.Split(":")(1)
            End If
        End If
        ' The year falls back to acmYear, then to GetWorkCYear on the raw end date; it must be
        ' settled before the prefix queries, which filter on codCodeVer.
        If acvOutlayYear <= 0 Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = GetWorkCYear(EDateStr, 0)
            End If
        End If
        ' Both dates are ByRef, so the caller gets the normalized strings back.
        If SDateStr IsNot Nothing Then
            SDateStr = StrToDate(SDateStr, 1)
        End If
        If EDateStr IsNot Nothing Then
            EDateStr = StrToDate(EDateStr, 31)
        End If
        Dim oulOutlayCodeAry As String()
        ' An empty or Nothing code gives the one-element array {""}, i.e. no filter. Otherwise
        ' every stored outlay code that is a prefix of the given code is fetched, longest first
        ' through ORDER BY 1 DESC, and the trailing ";" adds a final empty entry; e.g. "123" with
        ' stored codes 1, 12 and 123 gives {"123","12","1",""}.
        If oulOutlayCode = "" Then
            oulOutlayCodeAry = (oulOutlayCode & "").Split(";")
        Else
            oulOutlayCodeAry = (DTToStr(GetDbTable("SELECT oulOutlayCode FROM codOutlayCode WHERE codCodeVer=" & acvOutlayYear & " AND '" & Replace(oulOutlayCode, "'", "''") & "' LIKE oulOutlayCode+'%' ORDER BY 1 DESC ", Nothing, selfConn, Nothing, -1), Nothing, ";", ",", False) & IIf(oulOutlayCode = "", "", ";")).Split(";")
        End If
        ' Account kind and budget source have no hierarchy: a value v becomes {v, ""} so the
        ' search can drop it, and an empty value becomes {""}.
        Dim acvAccKindAry As String() = (acvAccKind & IIf(acvAccKind = "", "", ";")).Split(";")
        Dim BizCodeAry As String()
        ' Business and plan codes are expanded the same way as outlay codes, filtered by fiscal
        ' year.
        If acvBizCode = "" Then
            BizCodeAry = (acvBizCode & "").Split(";")
        Else
            BizCodeAry = (DTToStr(GetDbTable("SELECT BizCode FROM codBizName WHERE codCodeVer=" & acvOutlayYear & " AND '" & Replace(acvBizCode, "'", "''") & "' LIKE BizCode+'%' ORDER BY 1 DESC ", Nothing, selfConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acvBizCode = "", "", ";")).Split(";")
        End If
        Dim plnPlanCodeAry As String()
        If plnPlanCode = "" Then
            plnPlanCodeAry = (plnPlanCode & "").Split(";")
        Else
            plnPlanCodeAry = (DTToStr(GetDbTable("SELECT plnPlanCode FROM codPlanCode WHERE codCodeVer=" & acvOutlayYear & " AND '" & Replace(plnPlanCode, "'", "''") & "' LIKE plnPlanCode+'%' ORDER BY 1 DESC ", Nothing, selfConn, Nothing, -1), Nothing, ";", ",", False) & IIf(plnPlanCode = "", "", ";")).Split(";")
        End If
        Dim acvBgtSourceCodeAry As String() = (acvBgtSourceCode & IIf(acvBgtSourceCode = "", "", ";")).Split(";")
        Dim acmWorkUnitNoAry As String()
        If acmWorkUnitNo = "" Then
            acmWorkUnitNoAry = (acmWorkUnitNo & "").Split(";")
        Else
            ' Department and team codes are expanded by prefix without any year filter.
            acmWorkUnitNoAry = (DTToStr(GetDbTable("SELECT dptCode FROM codDepartName WHERE '" & Replace(acmWorkUnitNo, "'", "''") & "' LIKE dptCode+'%' ORDER BY 1 DESC ", Nothing, selfConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmWorkUnitNo = "", "", ";")).Split(";")
        End If
        Dim acmBgtUnitNoAry As String()
        If acmBgtUnitNo = "" Then
            acmBgtUnitNoAry = (acmBgtUnitNo & "").Split(";")
        Else
            acmBgtUnitNoAry = (DTToStr(GetDbTable("SELECT dptCode FROM codDepartName WHERE '" & Replace(acmBgtUnitNo, "'", "''") & "' LIKE dptCode+'%' ORDER BY 1 DESC ", Nothing, selfConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmBgtUnitNo = "", "", ";")).Split(";")
        End If
        Dim acmTeaCodeAry As String()
        If acmTeaCode = "" Then
            acmTeaCodeAry = (acmTeaCode & "").Split(";")
        Else
            acmTeaCodeAry = (DTToStr(GetDbTable("SELECT teaCode FROM codTeamName WHERE '" & Replace(acmTeaCode, "'", "''") & "' LIKE teaCode+'%' ORDER BY 1 DESC ", Nothing, selfConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmTeaCode = "", "", ";")).Split(";")
        End If
        Dim Params As IDataParameterCollection = New DbClass.ParameterCollection()
        Dim retval As String
        '* 非最近一年
        If acvOutlayYear >= acmYear OrElse acvOutlayYear <= 0 Then
            ' The summed column leaves out rows whose bgtKind is 1 or 2; a null kind counts as 0
            ' and is included.
            GetBudgetDT(EDateStr, SDateStr, EMonth, SMonth, acmYear, acmTeaCodeAry(0), acvOutlayYear, acvBgtSourceCodeAry(0), acvAccKindAry(0), acmBgtUnitNoAry(0), acmWorkUnitNoAry(0), BizCodeAry(0), plnPlanCodeAry(0), oulOutlayCodeAry(0), "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算", False, "", retval, Params, 0, 0, 0, 0, Nothing)
        Else
            '* 最近一年
            GetUpYearVal(acmYear, acmTeaCodeAry(0), acvOutlayYear, acvBgtSourceCodeAry(0), acvAccKindAry(0), acmBgtUnitNoAry(0), acmWorkUnitNoAry(0), BizCodeAry(0), plnPlanCodeAry(0), oulOutlayCodeAry(0), EMonth, SMonth, Nothing, retval, Params)
        End If
        If selfConn.State <> ConnectionState.Open Then
            selfConn.Open()
        End If
        Dim RunCommand As New SqlCommand(retval, selfConn)
        Dim SQLCmdTimeOut As Integer = DbFun.GetCmdTimeOut(selfConn.ConnectionString)
        If SQLCmdTimeOut >= 0 Then RunCommand.CommandTimeout = SQLCmdTimeOut
        If Params IsNot Nothing Then
            For Each pa As SqlParameter In Params
                RunCommand.Parameters.Add(pa)
            Next
        End If
        ' Params now refers to the command's own collection, so the by-name assignments during the
        ' search change the command that actually runs.
        Params = RunCommand.Parameters
        ' Each character of CheckOrder picks one filter dimension and its place in the broadening
        ' order; the default names eight. Unknown characters are ignored, and a repeated character
        ' adds its dimension again.
        If CheckOrder = "" Then CheckOrder = ("用門承計來申預帳")
        Dim CheckNum = 14
        Dim location(CheckNum) As Object, BackupVals(CheckNum) As Object
        Dim locationNum As Integer = 0
        Dim ParmNames(CheckNum) As String
        Dim SkipNum As Integer() = New Integer(CheckNum) {}
        Dim SkipIdx As Integer = 0
        For i As Integer = 0 To CheckOrder.Length - 1
            Select Case CheckOrder(i)
                Case "用"c
                    ' Outlay, business and plan positions are kept in SkipNum because only these
                    ' decide whether the year parameter is bound.
                    SkipNum(SkipIdx) = locationNum
                    SkipIdx += 1
                    location(locationNum) = oulOutlayCodeAry
                    BackupVals(locationNum) = base_oulOutlayCode
                    ParmNames(locationNum) = "@oulOutlayCode"
                    locationNum += 1
                Case "門"c
                    location(locationNum) = acvAccKindAry
                    BackupVals(locationNum) = acvAccKind
                    ParmNames(locationNum) = "@acvAccKind"
                    locationNum += 1
                Case "承"c
                    SkipNum(SkipIdx) = locationNum
                    SkipIdx += 1
                    location(locationNum) = BizCodeAry
                    BackupVals(locationNum) = base_acvBizCode
                    ParmNames(locationNum) = "@acvBizCode"
                    locationNum += 1
                Case "計"c
                    SkipNum(SkipIdx) = locationNum
                    SkipIdx += 1
                    location(locationNum) = plnPlanCodeAry
                    BackupVals(locationNum) = base_plnPlanCode
                    ParmNames(locationNum) = "@plnPlanCode"
                    locationNum += 1
                Case "來"c
                    location(locationNum) = acvBgtSourceCodeAry
                    BackupVals(locationNum) = acvBgtSourceCode
                    ParmNames(locationNum) = "@acvBgtSourceCode"
                    locationNum += 1
                Case "申"c
                    location(locationNum) = acmWorkUnitNoAry
                    BackupVals(locationNum) = acmWorkUnitNo
                    ParmNames(locationNum) = "@acmWorkUnitNo"
                    locationNum += 1
                Case "預"c
                    location(locationNum) = acmBgtUnitNoAry
                    BackupVals(locationNum) = acmBgtUnitNo
                    ParmNames(locationNum) = "@acmBgtUnitNo"
                    locationNum += 1
                Case "帳"c
                    location(locationNum) = acmTeaCodeAry
                    BackupVals(locationNum) = acmTeaCode
                    ParmNames(locationNum) = "@acmTeaCode"
                    locationNum += 1
            End Select
            ' At most 14 dimensions are taken, within arrays of 15 slots.
            If locationNum >= CheckNum Then Exit For
        Next
        Dim getRetval As Double
        ' If no character was recognized there is nothing to search, and the result is 0.
        If locationNum = 0 Then
            RunCommand.Dispose()
            RunCommand = Nothing
            CloseConn(selfConn)
            getRetval = 0
        Else
            Dim idxLen(locationNum - 1) As Integer
            For k As Integer = 0 To locationNum - 1
                idxLen(k) = location(k).Length
            Next
            ' SearchAry counts broadening steps, each list adding its length minus one. With
            ' {"123","12","1",""} for outlay and {"A",""} for account kind first in order, and all
            ' others {""}, it is 3 + 1 = 4, so steps 0 to 4 exist.
            Dim SearchAry As Integer = 0
            For k As Integer = 0 To UBound(idxLen)
                SearchAry += (idxLen(k) - 1)
            Next
            Dim root As Integer = 0
            ' Without GetParentFlag, steps 0 to SearchAry are searched. With it, the range starts
            ' at 1, and the first probe is step 1, which skips the exact codes.
            Dim top As Integer = SearchAry
            Dim Idx As Integer() = New Integer(UBound(idxLen)) {}
            Dim value As Double = 0
            Dim tmpvalue As Double = 0
            If GetParentFlag = True Then
                root += 1
            End If
            ' Binary search for the lowest step with a non-zero total: a zero result moves root
            ' past the probe, and a non-zero one records the value and moves top below it. This
            ' yields the lowest such step only if every step after a non-zero one is also
            ' non-zero.
            Do While root <= top
                Dim IdxNum As Integer
                If GetParentFlag = True Then
                    IdxNum = root
                    GetParentFlag = False
                Else
                    IdxNum = Int((root + top) / 2)
                End If
                ' A step number is spread over the dimensions in CheckOrder order, each taking as
                ' much as its list allows before passing on the rest. In the example, step 2 gives
                ' outlay "1" with kind "A", and step 4 gives outlay "" with kind "".
                Dim IdxRest As Integer = IdxNum
                For k As Integer = 0 To UBound(idxLen)
                    If IdxRest >= idxLen(k) Then
                        Idx(k) = idxLen(k) - 1
                    Else
                        Idx(k) = IdxRest
                    End If
                    IdxRest -= Idx(k)
                Next
                For k As Integer = 0 To locationNum - 1
                    ' Only parameters present in the built SQL are rebound; a dimension without
                    ' one still adds to the step count but does not change the query.
                    If Params.IndexOf(ParmNames(k)) >= 0 Then
                        Params(ParmNames(k)).value = location(k)(Idx(k))
                    End If
                Next
                ' The year parameter gets acvOutlayYear while any outlay, business or plan value
                ' at this step is non-empty, and 0 once all of them are broadened to no filter.
                If Params.IndexOf("@acvOutlayYear") >= 0 Then
                    Dim yearValue As Integer = 0
                    For k As Integer = 0 To SkipIdx - 1
                        If location(SkipNum(k))(Idx(SkipNum(k))) <> "" Then
                            yearValue = acvOutlayYear
                            Exit For
                        End If
                    Next
                    Params("@acvOutlayYear").value = yearValue
                End If
                Try
                    ' The probe result, defaulted to 0 through GetDef, steers the search
                    ' direction.
                    tmpvalue = GetDef(GetDbVal(RunCommand, Nothing, Nothing, -1), 0)
                    If tmpvalue = 0 Then
                        root = (IdxNum + 1)
                    Else
                        For i As Integer = 0 To locationNum - 1
                            BackupVals(i) = location(Idx(i))
                        Next
                        value = tmpvalue
                        top = IdxNum - 1
                    End If
                Catch ex As Exception
                    ' Any query failure ends the search and is passed on after releasing the
                    ' command and connection.
                    RunCommand.Dispose()
                    RunCommand = Nothing
                    CloseConn(selfConn)
                    Throw
                End Try
            Loop
            RunCommand.Dispose()
            RunCommand = Nothing
            CloseConn(selfConn)
            ' On a hit with a known year, each ByRef code passed non-empty is rewritten as
            ' "year:code" from the caller's stripped code, not from the broader code that produced
            ' the total.
            If value <> 0 Then
                If acvOutlayYear > 0 Then
                    If base_plnPlanCode <> Nothing Then base_plnPlanCode = acvOutlayYear & ":" & plnPlanCode
                    If base_oulOutlayCode <> Nothing Then base_oulOutlayCode = acvOutlayYear & ":" & oulOutlayCode
                    If base_acvBizCode <> Nothing Then base_acvBizCode = acvOutlayYear & ":" & acvBizCode
                End If
                getRetval = value
            Else
                getRetval = 0
            End If
        End If
        Return getRetval
    End Function
End Class
