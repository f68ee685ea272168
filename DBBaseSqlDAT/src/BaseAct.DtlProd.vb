' Writes and removes rows of the actDtlProd table, each a product line under a header keyed by
' acmYear, acmNo and acmNo1. Both functions call BaseFun.ChecMSDbCon with the command, transaction
' and connection, then run parameterised SQL on parSqlCm. When that check returns True, the
' function commits or rolls back parTrans itself, shows any error and disposes the command and
' connection. When it returns False, the caller keeps that work, errors are rethrown and the
' cleared command can be reused. Each returns "Y" on success and "N" on a handled failure.
Imports System.Data.SqlClient
Imports ToolsFun
Imports System.Math
Partial Public Class BaseAct
#Region "funAcount"
    ''' <summary>
    ''' Insert Act Product Data
    ''' </summary>
    ''' <param name="parAcmYear"> Year</param>
    ''' <param name="parAcmNo"> acmNo </param>
    ''' <param name="parAcmNo1"> acmNo1 </param> 
    Public Shared Function InsertActDtlProdData(Optional ByVal parAcmYear As Integer = Nothing,
                                        Optional ByVal parAcmNo As Integer = Nothing,
                                        Optional ByVal parAcmNo1 As Integer = Nothing,
                                        Optional ByVal parAcdNo As Integer = Nothing,
                                        Optional ByVal parAcdProdCode As String = Nothing,
                                        Optional ByVal parAcdProdName As String = Nothing,
                                        Optional ByVal parAcdProdRule As String = Nothing,
                                        Optional ByVal parAcdProdSup As String = Nothing,
                                        Optional ByVal parAcdProdUnit As String = Nothing,
                                        Optional ByVal parAcdProdQry As Double = Nothing,
                                        Optional ByVal parAcdMemo As String = Nothing,
                                        Optional ByVal parAcdProdPrice As Double = Nothing,
                                        Optional ByVal parAcdMoney As Double = Nothing,
                                        Optional ByVal parAcdProdPriceFac1 As Double = Nothing,
                                        Optional ByVal parAcdProdMoneyFac1 As Double = Nothing,
                                        Optional ByVal parAcdProdPriceFac2 As Double = Nothing,
                                        Optional ByVal parAcdProdMoneyFac2 As Double = Nothing,
                                        Optional ByVal parAcdProdPriceFac3 As Double = Nothing,
                                        Optional ByVal parAcdProdMoneyFac3 As Double = Nothing,
                                        Optional ByVal parSqlCm As SqlCommand = Nothing,
                                        Optional ByVal parTrans As SqlTransaction = Nothing,
                                        Optional ByVal parCn As SqlConnection = Nothing,
                                        Optional parAcdProdCause As String = Nothing) As String
        ' Ret becomes "N" only when a failure is caught in the owned mode; in the other mode a
        ' failure leaves by the rethrow instead.
        Dim Ret As String
        ' bCheck decides ownership for the rest of the method: True means this call commits or
        ' rolls back parTrans and closes parCn, and False leaves both to the caller. parSqlCm is
        ' used with no null check, so it must not be Nothing.
        Dim bCheck As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        ' The column list and the VALUES list match by position, so a new column needs a slot at
        ' the same place in both lists and a matching parameter below.
        Dim sSql As String = " Insert Into actDtlProd ( " & vbCrLf _
                             & "   acmYear , acmNo , acmNo1 " & vbCrLf _
                             & " , acdNo , acdProdCode , acdProdName " & vbCrLf _
                             & " , acdProdRule , acdProdSup , acdProdUnit " & vbCrLf _
                             & " , acdProdQry , acdMemo , acdProdPrice " & vbCrLf _
                             & " , acdMoney , acdProdPriceFac1 , acdProdMoneyFac1 " & vbCrLf _
                             & " , acdProdPriceFac2 , acdProdMoneyFac2 , acdProdPriceFac3 " & vbCrLf _
                             & " , acdProdMoneyFac3 " & vbCrLf _
                             & "    , acdProdCause " & vbCrLf _
                             & "        ) Values (" & vbCrLf _
                             & "   @paracmYear , @paracmNo , @paracmNo1 " & vbCrLf _
                             & " , @paracdNo , @paracdProdCode , @paracdProdName " & vbCrLf _
                             & " , @paracdProdRule , @paracdProdSup , @paracdProdUnit " & vbCrLf _
                             & " , @paracdProdQry , @paracdMemo , @paracdProdPrice " & vbCrLf _
                             & " , @paracdMoney , @paracdProdPriceFac1 , @paracdProdMoneyFac1 " & vbCrLf _
                             & " , @paracdProdPriceFac2 , @paracdProdMoneyFac2 , @paracdProdPriceFac3 " & vbCrLf _
                             & " , @paracdProdMoneyFac3 " & vbCrLf _
                             & ", @parAcdProdCause " & vbCrLf _
                             & " )"

        With parSqlCm
            .CommandText = sSql
            With .Parameters
                ' The four key integers are sent as given; an omitted optional Integer is 0, so an
                ' omitted key is written as 0, not NULL.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracdNo", parAcdNo))
                ' (value & "") turns Nothing into an empty string, so both Nothing and "" are
                ' stored as NULL; a string of spaces is kept.
                .Add(New SqlParameter("@paracdProdCode", IIf((parAcdProdCode & "") = "", DBNull.Value,
                                                             parAcdProdCode)))
                .Add(New SqlParameter("@paracdProdName", IIf((parAcdProdName & "") = "", DBNull.Value,
                                                             parAcdProdName)))
                .Add(New SqlParameter("@paracdProdRule", IIf((parAcdProdRule & "") = "", DBNull.Value,
                                                             parAcdProdRule)))
                .Add(New SqlParameter("@paracdProdSup", IIf((parAcdProdSup & "") = "", DBNull.Value,
                                                            parAcdProdSup)))
                .Add(New SqlParameter("@paracdProdUnit", IIf((parAcdProdUnit & "") = "", DBNull.Value,
                                                             parAcdProdUnit)))
                ' Numbers are NULL when Val of their text form is 0. For example parAcdProdQry =
                ' 0, which is also the default when omitted, sends SqlInt32.Null, while 12 sends
                ' 12. A real zero therefore cannot be stored in these columns and reads back as
                ' NULL.
                .Add(New SqlParameter("@paracdProdQry", IIf(Val(parAcdProdQry & "") = 0,
                                                            SqlTypes.SqlInt32.Null,
                                                            Val(parAcdProdQry & ""))))
                .Add(New SqlParameter("@paracdMemo", IIf((parAcdMemo & "") = "", DBNull.Value,
                                                         parAcdMemo)))
                ' Price uses DBNull.Value while the other numbers use typed SqlInt32 or SqlMoney
                ' nulls; each reaches the server as NULL.
                .Add(New SqlParameter("@paracdProdPrice", IIf(Val(parAcdProdPrice & "") = 0,
                                                              DBNull.Value,
                                                              Val(parAcdProdPrice & ""))))
                .Add(New SqlParameter("@paracdMoney", IIf(Val(parAcdMoney & "") = 0,
                                                          SqlTypes.SqlMoney.Null,
                                                          Val(parAcdMoney & ""))))
                .Add(New SqlParameter("@paracdProdPriceFac1", IIf(Val(parAcdProdPriceFac1 & "") = 0,
                                                            SqlTypes.SqlMoney.Null,
                                                            Val(parAcdProdPriceFac1 & ""))))
                .Add(New SqlParameter("@paracdProdMoneyFac1", IIf(Val(parAcdProdMoneyFac1 & "") = 0,
                                                            SqlTypes.SqlMoney.Null,
                                                            Val(parAcdProdMoneyFac1 & ""))))
                .Add(New SqlParameter("@paracdProdPriceFac2", IIf(Val(parAcdProdPriceFac2 & "") = 0,
                                                            SqlTypes.SqlMoney.Null,
                                                            Val(parAcdProdPriceFac2 & ""))))
                .Add(New SqlParameter("@paracdProdMoneyFac2", IIf(Val(parAcdProdMoneyFac2 & "") = 0,
                                                            SqlTypes.SqlMoney.Null,
                                                            Val(parAcdProdMoneyFac2 & ""))))
                .Add(New SqlParameter("@paracdProdPriceFac3", IIf(Val(parAcdProdPriceFac3 & "") = 0,
                                                            SqlTypes.SqlMoney.Null,
                                                            Val(parAcdProdPriceFac3 & ""))))
                .Add(New SqlParameter("@paracdProdMoneyFac3", IIf(Val(parAcdProdMoneyFac3 & "") = 0,
                                                            SqlTypes.SqlMoney.Null,
                                                            Val(parAcdProdMoneyFac3 & ""))))

                .Add(New SqlParameter("@parAcdProdCause", IIf((parAcdProdCause & "") = "", DBNull.Value, parAcdProdCause)))
            End With
        End With

        Try
            With parSqlCm
                .CommandText = sSql
                .ExecuteNonQuery()
                ' Clearing after a successful run lets the caller reuse this command for its next
                ' statement without duplicate parameter names.
                .Parameters.Clear()
            End With
            ' Commit happens only in the owned mode; otherwise the caller decides when its
            ' transaction is committed.
            If bCheck Then parTrans.Commit()
            Ret = "Y"
        Catch ex As Exception
            ' In the owned mode the error is shown through WebMsgFun after the rollback, and "N"
            ' is returned. Otherwise the exception is rethrown, leaving rollback to the caller,
            ' and the next line is not reached.
            If bCheck Then parTrans.Rollback() : ToolsFun.WebMsgFun.Show(ex.Message) Else Throw ex
            Ret = "N"
        Finally
            ' Disposal follows the same flag, so a command and connection supplied by the caller
            ' stay open for further statements when bCheck is False.
            If bCheck Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Delete Act Product Data
    ''' </summary>
    ''' <param name="parAcmYear"> acmYear </param> 
    Public Shared Function DeleteActDtlProdData(ByVal parAcmYear As Integer, 
                                                ByVal parAcmNo As Integer,
                                                Optional ByVal parAcmNo1 As Integer = 0, 
                                                Optional ByVal parAcdNo As Integer = 0,
                                                Optional ByVal parSqlCm As SqlCommand = Nothing, 
                                                Optional ByVal parTrans As SqlTransaction = Nothing, 
                                                Optional ByVal parCn As SqlConnection = Nothing) _
        As String
        Dim Ret As String
        ' Same ownership rule as in InsertActDtlProdData: only a True result makes this call
        ' commit, roll back and dispose.
        Dim bCheck As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' WHERE 1=1 lets each filter start with And, so the optional acdNo condition can be
        ' appended as is. acmNo1 is always filtered, and at its default 0 it matches only rows
        ' whose acmNo1 is 0.
        Dim sSql As String = " Delete From  actDtlProd" & vbCrLf _
                             & "                          Where 1=1 " & vbCrLf _
                             & "                                                  And acmYear = @paracmYear And acmNo = @paracmNo " & vbCrLf _
                             & "                                                  And acmNo1 = @paracmNo1 " & vbCrLf
        If parAcdNo > 0 Then sSql = sSql + " And acdNo = @paracdNo " & vbCrLf

        With parSqlCm
            .CommandText = sSql
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                ' The acdNo parameter is added under the same test as the SQL condition, keeping
                ' parameters and text in step.
                If parAcdNo > 0 Then .Add(New SqlParameter("@paracdNo", parAcdNo))
            End With
        End With
        Try
            With parSqlCm
                .CommandText = sSql
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With
            If bCheck Then parTrans.Commit()
            Ret = "Y"
        Catch ex As Exception
            ' As in the insert, the owned mode rolls back, shows the message and returns "N";
            ' otherwise the exception goes to the caller.
            If bCheck Then parTrans.Rollback() : ToolsFun.WebMsgFun.Show(ex.Message) Else Throw ex
            Ret = "N"
        Finally
            If bCheck Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        Return Ret

    End Function

#End Region

End Class
