' Builds SQL WHERE fragments that filter payment-detail rows by pass status and date range for up
' to five aliased tables: three acm tables (M, M1, M2) and two acp tables (P, P1). It then either
' wraps them into a full query through GetPayDtlBaseSQL or hands them back. The PassMode codes
' decide which flag each alias must match. That choice also decides which date column the
' SDate/EDate bounds are tested against. Dates enter the SQL only as the @SDate and @EDate
' parameter names, so the caller must bind both on the command that runs the result. When acmYear
' is given, a bound that reaches past either end of that year is dropped before any fragment is
' built.
Imports ToolsFun.GlobalVar
Imports ToolsFun.FileFun
Imports ToolsFun.GenFun
Imports ToolsFun.WebFileIO
Imports ToolsFun.FileExFun
Imports ToolsFun.WebFileFun
Imports ToolsFun.DataFun
Imports ToolsFun.DBOkSch
Imports ToolsFun
Imports Connect.FunLib
Imports DB.MainDataAccess.DAT
Imports DB.MainSearch.DAT
Imports DB.ReportSearch.DAT
Imports DB.MainBaseDB
Imports DB.ImportData
Imports DB.ImportData.DAT

Partial Public Class ReportFun


    '處理状況檢查表
    Public Shared Function GetPayDtlPassDateSQL(Optional ByVal EDate As String = Nothing, _
                                        Optional ByVal SDate As String = Nothing, _
                                        Optional ByVal PassMode As String = Nothing, _
                                        Optional ByVal acmYear As Integer = 0, _
                                        Optional ByVal SumResFlag As Integer = 5, _
                                        Optional ByRef MFilter As String = Nothing, _
                                        Optional ByRef M1Filter As String = Nothing, _
                                        Optional ByRef M2Filter As String = Nothing, _
                                        Optional ByRef PFilter As String = Nothing, _
                                        Optional ByRef P1Filter As String = Nothing, _
                                        Optional ByVal RetKind As Integer = 0, _
                                        Optional ByVal Kind1Res2_3_11Flag As Boolean = True, _
                                        Optional ByVal Kind2Res3_11Flag As Boolean = True, _
                                        Optional ByVal Kind3Res11Flag As Boolean = True, _
                                        Optional ByVal Kind11Res12Flag As Boolean = True, _
                                        Optional ByVal M As String = "M", _
                                        Optional ByVal M1 As String = "M1", _
                                        Optional ByVal M2 As String = "M2", _
                                        Optional ByVal P As String = "P", _
                                        Optional ByVal P1 As String = "P1" _
                                    ) As String

        Dim MList As String
        Dim M1List As String, M2List As String, PList As String, P1List As String
        Dim i As Integer

        Dim arr As String()
        Dim ArrCount As Integer
        Dim KindFilter As String

        Dim M1PassFlag As String, M1UnitPassFlag As String
        Dim M2PassFlag As String, M2UnitPassFlag As String
        Dim M3PassFlag As String
        Dim PPassFlag As String
        Dim P1PassFlag As String

        Dim isNextYear As Boolean
        Dim tmpYear As String
        '丟棄超過年底的資料
        If acmYear > 0 Then
            If EDate <> Nothing Then
                tmpYear = WebDateFun.StrToDate(EDate, 31)
                ' An EDate on or after the last day of the year is cleared, so no upper bound is
                ' emitted for any alias.
                If tmpYear >= CStr(acmYear + 1911) & "/12/31" Then EDate = Nothing
            End If
            ' True only when SDate is given and converts to a value not after the first day of the
            ' year, and then SDate is cleared. For example, with acmYear 112, "2023/01/01" is
            ' dropped but "2023/02/01" is kept. An empty SDate short-circuits, so StrToDate is not
            ' called.
            isNextYear = Not (SDate = Nothing OrElse WebDateFun.StrToDate(SDate, 1) > CStr(acmYear + 1911) & "/01/01")
            If isNextYear Then SDate = Nothing
        End If

        ' Nothing means "no condition"; each flag stays Nothing unless a PassMode code sets it.
        M1UnitPassFlag = Nothing : M1PassFlag = Nothing
        M2UnitPassFlag = Nothing : M2PassFlag = Nothing
        M3PassFlag = Nothing
        PPassFlag = Nothing
        P1PassFlag = Nothing

        ' PassMode is a comma-separated list whose entries are trimmed, and unknown codes are
        ' ignored. A later code overwrites the same flag, but no code clears another flag. For
        ' example, "1,11" leaves M1PassFlag "1" with M1UnitPassFlag "0".
        If PassMode <> Nothing Then
            arr = PassMode.Split(","c)
            For i = 0 To arr.Length - 1
                KindFilter = Trim(arr(i))
                ' Codes 1x drive alias M, 2x alias M1, 3x alias M2, 6x alias P and 7x alias P1.
                ' Codes 10, 1, 20 and 2 set the pass flag and also force the unit flag to "1",
                ' while 11, 12, 21 and 22 set only the unit flag.
                Select Case KindFilter
                    Case "11"
                        M1UnitPassFlag = "0"
                    Case "12"
                        M1UnitPassFlag = "1"
                    Case "10"
                        M1PassFlag = "0" : M1UnitPassFlag = "1"
                    Case "1"
                        M1PassFlag = "1" : M1UnitPassFlag = "1"
                    Case "21"
                        M2UnitPassFlag = "0"
                    Case "22"
                        M2UnitPassFlag = "1"
                    Case "20"
                        M2PassFlag = "0" : M2UnitPassFlag = "1"
                    Case "2"
                        M2PassFlag = "1" : M2UnitPassFlag = "1"
                    Case "30"
                        M3PassFlag = "0"
                    Case "3"
                        M3PassFlag = "1"
                    Case "60"
                        PPassFlag = "0"
                    Case "6"
                        PPassFlag = "1"
                    Case "70"
                        P1PassFlag = "0"
                    Case "7"
                        P1PassFlag = "1"
                End Select
            Next
        End If

        ' Each fragment is built with &= starting from Nothing. A fragment with nothing appended
        ' stays Nothing, so concatenating it with a caller filter later yields just that filter.
        MList = Nothing : M1List = Nothing : M2List = Nothing : PList = Nothing : P1List = Nothing

        ' VB string comparison treats "" like Nothing, so an empty alias skips its table and empty
        ' dates emit no bound.
        If M <> Nothing Then
            ' The pass flag takes priority over the unit flag, so at most one flag condition is
            ' emitted. ISNULL(...,'0') lets rows with a NULL flag match code "0".
            If M1PassFlag <> Nothing Then
                MList &= " AND ISNULL(" & M & ".acmPassFlag,'0')='" & M1PassFlag & "' " & vbCrLf
            ElseIf M1UnitPassFlag <> Nothing Then
                MList &= " AND ISNULL(" & M & ".acmUnitPassFlag,'0')='" & M1UnitPassFlag & "' " & vbCrLf
            End If
            ' The date column follows the flags: acmPassDate when the pass flag is "1",
            ' acmUnitPassDate when the unit flag is "1", otherwise the record date. With code
            ' "10", rows need acmPassFlag 0 and their dates are tested on acmUnitPassDate.
            If M1PassFlag = "1" Then
                If SDate <> Nothing Then MList &= " AND " & M & ".acmPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then MList &= "AND " & M & ".acmPassDate<=@EDate " & vbCrLf
            ElseIf M1UnitPassFlag = "1" Then
                If SDate <> Nothing Then MList &= " AND " & M & ".acmUnitPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then MList &= " AND " & M & ".acmUnitPassDate<=@EDate " & vbCrLf
            Else
                ' When acmDate is NULL, a date string is assembled from acmYear+1911, a
                ' zero-padded month and acmDay (defaulting to 1). For example, year 112, month 3
                ' and a NULL day give '2023/03/01'. That string is compared as text, so @SDate
                ' must use the same slash layout.
                If SDate <> Nothing Then MList &= " AND (" & M & ".acmDate>=@SDate OR (" & M & ".acmDate IS NULL AND (LTRIM(" & M & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M & ".acmDay,1)),2))>=@SDate)) " & vbCrLf
                If EDate <> Nothing Then
                    MList &= " AND (" & M & ".acmDate<=@EDate OR (" & M & ".acmDate IS NULL AND  (LTRIM(" & M & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M & ".acmDay,1)),2))<=@EDate)) " & vbCrLf
                End If
            End If
        End If
        ' Same rules as the M block, applied to alias M1 but driven by the M2 flags from the 2x
        ' codes.
        If M1 <> Nothing Then
            If M2PassFlag <> Nothing Then
                M1List &= " AND ISNULL(" & M1 & ".acmPassFlag,'0')='" & M2PassFlag & "' " & vbCrLf
            ElseIf M2UnitPassFlag <> Nothing Then
                M1List &= " AND ISNULL(" & M1 & ".acmUnitPassFlag,'0')='" & M2UnitPassFlag & "' " & vbCrLf
            End If
            If M2PassFlag = "1" Then
                If SDate <> Nothing Then M1List &= " AND " & M1 & ".acmPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then M1List &= " AND " & M1 & ".acmPassDate<=@EDate " & vbCrLf
            ElseIf M2UnitPassFlag = "1" Then
                If SDate <> Nothing Then M1List &= " AND " & M1 & ".acmUnitPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then M1List &= " AND " & M1 & ".acmUnitPassDate<=@EDate " & vbCrLf
            Else
                If SDate <> Nothing Then M1List &= " AND (" & M1 & ".acmDate>=@SDate OR (" & M1 & ".acmDate IS NULL AND (LTRIM(" & M1 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M1 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M1 & ".acmDay,1)),2))>=@SDate)) " & vbCrLf
                If EDate <> Nothing Then M1List &= " AND (" & M1 & ".acmDate<=@EDate OR (" & M1 & ".acmDate IS NULL AND  (LTRIM(" & M1 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M1 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M1 & ".acmDay,1)),2))<=@EDate)) " & vbCrLf
            End If
        End If

        ' Alias M2 has only a pass flag (codes 30 and 3) and no unit-pass branch. Its dates use
        ' acmPassDate only when that flag is "1".
        If M2 <> Nothing Then
            If M3PassFlag <> Nothing Then
                M2List &= " AND ISNULL(" & M2 & ".acmPassFlag,'0')='" & M3PassFlag & "' " & vbCrLf
            End If
            If M3PassFlag = "1" Then
                If SDate <> Nothing Then M2List &= " AND " & M2 & ".acmPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then M2List &= " AND " & M2 & ".acmPassDate<=@EDate " & vbCrLf
            Else
                If SDate <> Nothing Then M2List &= " AND (" & M2 & ".acmDate>=@SDate OR (" & M2 & ".acmDate IS NULL AND (LTRIM(" & M2 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M2 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M2 & ".acmDay,1)),2))>=@SDate)) " & vbCrLf
                If EDate <> Nothing Then M2List &= " AND (" & M2 & ".acmDate<=@EDate OR (" & M2 & ".acmDate IS NULL AND  (LTRIM(" & M2 & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & M2 & ".acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & M2 & ".acmDay,1)),2))<=@EDate)) " & vbCrLf
            End If
        End If

        ' Alias P tests acpPassFlag and acpPassDate. Its fallback composes the date from
        ' acpPayYear/Month/Day with no day default, so under default NULL concatenation a NULL
        ' acpPayDay makes the string NULL and the row fails the bound.
        If P <> Nothing Then
            If PPassFlag <> Nothing Then
                PList &= " AND ISNULL(" & P & ".acpPassFlag,'0')='" & PPassFlag & "' " & vbCrLf
            End If
            If PPassFlag = "1" Then
                If SDate <> Nothing Then PList &= " AND " & P & ".acpPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then PList &= " AND " & P & ".acpPassDate<=@EDate " & vbCrLf
            Else
                If SDate <> Nothing Then PList &= " AND (" & P & ".acmDate>=@SDate OR (" & P & ".acmDate IS NULL AND (LTRIM(" & P & ".acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayDay),2))>=@SDate)) " & vbCrLf
                If EDate <> Nothing Then PList &= " AND (" & P & ".acmDate<=@EDate OR (" & P & ".acmDate IS NULL AND (LTRIM(" & P & ".acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P & ".acpPayDay),2))<=@EDate)) " & vbCrLf
            End If
        End If
        If P1 <> Nothing Then
            If P1PassFlag <> Nothing Then
                P1List &= " AND ISNULL(" & P1 & ".acpPassFlag,'0')='" & P1PassFlag & "' " & vbCrLf
            End If
            If P1PassFlag = "1" Then
                If SDate <> Nothing Then P1List &= " AND " & P1 & ".acpPassDate>=@SDate " & vbCrLf
                If EDate <> Nothing Then P1List &= " AND " & P1 & ".acpPassDate<=@EDate " & vbCrLf
            Else
                ' For P1, the composed year prefers acpPayYear1 and falls back to acpPayYear.
                If SDate <> Nothing Then P1List &= " AND (" & P1 & ".acmDate>=@SDate OR (" & P1 & ".acmDate IS NULL AND (LTRIM(IsNull(" & P1 & ".acpPayYear1, " & P1 & ".acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayDay),2))>=@SDate)) " & vbCrLf
                If EDate <> Nothing Then P1List &= " AND (" & P1 & ".acmDate<=@EDate OR (" & P1 & ".acmDate IS NULL AND (LTRIM(IsNull(" & P1 & ".acpPayYear1, " & P1 & ".acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & P1 & ".acpPayDay),2))<=@EDate)) " & vbCrLf
            End If
        End If


        ' Each generated fragment is placed before the caller's matching ByRef filter and passed
        ' to GetPayDtlBaseSQL with the fixed view aliases "V" to "PV1". The full SQL it returns
        ' becomes the result, and in this branch the ByRef filters are left unchanged.
        If RetKind = 0 Then
            MList = GetPayDtlBaseSQL(
                                acmYear,
                                SumResFlag,
                                MList & MFilter,
                                M1List & M1Filter,
                                M2List & M2Filter,
                                PList & PFilter,
                                P1List & P1Filter,
                                Kind1Res2_3_11Flag,
                                Kind2Res3_11Flag,
                                Kind3Res11Flag,
                                Kind11Res12Flag,
                                "V",
                                "V1",
                                "V2",
                                "PV",
                                "PV1",
                                M,
                                M1,
                                M2,
                                P,
                                P1
                            )

        Else
            ' For any non-zero RetKind, the ByRef filters are overwritten with only the generated
            ' fragments, discarding what the caller passed in. This lets the caller read all five
            ' back.
            MFilter = MList
            M1Filter = M1List
            M2Filter = M2List
            PFilter = PList
            P1Filter = P1List
            ' The return value picks one fragment: 2 gives M1, 3 gives M2, 11 gives P and 12 gives
            ' P1. Any other non-zero value gives the M fragment, which may be Nothing if no
            ' condition applied.
            Select Case RetKind
                Case 2
                    MList = M1List
                Case 3
                    MList = M2List
                Case 11
                    MList = PList
                Case 12
                    MList = P1List
                Case Else
                    MList = MList
            End Select
        End If

        GetPayDtlPassDateSQL = MList

    End Function

End Class
