' Inserts and deletes rows of the actPayVisa table through parameterized SQL on a SqlCommand. Both
' methods first pass the optional command, transaction and connection to BaseFun.ChecMSDbCon, and
' its Boolean result decides who owns the transaction. When it is True, the method commits or
' rolls back and then disposes the command and closes the connection itself. When it is False, the
' caller's command and transaction are only used, so several calls can share one transaction. The
' two methods report failures differently: in an owned transaction the insert shows the message
' and returns normally, while the delete always rethrows.
Imports System.Data.SqlClient

Partial Public Class BasePayMDL

    '08/07 add acvDesc, FK_VisaNo, FK_DetailNo
    Public Shared Sub InsertActPayVisaData(parAcmYear As Integer, parAcmNo As Integer _
                                           , parAcpPayYear As Integer, parAcpPayNo As Integer _
                                           , parAcvNo As Integer, parAcmNo1 As Integer, parAcvNo1 As Integer, parAcmNo2 As Integer, parAcvNo2 As Integer, paracvSubNo As Integer, paracmNoPrv As Integer _
                                           , Optional parAcvPlanCode As String = Nothing _
                                           , Optional parAcvOutlayYear As Integer = 0 _
                                           , Optional parAcvOutlayCode As String = Nothing _
                                           , Optional parAcvBgtSourceCode As String = Nothing _
                                           , Optional parAcvAccKind As String = Nothing _
                                           , Optional parAcvBizCode As String = Nothing _
                                           , Optional parAcvPrePayFlag As String = Nothing _
                                           , Optional parAcvVisaMoney As Double = 0 _
                                           , Optional parAcvMoney As Double = 0 _
                                           , Optional parAcvDateMemo As String = Nothing _
                                           , Optional parAcvMemo As String = Nothing _
                                           , Optional parAcvFinalKind As String = Nothing _
                                           , Optional parAcvFinalDate As String = Nothing _
                                           , Optional parAcvAdjustMoney As Double = 0 _
                                           , Optional parAcvTranID As String = Nothing _
                                           , Optional parAcvTranBNo As String = Nothing _
                                           , Optional parAcvTranDTime As String = Nothing _
                                           , Optional parAcvTranUser As String = Nothing _
                                           , Optional parAcvExchNo As String = Nothing _
                                           , Optional parAcvPassMoney As Double = 0 _
                                           , Optional parAcvPassAdjustMoney As Double = 0 _
                                           , Optional parInspect As String = Nothing _
                                           , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                           , Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                           , Optional parCn As SqlClient.SqlConnection = Nothing _
                                           , Optional parAcvPlanCateCode As String = Nothing _
                                           , Optional parAcvCostKind As String = Nothing _
                                           , Optional parAcvBgtDepCode As String = Nothing _
                                           , Optional parAcvBgtKindSet As String = Nothing _
                                           , Optional parAcvDesc As String = Nothing _
                                           , Optional ByVal parFK_VisaNo As String = Nothing _
                                            , Optional ByVal parFK_DetailNo As String = Nothing _
                                           , Optional parAcvShouldPayFlag As String = Nothing)
        ' The flag is True when this call owns the transaction, so the Try block commits or rolls
        ' back and the Finally block disposes. When it is False, the caller's command, transaction
        ' and connection are left open for the caller to finish.
        Dim mybeginTransFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm

            Dim vSql As String

            ' The column list and the VALUES list pair up by position, 41 entries each, and each
            ' placeholder needs a matching parameter added below. When adding a field, extend all
            ' three in the same place.
            vSql = " Insert Into actPayVisa (" _
                 & "  acmYear, acmNo, acpPayYear, acpPayNo " _
                 & ", acvNo " _
                 & " , acmNo1, acvNo1, acmNo2, acvNo2 " _
                 & ", acvSubNo " _
                 & " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind " _
                 & " , acvBizCode, acvPrePayFlag, acvMoney " _
                 & ", acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, inspect " _
                 & " , acmNoPrv , acvVisaMoney, acvDateMemo " _
                 & ", acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo " _
                 & " , acvPassMoney, acvPassAdjustMoney" _
                 & ", acvPlanCateCode, acvCostKind " _
                 & " , acvBgtDepCode, acvBgtKindSet, acvDesc " _
                 & vbCrLf & " , FK_VisaNo, FK_DetailNo, acvShouldPayFlag" _
                 & vbCrLf & " ) Values (" _
                 & "   @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo" _
                 & ", @paracvNo " _
                 & " , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2, @paracvSubNo " _
                 & " , @paracvPlanCode" _
                 & ", @paracvOutlayYear, @paracvOutlayCode, @paracvBgtSourceCode, @paracvAccKind  " _
                 & ", @paracvBizCode, @paracvPrePayFlag, @paracvMoney  " _
                 & ", @paracvMemo, @paracvFinalKind, @paracvFinalDate, @paracvAdjustMoney, @parInspect  " _
                 & ", @paracmNoPrv, @paracvVisaMoney, @paracvDateMemo  " _
                 & ", @paracvTranID, @paracvTranBNo, @paracvTranDTime, @paracvTranUser, @paracvExchNo  " _
                 & ", @paracvPassMoney, @paracvPassAdjustMoney" _
                 & ", @parAcvPlanCateCode, @parAcvCostKind   " _
                 & ", @parAcvBgtDepCode, @paracvBgtKindSet, @parAcvDesc " _
                 & vbCrLf & " , @parFK_VisaNo, @parFK_DetailNo, @parAcvShouldPayFlag"
            vSql = vSql & vbCrLf & ")"

            .CommandText = vSql
            With .Parameters
                ' The command may be shared with earlier calls in the same transaction, so
                ' leftover parameters are removed first to keep names from being declared twice.
                If .Count > 0 Then .Clear()
                .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@paracvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@paracvSubNo", paracvSubNo))
                ' Appending "" turns Nothing into an empty string, so both Nothing and "" become
                ' DBNull. The optional text fields below all follow this same pattern.
                .Add(New SqlClient.SqlParameter("@paracvPlanCode", IIf(parAcvPlanCode & "" = "", System.DBNull.Value, parAcvPlanCode)))
                ' The default of 0 is sent as NULL rather than 0. Any nonzero year, for example
                ' 113, is sent unchanged.
                .Add(New SqlClient.SqlParameter("@paracvOutlayYear", IIf(Val(parAcvOutlayYear & "") = 0, System.DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlClient.SqlParameter("@paracvOutlayCode", IIf(parAcvOutlayCode & "" = "", System.DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlClient.SqlParameter("@paracvBgtSourceCode", IIf(parAcvBgtSourceCode & "" = "", System.DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlClient.SqlParameter("@paracvAccKind", IIf(parAcvAccKind & "" = "", System.DBNull.Value, parAcvAccKind)))
                .Add(New SqlClient.SqlParameter("@paracvBizCode", IIf(parAcvBizCode & "" = "", System.DBNull.Value, parAcvBizCode)))
                .Add(New SqlClient.SqlParameter("@paracvPrePayFlag", IIf(parAcvPrePayFlag & "" = "", System.DBNull.Value, parAcvPrePayFlag)))
                ' Unlike the other money fields, acvMoney is stored even when it is zero, so the
                ' default gives 0 in the row and not NULL.
                .Add(New SqlClient.SqlParameter("@paracvMoney", parAcvMoney))
                .Add(New SqlClient.SqlParameter("@paracvMemo", IIf(parAcvMemo & "" = "", System.DBNull.Value, parAcvMemo)))
                .Add(New SqlClient.SqlParameter("@paracvFinalKind", IIf(parAcvFinalKind & "" = "", System.DBNull.Value, parAcvFinalKind)))
                ' A blank final date becomes NULL. Any other text is parsed by CDate under the
                ' current culture and sent as text in yyyy/MM/dd HH:mm:ss form. Text that CDate
                ' cannot parse throws here, unlike the transfer time below, which falls back to
                ' NULL.
                If parAcvFinalDate & "" = "" Then
                    .Add(New SqlClient.SqlParameter("@paracvFinalDate", System.DBNull.Value))
                Else
                    .Add(New SqlClient.SqlParameter("@paracvFinalDate", Format(CDate(parAcvFinalDate), "yyyy/MM/dd HH:mm:ss")))
                End If
                ' A zero adjustment is stored as a typed money NULL. For example, 0 gives NULL and
                ' 150.5 is sent as 150.5. The visa and pass money fields below use the same rule.
                .Add(New SqlClient.SqlParameter("@paracvAdjustMoney", IIf(Val(parAcvAdjustMoney & "") = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvAdjustMoney)))
                .Add(New SqlClient.SqlParameter("@parInspect", IIf(parInspect & "" = "", System.DBNull.Value, parInspect)))
                .Add(New SqlClient.SqlParameter("@paracmNoPrv", paracmNoPrv))
                .Add(New SqlClient.SqlParameter("@paracvVisaMoney", IIf(Val(parAcvVisaMoney & "") = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvVisaMoney)))
                .Add(New SqlClient.SqlParameter("@paracvDateMemo", IIf(parAcvDateMemo & "" = "", System.DBNull.Value, parAcvDateMemo)))
                .Add(New SqlClient.SqlParameter("@paracvTranID", IIf(parAcvTranID & "" = "", System.DBNull.Value, parAcvTranID)))
                .Add(New SqlClient.SqlParameter("@paracvTranBNo", IIf(parAcvTranBNo & "" = "", System.DBNull.Value, parAcvTranBNo)))
                ' Comparing the string with Nothing in VB treats Nothing as "", so parsing is only
                ' tried for non-blank input. If the text does not convert to a date, the exception
                ' is swallowed and vTranDTime stays "", which is then sent as NULL.
                Dim vTranDTime As String = ""
                If parAcvTranDTime & "" <> Nothing Then
                    Try
                        vTranDTime = Format(CDate(parAcvTranDTime), "yyyy/MM/dd HH:mm:ss")
                    Catch ex As Exception
                        vTranDTime = ""
                    End Try
                End If
                .Add(New SqlClient.SqlParameter("@paracvTranDTime", IIf(vTranDTime & "" = "", System.DBNull.Value, vTranDTime)))
                .Add(New SqlClient.SqlParameter("@paracvTranUser", IIf(parAcvTranUser & "" = "", System.DBNull.Value, parAcvTranUser)))
                .Add(New SqlClient.SqlParameter("@paracvExchNo", IIf(parAcvExchNo & "" = "", System.DBNull.Value, parAcvExchNo)))
                .Add(New SqlClient.SqlParameter("@paracvPassMoney", IIf(Val(parAcvPassMoney & "") = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvPassMoney)))
                .Add(New SqlClient.SqlParameter("@paracvPassAdjustMoney", IIf(Val(parAcvPassAdjustMoney & "") = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))
                .Add(New SqlClient.SqlParameter("@parAcvPlanCateCode", IIf(parAcvPlanCateCode & "" = "", System.DBNull.Value, parAcvPlanCateCode)))
                .Add(New SqlClient.SqlParameter("@parAcvCostKind", IIf(parAcvCostKind & "" = "", System.DBNull.Value, parAcvCostKind)))
                .Add(New SqlClient.SqlParameter("@parAcvBgtDepCode", IIf(parAcvBgtDepCode & "" = "", System.DBNull.Value, parAcvBgtDepCode)))
                .Add(New SqlClient.SqlParameter("@parAcvBgtKindSet", IIf(parAcvBgtKindSet & "" = "", System.DBNull.Value, parAcvBgtKindSet)))
                .Add(New SqlClient.SqlParameter("@parAcvDesc", IIf(parAcvDesc & "" = "", System.DBNull.Value, parAcvDesc)))
                ' Blank foreign-key numbers become a typed int NULL. Any other value is passed as
                ' the string itself, and its conversion is left to the server column. The
                ' should-pay flag below is handled the same way.
                .Add(New SqlClient.SqlParameter("@parFK_VisaNo", IIf(parFK_VisaNo & "" = "", System.Data.SqlTypes.SqlInt32.Null, parFK_VisaNo)))
                .Add(New SqlClient.SqlParameter("@parFK_DetailNo", IIf(parFK_DetailNo & "" = "", System.Data.SqlTypes.SqlInt32.Null, parFK_DetailNo)))
                .Add(New SqlClient.SqlParameter("@parAcvShouldPayFlag", IIf(parAcvShouldPayFlag & "" = "", System.Data.SqlTypes.SqlInt32.Null, parAcvShouldPayFlag)))
            End With

            Try
                parSqlCm.CommandText = vSql
                ' The insert runs through ToolsFun.MsDbFun.GetDbVal, and its return value is not
                ' used.
                ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' Clearing the parameters after success leaves the shared command ready for the
                ' caller's next statement in the same transaction.
                parSqlCm.Parameters.Clear()
                ' Commit happens only when this call began the transaction. Otherwise the insert
                ' stays pending in the caller's transaction.
                If mybeginTransFlag Then parTrans.Commit()
            Catch ex As Exception
                ' In an owned transaction the error is rolled back and shown through WebMsgFun,
                ' and it is not rethrown, so the caller sees a normal return. In a caller's
                ' transaction the exception is rethrown so the caller can roll back.
                If mybeginTransFlag Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
            Finally
                ' Resources are released only when this call set them up. The caller's command and
                ' connection must stay usable for later calls.
                If mybeginTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With

    End Sub


    ''' <summary>
    ''' The optional filters use sentinels: parAcmNo1 of -1 means no acmNo1 filter, so 0 is a real
    ''' filter value, while paracvSubNo and parAcvNo of 0 mean no filter. For example, parAcmNo1=0,
    ''' paracvSubNo=0 and parAcvNo=3 add "acmNo1=0" and "acvNo=3" only.
    ''' </summary>
    Public Shared Sub DeleteActPayVisaData(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer _
                                           , Optional parAcmNo1 As Integer = -1 _
                                           , Optional paracvSubNo As Integer = 0, Optional parAcvNo As Integer = 0 _
                                           , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                           , Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                           , Optional parCn As SqlClient.SqlConnection = Nothing)

        ' The same ownership flag as in the insert decides whether commit, rollback and disposal
        ' happen in this method.
        Dim mybeginTransFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Try
        ' If the year or number is not positive, no SQL runs. An owned transaction is still
        ' committed and closed, so the call returns quietly without deleting anything.
        If (parAcmYear > 0 And parAcmNo > 0) Then

            ' A line that has acmNoPrv set is matched on that value, and otherwise on its own
            ' acmNo. Lines of the given voucher and payment year/number are deleted, narrowed by
            ' the optional numbers when they are given.
            Dim vSql As String = " Delete From actPayVisa Where acmYear = @paracmYear and IsNull(acmNoPrv,acmNo)=@paracmNo  "
            vSql &= " And acpPayYear=@paracpPayYear and acpPayNo=@paracpPayNo "
            ' Each optional clause here is paired with a parameter added under the identical
            ' condition further down. Changing one condition without the other leaves an
            ' undeclared or unused variable in the SQL.
            If parAcmNo1 > -1 Then vSql &= " And acmNo1=@paracmNo1 "
            If paracvSubNo > 0 Then vSql &= " And acvSubNo=@paracvSubNo "
            If parAcvNo > 0 Then vSql &= " And acvNo=@parAcvNo "
            With parSqlCm
                .CommandText = vSql
                .Parameters.Clear()
                With .Parameters
                    .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                    .Add(New SqlClient.SqlParameter("@paracpPayYear", parAcpPayYear))
                    .Add(New SqlClient.SqlParameter("@paracpPayNo", parAcpPayNo))
                    If parAcmNo1 > -1 Then .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                    If paracvSubNo > 0 Then .Add(New SqlClient.SqlParameter("@paracvSubNo", paracvSubNo))
                    If parAcvNo > 0 Then .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                End With
                ' This runs on whatever command ChecMSDbCon supplied. Commit or rollback is
                ' done here only when this call set up the transaction itself.
                .ExecuteNonQuery()
                ' Parameters are cleared so that the shared command carries nothing into the
                ' caller's next statement.
                .Parameters.Clear()
            End With
        End If
            ' Commit happens only when this call began the transaction. The deleted rows otherwise
            ' stay pending in the caller's transaction.
            If mybeginTransFlag Then parTrans.Commit()
        Catch ex As Exception
            If mybeginTransFlag Then parTrans.Rollback()
            ' Unlike the insert, the exception is always passed on, even after an owned rollback,
            ' so the caller learns of the failure in both cases.
            Throw
        Finally
            ' Only a command and connection set up for this call are disposed and closed. The
            ' caller's remain open.
            If mybeginTransFlag Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Sub

End Class
