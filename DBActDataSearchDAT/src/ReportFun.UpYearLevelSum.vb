' Two independent helpers for budget reports. GetUpYearVal builds a parameterised SUM over actVisa
' joined to actMain, adding one AND clause and one parameter for each filter argument it is given.
' It runs the query through MsDbFun.GetDbVal only when it created the parameter collection itself.
' LevelSumPayGroupDT rewrites a report DataTable in place: semicolon-packed amounts are split into
' their own columns, and each detail row's amounts are added into the earlier group rows whose key
' columns match it.
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.DbClass
Imports DB.ActBaseSQL.DAT

Partial Public Class ReportFun

    ''' <summary>
    ''' Sums the voucher amounts of budget-kind 1 entries that match the given filters. If the
    ''' caller passes its own Params, this only builds SQL and Params and returns 0. A failed query
    ''' throws.
    ''' </summary>
    Public Shared Function GetUpYearVal(Optional ByVal acmYear As Integer = 0, _
                                Optional ByVal acmTeaCode As String = Nothing, _
                                Optional ByVal acvOutlayYear As Integer = 0, _
                                Optional ByVal acvBgtSourceCode As String = Nothing, _
                                Optional ByVal acvAccKind As String = Nothing, _
                                Optional ByVal acmBgtUnitNo As String = Nothing, _
                                Optional ByVal acmWorkUnitNo As String = Nothing, _
                                Optional ByVal acvBizCode As String = Nothing, _
                                Optional ByVal plnPlanCode As String = Nothing, _
                                Optional ByVal oulOutlayCode As String = Nothing, _
                                Optional ByVal EMonth As Integer = -1, _
                                Optional ByVal SMonth As Integer = -1, _
                                Optional ByVal acmWordNum As String = Nothing, _
                                Optional ByRef SQL As String = Nothing, _
                                Optional ByRef Params As IDataParameterCollection = Nothing _
                                ) As Double

        Dim strErr As String
        Dim blnIsNew As Boolean = (Params Is Nothing)
        Dim param As IDataParameter
        ' When the caller supplies Params, every parameter below is appended to that caller-owned
        ' collection, and SQL is overwritten with the newly built text.
        If blnIsNew Then Params = New ParameterCollection
        Dim PInt As Integer

        ' The budget-kind test sits in the JOIN's ON clause, so every later filter is appended
        ' with AND and no WHERE is ever written.
        SQL = "SELECT SUM(V.acvMoney) " & _
                "FROM actVisa V " & _
                   "JOIN actMain M ON acmBgtKind='1' and V.acmYear=M.acmYear And V.acmNo=M.acmNo "
        ' Passing -1 substitutes the current working year from WebDateFun.GetWorkCYear. The
        ' default 0, or any other non-positive value, adds no year filter.
        If acmYear = -1 Then acmYear = WebDateFun.GetWorkCYear(strErr, 0)
        If acmYear > 0 Then
            param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            param.Value = acmYear
            Params.Add(param)
            SQL &= " AND M.acmYear=@acmYear"
        End If
        ' For VB strings, comparing with Nothing treats Nothing as "", so both Nothing and an
        ' empty string skip the filter. The appended "%" turns the value into a prefix match.
        If acmTeaCode <> Nothing Then
            param = New SqlParameter("@acmTeaCode", SqlDbType.VarChar)
            param.Value = acmTeaCode & "%"
            Params.Add(param)
            SQL &= " AND M.acmTeaCode LIKE ISNULL(NULLIF(@acmTeaCode,''),'%')"
        End If
        If acvBgtSourceCode <> Nothing Then
            ' A value of the form "year:code" is split: the segment after the first colon becomes
            ' the code, and a positive StrFun.atoi result replaces the outlay year. Only one
            ' segment is kept, so "a:b:c" yields "b".
            If acvBgtSourceCode.IndexOf(":") >= 0 Then
                PInt = StrFun.atoi(acvBgtSourceCode)
                If PInt > 0 Then
                    acvOutlayYear = PInt
                End If
                acvBgtSourceCode = acvBgtSourceCode.Split(":")(1)
            End If
            param = New SqlParameter("@acvBgtSourceCode", SqlDbType.VarChar)
            param.Value = acvBgtSourceCode
            Params.Add(param)
            ' No "%" is appended here, so the match is exact unless the value carries wildcards. A
            ' value such as "12:" leaves an empty code, which NULLIF turns into '%' and so matches
            ' every row.
            SQL &= " AND V.acvBgtSourceCode LIKE ISNULL(NULLIF(@acvBgtSourceCode,''),'%')"
        End If
        If acvAccKind <> Nothing Then
            param = New SqlParameter("@acvAccKind", SqlDbType.VarChar)
            param.Value = acvAccKind
            Params.Add(param)
            SQL &= " AND V.acvAccKind LIKE ISNULL(NULLIF(@acvAccKind,''),'%')"
        End If

        If acmBgtUnitNo <> Nothing Then
            param = New SqlParameter("@acmBgtUnitNo", SqlDbType.VarChar)
            param.Value = acmBgtUnitNo
            Params.Add(param)
            ' A main record with no budget unit is matched on its work unit instead; the work-unit
            ' filter below uses the reverse fallback.
            SQL &= " AND ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo) LIKE ISNULL(NULLIF(@acmBgtUnitNo,''),'%')"
        End If
        If acmWorkUnitNo <> Nothing Then
            param = New SqlParameter("@acmWorkUnitNo", SqlDbType.VarChar)
            param.Value = acmWorkUnitNo
            Params.Add(param)
            SQL &= " AND ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo) LIKE ISNULL(NULLIF(@acmWorkUnitNo,''),'%')"
        End If
        If acvBizCode <> Nothing Then
            If acvBizCode.IndexOf(":") >= 0 Then
                PInt = StrFun.atoi(acvBizCode)
                If PInt > 0 Then
                    acvOutlayYear = PInt
                End If
                acvBizCode = acvBizCode.Split(":")(1)
            End If
            param = New SqlParameter("@acvBizCode", SqlDbType.VarChar)
            param.Value = acvBizCode & "%"
            Params.Add(param)
            ' The parameter already ends in "%", so the pattern ends in "%%", which is still a
            ' plain prefix match.
            SQL &= " AND V.acvBizCode LIKE ISNULL(@acvBizCode,'')+'%'"
        End If
        If plnPlanCode <> Nothing Then
            If plnPlanCode.IndexOf(":") >= 0 Then
                PInt = StrFun.atoi(plnPlanCode)
                If PInt > 0 Then
                    acvOutlayYear = PInt
                End If
                plnPlanCode = plnPlanCode.Split(":")(1)
            End If
            param = New SqlParameter("@plnPlanCode", SqlDbType.VarChar)
            param.Value = plnPlanCode & "%"
            Params.Add(param)
            SQL &= " AND V.acvPlanCode LIKE ISNULL(@plnPlanCode,'')+'%'"
        End If
        If oulOutlayCode <> Nothing Then
            If oulOutlayCode.IndexOf(":") >= 0 Then
                PInt = StrFun.atoi(oulOutlayCode)
                If PInt > 0 Then
                    acvOutlayYear = PInt
                End If
                oulOutlayCode = oulOutlayCode.Split(":")(1)
            End If
            param = New SqlParameter("@oulOutlayCode", SqlDbType.VarChar)
            param.Value = oulOutlayCode & "%"
            Params.Add(param)
            SQL &= " AND V.acvOutlayCode LIKE ISNULL(@oulOutlayCode,'')+'%'"
        End If

        ' An outlay year of -1 is resolved only when a business, plan or outlay code was passed:
        ' it becomes acmYear if that is positive, otherwise the working year. Unlike the tests
        ' above, IsNot Nothing is true for an empty string.
        If acvOutlayYear = -1 AndAlso (plnPlanCode IsNot Nothing OrElse oulOutlayCode IsNot Nothing OrElse acvBizCode IsNot Nothing) Then
            If acmYear > 0 Then
                acvOutlayYear = acmYear
            Else
                acvOutlayYear = WebDateFun.GetWorkCYear(strErr, 0)
            End If
        End If
        If acvOutlayYear > 0 Then
            param = New SqlParameter("@acvOutlayYear", SqlDbType.SmallInt)
            param.Value = acvOutlayYear
            Params.Add(param)
            ' A voucher with no outlay year is compared using its own acmYear.
            SQL &= " AND ISNULL(V.acvOutlayYear,V.acmYear)=ISNULL(NULLIF(@acvOutlayYear,0),ISNULL(V.acvOutlayYear,V.acmYear))"
        End If

        If acmWordNum <> Nothing Then
            param = New SqlParameter("@acmWordNum", SqlDbType.VarChar)
            param.Value = acmWordNum & "%"
            Params.Add(param)
            ' The compared text is the top word number, else the source word number, else the main
            ' word number, then "-" and the voucher number. For example, word number "W1" and
            ' acvNo 7 give "W1-7", which is tested as a prefix against acmWordNum.
            SQL &= "AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(acvNo,0)) LIKE ISNULL(NULLIF(@acmWordNum,''),'%') " & vbCrLf
        End If

        ' The month range maps each voucher to one month. Earlier budget years count as month 1,
        ' later budget years as month 12, and the same year uses the budget month or the main
        ' month. With SMonth 3, an earlier-year voucher (month 1) drops out. -1 disables either
        ' bound.
        If SMonth >= 0 Then
            ' SMonth and EMonth are written into the SQL text as integer literals rather than as
            ' parameters.
            SQL &= "AND  ((V.acvBgtYear<M.acmYear And 1>=" & SMonth & ") " & _
                    "OR (ISNULL(V.acvBgtYear,V.acmYear)=M.acmYear And ISNULL(V.acvBgtMonth,M.acmMonth)>=" & SMonth & ") " & _
                    "OR (V.acvBgtYear>M.acmYear And 12>=" & SMonth & ") ) " & vbCrLf
        End If
        If EMonth >= 0 Then
            SQL &= "AND  ((V.acvBgtYear<M.acmYear And 1<=" & EMonth & ") " & _
                    "OR (ISNULL(V.acvBgtYear,V.acmYear)=M.acmYear And ISNULL(V.acvBgtMonth,M.acmMonth)<=" & EMonth & ") " & _
                    "OR (V.acvBgtYear>M.acmYear And 12<=" & EMonth & ") ) " & vbCrLf
        End If

        Try
            If blnIsNew Then
                ' When no rows match, SUM yields NULL. The result goes through StrFun.GetDef with
                ' default 0 before CDbl.
                Return CDbl(StrFun.GetDef(MsDbFun.GetDbVal(SQL, Params, Nothing, Nothing, -1), 0))
            End If
        Catch ex As Exception
            Throw
        End Try
        ' Reached only when the caller supplied Params, so no query was run.
        Return 0
    End Function


    ''' <summary>
    ''' Rows whose amount cell has no ";" are group rows: their amounts are zeroed and their indexes
    ''' kept in AL. Rows containing ";" are detail rows: they are unpacked and added into each kept
    ''' group row that still matches. A group row is dropped from AL for good at the first detail
    ''' row that does not match it.
    ''' </summary>
    Public Shared Function LevelSumPayGroupDT(ByRef DT As DataTable) As DataTable
        ' The table layout is chosen by which amount column exists; the second layout is assumed
        ' when "預算金額" is absent.
        Dim strPayFiled As String = "預算金額"
        Dim NC As Integer
        If Not DT.Columns.Contains(strPayFiled) Then
            strPayFiled = "原分配預算數"
        End If

        ' Columns before the first "項目" or amount column are the key columns compared below. If
        ' neither is found, NameBeginC stays 0, so every group row matches every detail row.
        Dim NameBeginC As Integer = 0
        For NC = 0 To DT.Columns.Count - 1
            If DT.Columns(NC).ColumnName = "項目" OrElse DT.Columns(NC).ColumnName = strPayFiled Then
                NameBeginC = NC
                Exit For
            End If
        Next

        Dim AL As New ArrayList
        Dim FromColAry() As String
        Dim R, C As Integer, FC As Integer
        Dim vSum As Integer
        For R = 0 To DT.Rows.Count - 1
            If CStr(DT.Rows(R).Item(strPayFiled)).IndexOf(";") < 0 Then
                DT.Rows(R).Item(strPayFiled) = 0
                If strPayFiled = "預算金額" Then
                    ' Detail rows keep their own "累計分配數", which is added into the group rows
                    ' below.
                    DT.Rows(R).Item("累計分配數") = 0
                End If
                ' AL holds the table indexes of the group rows seen so far, in table order.
                AL.Add(R)
                Continue For
            End If
            ' Three parts are read. For example, "100;20;5" in the second layout sets the original
            ' amount 100, inflow 20 (20 percent) and outflow 5 (5 percent), and the amount after
            ' transfers becomes 115.
            FromColAry = CStr(DT.Rows(R).Item(strPayFiled)).Split(";")
            If strPayFiled = "預算金額" Then
                DT.Rows(R).Item("預算金額") = FromColAry(0)
                DT.Rows(R).Item("預備金或追加減預算金額") = FromColAry(1)
                DT.Rows(R).Item("流入流出金額") = FromColAry(2)
            Else
                DT.Rows(R).Item("原分配預算數") = FromColAry(0)
                DT.Rows(R).Item("流入金額") = FromColAry(1)
                DT.Rows(R).Item("流入百分比") = (DT.Rows(R).Item("流入金額") * 100) / DT.Rows(R).Item("原分配預算數")
                DT.Rows(R).Item("流出金額") = FromColAry(2)
                DT.Rows(R).Item("流出百分比") = (DT.Rows(R).Item("流出金額") * 100) / DT.Rows(R).Item("原分配預算數")
                DT.Rows(R).Item("流用後分配預算數") = DT.Rows(R).Item("原分配預算數") + DT.Rows(R).Item("流入金額") - DT.Rows(R).Item("流出金額")
            End If
            ' Walking backwards lets RemoveAt(FC) drop an entry without shifting the indexes still
            ' to be visited.
            For FC = AL.Count - 1 To 0 Step -1
                vSum = 0
                For C = 0 To NameBeginC - 1
                    ' A key column counts as matching when the detail cell is empty or equals the
                    ' group cell, and all key columns must match. With keys (A, B), detail (A, "")
                    ' matches group (A, X), but detail (A, Y) removes group (A, X) from AL.
                    If (DT.Rows(R).Item(C) & "") = "" OrElse DT.Rows(AL(FC)).Item(C) = DT.Rows(R).Item(C) Then
                        vSum += 1
                    End If
                Next '建立合併列
                If vSum >= NameBeginC Then
                    If strPayFiled = "預算金額" Then
                        DT.Rows(AL(FC)).Item("預算金額") += DT.Rows(R).Item("預算金額")
                        DT.Rows(AL(FC)).Item("預備金或追加減預算金額") += DT.Rows(R).Item("預備金或追加減預算金額")
                        DT.Rows(AL(FC)).Item("流入流出金額") += DT.Rows(R).Item("流入流出金額")
                        DT.Rows(AL(FC)).Item("累計分配數") += DT.Rows(R).Item("累計分配數")
                    Else
                        DT.Rows(AL(FC)).Item("原分配預算數") += DT.Rows(R).Item("原分配預算數")
                        DT.Rows(AL(FC)).Item("流入金額") += DT.Rows(R).Item("流入金額")
                        ' Percentages are recomputed from the group's running totals rather than
                        ' summed from the details.
                        DT.Rows(AL(FC)).Item("流入百分比") = (DT.Rows(AL(FC)).Item("流入金額") * 100) / DT.Rows(AL(FC)).Item("原分配預算數")
                        DT.Rows(AL(FC)).Item("流出金額") += DT.Rows(R).Item("流出金額")
                        DT.Rows(AL(FC)).Item("流出百分比") = (DT.Rows(AL(FC)).Item("流出金額") * 100) / DT.Rows(AL(FC)).Item("原分配預算數")
                        DT.Rows(AL(FC)).Item("流用後分配預算數") = DT.Rows(AL(FC)).Item("原分配預算數") + DT.Rows(AL(FC)).Item("流入金額") - DT.Rows(AL(FC)).Item("流出金額")
                    End If
                Else
                    AL.RemoveAt(FC)
                End If
            Next
        Next

        Return DT
    End Function

End Class
