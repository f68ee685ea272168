' Writes rows of actVisa (insert, update by its three-part key, delete one line or all lines of a
' voucher) and deletes an actMain row, all through parameterized SQL on a command the caller may
' share. Every method first passes the command, transaction and connection to BaseFun.ChecMSDbCon,
' and the Boolean it returns decides who owns the transaction. When True, the method commits on
' success, rolls back and shows the error through WebMsgFun on failure, and then disposes the
' command and closes the connection. When False, it leaves the caller's transaction open and
' rethrows any exception. A successful call returns "Y" and a handled failure returns "N".
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports MyDBTools.MsSqlComm
Imports ToolsFun

Partial Public Class BaseAct


#Region "actVisa InsertData"

    ''' <summary>
    ''' Inserts one actVisa line keyed by year, voucher number and line number. Optional values that
    ''' are zero, empty or Nothing are sent as SQL NULL rather than as literal zeros or empty
    ''' strings.
    ''' </summary>
    Public Shared Function InsertActVisaData(ByVal parAcmYear As Integer, _
                         ByVal parAcmNo As Integer, _
                         ByVal parAcvNo As Integer, _
                         ByVal parAcvBgtYear As Integer, _
                         ByVal parAcvBgtMonth As Integer, _
                         Optional ByVal parAcvPlanCode As String = Nothing, _
                         Optional ByVal parAcvOutlayYear As Integer = 0, _
                         Optional ByVal parAcvOutlayCode As String = Nothing, _
                         Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                         Optional ByVal parAcvAccKind As String = Nothing, _
                         Optional ByVal parAcvBizCode As String = Nothing, _
                         Optional ByVal parAcvPrePayFlag As String = Nothing, _
                         Optional ByVal parAcvMoney As Double = 0, _
                         Optional ByVal parAcvMemo As String = Nothing, _
                         Optional ByVal parAcmNoPrv As Integer = 0, _
                         Optional ByVal parInspect As String = Nothing, _
                         Optional ByVal parAcvPassAdjustMoney As Double = 0, _
                         Optional ByVal parAcvNextYearFlag As String = Nothing, _
                         Optional ByVal parAcvBgtKindSet As String = Nothing, _
                         Optional ByVal parAcvBgtDepCode As String = Nothing, _
                         Optional ByVal parSqlCm As SqlCommand = Nothing, _
                         Optional ByVal parTrans As SqlTransaction = Nothing, _
                         Optional ByVal parCn As SqlConnection = Nothing, _
                         Optional ByVal parAcvPlanCateCode As String = Nothing, _
                         Optional ByVal parAcvCostKind As String = Nothing _
                                    ) As String

        ' True means this method owns the transaction and connection, so it alone commits or rolls
        ' back and releases them. False means the caller keeps them open for further statements,
        ' for example several actVisa lines inside one actMain transaction.
        Dim MyBool = BaseFun.ChecMSDbCon(parSqlCm, _
                                         parTrans, _
                                         parCn)

        '------------ Define Sql Str --------------   

        Dim PsSqlStr As String = " Insert Into actVisa (                        acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth 
                     , acvPlanCode, acvOutlayYear, acvOutlayCode
                     , acvBgtSourceCode, acvAccKind, acvBizCode 
                     , acvPrePayFlag, acvMoney, acvMemo, acmNoPrv 
                     , inspect, acvPassAdjustMoney, acvNextYearFlag 
                     , acvBgtKindSet, acvBgtDepCode, acvPlanCateCode 
                     , acvCostKind 
   ) Values (  
                       @paracmYear, @paracmNo, @paracvNo, @paracvBgtYear, @paracvBgtMonth
                     , @paracvPlanCode, @paracvOutlayYear, @paracvOutlayCode 
                     , @paracvBgtSourceCode, @paracvAccKind, @paracvBizCode
                     , @paracvPrePayFlag, @paracvMoney, @paracvMemo, @paracmNoPrv 
                     , @parinspect, @paracvPassAdjustMoney, @paracvNextYearFlag  
                     , @parAcvBgtKindSet, @parAcvBgtDepCode, @parAcvPlanCateCode  
                     , @parAcvCostKind 
   ) "
        '------------ Define Sql Parameter --------------  

        With parSqlCm
            .CommandText = PsSqlStr
            With .Parameters
                ' The three key parts are always sent as given. Unlike the optional columns, a key
                ' value of 0 is not turned into NULL.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracvNo", parAcvNo))
                ' A budget year or month of 0 is stored as NULL. For example, parAcvBgtMonth = 0
                ' writes NULL, while 3 writes 3. IIf evaluates both branches, and that causes no
                ' trouble here because neither branch has side effects.
                .Add(New SqlParameter("@paracvBgtYear", IIf(parAcvBgtYear = 0, SqlTypes.SqlInt16.Null, parAcvBgtYear)))
                .Add(New SqlParameter("@paracvBgtMonth", IIf(parAcvBgtMonth = 0, SqlTypes.SqlInt16.Null, parAcvBgtMonth)))
                ' In Visual Basic, Nothing = "" is True, so an omitted string argument and an
                ' empty string both become DBNull. The same rule applies to every string column
                ' below.
                .Add(New SqlParameter("@paracvPlanCode", IIf(parAcvPlanCode = "", DBNull.Value, parAcvPlanCode)))
                ' The outlay year goes through CStr and Val, so the default 0 maps to NULL. Any
                ' other year is passed on as an integer.
                .Add(New SqlParameter("@paracvOutlayYear", IIf(Val(CStr(parAcvOutlayYear)) = 0, DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlParameter("@paracvOutlayCode", IIf(parAcvOutlayCode = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlParameter("@paracvBgtSourceCode", IIf(parAcvBgtSourceCode = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlParameter("@paracvAccKind", IIf(parAcvAccKind = "", DBNull.Value, parAcvAccKind)))
                .Add(New SqlParameter("@paracvBizCode", IIf(parAcvBizCode = "", DBNull.Value, parAcvBizCode)))
                .Add(New SqlParameter("@paracvPrePayFlag", IIf(parAcvPrePayFlag = "", DBNull.Value, parAcvPrePayFlag)))
                ' A zero amount is written as NULL, not as 0.00. A caller that really needs a
                ' stored zero cannot get one through this path. For example, 1500.5 is stored as
                ' 1500.5 and 0 is stored as NULL.
                .Add(New SqlParameter("@paracvMoney", IIf(Val(CStr(parAcvMoney)) = 0, SqlTypes.SqlMoney.Null, parAcvMoney)))
                .Add(New SqlParameter("@paracvMemo", IIf(parAcvMemo = "", DBNull.Value, parAcvMemo)))
                ' The previous voucher number is compared as text, so only exactly 0, the default,
                ' becomes NULL.
                .Add(New SqlParameter("@paracmNoPrv", IIf(CStr(parAcmNoPrv) = "0", DBNull.Value, parAcmNoPrv)))
                .Add(New SqlParameter("@parinspect", IIf(parInspect = "", DBNull.Value, parInspect)))
                .Add(New SqlParameter("@paracvPassAdjustMoney", IIf(Val(CStr(parAcvPassAdjustMoney)) = 0, SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))
                ' Val reads the leading numeric part of the flag. "1" is stored as "1". Nothing,
                ' "" and any text that does not start with a nonzero number give 0 and are stored
                ' as NULL.
                .Add(New SqlParameter("@paracvNextYearFlag", IIf(Val(parAcvNextYearFlag) = "0", DBNull.Value, parAcvNextYearFlag)))
                .Add(New SqlParameter("@parAcvBgtKindSet", IIf(parAcvBgtKindSet = "", DBNull.Value, parAcvBgtKindSet)))
                .Add(New SqlParameter("@parAcvBgtDepCode", IIf(parAcvBgtDepCode = "", DBNull.Value, parAcvBgtDepCode)))
                .Add(New SqlParameter("@parAcvPlanCateCode", IIf(parAcvPlanCateCode = "", DBNull.Value, parAcvPlanCateCode)))
                .Add(New SqlParameter("@parAcvCostKind", IIf(parAcvCostKind = "", DBNull.Value, parAcvCostKind)))
            End With
        End With

        Try
            '------------------------------------------------------------------------ Start Ado -------------------------------------------------------------------------
            parSqlCm.CommandText = PsSqlStr
            ' All parameters must already be attached, because the command text and its parameter
            ' collection travel together in parSqlCm.
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

            ' Parameters are removed only after a successful run. This lets a caller-owned command
            ' take its next statement without duplicate parameter names.
            parSqlCm.Parameters.Clear()
            ' A commit happens only when this method owns the transaction. Otherwise the insert
            ' stays pending until the caller commits.
            If MyBool Then parTrans.Commit()
            Return "Y"
            '------------------------------------------------------------------------ End Ado ------------------------------------------------------------------------- 
        Catch ex As Exception
            ' When the method owns the transaction, the failure is shown to the user and reported
            ' as "N". When the caller owns it, the exception propagates and the caller must roll
            ' back.
            If MyBool Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex '-- 交由 Page_Error 處理 Error
            End If
            Return "N"
        Finally
            ' Resources are released only when they belong to this method. A caller-owned command
            ' and connection stay usable after the call.
            If MyBool Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

#End Region


#Region "actVisa EditData"

    ''' <summary>
    ''' Rewrites the non-key columns of the actVisa line that matches year, voucher number and line
    ''' number. acvBgtKindSet and acvCostKind are not part of the SET list and keep their stored
    ''' values.
    ''' </summary>
    Public Shared Function EditActVisaData(ByVal parAcmYear As Integer, _
                        ByVal parAcmNo As Integer, _
                        ByVal parAcvNo As Integer, _
                        ByVal parAcvBgtYear As Integer, _
                        ByVal parAcvBgtMonth As Integer, _
                         Optional ByVal parAcvPlanCode As String = Nothing, _
                         Optional ByVal parAcvOutlayYear As Integer = 0, _
                         Optional ByVal parAcvOutlayCode As String = Nothing, _
                         Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                         Optional ByVal parAcvAccKind As String = Nothing, _
                         Optional ByVal parAcvBizCode As String = Nothing, _
                         Optional ByVal parAcvPrePayFlag As String = Nothing, _
                         Optional ByVal parAcvMoney As Double = 0, _
                         Optional ByVal parAcvMemo As String = Nothing, _
                         Optional ByVal parAcmNoPrv As Integer = 0, _
                         Optional ByVal parInspect As String = Nothing, _
                         Optional ByVal parAcvPassAdjustMoney As Double = 0, _
                         Optional ByVal parAcvNextYearFlag As String = Nothing, _
                        Optional ByVal parAcvBgtDepCode As String = Nothing, _
                        Optional ByVal parSqlCm As SqlCommand = Nothing, _
                         Optional ByVal parTrans As SqlTransaction = Nothing, _
                         Optional ByVal parCn As SqlConnection = Nothing,
                         Optional ByVal parAcvPlanCateCode As String = Nothing) As String
        '------------ Define Sql Str --------------

        Dim MyBool = BaseFun.ChecMSDbCon(parSqlCm, _
                                         parTrans, _
                                         parCn)

        ' The WHERE clause matches on all three key columns, so at most the single addressed line
        ' changes. The key parameters are bound separately from the SET values.
        Dim PsSqlStr As String = " Update actVisa Set                        acvBgtYear=@paracvBgtYear, acvBgtMonth=@paracvBgtMonth                      , acvPlanCode=@paracvPlanCode, acvOutlayYear= @paracvOutlayYear, acvOutlayCode= @paracvOutlayCode                      , acvBgtSourceCode=@paracvBgtSourceCode, acvAccKind=  @paracvAccKind, acvBizCode=@paracvBizCode                      , acvPrePayFlag=@paracvPrePayFlag, acvMoney= @paracvMoney, acvMemo=@paracvMemo, acmNoPrv= @paracmNoPrv                      , inspect=@parinspect, acvPassAdjustMoney=@paracvPassAdjustMoney,  acvNextYearFlag=@parAcvNextYearFlag                      , acvBgtDepCode=@parAcvBgtDepCode, acvPlanCateCode=@parAcvPlanCateCode  
       Where   acmYear=@paracmYear And acmNo= @paracmNo And acvNo=@paracvNo "

        '------------ Define Sql Parameter --------------    

        With parSqlCm
            .CommandText = PsSqlStr
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracvNo", parAcvNo))
                ' Unlike the insert, a budget year or month of 0 is written as 0 here, not NULL.
                .Add(New SqlParameter("@paracvBgtYear", parAcvBgtYear))
                .Add(New SqlParameter("@paracvBgtMonth", parAcvBgtMonth))
                .Add(New SqlParameter("@paracvPlanCode", IIf(parAcvPlanCode = "", DBNull.Value, parAcvPlanCode)))
                .Add(New SqlParameter("@paracvOutlayYear", IIf(Val(CStr(parAcvOutlayYear)) = 0, DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlParameter("@paracvOutlayCode", IIf(parAcvOutlayCode = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlParameter("@paracvBgtSourceCode", IIf(parAcvBgtSourceCode = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlParameter("@paracvAccKind", IIf(parAcvAccKind = "", DBNull.Value, parAcvAccKind)))
                .Add(New SqlParameter("@paracvBizCode", IIf(parAcvBizCode = "", DBNull.Value, parAcvBizCode)))
                .Add(New SqlParameter("@paracvPrePayFlag", IIf(parAcvPrePayFlag = "", DBNull.Value, parAcvPrePayFlag)))
                ' The zero-to-NULL rules for amounts, the previous voucher number and the
                ' next-year flag match InsertActVisaData. An update with an amount of 0 therefore
                ' clears the stored amount to NULL.
                .Add(New SqlParameter("@paracvMoney", IIf(Val(CStr(parAcvMoney)) = 0, SqlTypes.SqlMoney.Null, parAcvMoney)))
                .Add(New SqlParameter("@paracvMemo", IIf(parAcvMemo = "", DBNull.Value, parAcvMemo)))
                .Add(New SqlParameter("@paracmNoPrv", IIf(CStr(parAcmNoPrv) = "0", DBNull.Value, parAcmNoPrv)))
                .Add(New SqlParameter("@parinspect", IIf(parInspect = "", DBNull.Value, parInspect)))
                .Add(New SqlParameter("@paracvPassAdjustMoney", IIf(Val(CStr(parAcvPassAdjustMoney)) = 0, SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))
                .Add(New SqlParameter("@paracvNextYearFlag", IIf(Val(parAcvNextYearFlag) = "0", DBNull.Value, parAcvNextYearFlag)))
                .Add(New SqlParameter("@parAcvBgtDepCode", IIf(parAcvBgtDepCode = "", DBNull.Value, parAcvBgtDepCode)))
                .Add(New SqlParameter("@parAcvPlanCateCode", IIf(parAcvPlanCateCode = "", DBNull.Value, parAcvPlanCateCode)))
            End With
        End With

        Try
            '------------------------------------------------------------------------ Start Ado -------------------------------------------------------------------------
            parSqlCm.CommandText = PsSqlStr
            ' The UPDATE runs through the same helper and argument pattern as the insert. Commit,
            ' rollback and cleanup follow the same ownership rule.
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

            parSqlCm.Parameters.Clear()
            If MyBool Then parTrans.Commit()
            Return "Y"
            '------------------------------------------------------------------------ End Ado ------------------------------------------------------------------------- 
        Catch ex As Exception
            If MyBool Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex '-- 交由 Page_Error 處理 Error
            End If
            Return "N"
        Finally
            If MyBool Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes actVisa lines of one voucher. The command and transaction are passed ByRef, so
    ''' whatever ChecMSDbCon assigns to them is visible to the caller afterward.
    ''' </summary>
    Public Shared Function DeleteActVisaData(ByVal parAcmYear As Integer, _
                            ByVal parAcmNo As Integer, _
                            Optional ByVal parAcvNo As Integer = 0, _
                            Optional ByRef parSqlCm As SqlCommand = Nothing, _
                            Optional ByRef parTrans As SqlTransaction = Nothing, _
                            Optional ByVal parCn As SqlConnection = Nothing) As String
        '------------ Define Sql Str --------------

        Dim MyBool = BaseFun.ChecMSDbCon(parSqlCm, _
                                         parTrans, _
                                         parCn)

        ' Both year and voucher number must be positive. Otherwise no SQL runs, and control falls
        ' to the cleanup and exception at the end.
        If parAcmYear > 0 And parAcmNo > 0 Then
            Dim PsSqlStr As String = " Delete From actVisa Where acmYear = @paracmYear and acmNo=@paracmNo  "
            If parAcvNo > 0 Then
                PsSqlStr += " And acvNo=@parAcvNo "
            End If

            '------------ Define Sql Parameter --------------
            With parSqlCm
                .CommandText = PsSqlStr
                With .Parameters
                    .Add(New SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlParameter("@paracmNo", parAcmNo))
                    ' The @parAcvNo parameter is added only when the SQL text references it,
                    ' keeping the text and the parameters in step.
                    If parAcvNo > 0 Then
                        .Add(New SqlParameter("@parAcvNo", parAcvNo))
                    End If
                End With
            End With
            Try
                '------------------------------------------------------------------------ Start Ado -------------------------------------------------------------------------
                parSqlCm.CommandText = PsSqlStr
                ' This runs directly on the command instead of through MsDbFun.GetDbVal, and the
                ' number of affected rows is not checked. Deleting zero rows still returns "Y".
                parSqlCm.ExecuteNonQuery()

                parSqlCm.Parameters.Clear()
                If MyBool Then parTrans.Commit()
                Return "Y"
                '------------------------------------------------------------------------ End Ado -------------------------------------------------------------------------

            Catch ex As Exception
                If MyBool Then
                    parTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                Else
                    Throw ex '-- 交由 Page_Error 處理 Error
                End If
                Return "N"
            Finally
                If MyBool Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End If
        ' This block is reached only when the keys are invalid. An owned transaction is rolled
        ' back and released before the exception is raised, so nothing is left open.
        If MyBool Then
            parTrans.Rollback()
            parSqlCm.Dispose()
            parCn.Close()
            parCn.Dispose()
        End If
        ' The message says there is no key value to delete. It is raised whether or not the method
        ' owns the transaction, so callers must be prepared to catch it.
        Throw New Exception("沒有Key值可以刪除。")

    End Function


    ''' <summary>
    ''' Removes the actMain header for a year and voucher number. It does not delete that voucher's
    ''' actVisa lines; DeleteActVisaData handles those.
    ''' </summary>
    Public Shared Function DeleteActMainData(ByVal parAcmYear As Integer, _
                    ByVal parAcmNo As Integer, _
                            Optional ByVal parUserName As String = Nothing, _
                            Optional ByVal parAcvNo As Integer = 0, _
                            Optional ByRef parSqlCm As SqlCommand = Nothing, _
                            Optional ByRef parTrans As SqlTransaction = Nothing, _
                            Optional ByVal parCn As SqlConnection = Nothing) As String
        '------------ Define Sql Str --------------

        Dim MyBool = BaseFun.ChecMSDbCon(parSqlCm, _
                                         parTrans, _
                                         parCn)

        With parSqlCm
            ' Both statements go in one batch on the same command. The row is stamped with the
            ' modify time and user just before it is deleted, and both statements use the same key
            ' parameters.
            .CommandText = " Update actMain set acmModifyDTime=@paracmModifyDTime, acmModifyUser=@paracmModifyUser  Where acmYear = @paracmYear and acmNo=@paracmNo  "
            .CommandText += "; "
            ' The two statements are separated by a semicolon, so each one runs against the same
            ' @paracmYear and @paracmNo values.
            .CommandText += "Delete From actMain  Where acmYear = @paracmYear and acmNo=@paracmNo "
        End With

        '------------ Define Sql Parameter --------------
        With parSqlCm.Parameters()
            .Add(New SqlParameter("@paracmYear", parAcmYear))
            .Add(New SqlParameter("@paracmNo", parAcmNo))
            ' The timestamp comes from the application server's local clock, not from the database
            ' server.
            .Add(New SqlParameter("@paracmModifyDTime", Date.Now))
            ' An omitted or empty user name is stored as NULL.
            .Add(New SqlParameter("@paracmModifyUser", IIf(parUserName = "", DBNull.Value, parUserName)))
        End With

        ' The batch runs inside the same ownership pattern as the other methods. If either
        ' statement fails, an owned transaction is rolled back and both are undone together.
        Try
            '------------------------------------------------------------------------ Start Ado -------------------------------------------------------------------------
            parSqlCm.ExecuteNonQuery()

            ' Parameters are cleared so that a shared command can take the next statement without
            ' conflicting @paracmYear or @paracmNo entries.
            parSqlCm.Parameters.Clear()
            ' When the caller owns the transaction, both the stamp and the delete stay uncommitted
            ' until the caller commits.
            If MyBool Then parTrans.Commit()
            Return "Y"
            '------------------------------------------------------------------------ End Ado -------------------------------------------------------------------------
        Catch ex As Exception
            If MyBool Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex '-- 交由 Page_Error 處理 Error
            End If
            Return "N"
        Finally
            If MyBool Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

#End Region

End Class
