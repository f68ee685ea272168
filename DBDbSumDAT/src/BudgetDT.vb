Imports ToolsFun.MsDbFun, ToolsFun.WebDateFun, ToolsFun.StrFun
Imports System.Data.SqlClient
Imports DB.CarryOver.DAT

Partial Public Class BudgetDT

    ''' <summary>
    ''' Queries payment progress for rows chosen by Budget.GetActVisaSQL and Budget.GetActTrlSQL,
    ''' and can mark the matching actMain rows as finished. GetActVisaDT and GetActTrlDT return
    ''' DataTables; unless GetFlag is 0, they keep only rows still owed money or rows not yet linked
    ''' to a payment. GetNoPayCnt and SetPayOk share one counting scheme. They first count
    ''' trip-detail rows against their payment links, and fall back to comparing each visa amount
    ''' with what was paid against it when GetFlag is 2 or no trip rows exist. SetPayOk then writes
    ''' acmFinalKind and acmFinalDate from that result. Every query goes through ToolsFun.MsDbFun on
    ''' the caller's optional Conn.
    ''' </summary>
    Public Shared Function GetActVisaDT(Optional ByVal GetFlag As Integer = 1 _
        , Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = Nothing _
        , Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing _
        , Optional ByVal ValKind As String = Nothing, Optional ByVal DepCode As String = Nothing _
        , Optional ByVal PlanCode As String = Nothing, Optional ByVal OutlayCode As String = Nothing _
        , Optional ByVal oulYear As Integer = Nothing, Optional ByVal EMonth As Integer = Nothing _
        , Optional ByVal SMonth As Integer = Nothing, Optional ByVal RepayKind As String = Nothing _
        , Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal TeamCode As String = Nothing _
        , Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal MapFlag As Boolean = False) As DataTable
        ' PayVal is the amount already paid against one visa row: acvMoney plus acvAdjustMoney
        ' over every actPayVisa row with the same acmYear, acmNo and acvNo, with NULLs counted as
        ' 0. The join to actPay counts only rows that have a payment header. For example, payments
        ' of 600 and 300 with an adjustment of -50 give 850, and a visa with no payments gives 0.
        Dim SqlText = "B.*,PayVal=(SELECT ISNULL(SUM(ISNULL(PV.acvMoney,0)+ISNULL(PV.acvAdjustMoney,0)),0) FROM actPayVisa PV" & _
                        " JOIN actPay P ON PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo " & _
                        " WHERE A.acmYear=PV.acmYear AND A.acmNo=PV.acmNo and B.acvNo=PV.acvNo) "
        ' GetFlag 0 returns every selected visa row, fully paid ones included.
        If GetFlag = 0 Then
            Return ToolsFun.MsDbFun.GetDbTable(Budget.GetActVisaSQL(SqlText, 2, WordNum, WorkYear, EDate, SDate, ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, RepayKind, WordNumSubNo, JoinCodeFlag, TeamCode, False, MapFlag) & _
                                 " ORDER BY A.acmYear,A.acmNo,B.acvNo", , Conn)
        Else
            ' The inner query is wrapped so the outer WHERE can use the computed PayVal column.
            ' Only rows still owed money survive; a visa of 1000 with PayVal 850 returns RestVal
            ' 150, and one with PayVal 1000 is dropped.
            SqlText = "SELECT *,(acvMoney-PayVal) as RestVal FROM (" & _
                        Budget.GetActVisaSQL(SqlText, 2, WordNum, WorkYear, EDate, SDate, ValKind, DepCode, PlanCode, OutlayCode, oulYear, EMonth, SMonth, RepayKind, WordNumSubNo, JoinCodeFlag, TeamCode, False, MapFlag) & _
                        ") AS E WHERE acvMoney>PayVal" & _
                        " ORDER BY acmYear,acmNo,acvNo"
            Return ToolsFun.MsDbFun.GetDbTable(SqlText, , Conn)
        End If
    End Function

    Public Shared Function GetActTrlDT(Optional ByVal GetFlag As Integer = 1 _
            , Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = Nothing _
            , Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing _
            , Optional ByVal ValKind As String = Nothing, Optional ByVal DepCode As String = Nothing _
            , Optional ByVal ETrlDate As String = Nothing, Optional ByVal STrlDate As String = Nothing _
            , Optional ByVal RepayKind As String = Nothing _
            , Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal JoinCodeFlag As String = ":", Optional ByVal TeamCode As String = Nothing _
            , Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal PayNo As Integer = -1, Optional ByVal PayYear As Integer = -1) As DataTable
        ' GetFlag 0 passes False as the last argument, applies no payment filter and returns all
        ' selected trip rows.
        If GetFlag = 0 Then
            Return ToolsFun.MsDbFun.GetDbTable(Budget.GetActTrlSQL("B.*", 0, WordNum, WorkYear, EDate, SDate _
                                 , ValKind, DepCode, ETrlDate, STrlDate, RepayKind, WordNumSubNo, TeamCode, False) & _
                                 " ORDER BY A.acmYear,A.acmNo,B.acdNo", , Conn)
        Else
            ' Flags 2 and 3 return trip rows together with their payment-link columns, optionally
            ' narrowed to one payment number and year.
            If (GetFlag = 2 OrElse GetFlag = 3) Then
                Dim PaySqlWhere As String
                ' Each ISNULL pair takes the payment-side value and falls back to the trip row's
                ' own value when no payment row matched. Payment-only columns such as acdMoney
                ' stay NULL for unpaid trips.
                Dim SqlFieldsPay = "ISNULL(PV.acmYear,B.acmYear) as acmYear, ISNULL(PV.acmNo,B.acmNo) as acmNo, ISNULL(PV.acmNoPrv,B.acmNo) as acmNoPrv, PV.acpPayYear, PV.acpPayNo, " & _
                                "ISNULL(PV.acdNo,B.acdNo) as acdNo, PV.acdHolidayFlag, " & vbCrLf & _
                                "ISNULL(PV.acdTrlDate,B.acdTrlDate) as acdTrlDate, ISNULL(PV.acdTrlAddrS,B.acdTrlAddrS) as acdTrlAddrS, " & _
                                "ISNULL(PV.acdTrlAddrE,B.acdTrlAddrE) as acdTrlAddrE, ISNULL(PV.acdTrlOrgName,B.acdTrlOrgName) as acdTrlOrgName, " & _
                                "ISNULL(PV.acdMemo,B.acdMemo) as acdMemo, PV.acdTrlTAir, " & vbCrLf & _
                                "PV.acdTrlTCar, PV.acdTrlTRail, PV.acdTrlTBoats, PV.acdTrlStay, PV.acdTrlFAgency," & vbCrLf & _
                                "PV.acdTrlFInsurance, PV.acdTrlFAssign, PV.acdTrlFEntertain, PV.acdTrlFMisce," & vbCrLf & _
                                "PV.acdTrlFmKind, PV.acdTrlFmMeal, PV.acdTrlFmKm, PV.acdTrlPayCnt, PV.acdMoney," & vbCrLf & _
                                "PV.acdTrlSubMemo, PV.acdTrlCloseFlag, PV.acdPassMoney, PV.acvNo, PV.acvSubNo"
                ' A PayNo or PayYear of -1 means no filter on that field.
                If PayNo >= 0 Then PaySqlWhere = "PV.acpPayNo = " & PayNo
                If PayYear >= 0 Then
                    ' A PayYear of 0 resolves to WorkYear, and if that is also 0 it resolves to
                    ' the year that GetWorkCYear derives from EDate.
                    If PayYear = 0 Then PayYear = WorkYear
                    If PayYear = 0 Then PayYear = GetWorkCYear(EDate, 0)
                    If PaySqlWhere = Nothing Then
                        PaySqlWhere = "PV.acpPayYear=" & PayYear
                    Else
                        PaySqlWhere = PaySqlWhere & " AND PV.acpPayYear=" & PayYear
                    End If
                End If
                ' For example, PayNo 5 and PayYear 0 with WorkYear 10 give "PV.acpPayNo = 5 AND
                ' PV.acpPayYear=10". Flag 3 turns this into " AND (PV.acpPayNo IS NULL OR ...)",
                ' so unpaid trips are returned as well. Flag 2 returns only that payment's rows.
                If GetFlag = 3 Then
                    If PaySqlWhere = Nothing Then
                        PaySqlWhere = " AND PV.acpPayNo IS NULL"
                    Else
                        PaySqlWhere = " AND (PV.acpPayNo IS NULL OR " & PaySqlWhere & ")"
                    End If
                ElseIf Not (PaySqlWhere = Nothing) Then
                    PaySqlWhere = " AND " & PaySqlWhere
                End If
                ' The ORDER BY is appended even when no filter was built, because a Nothing string
                ' concatenates as empty. The newest payment comes first, then trips by date.
                PaySqlWhere = PaySqlWhere & " ORDER BY PV.acpPayYear DESC,PV.acpPayNo DESC,ISNULL(PV.acdTrlDate,B.acdTrlDate),A.acmYear,A.acmNo,B.acdNo"
                Return ToolsFun.MsDbFun.GetDbTable(Budget.GetActTrlSQL(SqlFieldsPay, 0, WordNum, WorkYear, EDate, SDate _
                        , ValKind, DepCode, ETrlDate, STrlDate, RepayKind, WordNumSubNo, TeamCode, True) & _
                        PaySqlWhere, , Conn)
            Else
                ' Any other GetFlag value returns only trip rows that have no payment link.
                Return ToolsFun.MsDbFun.GetDbTable(Budget.GetActTrlSQL("B.*", 0, WordNum, WorkYear, EDate, SDate _
                                     , ValKind, DepCode, ETrlDate, STrlDate, RepayKind, WordNumSubNo, TeamCode, True) & _
                                     " AND PV.acpPayNo IS NULL ORDER BY A.acmYear,A.acmNo,B.acdNo", , Conn)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns how many items of a WordNum are still unpaid, using the same counting scheme as
    ''' SetPayOk but without writing anything.
    ''' </summary>
    Public Shared Function GetNoPayCnt(Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = Nothing _
              , Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal GetFlag As Integer = Nothing, Optional ByRef Conn As SqlConnection = Nothing) As Integer
        Dim ListRow As SortedList
        Dim SqlText As String
        If GetFlag <> 2 Then
            ' VisaCnt counts distinct trip rows keyed as acdNo + acmNo*1000, so acmNo 12 with
            ' acdNo 3 counts as 12003. PayCnt counts only rows whose PV.acpPayNo is not NULL.
            ListRow = ToolsFun.MsDbFun.GetDbRow(Budget.GetActTrlSQL("ISNULL(Count(DISTINCT B.acdNo+B.acmNo*1000),0) as VisaCnt,ISNULL(Count(PV.acpPayNo),0) as PayCnt", 0, WordNum, WorkYear _
                , Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, WordNumSubNo, Nothing, True), Conn:=Conn)
        End If
        ' With no trip rows, or when GetFlag is 2, the count comes from visa rows whose acvMoney
        ' still exceeds PayVal.
        If (GetFlag = 2) Or (ListRow IsNot Nothing AndAlso ListRow.Item("VisaCnt") = 0) Then
            SqlText = "B.acvNo,acvMoney,PayVal=(SELECT ISNULL(SUM(ISNULL(PV.acvMoney,0)+ISNULL(PV.acvAdjustMoney,0)),0) FROM actPayVisa PV" & _
                        " JOIN actPay P ON PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo " & _
                        " WHERE A.acmYear=PV.acmYear AND A.acmNo=PV.acmNo and B.acvNo=PV.acvNo) "
            ListRow = ToolsFun.MsDbFun.GetDbRow(
                "SELECT ISNULL(Count(*),0) as VisaCnt FROM (" & _
                Budget.GetActVisaSQL(SqlText, 0, WordNum, WorkYear, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, 0, Nothing, WordNumSubNo, Nothing, Nothing, False, False) & _
                ") AS E WHERE acvMoney>PayVal", , Conn)
            Return ListRow.Item("VisaCnt")
        Else
            ' For example, 4 trip rows with 3 linked to payments return 1.
            Return ListRow.Item("VisaCnt") - ListRow.Item("PayCnt")
        End If
    End Function

    ''' <summary>
    ''' Returns True when nothing under WordNum remains unpaid. When AutoMark is set, it also flips
    ''' acmFinalKind on the matching actMain rows so they agree with that result.
    ''' </summary>
    Public Shared Function SetPayOk(Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = Nothing _
          , Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal GetFlag As Integer = Nothing, Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal AutoMark As Boolean = True) As Boolean
        Dim IsPayOk = False
        Dim ListRow As SortedList
        Dim SqlText As String
        ' A missing or empty WordNum compares equal to Nothing, so the function returns False
        ' without querying or updating.
        If WordNum <> Nothing Then
            ' A WorkYear of 0 defaults to the current work year from GetWorkCYear.
            If WorkYear = 0 Then WorkYear = GetWorkCYear(Nothing, 0)
            If GetFlag <> 2 Then
                ' MAX(A.acmFinalKind) is read with the counts so the update below can be skipped
                ' when the flag is already correct.
                ListRow = ToolsFun.MsDbFun.GetDbRow(Budget.GetActTrlSQL("MAX(A.acmFinalKind) as FinalKind,ISNULL(Count(DISTINCT B.acdNo+B.acmNo*1000),0) as VisaCnt,ISNULL(Count(PV.acpPayNo),0) as PayCnt", 0, WordNum, WorkYear _
                    , Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, WordNumSubNo, Nothing, True), Conn:=Conn)
            End If
            ' The fallback query also carries acmFinalKind through the derived table, so FinalKind
            ' is available on either path.
            If (GetFlag = 2) Or (ListRow IsNot Nothing AndAlso ListRow.Item("VisaCnt") = 0) Then
                SqlText = "A.acmFinalKind,B.acvNo,acvMoney,PayVal=(SELECT ISNULL(SUM(ISNULL(PV.acvMoney,0)+ISNULL(PV.acvAdjustMoney,0)),0) FROM actPayVisa PV" & _
                            " JOIN actPay P ON PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo " & _
                            " WHERE A.acmYear=PV.acmYear AND A.acmNo=PV.acmNo and B.acvNo=PV.acvNo) "
                ListRow = ToolsFun.MsDbFun.GetDbRow(
                    "SELECT MAX(acmFinalKind) as FinalKind,ISNULL(Count(*),0) as VisaCnt FROM (" & _
                    Budget.GetActVisaSQL(SqlText, 0, WordNum, WorkYear, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, 0, Nothing, WordNumSubNo, Nothing, Nothing, False, False) & _
                    ") AS E WHERE acvMoney>PayVal", , Conn)
                If ListRow.Item("VisaCnt") <= 0 Then IsPayOk = True
            Else
                ' The result is paid when every counted trip row has a payment link, for example 3
                ' trips with 3 payments.
                If ListRow.Item("VisaCnt") - ListRow.Item("PayCnt") <= 0 Then IsPayOk = True
            End If
            If AutoMark Then
                If IsPayOk Then
                    ' The update runs only if the row is not already marked 1. acmFinalDate is set
                    ' to the server date as a year/month/day string with no zero padding.
                    If ToolsFun.StrFun.atoi(ListRow.Item("FinalKind")) <> "1" Then
                        SqlText = "UPDATE actMain SET acmFinalKind='1',acmFinalDate=(LTRIM(YEAR(GETDATE())) + '/' + LTRIM(MONTH(GETDATE()))  + '/' + LTRIM(DAY(GETDATE()))) WHERE acmYear=" & WorkYear _
                            & " AND acmWordNum LIKE '" & Replace(WordNum, "'", "''") & "'"
                        ' A WordNumSubNo of -1 leaves the sub-number unfiltered, so every
                        ' sub-number of the word number is updated.
                        If WordNumSubNo >= 0 Then SqlText = SqlText & " AND acmWordNumSubNo=" & WordNumSubNo
                        ToolsFun.MsDbFun.GetDbVal(SqlText, , Conn)
                    End If
                Else
                    ' When items are still unpaid, a finished mark is cleared and its date set to
                    ' NULL. A kind that is already 0 is left untouched.
                    If ToolsFun.StrFun.atoi(ListRow.Item("FinalKind")) <> 0 Then
                        SqlText = "UPDATE actMain SET acmFinalKind='0',acmFinalDate=NULL WHERE acmYear=" & WorkYear _
                            & " AND acmWordNum LIKE '" & Replace(WordNum, "'", "''") & "'"
                        If WordNumSubNo >= 0 Then SqlText = SqlText & " AND acmWordNumSubNo=" & WordNumSubNo
                        ToolsFun.MsDbFun.GetDbVal(SqlText, , Conn)
                    End If
                End If
            End If
        End If

        ' Stays False when WordNum was empty, even though no query ran.
        Return IsPayOk
    End Function

End Class
