' Inserts one row into the actPay table with a single parameterised INSERT built from a long list
' of mostly optional arguments. Strings that are Nothing or empty become database NULL or a
' default of "0", and date strings pass through StrToDate first. The approval columns get values
' only when their flag is "1". The result of BaseFun.ChecMSDbCon decides who owns the connection:
' when it is True, this function commits, rolls back and disposes; otherwise the caller's command
' and transaction are used and errors are rethrown. Returns "Y" on success and "N" when an insert
' it owns fails.
Imports System
Imports System.Data.SqlClient
Imports System.Math

Imports MyDBTools.SQLServerDB
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebStrFun


Partial Public Class BasePayMDL


    ''' <summary>
    ''' Most optional numbers use 0 to mean "not given", but parAcpUnitPassMoney defaults to -1 so
    ''' that a unit-approved amount of 0 can still be stored. When ChecMSDbCon returns False, the
    ''' command, transaction and connection are left for the caller to commit and close.
    ''' </summary>
    Public Shared Function InsertActPayData(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, parAcpPayMonth As Integer, parAcpPayDay As Integer, parAcmDate As String _
                        , Optional ByVal parAcpPayKind As String = "0", Optional ByVal parAcpBgtUnitNo As String = Nothing, Optional ByVal paracpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing, Optional ByVal parAcpMarkUnitSubNo As String = Nothing _
                        , Optional ByVal parAcpMarkUserNo As String = Nothing, Optional ByVal parAcpMoney As Double = 0, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpDtlMoney As Double = 0 _
                        , Optional ByVal parAcpPayCnt As Integer = 0, Optional ByVal parAcpProdVisaKind As String = Nothing _
                        , Optional ByVal parAcpGroupNo As String = Nothing _
                        , Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing, Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing _
                        , Optional ByVal paracpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassMoney As Double = 0, Optional ByVal parAcpPassBat As Integer = 0, Optional ByVal parAcpPassMemo As String = Nothing, Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing _
                        , Optional ByVal parAcmNo1 As Integer = Nothing, Optional ByVal parAcpPayName As String = Nothing _
                        , Optional ByVal parAcpUnitPassFlag As String = Nothing, Optional ByVal parAcpUnitPassMemo As String = Nothing, Optional ByVal parAcpUnitPassDate As String = Nothing, Optional ByVal parAcpUnitPassUser As String = Nothing, Optional ByVal parAcpUnitPassMoney As Double = -1, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                        , Optional parCn As SqlConnection = Nothing, Optional parAcpEtcPayment As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing, Optional parAcpAutoPrePayFlag As String = Nothing _
                        , Optional parAcpEtcPayWordNum As String = Nothing _
                        , Optional ByVal parAcpPayHour As Integer = 0, Optional ByVal parAcpReturnDate As String = Nothing, Optional ByVal parAcpPrePayDate As String = Nothing, Optional ByVal parAcpDirectPay As String = Nothing, Optional ByVal parAcpPrePayName As String = Nothing _
                        , Optional parAcpAutoShouldPayFlag As String = Nothing _
                        ) As String

        Dim blnSameCn As Boolean
        ' The flag decides who commits, rolls back and disposes in the Try blocks below. parSqlCm
        ' is used right after this call, so the call must leave a usable command in it.
        blnSameCn = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Dim strSQL As String
        With parSqlCm
            ' Column names and @ values are listed in the same order, group by group, and the
            ' INSERT pairs them by position. A new column needs an entry in both lists at the same
            ' position.
            strSQL = " Insert Into actPay ( " & vbCrLf
            strSQL = strSQL & " acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay " & vbCrLf
            strSQL = strSQL & ", acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo " & vbCrLf
            strSQL = strSQL & ", acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo " & vbCrLf
            strSQL = strSQL & ", acpPayCnt, acpProdVisaKind, acpGroupNo " & vbCrLf
            strSQL = strSQL & " , acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser " & vbCrLf
            strSQL = strSQL & ", acpPassFlag, acpPassDate, acpPassDTime , acpPassUser , acmNo1 , acpPassMoney, acpPassBat, acpPassMemo " & vbCrLf
            strSQL = strSQL & ", acpPayName, acpUnitPassFlag, acpUnitPassDate, acpUnitPassDTime " & vbCrLf
            strSQL = strSQL & " , acpUnitPassUser, acpUnitPassMoney, acpUnitPassMemo " & vbCrLf
            strSQL = strSQL & " , acmDate, acpEtcPayment, acpSubMemo, acpAutoPrePayFlag " & vbCrLf
            strSQL = strSQL & " , acpEtcPayWordNum " & vbCrLf
            strSQL = strSQL & " , acpPayHour, acpReturnDate, acpPrePayDate, acpDirectPay, acpPrePayName" & vbCrLf
            strSQL = strSQL & ", acpAutoShouldPayFlag " & vbCrLf
            strSQL = strSQL & ") Values (" & vbCrLf
            strSQL = strSQL & " @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracpPayMonth, @paracpPayDay " & vbCrLf
            strSQL = strSQL & ", @paracpPayKind, @paracpBgtUnitNo, @paracpMarkDate, @paracpTeaCode, @paracpMarkUnitNo " & vbCrLf
            strSQL = strSQL & ", @paracpMarkUnitSubNo, @paracpMarkUserNo, @paracpMoney, @paracpMemo" & vbCrLf
            strSQL = strSQL & ", @paracpPayCnt, @paracpProdVisaKind, @paracpGroupNo" & vbCrLf
            strSQL = strSQL & ", @paracpCreateDTime, @paracpCreateUser, @paracpModifyDTime, @paracpModifyUser" & vbCrLf
            strSQL = strSQL & " , @paracpPassFlag, @paracpPassDate, @paracpPassDTime, @paracpPassUser , @parAcmNo1 , @paracpPassMoney, @paracpPassBat, @parAcpPassMemo " & vbCrLf
            strSQL = strSQL & ", @paracpPayName " & vbCrLf
            strSQL = strSQL & " , @parAcpUnitPassFlag,  @parAcpUnitPassDate " & vbCrLf
            strSQL = strSQL & "    ,  @parAcpUnitPassDTime,  @parAcpUnitPassUser " & vbCrLf
            strSQL = strSQL & "    ,  @parAcpUnitPassMoney,  @parAcpUnitPassMemo " & vbCrLf
            strSQL = strSQL & " , @parAcmDate , @parAcpEtcPayment, @parAcpSubMemo, @parAcpAutoPrePayFlag " & vbCrLf
            strSQL = strSQL & " , @parAcpEtcPayWordNum " & vbCrLf
            strSQL = strSQL & "    , @paracpPayHour, @paracpReturnDate" & vbCrLf
            strSQL = strSQL & "    , @parAcpPrePayDate, @parAcpDirectPay, @parAcpPrePayName  " & vbCrLf
            strSQL = strSQL & "    , @parAcpAutoShouldPayFlag " & vbCrLf
            strSQL = strSQL & ")"

            ' The command may be shared and reused. Parameters are cleared only after a successful
            ' run, so a failed earlier call can leave old parameters that would clash with the
            ' ones added here.
            .Parameters.Clear()
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracpPayMonth", parAcpPayMonth))
                .Add(New SqlParameter("@paracpPayDay", parAcpPayDay))
                ' Normalised before the empty test below, so input that StrToDate turns into an
                ' empty string is stored as NULL.
                paracpMarkDate = StrToDate(paracpMarkDate, 0)
                ' In VB, Nothing = "" is True, so both an omitted and an empty kind store "0".
                .Add(New SqlParameter("@paracpPayKind", IIf(parAcpPayKind = "", "0", parAcpPayKind)))
                ' The same Nothing-or-empty test is used for every nullable text column from here
                ' on.
                .Add(New SqlParameter("@paracpBgtUnitNo", IIf(parAcpBgtUnitNo = "", DBNull.Value, parAcpBgtUnitNo)))
                .Add(New SqlParameter("@paracpMarkDate", IIf(paracpMarkDate = "", DBNull.Value, paracpMarkDate)))
                .Add(New SqlParameter("@paracpTeaCode", IIf(parAcpTeaCode = "", DBNull.Value, parAcpTeaCode)))
                .Add(New SqlParameter("@paracpMarkUnitNo", IIf(parAcpMarkUnitNo = "", DBNull.Value, parAcpMarkUnitNo)))
                .Add(New SqlParameter("@paracpMarkUnitSubNo", IIf(parAcpMarkUnitSubNo = "", DBNull.Value, parAcpMarkUnitSubNo)))
                .Add(New SqlParameter("@paracpMarkUserNo", IIf(parAcpMarkUserNo = "", DBNull.Value, parAcpMarkUserNo)))
                ' The Double becomes a string, commas are removed and Val parses it back; for
                ' example 1234.5 gives "1234.5" and then 1234.5. A zero amount is stored as 0, not
                ' NULL.
                .Add(New SqlParameter("@paracpMoney", Val(Replace(parAcpMoney, ",", ""))))
                .Add(New SqlParameter("@paracpMemo", IIf(parAcpMemo = "", DBNull.Value, parAcpMemo)))
                .Add(New SqlParameter("@paracpDtlMoney", IIf(Val(parAcpDtlMoney) = 0, DBNull.Value, Val(parAcpDtlMoney))))

                ' A count of 0 is stored as NULL; for example 3 becomes "3" and is stored as 3.
                .Add(New SqlParameter("@paracpPayCnt", IIf(Val(parAcpPayCnt & "") = 0, DBNull.Value, Val(parAcpPayCnt & ""))))
                .Add(New SqlParameter("@paracpProdVisaKind", IIf(parAcpProdVisaKind = "", "0", parAcpProdVisaKind)))

                .Add(New SqlParameter("@paracpGroupNo", IIf(parAcpGroupNo = "", DBNull.Value, parAcpGroupNo)))

                ' The creation time comes from the local clock at insert time. The modify columns
                ' are always NULL on a new row.
                .Add(New SqlParameter("@paracpCreateDTime", DateTime.Now))
                .Add(New SqlParameter("@paracpCreateUser", IIf(parAcpCreateUser = "", DBNull.Value, parAcpCreateUser)))
                .Add(New SqlParameter("@paracpModifyDTime", DBNull.Value))
                .Add(New SqlParameter("@paracpModifyUser", DBNull.Value))
                ' An empty flag is stored as "0". Only the exact value "1" fills the pass columns
                ' below; any other value, such as "2", is stored as the flag with every pass
                ' column NULL.
                .Add(New SqlParameter("@paracpPassFlag", IIf(paracpPassFlag = "", "0", paracpPassFlag)))
                If paracpPassFlag = "1" Then
                    parAcpPassDate = StrToDate(parAcpPassDate, 0)
                    .Add(New SqlParameter("@paracpPassDate", IIf(parAcpPassDate = "", SqlTypes.SqlDateTime.Null, parAcpPassDate)))
                    ' An amount of 0 becomes a NULL money value; for example 1500 is sent as the
                    ' string "1500".
                    .Add(New SqlParameter("@paracpPassMoney", IIf(Val(parAcpPassMoney & "") = 0, SqlTypes.SqlMoney.Null, Replace(parAcpPassMoney, ",", ""))))
                    ' A batch of 0 is stored as a NULL small integer.
                    .Add(New SqlParameter("@paracpPassBat", IIf(Val(parAcpPassBat & "") = "0", SqlTypes.SqlInt16.Null, parAcpPassBat)))
                    .Add(New SqlParameter("@parAcpPassMemo", IIf(parAcpPassMemo = "", DBNull.Value, parAcpPassMemo)))
                    ' The approval time is the local clock at insert time, not a caller value.
                    .Add(New SqlParameter("@paracpPassDTime", DateTime.Now))
                    .Add(New SqlParameter("@paracpPassUser", IIf(parAcpPassUser = "", DBNull.Value, parAcpPassUser)))

                    .Add(New SqlParameter("@paracpBasePrice", SqlTypes.SqlMoney.Null))
                Else
                    .Add(New SqlParameter("@paracpPassDate", DBNull.Value))
                    .Add(New SqlParameter("@paracpPassMoney", SqlTypes.SqlMoney.Null))
                    .Add(New SqlParameter("@paracpPassBat", SqlTypes.SqlInt16.Null))
                    .Add(New SqlParameter("@parAcpPassMemo", DBNull.Value))
                    .Add(New SqlParameter("@paracpPassDTime", DBNull.Value))
                    .Add(New SqlParameter("@paracpPassUser", DBNull.Value))
                    .Add(New SqlParameter("@paracpBasePrice", SqlTypes.SqlMoney.Null))
                End If

                ' Unit approval follows the same rule as the pass flag: its columns are filled
                ' only when the flag is exactly "1".
                If parAcpUnitPassFlag = "1" Then
                    parAcpUnitPassDate = StrToDate(parAcpUnitPassDate, 0)
                    .Add(New SqlParameter("@paracpUnitPassDate", IIf(parAcpUnitPassDate = "", SqlTypes.SqlDateTime.Null, parAcpUnitPassDate)))
                    ' -1, the default, stores NULL, while 0 is stored as an amount of 0. Commas
                    ' are removed from other values, so 2500 is sent as "2500".
                    .Add(New SqlParameter("@paracpUnitPassMoney", IIf(Val(parAcpUnitPassMoney & "") = -1, SqlTypes.SqlMoney.Null, Replace(parAcpUnitPassMoney, ",", ""))))
                    .Add(New SqlParameter("@parAcpUnitPassMemo", IIf(parAcpUnitPassMemo = "", DBNull.Value, parAcpUnitPassMemo)))
                    .Add(New SqlParameter("@paracpUnitPassDTime", DateTime.Now))
                    .Add(New SqlParameter("@paracpUnitPassUser", IIf(parAcpUnitPassUser = "", DBNull.Value, parAcpUnitPassUser)))
                    ' Inside this branch the flag is "1", so the IIf always passes it through
                    ' unchanged.
                    .Add(New SqlParameter("@paracpUnitPassFlag", IIf(parAcpUnitPassFlag = "", "0", parAcpUnitPassFlag)))
                Else
                    .Add(New SqlParameter("@paracpUnitPassDate", DBNull.Value))
                    .Add(New SqlParameter("@paracpUnitPassMoney", SqlTypes.SqlMoney.Null))
                    .Add(New SqlParameter("@parAcpUnitPassMemo", DBNull.Value))
                    .Add(New SqlParameter("@paracpUnitPassDTime", DBNull.Value))
                    .Add(New SqlParameter("@paracpUnitPassUser", DBNull.Value))
                    ' An empty flag stores "0". Any other value, such as "2", is stored as given,
                    ' with all unit-pass columns NULL.
                    .Add(New SqlParameter("@paracpUnitPassFlag", IIf(parAcpUnitPassFlag = "", "0", parAcpUnitPassFlag)))
                End If


                ' Trim makes a value of only spaces count as empty and be stored as NULL. This
                ' date is stored as given, without StrToDate.
                .Add(New SqlParameter("@parAcmDate", IIf(Trim(parAcmDate & "") = "", DBNull.Value, parAcmDate)))
                ' An Integer declared Optional = Nothing is 0, so acmNo1 stores 0 rather than NULL
                ' when the argument is omitted.
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcpPayName", IIf(parAcpPayName = "", DBNull.Value, parAcpPayName)))
                .Add(New SqlParameter("@parAcpEtcPayment", IIf(parAcpEtcPayment = "", DBNull.Value, parAcpEtcPayment)))
                .Add(New SqlParameter("@parAcpSubMemo", IIf(parAcpSubMemo = "", DBNull.Value, parAcpSubMemo)))
                .Add(New SqlParameter("@parAcpAutoPrePayFlag", IIf(parAcpAutoPrePayFlag = "", DBNull.Value, parAcpAutoPrePayFlag)))
                .Add(New SqlParameter("@parAcpEtcPayWordNum", IIf(parAcpEtcPayWordNum = "", DBNull.Value, parAcpEtcPayWordNum)))

                ' Zero or negative hours are stored as NULL.
                .Add(New SqlParameter("@parAcpPayHour", IIf(parAcpPayHour > 0, parAcpPayHour, DBNull.Value)))
                ' The return date and the prepay date below are normalised and null-tested the
                ' same way as the mark date.
                parAcpReturnDate = StrToDate(parAcpReturnDate, 0)
                .Add(New SqlParameter("@parAcpReturnDate", IIf(parAcpReturnDate = "", DBNull.Value, parAcpReturnDate)))

                parAcpPrePayDate = StrToDate(parAcpPrePayDate, 0)
                .Add(New SqlParameter("@parAcpPrePayDate", IIf(parAcpPrePayDate = "", DBNull.Value, parAcpPrePayDate)))
                .Add(New SqlParameter("@parAcpDirectPay", IIf(parAcpDirectPay = "", DBNull.Value, parAcpDirectPay)))

                .Add(New SqlParameter("@parAcpPrePayName", IIf(parAcpPrePayName = "", DBNull.Value, parAcpPrePayName)))

                .Add(New SqlParameter("@parAcpAutoShouldPayFlag", IIf(parAcpAutoShouldPayFlag = "", DBNull.Value, parAcpAutoShouldPayFlag)))

            End With

            Try
                parSqlCm.CommandText = strSQL
                parSqlCm.ExecuteNonQuery()

                ' This clear runs only after success; the clear at the start of the method covers
                ' runs that fail.
                parSqlCm.Parameters.Clear()
                ' Commits only a transaction this function owns; otherwise the caller commits.
                If blnSameCn = True Then parTrans.Commit()
                Return "Y"

            Catch ex As Exception
                ' With an owned connection the insert is rolled back, the message goes to Show and
                ' "N" is returned. With a caller's connection the exception is rethrown so the
                ' caller can roll back, which means "N" is never returned in that case.
                If blnSameCn = True Then
                    parTrans.Rollback()
                    Call Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"

            Finally
                ' Finally also runs after the Return statements. Owned objects are released on
                ' both success and failure, and a caller's command and connection stay open.
                If blnSameCn = True Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With

    End Function

End Class
