' Finds a budget amount for a set of account filters by widening them step by step until a nonzero
' total appears. GetHaveBgtValV1 expands each hierarchical code into its ancestor codes from the
' code tables. It builds one parameterized query, through GetUpYearVal when the outlay year is
' earlier than the budget year and through GetBudgetDT otherwise. It then re-runs that single
' command with different parameter values in a bisection over widening levels. GetUpYearVal only
' builds SQL into a collection the caller passes in, but runs the query itself when it creates the
' collection; NewCodeParams supplies the @CodeVal parameter for the ancestor lookups.
Imports System.Data.SqlClient
Imports ToolsFun.SqlDbHelper
Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.DbClass
Imports DB.BasicData.DAT

Partial Public Class ReportFun

#Region "单号、卡片查询"

#Region "获取起始预算额度值"
    ''' <summary>
    ''' 获取联系单的预算额度
    ''' </summary>
    ''' <param name="EDateStr"></param>
    ''' <param name="SDateStr"></param>
    ''' <param name="EMonth"></param>
    ''' <param name="SMonth"></param>
    ''' <param name="acmYear"></param>
    ''' <param name="acmTeaCode"></param>
    ''' <param name="acvOutlayYear"></param>
    ''' <param name="acvBgtSourceCode"></param>
    ''' <param name="acvAccKind"></param>
    ''' <param name="acmBgtUnitNo"></param>
    ''' <param name="acmWorkUnitNo"></param>
    ''' <param name="base_acvBizCode"></param>
    ''' <param name="base_plnPlanCode"></param>
    ''' <param name="base_oulOutlayCode"></param>
    ''' <param name="GetParentFlag">是否获取父节点的预算额度</param> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetHaveBgtValV1( _
    Optional ByRef EDateStr As String = Nothing, Optional ByRef SDateStr As String = Nothing, _
    Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, _
    Optional ByVal acmYear As Integer = Nothing, Optional ByRef acmTeaCode As String = Nothing, _
    Optional ByRef acvOutlayYear As Integer = Nothing, Optional ByRef acvBgtSourceCode As String = Nothing, _
    Optional ByRef acvAccKind As String = Nothing, Optional ByRef acmBgtUnitNo As String = Nothing, _
    Optional ByRef acmWorkUnitNo As String = Nothing, Optional ByRef base_acvBizCode As String = Nothing, _
    Optional ByRef base_plnPlanCode As String = Nothing, Optional ByRef base_oulOutlayCode As String = Nothing, _
    Optional ByVal GetParentFlag As Boolean = False) As Double
        Dim SQL As String = Nothing
        Dim Params As IDataParameterCollection = Nothing

        ' One connection serves the ancestor lookups and the later command; the query loop closes
        ' it both after success and before rethrowing an error.
        Dim CurConn As SqlConnection = NewConn(Nothing, Nothing)
        Dim yearVal As Integer = Nothing

        ' Codes may arrive as "year:code". When a colon is present, a positive value from atoi on
        ' the whole string replaces acvOutlayYear and only the segment after the first colon is
        ' kept. Plan and outlay codes get the same treatment below, so the last one carrying a
        ' year wins.
        Dim acvBizCode As String = base_acvBizCode
        If acvBizCode <> Nothing Then
            If Not acvBizCode.IndexOf(":") < 0 Then
                yearVal = atoi(acvBizCode)
                If yearVal > 0 Then acvOutlayYear = yearVal
                acvBizCode = acvBizCode.Split(":"c)(1)
            End If
        End If
        Dim plnPlanCode As String = base_plnPlanCode
        If plnPlanCode <> Nothing Then
            If Not plnPlanCode.IndexOf(":") < 0 Then
                yearVal = atoi(plnPlanCode)
                If yearVal > 0 Then acvOutlayYear = yearVal
                plnPlanCode = plnPlanCode.Split(":"c)(1)
            End If
        End If
        Dim oulOutlayCode As String = base_oulOutlayCode
        If oulOutlayCode <> Nothing Then
            If Not oulOutlayCode.IndexOf(":") < 0 Then
                yearVal = atoi(oulOutlayCode)
                If yearVal > 0 Then acvOutlayYear = yearVal
                oulOutlayCode = oulOutlayCode.Split(":"c)(1)
            End If
        End If

        ' The outlay year falls back to acmYear, then to GetWorkCYear of the end date; the
        ' code-table lookups below filter on it.
        If acvOutlayYear <= 0 Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = GetWorkCYear(EDateStr, 0)
            End If
        End If

        ' Both date strings are ByRef, so the caller also receives the values StrToDate returns.
        If SDateStr IsNot Nothing Then
            SDateStr = StrToDate(SDateStr, 1)
        End If
        If EDateStr IsNot Nothing Then
            EDateStr = StrToDate(EDateStr, 31)
        End If

        ' Each code is replaced by the table codes that are prefixes of it, sorted descending so
        ' the most specific comes first, plus a trailing empty entry that later means no filter.
        ' Example: "1203" with table codes 12 and 1203 gives {"1203","12",""}; an empty code gives
        ' {""}.
        Dim AllOulrArr As String()
        If oulOutlayCode <> "" Then
            AllOulrArr = (DTToStr(GetDbTable("SELECT oulOutlayCode FROM codOutlayCode WHERE codCodeVer=" & acvOutlayYear & " AND @CodeVal LIKE oulOutlayCode+'%' ORDER BY 1 DESC ", NewCodeParams(oulOutlayCode), CurConn, Nothing, -1), Nothing, ";", ",", False) & IIf(oulOutlayCode = "", "", ";")).Split(";")
        Else
            AllOulrArr = Split(oulOutlayCode, ";")
        End If

        ' Account kind and budget source have no hierarchy: a value yields {value,""} and an empty
        ' one yields {""}.
        Dim AllAccKindArr As String() = (acvAccKind & IIf(acvAccKind = "", "", ";")).Split(";")

        Dim AllBizArr As String()
        If acvBizCode <> "" Then
            AllBizArr = (DTToStr(GetDbTable("SELECT BizCode FROM codBizName WHERE codCodeVer=" & acvOutlayYear & " AND @CodeVal LIKE BizCode+'%' ORDER BY 1 DESC ", NewCodeParams(acvBizCode), CurConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acvBizCode = "", "", ";")).Split(";")
        Else
            AllBizArr = Split(acvBizCode, ";")
        End If

        Dim AllPlanArr As String()
        If plnPlanCode <> "" Then
            AllPlanArr = (DTToStr(GetDbTable("SELECT plnPlanCode FROM codPlanCode WHERE codCodeVer=" & acvOutlayYear & " AND @CodeVal LIKE plnPlanCode+'%' ORDER BY 1 DESC ", NewCodeParams(plnPlanCode), CurConn, Nothing, -1), Nothing, ";", ",", False) & IIf(plnPlanCode = "", "", ";")).Split(";")
        Else
            AllPlanArr = Split(plnPlanCode, ";")
        End If

        Dim AllBgtSourceArr As String() = (acvBgtSourceCode & IIf(acvBgtSourceCode = "", "", ";")).Split(";")

        ' Department and team codes are looked up without a code-table year.
        Dim AllWorkUnitArr As String()
        If acmWorkUnitNo <> "" Then
            AllWorkUnitArr = (DTToStr(GetDbTable("SELECT dptCode FROM codDepartName WHERE @CodeVal LIKE dptCode+'%' ORDER BY 1 DESC ", NewCodeParams(acmWorkUnitNo), CurConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmWorkUnitNo = "", "", ";")).Split(";")
        Else
            AllWorkUnitArr = Split(acmWorkUnitNo, ";")
        End If
        Dim AllBgtUnitArr As String()
        If acmBgtUnitNo <> "" Then
            AllBgtUnitArr = (DTToStr(GetDbTable("SELECT dptCode FROM codDepartName WHERE @CodeVal LIKE dptCode+'%' ORDER BY 1 DESC ", NewCodeParams(acmBgtUnitNo), CurConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmBgtUnitNo = "", "", ";")).Split(";")
        Else
            AllBgtUnitArr = Split(acmBgtUnitNo, ";")
        End If
        Dim AllTeaCodeArr As String()
        If acmTeaCode <> "" Then
            AllTeaCodeArr = (DTToStr(GetDbTable("SELECT teaCode FROM codTeamName WHERE @CodeVal LIKE teaCode+'%' ORDER BY 1 DESC ", NewCodeParams(acmTeaCode), CurConn, Nothing, -1), Nothing, ";", ",", False) & IIf(acmTeaCode = "", "", ";")).Split(";")
        Else
            AllTeaCodeArr = Split(acmTeaCode, ";")
        End If

        ' The SQL is built once from the first, most specific entry of every list; the loop below
        ' only reassigns values of parameters it finds by name in the command.
        Params = New ParameterCollection()
        ' An outlay year earlier than the budget year goes to GetUpYearVal, and passing a non-null
        ' Params makes it only build SQL and parameters without running them.
        If acvOutlayYear < acmYear AndAlso acvOutlayYear > 0 Then
            GetUpYearVal(acmYear, AllTeaCodeArr(0), acvOutlayYear, AllBgtSourceArr(0), AllAccKindArr(0), AllBgtUnitArr(0), AllWorkUnitArr(0), AllBizArr(0), AllPlanArr(0), AllOulrArr(0), EMonth, SMonth, Nothing, SQL, Params)

        Else
            ' Otherwise GetBudgetDT builds the query around a total that sums bgtMoney for rows
            ' whose bgtKind is neither '1' nor '2'.
            GetBudgetDT(EDateStr, SDateStr, EMonth, SMonth, acmYear, AllTeaCodeArr(0), acvOutlayYear, AllBgtSourceArr(0), AllAccKindArr(0), AllBgtUnitArr(0), AllWorkUnitArr(0), AllBizArr(0), AllPlanArr(0), AllOulrArr(0), "SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算", False, "", SQL, Params, 0, 0, 0, 0, Nothing)
        End If

        If CurConn.State <> ConnectionState.Open Then CurConn.Open()
        Dim GetCmd As New SqlCommand(SQL, CurConn)
        Dim DefaultTimeOut As Integer = ToolsFun.DbHelper.GetCmdTimeOut(CurConn.ConnectionString)
        If DefaultTimeOut >= 0 Then
            GetCmd.CommandTimeout = DefaultTimeOut
        End If
        If Params IsNot Nothing Then
            For Each tmpPar As SqlParameter In Params
                GetCmd.Parameters.Add(tmpPar)
            Next
        End If
        ' From here Params refers to the command's own collection, so assigning a value by name
        ' changes what the next execution sends.
        Params = GetCmd.Parameters

        Dim ResultVal As Double = Nothing
        Dim ReturnVal As Double = Nothing

        Dim LoopLower As Integer = Nothing
        Dim LoopUpper As Integer = Nothing
        Dim LowerX As Integer = Nothing
        Dim loopX As Integer = Nothing
        Dim UpperX As Integer = Nothing

        ' Slot order sets the widening order: slot 0, the outlay code, is widened first and slot
        ' 7, the team, last.
        Dim LoopLengthArr(7) As Integer
        LoopLengthArr(7) = AllTeaCodeArr.Length
        LoopLengthArr(6) = AllBgtUnitArr.Length
        LoopLengthArr(5) = AllWorkUnitArr.Length
        LoopLengthArr(4) = AllBgtSourceArr.Length
        LoopLengthArr(3) = AllPlanArr.Length
        LoopLengthArr(2) = AllBizArr.Length
        LoopLengthArr(1) = AllAccKindArr.Length
        LoopLengthArr(0) = AllOulrArr.Length

        LoopLower = 0
        Dim TotalNoValLen As Integer = 0
        ' Each list adds its length minus one widening steps. Example: lengths 3 and 2 with the
        ' rest 1 give 3, so steps 0 to 3 exist and step 3 leaves every filter empty.
        For LoopLower = 0 To UBound(LoopLengthArr)
            TotalNoValLen += LoopLengthArr(LoopLower) - 1
        Next

        LowerX = 0
        ' Steps 0 to TotalNoValLen are tried. With GetParentFlag the search starts at 1, so the
        ' exact combination is skipped.
        UpperX = TotalNoValLen

        Dim loopNoValArr(UBound(LoopLengthArr)) As Integer
        ReturnVal = 0
        ResultVal = 0

        If GetParentFlag Then
            LowerX += 1
        End If

        ' Bisection over steps: a zero total moves LowerX past the probe, while a nonzero total is
        ' kept and moves UpperX below it. The kept result is the lowest nonzero step whenever zero
        ' totals only occur at steps below the nonzero ones.
        Do Until LowerX > UpperX
            ' With GetParentFlag the first probe is step 1 itself rather than a midpoint, and the
            ' flag is then cleared so later probes bisect. A nonzero result there ends the search
            ' at once, because UpperX becomes 0.
            If GetParentFlag Then
                loopX = LowerX
                GetParentFlag = Nothing
            Else
                loopX = Int((LowerX + UpperX) / 2)
            End If
            LoopUpper = loopX

            ' Turns the step number into list indexes: each slot takes as much of the step as its
            ' list allows and passes the rest to the next slot. Example: step 2 with outlay
            ' {"1203","12",""} and acc kind {"A",""} picks "" and "A"; step 3 picks "" and "".
            For LoopLower = 0 To UBound(LoopLengthArr)
                If LoopUpper >= LoopLengthArr(LoopLower) Then
                    loopNoValArr(LoopLower) = LoopLengthArr(LoopLower) - 1
                Else
                    loopNoValArr(LoopLower) = LoopUpper
                End If
                LoopUpper -= loopNoValArr(LoopLower)
            Next

            ' Only parameters the built SQL declared are set; a filter that was empty from the
            ' start never got one.
            If Params.IndexOf("@acmTeaCode") >= 0 Then Params("@acmTeaCode").value = AllTeaCodeArr(loopNoValArr(7))
            If Params.IndexOf("@acmBgtUnitNo") >= 0 Then Params("@acmBgtUnitNo").value = AllBgtUnitArr(loopNoValArr(6))
            If Params.IndexOf("@acmWorkUnitNo") >= 0 Then Params("@acmWorkUnitNo").value = AllWorkUnitArr(loopNoValArr(5))
            If Params.IndexOf("@acvBgtSourceCode") >= 0 Then Params("@acvBgtSourceCode").value = AllBgtSourceArr(loopNoValArr(4))
            If Params.IndexOf("@plnPlanCode") >= 0 Then Params("@plnPlanCode").value = AllPlanArr(loopNoValArr(3))
            If Params.IndexOf("@acvBizCode") >= 0 Then Params("@acvBizCode").value = AllBizArr(loopNoValArr(2))
            If Params.IndexOf("@acvAccKind") >= 0 Then Params("@acvAccKind").value = AllAccKindArr(loopNoValArr(1))
            If Params.IndexOf("@oulOutlayCode") >= 0 Then Params("@oulOutlayCode").value = AllOulrArr(loopNoValArr(0))

            ' When biz, plan and outlay codes are all empty, 0 is sent as the year. In
            ' GetUpYearVal's SQL, NULLIF turns that 0 into a comparison of the column with itself,
            ' which drops the year filter.
            If Params.IndexOf("@acvOutlayYear") >= 0 Then
                If AllBizArr(loopNoValArr(2)) = "" AndAlso AllPlanArr(loopNoValArr(3)) = "" AndAlso AllOulrArr(loopNoValArr(0)) = "" Then
                    Params("@acvOutlayYear").value = 0
                Else
                    Params("@acvOutlayYear").value = acvOutlayYear
                End If
            End If

            ' On a query error the command is disposed and the connection closed before the
            ' exception is rethrown.
            Try
                ResultVal = GetDef(GetDbVal(GetCmd, Nothing, Nothing, -1), 0)
            Catch ex As Exception
                GetCmd.Dispose()
                GetCmd = Nothing
                CloseConn(CurConn)
                Throw
            End Try

            If ResultVal = 0 Then
                LowerX = loopX + 1
                Continue Do
            Else
                ' Every hit writes the matched combination back to the ByRef arguments, so they
                ' end up as the values of the last nonzero probe, matching ReturnVal.
                acmTeaCode = AllTeaCodeArr(loopNoValArr(7))
                acmBgtUnitNo = AllBgtUnitArr(loopNoValArr(6))
                acmWorkUnitNo = AllWorkUnitArr(loopNoValArr(5))
                acvBgtSourceCode = AllBgtSourceArr(loopNoValArr(4))
                base_plnPlanCode = AllPlanArr(loopNoValArr(3))
                acvAccKind = AllAccKindArr(loopNoValArr(1))
                base_acvBizCode = AllBizArr(loopNoValArr(2))
                base_oulOutlayCode = AllOulrArr(loopNoValArr(0))
                ReturnVal = ResultVal
                UpperX = loopX - 1
                Continue Do
            End If
        Loop

        GetCmd.Dispose()
        GetCmd = Nothing
        CloseConn(CurConn)

        ' When a year is known, codes get the "year:" prefix back, so the caller receives them in
        ' the same form it can pass in again.
        If ReturnVal <> 0 Then
            If acvOutlayYear > 0 Then
                If base_plnPlanCode <> "" Then base_plnPlanCode = acvOutlayYear & ":" & base_plnPlanCode
                If base_oulOutlayCode <> "" Then base_oulOutlayCode = acvOutlayYear & ":" & base_oulOutlayCode
                If base_acvBizCode <> "" Then base_acvBizCode = acvOutlayYear & ":" & base_acvBizCode
            End If
            GetHaveBgtValV1 = ReturnVal
        Else
            GetHaveBgtValV1 = 0
        End If

    End Function
#End Region
#End Region

#Region "查询父的值"
    ''' <summary>
    ''' 查询父类型的额度
    ''' </summary>
    ''' <param name="acmYear"></param>
    ''' <param name="acmTeaCode"></param>
    ''' <param name="acvOutlayYear"></param>
    ''' <param name="acvBgtSourceCode"></param>
    ''' <param name="acvAccKind"></param>
    ''' <param name="acmBgtUnitNo"></param>
    ''' <param name="acmWorkUnitNo"></param>
    ''' <param name="acvBizCode"></param>
    ''' <param name="plnPlanCode"></param>
    ''' <param name="oulOutlayCode"></param>
    ''' <param name="EMonth"></param>
    ''' <param name="SMonth"></param>
    ''' <param name="acmWordNum">查询的联系单的编号码段</param>
    ''' <param name="SQL">生成的sql语句</param>
    ''' <param name="Params">生成的参数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUpYearVal(Optional ByVal acmYear As Integer = Nothing, Optional ByVal acmTeaCode As String = Nothing, _
    Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing, _
    Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, _
    Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, _
    Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, _
    Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal acmWordNum As String = Nothing, _
     Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing) As Double

        ' Params_Init_As_New records whether this call created the collection; only then is the
        ' query executed at the end.
        Dim Params_Init_As_New As Boolean = False
        If Params Is Nothing Then
            Params_Init_As_New = True
            Params = New ParameterCollection()
        End If

        ' Every filter below is appended to the JOIN's ON clause, which for this inner join
        ' filters the same as a WHERE clause. Only main rows with acmBgtKind '1' count.
        SQL = "SELECT SUM(V.acvMoney) " & _
        "FROM actVisa V JOIN actMain M ON acmBgtKind='1' and V.acmYear=M.acmYear And V.acmNo=M.acmNo "

        Dim Param As IDataParameter
        '用预算年度查询
        If acmYear = -1 Then acmYear = GetWorkCYear(Nothing, 0)
        ' Above, an acmYear of -1 became the working year; 0, the default, adds no year filter.
        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            Param.Value = acmYear
            Params.Add(Param)
            SQL &= " AND M.acmYear=@acmYear"
        End If
        ' A non-empty team code becomes a prefix pattern. NULLIF turns an empty value into '%', so
        ' a caller reusing the command can widen this filter by setting the parameter to "".
        If acmTeaCode <> Nothing Then
            Param = New SqlParameter("@acmTeaCode", SqlDbType.VarChar)
            Param.Value = acmTeaCode & "%"
            Params.Add(Param)
            SQL &= " AND M.acmTeaCode LIKE ISNULL(NULLIF(@acmTeaCode,''),'%')"
        End If

        ' A "year:code" source code sets acvOutlayYear from atoi's value when that is positive and
        ' keeps the segment after the first colon. The remaining value is matched with LIKE
        ' without an added wildcard.
        If acvBgtSourceCode <> Nothing Then
            If Not acvBgtSourceCode.IndexOf(":") < 0 Then
                Dim YearVal As Integer = atoi(acvBgtSourceCode)
                If YearVal > 0 Then acvOutlayYear = YearVal
                acvBgtSourceCode = acvBgtSourceCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@acvBgtSourceCode", SqlDbType.VarChar)
            Param.Value = acvBgtSourceCode
            Params.Add(Param)
            SQL &= " AND V.acvBgtSourceCode LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')"
        End If

        '核定分录 
        If acvAccKind <> Nothing Then
            Param = New SqlParameter("@acvAccKind", SqlDbType.VarChar)
            Param.Value = acvAccKind
            Params.Add(Param)
            SQL &= " AND V.acvAccKind LIKE ISNULL(NULLIF(@acvAccKind,''),'%')"
        End If

        ' The budget unit filter falls back to the work unit column when the budget unit is null;
        ' the work unit filter below does the reverse.
        If acmBgtUnitNo <> Nothing Then
            Param = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            Param.Value = acmBgtUnitNo
            Params.Add(Param)
            SQL &= " AND ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo) LIKE ISNULL(NULLIF(@acmBgtUnitNo,''),'%')"
        End If
        If acmWorkUnitNo <> Nothing Then
            Param = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            Param.Value = acmWorkUnitNo
            Params.Add(Param)
            SQL &= " AND ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo) LIKE ISNULL(NULLIF(@acmWorkUnitNo,''),'%')"
        End If

        '业务科目
        If acvBizCode <> Nothing Then
            If Not acvBizCode.IndexOf(":") < 0 Then
                Dim YearVal As Integer = atoi(acvBizCode)
                If YearVal > 0 Then acvOutlayYear = YearVal
                acvBizCode = acvBizCode.Split(":"c)(1)
            End If
            ' ISNULL(@acvBizCode,'')+'%' makes this a prefix match, and an empty value matches
            ' every code; plan and outlay codes below use the same form.
            Param = New SqlParameter("@acvBizCode", SqlDbType.VarChar)
            Param.Value = acvBizCode & "%"
            Params.Add(Param)
            SQL &= " AND V.acvBizCode LIKE ISNULL(@acvBizCode,'')+'%'"
        End If
        '方案
        If plnPlanCode <> Nothing Then
            If Not plnPlanCode.IndexOf(":") < 0 Then
                Dim YearVal As Integer = atoi(plnPlanCode)
                If YearVal > 0 Then acvOutlayYear = YearVal
                plnPlanCode = plnPlanCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@plnPlanCode", SqlDbType.VarChar)
            Param.Value = plnPlanCode & "%"
            Params.Add(Param)
            SQL &= " AND V.acvPlanCode LIKE ISNULL(@plnPlanCode,'')+'%'"
        End If
        '预算科目
        If oulOutlayCode <> Nothing Then
            If Not oulOutlayCode.IndexOf(":") < 0 Then
                Dim YearVal As Integer = atoi(oulOutlayCode)
                If YearVal > 0 Then acvOutlayYear = YearVal
                oulOutlayCode = oulOutlayCode.Split(":"c)(1)
            End If
            Param = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar)
            Param.Value = oulOutlayCode & "%"
            Params.Add(Param)
            SQL &= " AND V.acvOutlayCode LIKE ISNULL(@oulOutlayCode,'')+'%'"
        End If

        '科目表年度
        If acvOutlayYear = -1 Then
            ' Only an acvOutlayYear of -1 is defaulted, and only when a biz, plan or outlay code
            ' is not Nothing; the default of 0 leaves the year unfiltered.
            If Not (plnPlanCode Is Nothing AndAlso oulOutlayCode Is Nothing) OrElse acvBizCode IsNot Nothing Then
                If acmYear > 0 Then
                    acvOutlayYear = acmYear
                Else
                    acvOutlayYear = GetWorkCYear(Nothing, 0)
                End If
            End If
        End If
        ' A row's outlay year falls back to its acmYear when it is null.
        If acvOutlayYear > 0 Then
            Param = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt)
            Param.Value = acvOutlayYear
            Params.Add(Param)
            SQL &= " AND ISNULL(V.acvOutlayYear,V.acmYear)=ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(V.acvOutlayYear,V.acmYear))"
        End If
        ' The compared document number is the first non-empty of acmTopWordNum, acmSourWordNum and
        ' acmWordNum, followed by '-' and acvNo (0 when null), matched by prefix.
        If acmWordNum <> Nothing Then
            Param = New SqlParameter("@acmWordNum", SqlDbType.VarChar)
            Param.Value = acmWordNum & "%"
            Params.Add(Param)
            SQL &= " AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(acvNo,0)) LIKE ISNULL(NULLIF(@acmWordNum,''),'%') " & vbCrLf
        End If

        '預留月份範圍
        If SMonth >= 0 Then
            ' Vouchers of an earlier budget year count as month 1, a later budget year as month 12,
            ' and the same year uses the budget month or the main month. -1 disables each
            ' bound.
            SQL &= " AND  ((V.acvBgtYear<M.acmYear And 1>=" & SMonth & ") OR (ISNULL(V.acvBgtYear,V.acmYear)=M.acmYear And ISNULL(V.acvBgtMonth,M.acmMonth)>=" & SMonth & ") OR (V.acvBgtYear>M.acmYear And 12>=" & SMonth & ") ) " & vbCrLf
        End If
        '預留月份範圍
        If EMonth >= 0 Then
            ' The upper bound mirrors the lower one using <=, and both month values are
            ' concatenated into the SQL as integers. Example: EMonth 6 keeps an earlier-year row
            ' (1<=6) and drops a later-year one (12<=6 fails).
            SQL &= " AND  ((V.acvBgtYear<M.acmYear And 1<=" & EMonth & ") OR (ISNULL(V.acvBgtYear,V.acmYear)=M.acmYear And ISNULL(V.acvBgtMonth,M.acmMonth)<=" & EMonth & ") OR (V.acvBgtYear>M.acmYear And 12<=" & EMonth & ") ) " & vbCrLf
        End If


        Try
            ' The query runs only when this method created Params. Build-only calls return 0
            ' and errors are passed on.
            If Params_Init_As_New Then Return CDbl(GetDef(GetDbVal(SQL, Params, Nothing, Nothing, -1), 0))
        Catch ex As Exception
            Throw
        End Try
        Return 0
    End Function
#End Region

    Private Shared Function NewCodeParams(ByVal CodeVal As String) As IDataParameterCollection
        Dim CodeParams As IDataParameterCollection = New ParameterCollection()
        Dim CodeParam As IDataParameter = New SqlParameter("@CodeVal", SqlDbType.VarChar)
        CodeParam.Value = CodeVal
        CodeParams.Add(CodeParam)
        Return CodeParams
    End Function

End Class
