' Shared helpers for one workflow: checking a detail year and month against a slash-separated
' date, finding the starting month and day of spending data for a year, computing a stop date,
' preparing a SqlCommand tied to a transaction, and counting records in later stages. The date
' helpers clamp to month 1 or month 12 when the compared year differs. The check helpers return
' the text "OK" on success and a message otherwise.
Imports System.Data
Imports System.Data.SqlClient

Public Class BaseFun

    Public Shared Function CheckVisaMonth(parDefYear As Integer, parDefMonth As Integer, parMarkDate1 As String,
                                          parVisa1Year As Integer, parVisa1Month As Integer,
                                          Optional parVisaYear As Integer = 0, Optional parVisaMonth As Integer = 0, Optional parSelfFlag As Boolean = False) As String
        ' The date must be "year/month/day" with numeric parts; fewer parts raise an index error,
        ' and non-numeric parts fail VB's implicit string-to-Integer conversion.
        Dim TmpYear As Integer = parMarkDate1.Split("/")(0)  '簽證年度
        Dim TmpMonth As Integer = parMarkDate1.Split("/")(1) '簽證月份
        Dim TmpDay As Integer = parMarkDate1.Split("/")(2)   '簽證日數
        ' Example: parDefYear 112, date "112/05/10", parVisa1Year 112, parVisa1Month 3 gives 3 <
        ' 5, so the month message is returned.
        If parDefYear = TmpYear Then
            If parDefYear = parVisa1Year Then
                If parVisa1Month < TmpMonth Then
                    '簽證明細月份不允許小於簽證日期的月份
                    Return "簽證明細月份不允許小於簽證日期的月份。"
                End If
            ElseIf parDefYear > parVisa1Year Then
                '簽證明細年度不允許小於簽證日期的年度
                Return "簽證明細年度不允許小於簽證日期的年度。"
            End If
            If parSelfFlag = False Then
                ' A second pass re-checks against parVisaYear/parVisaMonth/01. parSelfFlag True
                ' stops further recursion, so when the first pass passes, the result comes from
                ' the second pass.
                Return CheckVisaMonth(parDefYear, parDefMonth, parVisaYear & "/" & parVisaMonth & "/01", parVisa1Year, parVisa1Month, 0, 0, True)
            End If
        ElseIf parDefYear > TmpYear Then
            ' An earlier date year clamps to January, so any detail month in parDefYear passes the
            ' month test.
            TmpMonth = 1
            TmpDay = 1
            If parDefYear = parVisa1Year Then
                If parVisa1Month < TmpMonth Then
                    '簽證明細月份不允許小於簽證日期的月份
                    Return "簽證明細月份不允許小於簽證日期的月份。"
                End If
            ElseIf parDefYear > parVisa1Year Then
                '簽證明細年度不允許小於簽證日期的年度
                Return "簽證明細年度不允許小於簽證日期的年度。"
            End If
            If parSelfFlag = False Then
                Return CheckVisaMonth(parDefYear, parDefMonth, parVisaYear & "/" & parVisaMonth & "/01", parVisa1Year, parVisa1Month, 0, 0, True)
            End If
        ElseIf parDefYear < TmpYear Then
            ' A later date year clamps to December, so a detail in the same year fails unless
            ' parVisa1Month is 12.
            TmpMonth = 12
            TmpDay = 31
            If parDefYear = parVisa1Year Then
                If parVisa1Month < TmpMonth Then
                    '簽證明細月份不允許小於簽證日期的月份
                    Return "簽證明細月份不允許小於簽證日期的月份。"
                End If
            ElseIf parDefYear > parVisa1Year Then
                '簽證明細年度不允許小於簽證日期的年度
                Return "簽證明細年度不允許小於簽證日期的年度。"
            End If
            If parSelfFlag = False Then
                Return CheckVisaMonth(parDefYear, parDefMonth, parVisaYear & "/" & parVisaMonth & "/01", parVisa1Year, parVisa1Month, 0, 0, True)
            End If
        End If

        ' This is reached only when no message was returned and no recursion happened; that means
        ' the second pass, or a date year that matches none of the branches.
        Return "OK"
    End Function
    '取得預算科目動支資料的起始日期
    Public Shared Sub GetAcmWorkDate(parAcmYear As Integer, parCDate As String,
                                        Optional ByRef parMonth As Integer = 0,
                                        Optional ByRef parDay As Integer = 0,
                                        Optional ByRef parWDate As String = Nothing)
        Dim TmpWDate As String = ""
        ' parWDate is always overwritten, so a value the caller passes in is ignored.
        parWDate = ToolsFun.WebDateFun.StrToDate(parCDate, 0)
        If Val(parAcmYear) = 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        End If
        ' Years below 1911 are shifted, so 112 becomes 2023. This makes the year comparable with
        ' the year part of parWDate.
        If parAcmYear < 1911 Then parAcmYear += 1911
        If If(parWDate, "") <> "" Then
            ' The year part of the string is converted implicitly. The same clamping rule as
            ' CheckVisaMonth applies: same year uses the date's month and day, a later year gives
            ' 1/1, and an earlier year gives 12/31.
            If parAcmYear = parWDate.Split("/")(0) Then
                parMonth = parWDate.Split("/")(1)
                parDay = parWDate.Split("/")(2)
            ElseIf parAcmYear > parWDate.Split("/")(0) Then
                parMonth = 1
                parDay = 1
            ElseIf parAcmYear < parWDate.Split("/")(0) Then
                parMonth = 12
                parDay = 31
            End If
        Else
            ' With no date, the month comes from the current work month and the day is 1.
            parMonth = ToolsFun.WebDateFun.GetWorkMonth(Nothing, 0)
            parDay = 1
        End If
    End Sub
    Public Shared Function GetBasicDataStopDate(parWorkYear As Integer, parWorkMonth As Integer) As String
        Dim TmpDate As String = ""
        ' Only the current year, given as today's year minus 1911, stops at the end of
        ' parWorkMonth. DaysInMonth handles leap years and throws if the month is outside 1 to 12.
        ' Any other year stops at 12/31. Months are not zero-padded.
        If parWorkYear = Date.Today.Year - 1911 Then
            TmpDate = parWorkYear + 1911 & "/" & parWorkMonth & "/" & Date.DaysInMonth(parWorkYear + 1911, parWorkMonth)
        Else
            TmpDate = parWorkYear + 1911 & "/12/31"
        End If
        Return TmpDate
    End Function

    ''' <summary>
    ''' 檢查MS SQLserver DB Connectioin
    ''' </summary>
    Public Shared Function ChecMSDbCon(ByRef parSqlCm As SqlCommand, ByRef parTrans As SqlTransaction, Optional ByRef parCn As SqlConnection = Nothing) As Boolean
        ' The returned flag is True only when this call opened the connection and began the
        ' transaction itself.
        Dim TmpIsTransFlag As Boolean = False
        '檢查 SqlCommand 如果是空的時候要New一個
        If parSqlCm Is Nothing Then
            ' With no command and no transaction, a new connection is opened and a transaction is
            ' started on it. The new connection is handed back through parCn.
            If parTrans Is Nothing Then
                parCn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
                parCn.Open()
                parSqlCm = parCn.CreateCommand
                parSqlCm.CommandType = CommandType.Text

                parTrans = parCn.BeginTransaction
                parSqlCm.Connection = parCn
                parSqlCm.Transaction = parTrans

                TmpIsTransFlag = True
            Else
                ' This test is reached only when parSqlCm is Nothing, so the command is always
                ' created on the transaction's connection and enlisted in it.
                If parSqlCm Is Nothing Then
                    parSqlCm = New SqlCommand
                    parSqlCm.Connection = parTrans.Connection

                    parSqlCm = parTrans.Connection.CreateCommand
                    parSqlCm.Transaction = parTrans
                Else
                    parSqlCm = parSqlCm
                End If
            End If
        Else
            ' A command supplied by the caller is left unchanged, whatever transaction it carries.
            parSqlCm = parSqlCm
        End If
        Return TmpIsTransFlag
    End Function

    ''' <summary>
    ''' 檢查各個階段的資料是否有資料
    ''' </summary>
    ''' <param name="parMyStageFlag">
    ''' 1:請示資料
    ''' 2:再簽請示
    ''' 3:決標資料
    ''' 11:核銷
    ''' 12:墊借
    ''' 只檢查大於本值的階段</param>
    ''' <returns>
    ''' [動支請示階段]已有***筆資料。
    ''' [動支再簽請示階段]已有***筆資料。
    ''' [動支決標階段]已有***筆資料。
    ''' [動支核銷階段]已有***筆資料。
    ''' [動支墊借階段]已有***筆資料。
    ''' 因此無法無法異動本階段資料。
    ''' 如要異動資料，請先將上述階段資料刪除後，才能本階段異動資料。
    ''' 沒有資料時傳回 OK
    ''' </returns>
    Public Shared Function ChkStageData(parAcmYear As Integer, parAcmNo As Integer, Optional parMyStageFlag As Integer = 1,
                                        Optional parAcmNo1 As Integer = -1, Optional parAcmNo2 As Integer = -1, Optional parAcpPayYear As Integer = 0, Optional parAcpPayNo As Integer = 0, Optional parAcpPayNo1 As Integer = -1)
        Dim TmpSqlStr As String = ""
        Dim Ds As DataTable
        ' Each branch counts rows for parAcmYear/parAcmNo in one stage table and tags them with a
        ' stage number and a display name.
        TmpSqlStr = " Select * From ("
        TmpSqlStr &= " Select 1 As DataStage, Count(*) As DataCnt, '動支請示階段' As DataStageName From actMain Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        TmpSqlStr &= "Union " & vbCrLf
        TmpSqlStr &= " Select 2 As DataStage, Count(*) As DataCnt, '動支再簽請示階段' As DataStageName  From actMain1 Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        TmpSqlStr &= "Union " & vbCrLf
        ' Rows whose auto flag is not '0' are excluded, and NULL counts as '0'. parAcmNo1 narrows
        ' only the stage 3 and 11 counts.
        TmpSqlStr &= " Select 3 As DataStage, Count(*) As DataCnt, '動支決標階段' As DataStageName  From actMain2 Where IsNull(acmAutoBidFlag,'0') ='0' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNo
        If parAcmNo1 > -1 Then
            TmpSqlStr &= " And IsNull(AcmNo1,0)=" & parAcmNo1 & vbCrLf
        End If
        TmpSqlStr &= "Union " & vbCrLf
        TmpSqlStr &= " Select 11 As DataStage, Count(*) As DataCnt, '動支核銷階段' As DataStageName  From actPay Where  IsNull(acmAutoPrePayFlag,'0') ='0' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNo
        If parAcmNo1 > -1 Then
            TmpSqlStr &= " And IsNull(AcmNo1,0)=" & parAcmNo1 & vbCrLf
        End If
        ' A pay number narrows stages 11 and 12. When no pay year is given, it falls back to
        ' parAcmYear.
        If parAcpPayNo > 0 Then
            If parAcpPayYear <= 0 Then parAcpPayYear = parAcmYear
            TmpSqlStr &= " And acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo
        End If

        TmpSqlStr &= "Union " & vbCrLf
        TmpSqlStr &= " Select 12 As DataStage, Count(*) As DataCnt, '動支墊借階段' As DataStageName  From actPay1 Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo
        If parAcpPayNo > 0 Then
            If parAcpPayYear <= 0 Then parAcpPayYear = parAcmYear
            TmpSqlStr &= " And acpPayYear=" & parAcpPayYear & " And acpPayNo=" & parAcpPayNo
        End If
        TmpSqlStr &= " ) DS " & vbCrLf
        ' Only stages numbered above parMyStageFlag that have rows survive. For example, a flag of
        ' 3 reports only stages 11 and 12.
        TmpSqlStr &= "  Where DataCnt >0 And DataStage > " & parMyStageFlag
        Ds = ToolsFun.MsDbFun.GetDbTable(TmpSqlStr, Nothing, Nothing, Nothing, -1)
        Dim TmpErrMsg As String
        Dim I As Integer = 0
        ' Each surviving stage appends its name and count to the message.
        For I = 0 To Ds.Rows.Count - 1
            TmpErrMsg &= "[" & Ds.Rows(I)("DataStageName") & "]已有 " & Ds.Rows(I)("DataCnt") & " 筆資料。"
        Next
        ' With no rows, TmpErrMsg stays Nothing, which VB compares equal to "", so "OK" is
        ' returned.
        If TmpErrMsg <> "" Then
            TmpErrMsg &= vbCrLf & vbCrLf & "因此無法無法異動本階段資料。" & vbCrLf & "如要異動資料，請先將上述階段資料刪除後，才能本階段異動資料。"
        Else
            TmpErrMsg = "OK"
        End If
        Return TmpErrMsg
    End Function
End Class
