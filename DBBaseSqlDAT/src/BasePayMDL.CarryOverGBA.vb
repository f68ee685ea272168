' Both routines write the carry-over voucher tables with parameterised SQL on a SqlCommand that
' the caller may supply. BaseFun.ChecMSDbCon is called first, and its Boolean result decides who
' owns the transaction. When it is True, each routine commits or rolls back, passes errors to
' Show, and disposes the command and connection itself. When it is False, the caller's objects
' stay open and exceptions propagate to the caller. InsertActPayVisaDataForCarryOver adds one
' actPayVisa row, and DeletePayVisaGBA removes the actPayVisaGBA rows that match its key filters.
Imports System.Data.SqlClient
Imports ToolsFun.WebMsgFun
Imports MyDBTools.MyDBNETExDLL
Imports ToolsFun.MsDbFun
Partial Public Class BasePayMDL
    ''' <summary>
    ''' Inserts a single actPayVisa row. The ten leading integers are written exactly as given, and
    ''' zero is stored as zero. Optional text is stored as NULL when it is Nothing or "". Optional
    ''' amounts and the outlay year are stored as NULL when they are zero. The command and
    ''' transaction are ByRef, so the caller's variables see any reassignment made by this method.
    ''' </summary>
    Public Shared Sub InsertActPayVisaDataForCarryOver(ByVal parAcmYear As Integer,
                                    ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                    ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer,
                                    ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal paracvSubNo As Integer,
                                    ByVal paracmNoPrv As Integer,
                                    Optional ByVal parAcvPlanCode As String = Nothing,
                                    Optional ByVal parAcvOutlayYear As Integer = 0,
                                    Optional ByVal parAcvOutlayCode As String = Nothing,
                                    Optional ByVal parAcvBgtSourceCode As String = Nothing,
                                    Optional ByVal parAcvAccKind As String = Nothing,
                                    Optional ByVal parAcvBizCode As String = Nothing,
                                    Optional ByVal parAcvPrePayFlag As String = Nothing,
                                    Optional ByVal parAcvVisaMoney As Double = 0,
                                    Optional ByVal parAcvMoney As Double = 0,
                                    Optional ByVal parAcvDateMemo As String = Nothing,
                                    Optional ByVal parAcvMemo As String = Nothing,
                                    Optional ByVal parAcvFinalKind As String = Nothing,
                                    Optional ByVal parAcvFinalDate As String = Nothing,
                                    Optional ByVal parAcvAdjustMoney As Double = 0,
                                    Optional ByVal parAcvTranID As String = Nothing,
                                    Optional ByVal parAcvTranBNo As String = Nothing,
                                    Optional ByVal parAcvTranDTime As String = Nothing,
                                    Optional ByVal parAcvTranUser As String = Nothing,
                                    Optional ByVal parAcvExchNo As String = Nothing,
                                    Optional ByVal parAcvPassMoney As Double = 0,
                                    Optional ByVal parAcvPassAdjustMoney As Double = 0,
                                              Optional ByVal parInspect As String = Nothing,
                                      Optional ByRef parSqlCm As SqlCommand = Nothing,
                                   Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As System.Data.SqlClient.SqlConnection = Nothing, Optional parAcvPlanCateCode As String = Nothing, Optional parAcvCostKind As String = Nothing, Optional parAcvBgtDepCode As String = Nothing, Optional parAcvBgtKindSet As String = Nothing, Optional parAcvDesc As String = Nothing, Optional parAcvBgtKindMoney As Double = 0)
        ' needTrans is the ownership flag used by every commit, rollback and dispose branch below.
        ' The caller must not reuse parSqlCm or parCn after a True result, because the Finally
        ' block disposes them.
        Dim needTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim mySql As String
        With parSqlCm
            ' The column list and the VALUES list are matched by position. A new column needs its
            ' placeholder at the same position and a matching .Add below, or the insert fails at
            ' run time.
            mySql = " Insert Into actPayVisa (  acmYear, acmNo, acpPayYear, acpPayNo " &
    ", acvNo  , acmNo1, acvNo1, acmNo2, acvNo2 " &
    ", acvSubNo  , acvPlanCode, acvOutlayYear" &
    ", acvOutlayCode, acvBgtSourceCode, acvAccKind  " &
    ", acvBizCode, acvPrePayFlag, acvMoney " &
    ", acvMemo, acvFinalKind, acvFinalDate" &
    ", acvAdjustMoney" &
    ", inspect  " &
    ", acmNoPrv " &
    ", acvVisaMoney, acvDateMemo " &
    ", acvTranID, acvTranBNo, acvTranDTime" &
    ", acvTranUser" &
    ", acvExchNo  , acvPassMoney" &
    ", acvPassAdjustMoney" &
    ", acvPlanCateCode, acvCostKind  " &
    ", acvBgtDepCode" &
    ", acvBgtKindSet" &
    ", acvDesc" &
    ", acvBgtKindMoney " & vbCrLf &
    " ) Values (  " &
    " @paracmYear, @paracmNo, @paracpPayYear" &
    ", @paracpPayNo, @paracvNo  , @paracmNo1" &
    ", @paracvNo1, @paracmNo2, @paracvNo2" &
    ", @paracvSubNo  , @paracvPlanCode, @paracvOutlayYear" &
    ", @paracvOutlayCode, @paracvBgtSourceCode, @paracvAccKind  " &
    ", @paracvBizCode, @paracvPrePayFlag, @paracvMoney  " &
    ", @paracvMemo, @paracvFinalKind, @paracvFinalDate" &
    ", @paracvAdjustMoney" &
    ", @parInspect  " &
    ", @paracmNoPrv" &
    ", @paracvVisaMoney, @paracvDateMemo  " &
    ", @paracvTranID, @paracvTranBNo, @paracvTranDTime" &
    ", @paracvTranUser" &
    ", @paracvExchNo  , @paracvPassMoney" &
    ", @paracvPassAdjustMoney" &
    ", @parAcvPlanCateCode, @parAcvCostKind   " &
    ", @parAcvBgtDepCode" &
    ", @paracvBgtKindSet" &
    ", @parAcvDesc" &
    ", @parAcvBgtKindMoney " & vbCrLf &
    ")"
            .CommandText = mySql
            With .Parameters
                ' The command may come from an earlier call on the same transaction, so leftover
                ' parameters are cleared before this statement's set is added.
                If .Count > 0 Then
                    .Clear()
                End If

                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracvNo", parAcvNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@paracvSubNo", paracvSubNo))
                ' IIf returns Object, so DBNull.Value or the string reaches the SqlParameter(name,
                ' value) constructor and the column becomes NULL for blank input.
                .Add(New SqlParameter("@paracvPlanCode",
                           IIf((parAcvPlanCode Is Nothing) OrElse (parAcvPlanCode = ""), DBNull.Value, parAcvPlanCode)))
                ' Val turns the Integer into a Double. Only exactly 0 maps to NULL: an outlay year
                ' of 0 is stored as NULL, while -1 is stored as -1.
                .Add(New SqlParameter("@paracvOutlayYear",
                           IIf(Val(parAcvOutlayYear) = 0, DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlParameter("@paracvOutlayCode",
                           IIf((parAcvOutlayCode Is Nothing) OrElse (parAcvOutlayCode = ""), DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlParameter("@paracvBgtSourceCode",
                           IIf((parAcvBgtSourceCode Is Nothing) OrElse (parAcvBgtSourceCode = ""), DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlParameter("@paracvAccKind",
                           IIf((parAcvAccKind Is Nothing) OrElse (parAcvAccKind = ""), DBNull.Value, parAcvAccKind)))
                .Add(New SqlParameter("@paracvBizCode",
                           IIf((parAcvBizCode Is Nothing) OrElse (parAcvBizCode = ""), DBNull.Value, parAcvBizCode)))
                .Add(New SqlParameter("@paracvPrePayFlag",
                           IIf((parAcvPrePayFlag Is Nothing) OrElse (parAcvPrePayFlag = ""), DBNull.Value, parAcvPrePayFlag)))
                ' acvMoney has no zero check, unlike the other amounts, so 0 is stored as 0 and
                ' not as NULL.
                .Add(New SqlParameter("@paracvMoney", parAcvMoney))
                .Add(New SqlParameter("@paracvMemo",
                           IIf((parAcvMemo Is Nothing) OrElse (parAcvMemo = ""), DBNull.Value, parAcvMemo)))
                .Add(New SqlParameter("@paracvFinalKind",
                           IIf((parAcvFinalKind Is Nothing) OrElse (parAcvFinalKind = ""), DBNull.Value, parAcvFinalKind)))
                ' CDate throws on text it cannot parse, and this happens before the Try block
                ' below, so the failure is handled here the same way. acvTranDTime is handled
                ' differently further down.
                If parAcvFinalDate Is Nothing OrElse (parAcvFinalDate = "") Then
                    .Add(New SqlParameter("@paracvFinalDate", DBNull.Value))
                Else
                    Dim myAcvFinalDate As Date
                    Try
                        myAcvFinalDate = CDate(parAcvFinalDate)
                    Catch ex As Exception
                        ' When this method owns the transaction, a bad final date rolls the
                        ' transaction back, reports the message, releases the command and
                        ' connection, and leaves without inserting. When the caller owns the
                        ' transaction, the parse exception goes up to the caller unchanged.
                        If needTrans Then
                            parTrans.Rollback()
                            Show(ex.Message)
                            parSqlCm.Dispose()
                            parCn.Close()
                            parCn.Dispose()
                            Exit Sub
                        End If
                        Throw
                    End Try
                    ' The parsed date is sent as text in a fixed year-first pattern with 24-hour
                    ' time, whatever format the input text used, and SQL Server converts it on
                    ' insert.
                    .Add(New SqlParameter("@paracvFinalDate", Format(myAcvFinalDate, "yyyy/MM/dd HH:mm:ss")))
                End If
                ' Money fields use SqlMoney.Null, not DBNull, for zero. Both reach the database as
                ' NULL, so an adjustment of 0 reads back as NULL and not as 0.
                .Add(New SqlParameter("@paracvAdjustMoney", IIf(Val(parAcvAdjustMoney) = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvAdjustMoney)))
                .Add(New SqlParameter("@parInspect",
                    IIf((parInspect Is Nothing) OrElse (parInspect = ""), DBNull.Value, parInspect)))
                .Add(New SqlParameter("@paracmNoPrv", paracmNoPrv))
                .Add(New SqlParameter("@paracvVisaMoney", IIf(Val(parAcvVisaMoney) = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvVisaMoney)))
                .Add(New SqlParameter("@paracvDateMemo",
                           IIf((parAcvDateMemo Is Nothing) OrElse (parAcvDateMemo = ""), DBNull.Value, parAcvDateMemo)))
                .Add(New SqlParameter("@paracvTranID",
                    IIf((parAcvTranID Is Nothing) OrElse (parAcvTranID = ""), DBNull.Value, parAcvTranID)))
                .Add(New SqlParameter("@paracvTranBNo",
                    IIf((parAcvTranBNo Is Nothing) OrElse (parAcvTranBNo = ""), DBNull.Value, parAcvTranBNo)))
                ' Unlike the final date, a transfer time that cannot be parsed does not stop the
                ' insert. It falls back to "" and is then stored as NULL.
                Dim myaCvTranDTime As String
                myaCvTranDTime = ""
                If Not (parAcvTranDTime Is Nothing) AndAlso Not (parAcvTranDTime = "") Then
                    Try
                        myaCvTranDTime = Format(CDate(parAcvTranDTime), "yyyy/MM/dd HH:mm:ss")
                    Catch ex As Exception
                        myaCvTranDTime = ""
                    End Try
                End If
                ' myaCvTranDTime is never Nothing here. The test only separates the formatted
                ' value from "", where "" covers both input that is missing and input that cannot
                ' be parsed.
                .Add(New SqlParameter("@paracvTranDTime",
                    IIf((myaCvTranDTime Is Nothing) OrElse (myaCvTranDTime = ""), DBNull.Value, myaCvTranDTime)))
                .Add(New SqlParameter("@paracvTranUser",
                    IIf((parAcvTranUser Is Nothing) OrElse (parAcvTranUser = ""), DBNull.Value, parAcvTranUser)))
                .Add(New SqlParameter("@paracvExchNo", IIf((parAcvExchNo Is Nothing) OrElse (parAcvExchNo = ""), DBNull.Value, parAcvExchNo)))
                .Add(New SqlParameter("@paracvPassMoney", IIf(Val(parAcvPassMoney) = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvPassMoney)))

                .Add(New SqlParameter("@paracvPassAdjustMoney", IIf(Val(parAcvPassAdjustMoney) = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))

                .Add(New SqlParameter("@parAcvPlanCateCode", IIf((parAcvPlanCateCode Is Nothing) OrElse (parAcvPlanCateCode = ""), DBNull.Value, parAcvPlanCateCode)))

                .Add(New SqlParameter("@parAcvCostKind", IIf((parAcvCostKind Is Nothing) OrElse (parAcvCostKind = ""), DBNull.Value, parAcvCostKind)))

                .Add(New SqlParameter("@parAcvBgtDepCode", IIf((parAcvBgtDepCode Is Nothing) OrElse (parAcvBgtDepCode = ""), DBNull.Value, parAcvBgtDepCode)))

                .Add(New SqlParameter("@parAcvBgtKindSet", IIf((parAcvBgtKindSet Is Nothing) OrElse (parAcvBgtKindSet = ""), DBNull.Value, parAcvBgtKindSet)))

                .Add(New SqlParameter("@parAcvDesc", IIf((parAcvDesc Is Nothing) OrElse (parAcvDesc = ""), DBNull.Value, parAcvDesc)))

                ' The last four parameters must stay in step with the four columns added at the
                ' end of the statement.
                .Add(New SqlParameter("@parAcvBgtKindMoney", IIf(Val(parAcvBgtKindMoney) = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvBgtKindMoney)))

            End With
            Try
                parSqlCm.CommandText = mySql
                ' The insert runs through GetDbVal on the prepared command. Any exception it
                ' raises is handled by the Catch below in the same way as a failure of the
                ' statement itself.
                ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' Parameters are cleared only after a successful run, so a caller-owned command
                ' returns clean for its next statement.
                parSqlCm.Parameters.Clear()
                If needTrans Then
                    parTrans.Commit()
                End If
            Catch ex As Exception
                ' When this method owns the transaction, a failed insert is rolled back and
                ' reported, and the method returns normally. When the caller owns it, the
                ' exception is rethrown and the caller decides whether to roll back.
                If needTrans Then
                    parTrans.Rollback()
                    Show(ex.Message)
                Else
                    Throw ex
                End If
            Finally
                ' Disposal is tied to needTrans, so a command and connection supplied by the
                ' caller are never closed here.
                If needTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Deletes actPayVisaGBA rows by year, previous number, pay year and pay number, narrowed by
    ''' the optional keys. It returns "Y" when the delete runs without an exception, even if no rows
    ''' match. It returns "N" only when this method owns the transaction and the delete fails; with
    ''' a caller-owned transaction the exception propagates and nothing is returned.
    ''' </summary>
    Public Shared Function DeletePayVisaGBA(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As System.Data.SqlClient.SqlConnection = Nothing) As String
        Dim bError As Boolean
        ' The command and transaction are ByVal here, so the caller's variables do not change, but
        ' the same needTrans ownership rules as the insert apply.
        Dim needTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = "Delete From actPayVisaGBA " &
               "Where acmYear = @paracmYear and acmNoPrv=@paracmNoPrv " &
               " And acpPayYear=@paracpPayYear and acpPayNo=@paracpPayNo "
            ' Each optional key has a "not supplied" sentinel. acvNo, acvSubNo, acvNo1 and acvNo2
            ' filter only when greater than 0. acmNo1 and acmNo2 filter when greater than -1, so 0
            ' is a real filter value for them. For example, acmNo1 = 0 adds "acmNo1=0", but acvNo1
            ' = 0 adds no clause.
            If parAcvNo > 0 Then
                .CommandText = .CommandText &
                   " And acvNo=@parAcvNo "
            End If
            If parAcvSubNo > 0 Then
                .CommandText = .CommandText &
                   " And acvSubNo=@parAcvSubNo "
            End If
            If parAcmNo1 > -1 Then
                .CommandText = .CommandText &
                   " And acmNo1=@parAcmNo1 "
            End If
            If parAcvNo1 > 0 Then
                .CommandText = .CommandText &
                   " And acvNo1=@parAcvNo1 "
            End If
            If parAcmNo2 > -1 Then
                .CommandText = .CommandText &
                   " And acmNo2=@parAcmNo2 "
            End If
            If parAcvNo2 > 0 Then
                .CommandText = .CommandText &
                   " And acvNo2=@parAcvNo2 "
            End If
            With .Parameters
                If .Count > 0 Then
                    .Clear()
                End If
                ' Each optional parameter is added under exactly the condition that added its
                ' clause. If the two conditions drift apart, an extra parameter or an undeclared
                ' @name makes the statement fail.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNoPrv", parAcmNoPrv))
                ' A pay year of 0 or less falls back to the accounting year. For example,
                ' parAcpPayYear = 0 with parAcmYear = 112 filters on acpPayYear = 112.
                .Add(New SqlParameter("@paracpPayYear", IIf(Val(parAcpPayYear) > 0, parAcpPayYear, parAcmYear)))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                If parAcvNo > 0 Then
                    .Add(New SqlParameter("@parAcvNo", parAcvNo))
                End If
                If parAcvSubNo > 0 Then
                    .Add(New SqlParameter("@parAcvSubNo", parAcvSubNo))
                End If
                If parAcmNo1 > -1 Then
                    .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                End If
                If parAcvNo1 > 0 Then
                    .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                End If
                If parAcmNo2 > -1 Then
                    .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                End If
                If parAcvNo2 > 0 Then
                    .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                End If
            End With
            Try
                ' The affected-row count is discarded, so deleting zero rows is still reported as
                ' success.
                parSqlCm.ExecuteNonQuery()
                If needTrans Then parTrans.Commit()
                ' bError is True on the success path, and True is what maps to "Y" below.
                bError = True
            Catch ex As Exception
                ' Only the path that owns the transaction reaches the assignment that sets bError
                ' to False. The caller-owned path leaves through the rethrow.
                If needTrans Then
                    parTrans.Rollback()
                    Show(ex.Message)
                Else
                    Throw ex
                End If
                bError = False
            Finally
                ' As in the insert, only a command and connection that this method owns are
                ' disposed, on success or failure alike.
                If needTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
        If bError Then
            Return "Y"
        Else
            Return "N"
        End If
    End Function
End Class
