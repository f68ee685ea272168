Imports System.Data.SqlClient
Imports ToolsFun

Partial Public Class ReportFun

    ''' <summary>
    ''' 取已使用金額
    ''' </summary>
    ''' <param name="EDateStr">迄查詢日期字串(yy/mm/dd)</param>
    ''' <param name="SDateStr">起查詢日期字串(yy/mm/dd)</param>
    ''' <param name="EMonth">迄查詢月份</param>
    ''' <param name="SMonth">起查詢月份</param>
    ''' <param name="acmYear">計畫年度</param>
    ''' <param name="acmTeaCode">團隊名稱(預設空白)</param>
    ''' <param name="acvOutlayYear">科目組餘額查詢年度(預設目前科目餘額年度)</param>
    ''' <param name="acvAccKind">預算科目類別(預設空白),(多筆;分隔)</param>
    ''' <param name="acmBgtUnitNo">計畫經費單位代碼(預設空白),(多筆;分隔)</param>
    ''' <param name="acmWorkUnitNo">部門代碼(預設空白),(多筆;分隔)</param>
    ''' <param name="base_acvBizCode">業務類別代碼(預設空白),(多筆;分隔)</param>
    ''' <param name="GetParentFlag">是否要回傳上層科目金額</param>
    Public Shared Function GetHaveBgtValV1(Optional ByRef EDateStr As String = Nothing, Optional ByRef SDateStr As String = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmYear As Integer = 0, Optional ByRef acmTeaCode As String = Nothing, Optional ByRef acvOutlayYear As Integer = 0, Optional ByRef acvBgtSourceCode As String = Nothing, Optional ByRef acvAccKind As String = Nothing, Optional ByRef acmBgtUnitNo As String = Nothing, Optional ByRef acmWorkUnitNo As String = Nothing, Optional ByRef base_acvBizCode As String = Nothing, Optional ByRef base_plnPlanCode As String = Nothing, Optional ByRef base_oulOutlayCode As String = Nothing, Optional ByVal GetParentFlag As Boolean = False) As Double
        Dim myTeaCode() As String, myBgtUnitNo() As String, myWorkUnitNo() As String, myBgtSource() As String, myAccKind() As String, myBizCode() As String, myPlnCode() As String, myOutlayCode() As String
        Dim acvBizCode As String, plnPlanCode As String, oulOutlayCode As String
        Dim SQL As String, RetSQL As String, cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing), cmd As SqlCommand, cmdTimeOut As Integer
        Dim prms As IDataParameterCollection
        Dim i As Integer, Funds() As Integer, Quot As Integer, Cnt As Integer, StIdx As Integer, EnIdx As Integer, CntIdx() As Integer, MaxIdx As Integer
        Dim SumedVal As Double, retVal As Double
        Dim OK As Boolean
        Dim j As Integer

        acvBizCode = base_acvBizCode
        If acvBizCode <> Nothing Then
            OK = (acvBizCode.IndexOf(":") >= 0)
            If OK = True Then
                j = StrFun.atoi(acvBizCode)
                OK = (j > 0)
                If OK = True Then acvOutlayYear = j
                acvBizCode = acvBizCode.Split(":")(1)
            End If
        End If

        plnPlanCode = base_plnPlanCode
        If plnPlanCode <> Nothing Then
            OK = (plnPlanCode.IndexOf(":") >= 0)
            If OK = True Then
                j = StrFun.atoi(plnPlanCode)
                OK = (j > 0)
                If OK = True Then acvOutlayYear = j
                plnPlanCode = plnPlanCode.Split(":")(1)
            End If
        End If

        oulOutlayCode = base_oulOutlayCode
        If oulOutlayCode <> Nothing Then
            OK = (oulOutlayCode.IndexOf(":") >= 0)
            If OK = True Then
                j = StrFun.atoi(oulOutlayCode)
                OK = (j > 0)
                If OK = True Then acvOutlayYear = j
                oulOutlayCode = oulOutlayCode.Split(":")(1)
            End If
        End If

        OK = (acvOutlayYear <= 0)
        If OK = True Then
            OK = (acmYear > 0)
            If OK = True Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = WebDateFun.GetWorkCYear(EDateStr, 0)
            End If
        End If

        If SDateStr Is Nothing = False Then SDateStr = WebDateFun.StrToDate(SDateStr, 1)
        If EDateStr Is Nothing = False Then EDateStr = WebDateFun.StrToDate(EDateStr, 31)

        If oulOutlayCode = "" Then
            myOutlayCode = (oulOutlayCode & "").Split(";")
        Else
            SQL = "SELECT oulOutlayCode FROM codOutlayCode WHERE codCodeVer=" & acvOutlayYear & " AND '" & Replace(oulOutlayCode, "'", "''") & "' LIKE oulOutlayCode+'%' ORDER BY 1 DESC "
            myOutlayCode = (StrFun.DTToStr(MsDbFun.GetDbTable(SQL, Nothing, cn, Nothing, -1), Nothing, ";", ",", False) & IIf(oulOutlayCode = "", "", ";")).Split(";")
        End If

        myAccKind = (acvAccKind & IIf(acvAccKind = "", "", ";")).Split(";")

        If acvBizCode = "" Then
            myBizCode = (acvBizCode & "").Split(";")
        Else
            SQL = "SELECT BizCode FROM codBizName WHERE codCodeVer=" & acvOutlayYear & " AND '" & Replace(acvBizCode, "'", "''") & "' LIKE BizCode+'%' ORDER BY 1 DESC "
            myBizCode = (StrFun.DTToStr(MsDbFun.GetDbTable(SQL, Nothing, cn, Nothing, -1), Nothing, ";", ",", False) & IIf(acvBizCode = "", "", ";")).Split(";")
        End If

        If plnPlanCode = "" Then
            myPlnCode = (plnPlanCode & "").Split(";")
        Else
            SQL = "SELECT plnPlanCode FROM codPlanCode WHERE codCodeVer=" & acvOutlayYear & " AND '" & Replace(plnPlanCode, "'", "''") & "' LIKE plnPlanCode+'%' ORDER BY 1 DESC "
            myPlnCode = (StrFun.DTToStr(MsDbFun.GetDbTable(SQL, Nothing, cn, Nothing, -1), Nothing, ";", ",", False) & IIf(plnPlanCode = "", "", ";")).Split(";")
        End If

        myBgtSource = (acvBgtSourceCode & IIf(acvBgtSourceCode = "", "", ";")).Split(";")

        If acmWorkUnitNo = "" Then
            myWorkUnitNo = (acmWorkUnitNo & "").Split(";")
        Else
            SQL = "SELECT dptCode FROM codDepartName WHERE '" & Replace(acmWorkUnitNo, "'", "''") & "' LIKE dptCode+'%' ORDER BY 1 DESC "
            myWorkUnitNo = (StrFun.DTToStr(MsDbFun.GetDbTable(SQL, Nothing, cn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmWorkUnitNo = "", "", ";")).Split(";")
        End If

        If acmBgtUnitNo = "" Then
            myBgtUnitNo = (acmBgtUnitNo & "").Split(";")
        Else
            SQL = "SELECT dptCode FROM codDepartName WHERE '" & Replace(acmBgtUnitNo, "'", "''") & "' LIKE dptCode+'%' ORDER BY 1 DESC "
            myBgtUnitNo = (StrFun.DTToStr(MsDbFun.GetDbTable(SQL, Nothing, cn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmBgtUnitNo = "", "", ";")).Split(";")
        End If

        If acmTeaCode = "" Then
            myTeaCode = (acmTeaCode & "").Split(";")
        Else
            SQL = "SELECT teaCode FROM codTeamName WHERE '" & Replace(acmTeaCode, "'", "''") & "' LIKE teaCode+'%' ORDER BY 1 DESC "
            myTeaCode = (StrFun.DTToStr(MsDbFun.GetDbTable(SQL, Nothing, cn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmTeaCode = "", "", ";")).Split(";")
        End If

        prms = New DbClass.ParameterCollection
        OK = (acvOutlayYear < acmYear AndAlso acvOutlayYear > 0)

        If OK Then
            GetUpYearVal(acmYear, myTeaCode(0), acvOutlayYear, myBgtSource(0), myAccKind(0), myBgtUnitNo(0), myWorkUnitNo(0), myBizCode(0), myPlnCode(0), myOutlayCode(0), _
                         EMonth, SMonth, Nothing, RetSQL, prms)
        Else
            GetBudgetDT(EDateStr, SDateStr, EMonth, SMonth, acmYear, myTeaCode(0), acvOutlayYear, _
                        myBgtSource(0), myAccKind(0), myBgtUnitNo(0), myWorkUnitNo(0), myBizCode(0), _
                        myPlnCode(0), myOutlayCode(0), "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算", _
                        False, "", RetSQL, prms, 0, 0, 0, 0, Nothing)
        End If

        If cn.State <> ConnectionState.Open Then cn.Open()
        cmd = New SqlClient.SqlCommand(RetSQL, cn)
        cmdTimeOut = DbFun.GetCmdTimeOut(cn.ConnectionString)
        If cmdTimeOut >= 0 Then cmd.CommandTimeout = cmdTimeOut
        If prms Is Nothing = False Then
            For Each prm As SqlParameter In prms
                cmd.Parameters.Add(prm)
            Next
        End If
        prms = cmd.Parameters

        Quot = 0
        ReDim Funds(7)
        Funds(7) = myTeaCode.Length
        Funds(6) = myBgtUnitNo.Length
        Funds(5) = myWorkUnitNo.Length
        Funds(4) = myBgtSource.Length
        Funds(3) = myPlnCode.Length
        Funds(2) = myBizCode.Length
        Funds(1) = myAccKind.Length
        Funds(0) = myOutlayCode.Length
        For i = 0 To UBound(Funds)
            Quot += (Funds(i) - 1)
        Next

        StIdx = 0
        EnIdx = Quot
        ReDim CntIdx(UBound(Funds))

        SumedVal = 0
        retVal = 0

        If GetParentFlag = True Then
            StIdx += 1
        End If
        While StIdx <= EnIdx
            If GetParentFlag = True Then
                MaxIdx = StIdx
                GetParentFlag = False
            Else
                MaxIdx = Int((StIdx + EnIdx) / 2)
            End If
            Cnt = MaxIdx
            For i = 0 To UBound(Funds)
                If Cnt >= Funds(i) Then
                    CntIdx(i) = Funds(i) - 1
                Else
                    CntIdx(i) = Cnt
                End If
                Cnt -= CntIdx(i)
            Next

            If prms.IndexOf("@acmTeaCode") >= 0 Then prms("@acmTeaCode").value = myTeaCode(CntIdx(7))
            If prms.IndexOf("@acmBgtUnitNo") >= 0 Then prms("@acmBgtUnitNo").value = myBgtUnitNo(CntIdx(6))
            If prms.IndexOf("@acmWorkUnitNo") >= 0 Then prms("@acmWorkUnitNo").value = myWorkUnitNo(CntIdx(5))
            If prms.IndexOf("@acvBgtSourceCode") >= 0 Then prms("@acvBgtSourceCode").value = myBgtSource(CntIdx(4))
            If prms.IndexOf("@plnPlanCode") >= 0 Then prms("@plnPlanCode").value = myPlnCode(CntIdx(3))
            If prms.IndexOf("@acvBizCode") >= 0 Then prms("@acvBizCode").value = myBizCode(CntIdx(2))
            If prms.IndexOf("@acvAccKind") >= 0 Then prms("@acvAccKind").value = myAccKind(CntIdx(1))
            If prms.IndexOf("@oulOutlayCode") >= 0 Then prms("@oulOutlayCode").value = myOutlayCode(CntIdx(0))
            If prms.IndexOf("@acvOutlayYear") >= 0 Then
                If myBizCode(CntIdx(2)) = "" AndAlso myPlnCode(CntIdx(3)) = "" AndAlso myOutlayCode(CntIdx(0)) = "" Then
                    prms("@acvOutlayYear").value = 0
                Else
                    prms("@acvOutlayYear").value = acvOutlayYear
                End If
            End If
            Try
                SumedVal = StrFun.GetDef(MsDbFun.GetDbVal(cmd, Nothing, Nothing, -1), 0)
                OK = (SumedVal = 0)
                If OK = True Then
                    StIdx = MaxIdx + 1
                Else
                    acmTeaCode = myTeaCode(CntIdx(7))
                    acmBgtUnitNo = myBgtUnitNo(CntIdx(6))
                    acmWorkUnitNo = myWorkUnitNo(CntIdx(5))
                    acvBgtSourceCode = myBgtSource(CntIdx(4))
                    base_plnPlanCode = myPlnCode(CntIdx(3))
                    acvAccKind = myAccKind(CntIdx(1))
                    base_acvBizCode = myBizCode(CntIdx(2))
                    base_oulOutlayCode = myOutlayCode(CntIdx(0))
                    retVal = SumedVal

                    EnIdx = MaxIdx - 1
                End If
            Catch ex As Exception
                cmd.Dispose()
                cmd = Nothing
                MsDbFun.CloseConn(cn)
                Return 0
            End Try
        End While
        cmd.Dispose()
        cmd = Nothing
        MsDbFun.CloseConn(cn)

        If retVal <> 0 Then
            If acvOutlayYear > 0 Then
                If base_plnPlanCode <> "" Then base_plnPlanCode = acvOutlayYear & ":" & base_plnPlanCode
                If base_oulOutlayCode <> "" Then base_oulOutlayCode = acvOutlayYear & ":" & base_oulOutlayCode
                If base_acvBizCode <> "" Then base_acvBizCode = acvOutlayYear & ":" & base_acvBizCode
            End If
            Return retVal
        Else
            Return 0
        End If
    End Function

End Class
