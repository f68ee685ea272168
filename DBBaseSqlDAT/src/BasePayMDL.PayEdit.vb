' Overwrites one row of the actPay table, identified by its four-part key, with values passed in
' as parameters. The single method builds the UPDATE text, turns each optional argument into a SQL
' parameter and runs the command through a shared helper. Empty strings, zero amounts and sentinel
' values mostly become database NULLs. The flag from the connection check decides whether this
' method owns the transaction and connection, which in turn decides who commits, rolls back,
' reports errors and releases resources.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports ToolsFun

Partial Public Class BasePayMDL

#Region "actPay 方案"
    ''' <summary>
    ''' Returns "Y" after a successful update and "N" when its own transaction fails. Every listed
    ''' column is written on each call, so an argument left at its default clears the stored value
    ''' rather than keeping it. For example, passing only the keys sets acpMemo to NULL and
    ''' acpProdVisaKind to "0".
    ''' </summary>
    Public Shared Function EditActPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                          , ByVal parAcpPayMonth As Integer, ByVal parAcpPayDay As Integer, ByVal parAcmDate As String _
                                          , Optional ByVal parAcpPayKind As String = "0", Optional ByVal parAcpBgtUnitNo As String = Nothing, _
                                          Optional ByVal paracpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing _
                                          , Optional ByVal parAcpMarkUnitNo As String = Nothing, Optional ByVal parAcpMarkUnitSubNo As String = Nothing _
                                          , Optional ByVal parAcpMarkUserNo As String = Nothing, Optional ByVal parAcpMoney As Double = 0 _
                                          , Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpDtlMoney As Double = 0 _
                                          , Optional ByVal parAcpPayCnt As Integer = 0, Optional ByVal parAcpProdVisaKind As String = Nothing _
                                          , Optional ByVal parAcpGroupNo As String = Nothing, Optional ByVal parAcpCreateDTime As String = Nothing _
                                          , Optional ByVal parAcpCreateUser As String = Nothing, Optional ByVal parAcpModifyDTime As String = Nothing _
                                          , Optional ByVal parAcpModifyUser As String = Nothing, Optional ByVal paracpPassFlag As String = Nothing _
                                          , Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassMoney As Double = 0 _
                                          , Optional ByVal parAcpPassBat As Integer = 0, Optional ByVal parAcpPassMemo As String = Nothing _
                                          , Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing _
                                          , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcpPayName As String = Nothing _
                                          , Optional ByVal parAcpUnitPassFlag As String = Nothing, Optional ByVal parAcpUnitPassMemo As String = Nothing _
                                          , Optional ByVal parAcpUnitPassDate As String = Nothing, Optional ByVal parAcpUnitPassUser As String = Nothing _
                                          , Optional ByVal parAcpUnitPassMoney As Double = -1 _
                                          , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
                                          , Optional ByVal parAcpEtcPayment As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing _
                                          , Optional ByVal parAcpAutoPrePayFlag As String = Nothing, Optional ByVal parAcpEtcPayWordNum As String = Nothing _
                                          , Optional ByVal parAcpPayHour As Integer = 0, Optional ByVal parAcpReturnDate As String = Nothing _
                                          , Optional ByVal parAcpPrePayDate As String = Nothing, Optional ByVal parAcpDirectPay As String = Nothing _
                                          , Optional ByVal parAcpPrePayName As String = Nothing, Optional ByVal parAcpAutoShouldPayFlag As String = Nothing _
                                          ) As String
        ' When the flag is True, this method commits, rolls back and disposes the command and
        ' connection itself; when False it leaves them to the caller. The With block below needs
        ' parSqlCm to refer to a command after this call.
        Dim blnChgTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim strSql As String
        With parSqlCm
            ' The WHERE clause matches on acmYear, acmNo, acpPayYear and acpPayNo only, so the
            ' call updates whatever rows share that key. acmDate is written as a column here, not
            ' used as a filter.
            strSql = " Update actPay Set " + vbNewLine + _
                        "  acpPayMonth=@paracpPayMonth, acpPayDay=@paracpPayDay, acpBgtUnitNo=@paracpBgtUnitNo " + vbNewLine + _
                        "  , acpMarkDate=@paracpMarkDate, acpTeaCode=@paracpTeaCode, acpMarkUnitNo=@paracpMarkUnitNo " + vbNewLine + _
                        "   , acpMarkUnitSubNo=@paracpMarkUnitSubNo, acpMarkUserNo=@paracpMarkUserNo, acpMoney=@paracpMoney " + vbNewLine + _
                        "   , acpMemo=@paracpMemo, acpDtlMoney=@paracpDtlMoney, acpPayCnt=@paracpPayCnt  " + vbNewLine + _
                        "   , acpProdVisaKind=@paracpProdVisaKind, acpGroupNo=@paracpGroupNo   " + vbNewLine + _
                        "   , acpModifyDTime=@paracpModifyDTime, acpModifyUser=@paracpModifyUser  " + vbNewLine + _
                        "   , acpPassFlag=@paracpPassFlag, acpPassDate=@paracpPassDate, acpPassMoney=@paracpPassMoney, acpPassBat=@paracpPassBat  " + vbNewLine + _
                        "   , acpPassMemo=@paracpPassMemo, acpPassDTime=@paracpPassDTime, acpPassUser=@paracpPassUser " + vbNewLine + _
                        "   , acpBasePrice=@paracpBasePrice " + vbNewLine + _
                        "   , acpPayName=@paracpPayName " + vbNewLine + _
                        "    , acpUnitPassFlag=@parAcpUnitPassFlag, acpUnitPassDate=@parAcpUnitPassDate " + vbNewLine + _
                        "    , acpUnitPassDTime=@parAcpUnitPassDTime, acpUnitPassUser=@parAcpUnitPassUser " + vbNewLine + _
                        "    , acpUnitPassMoney=@parAcpUnitPassMoney, acpUnitPassMemo=@parAcpUnitPassMemo " + vbNewLine + _
                        "    , acmDate=@parAcmDate, acpEtcPayment=@parAcpEtcPayment, acpSubMemo=@parAcpSubMemo" & vbNewLine & _
                        "    , acpAutoPrePayFlag=@parAcpAutoPrePayFlag, acpEtcPayWordNum=@parAcpEtcPayWordNum " & vbNewLine & _
                        "    , acpPayHour=@paracpPayHour, acpReturnDate=@paracpReturnDate" & vbNewLine & _
                         "    , acpPrePayDate=@parAcpPrePayDate, acpDirectPay=@parAcpDirectPay" _
                         & ", acpPrePayName=@parAcpPrePayName  " & vbNewLine & _
                         ", acpAutoShouldPayFlag =@parAcpAutoShouldPayFlag " & vbNewLine & _
                        " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo"

            ' Scratch variable reused for each converted date (mark, pass, unit pass, return and
            ' prepay); each value is read right after it is assigned.
            Dim strPassDate As String

            With .Parameters
                ' Key, month and day values are sent exactly as given, with no NULL substitution.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracpPayMonth", parAcpPayMonth))
                .Add(New SqlParameter("@paracpPayDay", parAcpPayDay))

                ' An empty conversion result is stored as NULL for the mark date.
                strPassDate = WebDateFun.StrToDate(paracpMarkDate, 0)
                .Add(New SqlParameter("@paracpBgtUnitNo", IIf(If(parAcpBgtUnitNo, "") = "", DBNull.Value, parAcpBgtUnitNo)))
                .Add(New SqlParameter("@paracpMarkDate", IIf(If(strPassDate, "") = "", DBNull.Value, strPassDate)))
                .Add(New SqlParameter("@paracpTeaCode", IIf(If(parAcpTeaCode, "") = "", DBNull.Value, parAcpTeaCode)))
                .Add(New SqlParameter("@paracpMarkUnitNo", IIf(If(parAcpMarkUnitNo, "") = "", DBNull.Value, parAcpMarkUnitNo)))
                .Add(New SqlParameter("@paracpMarkUnitSubNo", IIf(If(parAcpMarkUnitSubNo, "") = "", DBNull.Value, parAcpMarkUnitSubNo)))
                .Add(New SqlParameter("@paracpMarkUserNo", IIf(If(parAcpMarkUserNo, "") = "", DBNull.Value, parAcpMarkUserNo)))
                ' The amount goes Double to String, has commas stripped and is parsed back with
                ' Val, so 1234.5 stays 1234.5. Zero is stored as 0, not NULL.
                .Add(New SqlParameter("@paracpMoney", Val(Replace(CStr(parAcpMoney), ",", ""))))
                .Add(New SqlParameter("@paracpMemo", IIf(If(parAcpMemo, "") = "", DBNull.Value, parAcpMemo)))
                ' A detail amount of 0 becomes SqlMoney.Null; any other value is passed as its
                ' string form with commas removed, for example 250 gives "250".
                .Add(New SqlParameter("@paracpDtlMoney", IIf(Val(If(CStr(parAcpDtlMoney), "")) = 0, SqlMoney.Null, Replace(CStr(parAcpDtlMoney), ",", ""))))
                ' CStr of an Integer never gives an empty string, so the count is always sent, and
                ' 0 is stored as 0.
                .Add(New SqlParameter("@paracpPayCnt", IIf(If(CStr(parAcpPayCnt), "") = "", DBNull.Value, parAcpPayCnt)))
                ' Visa kind falls back to "0" instead of NULL when empty.
                .Add(New SqlParameter("@paracpProdVisaKind", IIf(If(parAcpProdVisaKind, "") = "", "0", parAcpProdVisaKind)))
                .Add(New SqlParameter("@paracpGroupNo", IIf(If(parAcpGroupNo, "") = "", DBNull.Value, parAcpGroupNo)))
                ' The modify time is always taken from the application clock, whatever
                ' parAcpModifyDTime holds.
                .Add(New SqlParameter("@paracpModifyDTime", Date.Now))
                .Add(New SqlParameter("@paracpModifyUser", IIf(If(parAcpModifyUser, "") = "", DBNull.Value, parAcpModifyUser)))
                ' An empty pass flag is stored as "0".
                .Add(New SqlParameter("@paracpPassFlag", IIf(If(paracpPassFlag, "") = "", "0", paracpPassFlag)))

                ' Only a pass flag of exactly "1" keeps the pass details. Any other value,
                ' including "0", clears the date, money, batch, memo, time and user. The base
                ' price column is set to NULL in both branches.
                If If(paracpPassFlag, "") = "1" Then
                    strPassDate = WebDateFun.StrToDate(parAcpPassDate, 0)
                    .Add(New SqlParameter("@paracpPassDate", IIf(If(strPassDate, "") = "", SqlDateTime.Null, strPassDate)))
                    ' -1 marks "no amount" and becomes NULL. The parameter's default of 0 is
                    ' stored as 0, so 1500 stays 1500, 0 gives 0 and -1 gives NULL.
                    .Add(New SqlParameter("@paracpPassMoney", IIf(Val(If(CStr(parAcpPassMoney), "")) = -1, SqlMoney.Null, Val(Replace(CStr(parAcpPassMoney), ",", "")))))
                    ' A batch number of 0 is stored as SqlInt16.Null; other numbers are sent
                    ' unchanged.
                    .Add(New SqlParameter("@paracpPassBat", IIf(Val(If(CStr(parAcpPassBat), "")) = "0", SqlInt16.Null, parAcpPassBat)))
                    .Add(New SqlParameter("@parAcpPassMemo", IIf(If(parAcpPassMemo, "") = "", DBNull.Value, parAcpPassMemo)))
                    ' The pass time is stamped with the current time; parAcpPassDTime itself is
                    ' not read.
                    .Add(New SqlParameter("@paracpPassDTime", Date.Now))
                    .Add(New SqlParameter("@paracpPassUser", IIf(If(parAcpPassUser, "") = "", DBNull.Value, parAcpPassUser)))
                    .Add(New SqlParameter("@paracpBasePrice", SqlMoney.Null))
                Else
                    .Add(New SqlParameter("@paracpPassDate", DBNull.Value))
                    .Add(New SqlParameter("@paracpPassMoney", SqlMoney.Null))
                    .Add(New SqlParameter("@paracpPassBat", SqlInt16.Null))
                    .Add(New SqlParameter("@parAcpPassMemo", DBNull.Value))
                    .Add(New SqlParameter("@paracpPassDTime", DBNull.Value))
                    .Add(New SqlParameter("@paracpPassUser", DBNull.Value))
                    .Add(New SqlParameter("@paracpBasePrice", SqlMoney.Null))
                End If
                ' Unit approval follows the same pattern as the pass block. Its details are kept
                ' only when the flag is "1"; otherwise they are cleared.
                If If(parAcpUnitPassFlag, "") = "1" Then

                    strPassDate = WebDateFun.StrToDate(parAcpUnitPassDate, 0)
                    .Add(New SqlParameter("@paracpUnitPassDate", IIf(If(strPassDate, "") = "", SqlDateTime.Null, strPassDate)))
                    ' The default of -1 for parAcpUnitPassMoney means that omitting it stores
                    ' NULL. Compare the pass amount above, whose default of 0 is stored.
                    .Add(New SqlParameter("@paracpUnitPassMoney", IIf(Val(If(CStr(parAcpUnitPassMoney), "")) = -1, SqlMoney.Null, Val(Replace(CStr(parAcpUnitPassMoney), ",", "")))))
                    .Add(New SqlParameter("@parAcpUnitPassMemo", IIf(If(parAcpUnitPassMemo, "") = "", DBNull.Value, parAcpUnitPassMemo)))
                    .Add(New SqlParameter("@paracpUnitPassDTime", Date.Now))
                    .Add(New SqlParameter("@paracpUnitPassUser", IIf(If(parAcpUnitPassUser, "") = "", DBNull.Value, parAcpUnitPassUser)))
                    .Add(New SqlParameter("@paracpUnitPassFlag", IIf(If(parAcpUnitPassFlag, "") = "", "0", parAcpUnitPassFlag)))
                Else
                    .Add(New SqlParameter("@paracpUnitPassDate", DBNull.Value))
                    .Add(New SqlParameter("@paracpUnitPassMoney", SqlMoney.Null))
                    .Add(New SqlParameter("@parAcpUnitPassMemo", DBNull.Value))
                    .Add(New SqlParameter("@paracpUnitPassDTime", DBNull.Value))
                    .Add(New SqlParameter("@paracpUnitPassUser", DBNull.Value))
                    ' The unit pass flag is still written in the clearing branch, so a value such
                    ' as "2" is stored as given while its details are cleared.
                    .Add(New SqlParameter("@paracpUnitPassFlag", IIf(If(parAcpUnitPassFlag, "") = "", "0", parAcpUnitPassFlag)))

                End If
                ' Only this value is trimmed, so an all-space acmDate becomes NULL. It is passed
                ' as the raw string, without the date conversion used for the other dates.
                .Add(New SqlParameter("@parAcmDate", IIf(Trim(If(parAcmDate, "")) = "", DBNull.Value, parAcmDate)))
                .Add(New SqlParameter("@parAcpPayName", IIf(If(parAcpPayName, "") = "", DBNull.Value, parAcpPayName)))
                .Add(New SqlParameter("@parAcpEtcPayment", IIf(If(parAcpEtcPayment, "") = "", DBNull.Value, parAcpEtcPayment)))
                .Add(New SqlParameter("@parAcpSubMemo", IIf(If(parAcpSubMemo, "") = "", DBNull.Value, parAcpSubMemo)))
                .Add(New SqlParameter("@parAcpAutoPrePayFlag", IIf(If(parAcpAutoPrePayFlag, "") = "", DBNull.Value, parAcpAutoPrePayFlag)))
                .Add(New SqlParameter("@parAcpEtcPayWordNum", IIf(If(parAcpEtcPayWordNum, "") = "", DBNull.Value, parAcpEtcPayWordNum)))
                ' Hours of 0 or below are stored as NULL.
                .Add(New SqlParameter("@parAcpPayHour", IIf(parAcpPayHour > 0, parAcpPayHour, DBNull.Value)))
                ' The return date and the prepay date each go through the same conversion, and an
                ' empty result becomes NULL.
                strPassDate = WebDateFun.StrToDate(parAcpReturnDate, 0)
                .Add(New SqlParameter("@parAcpReturnDate", IIf(If(strPassDate, "") = "", DBNull.Value, strPassDate)))
                strPassDate = WebDateFun.StrToDate(parAcpPrePayDate, 0)
                .Add(New SqlParameter("@parAcpPrePayDate", IIf(If(strPassDate, "") = "", DBNull.Value, strPassDate)))
                .Add(New SqlParameter("@parAcpDirectPay", IIf(If(parAcpDirectPay, "") = "", DBNull.Value, parAcpDirectPay)))
                .Add(New SqlParameter("@parAcpPrePayName", IIf(If(parAcpPrePayName, "") = "", DBNull.Value, parAcpPrePayName)))
                .Add(New SqlParameter("@parAcpAutoShouldPayFlag", IIf(If(parAcpAutoShouldPayFlag, "") = "", DBNull.Value, parAcpAutoShouldPayFlag)))


            End With
            Try
                .CommandText = strSql
                Dim cmdExec As SqlCommand = parSqlCm
                ' Executes the UPDATE through the shared database helper, using the command,
                ' parameters and transaction already attached to parSqlCm.
                MsDbFun.GetDbVal(cmdExec, Nothing, Nothing, -1)
                ' Clearing lets the same command be reused for the next statement in a caller's
                ' transaction. This runs only on success, so when an exception is rethrown the
                ' parameters remain on the command.
                .Parameters.Clear()
                If blnChgTrans Then
                    ' A transaction owned by the caller is not committed here. The caller must
                    ' commit it after all its statements.
                    parTrans.Commit()
                End If
                Return "Y"
            Catch ex As Exception
                ' With its own transaction, the method rolls back, shows the message and returns
                ' "N". With the caller's transaction, it rethrows, so the caller decides whether
                ' to roll back.
                If blnChgTrans Then
                    parTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                ' Resources are released only when this method owns them. A caller-supplied
                ' command and connection stay open for further use.
                If blnChgTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function

#End Region

End Class
