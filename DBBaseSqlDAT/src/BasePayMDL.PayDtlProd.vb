' Writes and removes product detail rows of the actPayDtlProd table for one account and pay run,
' using parameterized SQL on a command that may belong to the caller. Each method first calls
' BaseFun.ChecMSDbCon, and its result decides the cleanup. When it is True, the method commits or
' rolls back and closes everything itself. When it is False, commit, rollback and disposal are
' left to the caller, and errors are rethrown. Both methods clear the command's parameters after a
' successful run, so one command can serve several calls inside one transaction. Rows inserted
' with the default merge numbers are matched again by delete calls that use the same defaults.
Imports System.Data.SqlClient
Imports MyDBTools.DBTools
Imports DB.BaseSql.ModuleMDL

Partial Public Class BasePayMDL

    ''' <summary>
    ''' Inserts one detail row and returns "Y" on success, or "N" when its own transaction failed
    ''' and was rolled back. Blank strings and zero amounts are stored as NULL, while the merge and
    ''' sequence numbers are stored as given, including 0.
    ''' </summary>
    Public Shared Function InsertActPayDtlProdData(
                    parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer,
                    Optional parAcpPayNo1 As Integer = 0, Optional parAcmNo1 As Integer = 0,
                    Optional parAcdNo As Integer = 0, Optional parAcdProdCode As String = Nothing, Optional parAcdProdName As String = Nothing, Optional parAcdProdRule As String = Nothing,
                     Optional parAcdProdSup As String = Nothing, Optional parAcdProdUnit As String = Nothing, Optional parAcdProdQry As Double = 0, Optional parAcdMemo As String = Nothing,
                      Optional parAcdProdPrice As Double = 0, Optional parAcdMoney As Double = 0, Optional parAcdProdPriceFac1 As Double = 0, Optional parAcdProdMoneyFac1 As Double = 0,
                       Optional parAcdProdPriceFac2 As Double = 0, Optional parAcdProdMoneyFac2 As Double = 0, Optional parAcdProdPriceFac3 As Double = 0, Optional parAcdProdMoneyFac3 As Double = 0, Optional parAcdProdCause As String = Nothing,
                       Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '********************************************
        '功能:将actPayDtlProd 结算数据插入到数据库
        '2018.05.12
        '********************************************
        Dim IsNewDB As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        ' The column list and the Values list are kept in the same order, so any column added here
        ' needs a matching placeholder and a parameter below.
        Dim parSql As String = " Insert Into actPayDtlProd ( " & vbCrLf &
                               "   acmYear , acmNo , acmNo1 " & vbCrLf &
                               "    , acpPayYear, acpPayNo " & vbCrLf &
                               " , acdNo , acdProdCode , acdProdName " & vbCrLf &
                               " , acdProdRule , acdProdSup , acdProdUnit " & vbCrLf &
                               " , acdProdQry , acdMemo , acdProdPrice " & vbCrLf &
                               " , acdMoney , acdProdPriceFac1 , acdProdMoneyFac1 " & vbCrLf &
                               " , acdProdPriceFac2 , acdProdMoneyFac2 , acdProdPriceFac3 " & vbCrLf &
                               " , acdProdMoneyFac3 " & vbCrLf &
                               "    , acdProdCause, acpPayNo1 " & vbCrLf &
                               "        ) Values (" & vbCrLf &
                               "   @paracmYear , @paracmNo , @paracmNo1 " & vbCrLf &
                               "    , @paracpPayYear, @paracpPayNo " & vbCrLf &
                               " , @paracdNo , @paracdProdCode , @paracdProdName " & vbCrLf &
                               " , @paracdProdRule , @paracdProdSup , @paracdProdUnit " & vbCrLf &
                               " , @paracdProdQry , @paracdMemo , @paracdProdPrice " & vbCrLf &
                               " , @paracdMoney , @paracdProdPriceFac1 , @paracdProdMoneyFac1 " & vbCrLf &
                               " , @paracdProdPriceFac2 , @paracdProdMoneyFac2 , @paracdProdPriceFac3 " & vbCrLf &
                               " , @paracdProdMoneyFac3 " & vbCrLf &
                               ", @parAcdProdCause, @parAcpPayNo1  " & vbCrLf &
                               " )"

        With parSqlCm
            .CommandText = parSql
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracdNo", parAcdNo))
                ' A Nothing string concatenated with "" becomes "", so both Nothing and an empty
                ' string are sent as DBNull.Value rather than as empty text.
                .Add(New SqlParameter("@paracdProdCode", IIf(parAcdProdCode & "" = "", DBNull.Value, parAcdProdCode)))
                .Add(New SqlParameter("@paracdProdName", IIf(parAcdProdName & "" = "", DBNull.Value, parAcdProdName)))
                .Add(New SqlParameter("@paracdProdRule", IIf(parAcdProdRule & "" = "", DBNull.Value, parAcdProdRule)))
                .Add(New SqlParameter("@paracdProdSup", IIf(parAcdProdSup & "" = "", DBNull.Value, parAcdProdSup)))
                .Add(New SqlParameter("@paracdProdUnit", IIf(parAcdProdUnit & "" = "", DBNull.Value, parAcdProdUnit)))
                ' Val of the number's text gives back the number, so 0 is sent as a typed null and
                ' any other value is sent unchanged; for example 2.5 is stored as 2.5 and 0 as
                ' NULL.
                .Add(New SqlParameter("@paracdProdQry", IIf(Val(parAcdProdQry & "") = 0, SqlTypes.SqlInt32.Null, Val(parAcdProdQry & ""))))
                .Add(New SqlParameter("@paracdMemo", IIf(parAcdMemo & "" = "", DBNull.Value, parAcdMemo)))
                ' The same zero-to-NULL rule as the amounts below applies here; DBNull.Value and
                ' SqlMoney.Null both reach the database as NULL.
                .Add(New SqlParameter("@paracdProdPrice", IIf(Val(parAcdProdPrice & "") = 0, DBNull.Value, Val(parAcdProdPrice & ""))))
                .Add(New SqlParameter("@paracdMoney", IIf(Val(parAcdMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdMoney & ""))))
                .Add(New SqlParameter("@paracdProdPriceFac1", IIf(Val(parAcdProdPriceFac1 & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdProdPriceFac1 & ""))))
                .Add(New SqlParameter("@paracdProdMoneyFac1", IIf(Val(parAcdProdMoneyFac1 & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdProdMoneyFac1 & ""))))
                .Add(New SqlParameter("@paracdProdPriceFac2", IIf(Val(parAcdProdPriceFac2 & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdProdPriceFac2 & ""))))
                .Add(New SqlParameter("@paracdProdMoneyFac2", IIf(Val(parAcdProdMoneyFac2 & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdProdMoneyFac2 & ""))))
                .Add(New SqlParameter("@paracdProdPriceFac3", IIf(Val(parAcdProdPriceFac3 & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdProdPriceFac3 & ""))))
                .Add(New SqlParameter("@paracdProdMoneyFac3", IIf(Val(parAcdProdMoneyFac3 & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcdProdMoneyFac3 & ""))))
                .Add(New SqlParameter("@parAcdProdCause", IIf(parAcdProdCause & "" = "", DBNull.Value, parAcdProdCause)))
                ' Unlike the amounts, acpPayNo1 is never turned into NULL, so an unmerged row
                ' holds 0, which is the value the delete method matches by default.
                .Add(New SqlParameter("@paracpPayNo1", Val(parAcpPayNo1 & "")))
            End With
        End With

        Try
            parSqlCm.CommandText = parSql
            parSqlCm.ExecuteNonQuery()
            ' Clearing the parameters lets a shared command be reused; without it, the next call
            ' would add a second set of parameters with the same names.
            parSqlCm.Parameters.Clear()
            ' Only a transaction opened for this call is committed here; with a caller's
            ' transaction the insert stays pending until the caller commits.
            If IsNewDB Then parTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' With its own transaction the error is shown to the user and "N" is returned; with a
            ' caller's transaction it is rethrown so the caller can roll back all its work
            ' together.
            If IsNewDB Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            ' The command and connection are disposed only when they were created for this call; a
            ' caller's connection stays open for its later statements.
            If IsNewDB Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes detail rows for one account and pay run and returns "Y" or "N" in the same way as
    ''' the insert. A parAcdNo of 0 or less removes every line of that run; a positive one removes
    ''' only that line.
    ''' </summary>
    Public Shared Function DeleteActPayDtlProdData(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer,
                                         Optional parAcpPayNo1 As Integer = 0, Optional parAcmNo1 As Integer = 0,
                                         Optional parAcdNo As Integer = 0,
                                          Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        Dim IsNewDB As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        ' The statement starts with "Where 1=1" so that every filter, including the optional one
        ' below, can be appended with "And".
        Dim parSql As String
        '************************************************************
        '功能：将结算的actPayDtlProd删除掉
        '入口参数：parAcmYear 帐户年份、parAcmNo 账户编码、parAcpPayYear 执行年份、parAcpPayNo 执行次数;
        ' Optional parAcpPayNo1 被合并执行次数、Optional parAcmNo1 被合并账户编码、Optional parAcdNo 明细序号
        '2018.05.26
        '************************************************************

        parSql = " Delete From  actPayDtlProd" & vbCrLf &
                              "                          Where 1=1 " & vbCrLf &
                              "                                                  And acmYear = @paracmYear And acmNo = @paracmNo " & vbCrLf &
                              "                            And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo And acpPayNo1=@parAcpPayNo1 " & vbCrLf &
                              "                                                  And acmNo1 = @paracmNo1 " & vbCrLf
        If parAcdNo > 0 Then
            parSql = parSql & " And acdNo = @paracdNo " & vbCrLf
        End If

        With parSqlCm
            .CommandText = parSql
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                ' acpPayNo1 and acmNo1 are always compared with "=", so the default 0 matches rows
                ' stored with 0 but never rows holding NULL.
                .Add(New SqlParameter("@paracpPayNo1", Val(parAcpPayNo1 & "")))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                ' The parameter is added under the same condition as its clause, so the SQL never
                ' names a parameter that was not supplied.
                If parAcdNo > 0 Then
                    .Add(New SqlParameter("@paracdNo", parAcdNo))
                End If
            End With
        End With

        Try
            parSqlCm.CommandText = parSql
            parSqlCm.ExecuteNonQuery()
            ' Cleared for reuse as in the insert, for example when a delete is followed by inserts
            ' on the same command.
            parSqlCm.Parameters.Clear()
            If IsNewDB Then parTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If IsNewDB Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                ' Rethrown because the caller owns the transaction and decides whether to roll it
                ' back.
                Throw ex
            End If
            Return "N"
        Finally
            If IsNewDB Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

End Class
