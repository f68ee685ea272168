''' <summary>
''' Writes the cash batch tables: the cashMain and cashMain1 headers, the cashDtl and cashDtl1
''' detail lines and the cashIn receipts, plus the group number on actPay. Every function takes an
''' optional command, transaction and connection and asks a helper (ChecMSDbCon, or CheckConnection
''' for actPay) for a flag that says whether it owns them. It then builds parameterized SQL, runs it
''' and clears the command's parameters. When the flag is True the function commits or rolls back
''' itself, shows the error message and returns "Y" or "N", and then disposes the command and
''' connection. When the flag is False it leaves all of this to the caller and rethrows errors, so a
''' caller can run several of these writes inside one transaction. Detail lines and cashIn rows link
''' to a header only through the csmYear/csmNo pair they store.
''' </summary>
Public Class BaseCash

    ''' <summary>
    ''' 刪除cashMain資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCsmSDate"></param>
    ''' <param name="parCsmEDate"></param>
    ''' <param name="parCsmMemo"></param>
    ''' <param name="parCsmCnt"></param>
    ''' <param name="parCsmMoney"></param>
    ''' <param name="parCsmInFlag"></param>
    ''' <param name="parCsmInDate"></param>
    ''' <param name="parCsmInMoney"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parUserName"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCashMainData _
      (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
       Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, _
       Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, _
       Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing, _
       Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0, _
       Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing, _
       Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing, _
       Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
       Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' TransFlag decides who owns the unit of work. When it is True, this function commits or
        ' rolls back and then disposes the command and connection. When it is False, it only runs
        ' its SQL and leaves commit, rollback and closing to the caller. parSqlCm defaults to
        ' Nothing and is used right after this call, so the command that runs is whatever parSqlCm
        ' holds when ChecMSDbCon returns; that is why it is passed ByRef.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' The batch first stamps ModifyDTime and ModifyUser on the header and then deletes
            ' that same row in one command, so the row's last stored state carries the current
            ' time and parModifyUser just before it is removed. Both statements use the same
            ' csmYear/csmNo key. When no row matches, both affect nothing and the function still
            ' returns "Y".
            .CommandText = " Update cashMain set "
            .CommandText &= " ModifyDTime=@parModifyDTime, "
            .CommandText &= " ModifyUser=@parModifyUser "
            .CommandText &= " Where csmYear = @parCsmYear and csmNo=@parCsmNo "
            .CommandText &= "; "
            .CommandText &= "Delete From cashMain "
            .CommandText &= " Where csmYear = @parCsmYear and csmNo=@parCsmNo "
            ' Of all the arguments, the statement reads only parCsmYear, parCsmNo and
            ' parModifyUser. The date, memo, count, money and flag arguments do not reach the SQL
            ' in this function.
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parCsmNo", parCsmNo))
                ' The stamp comes from Date.Now on the machine running this code, not from the
                ' database server's clock.
                .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                ' Appending "" turns Nothing into an empty string, so both Nothing and "" are
                ' stored as NULL rather than as an empty user name.
                .Add(New SqlClient.SqlParameter("@parModifyUser", IIf(parModifyUser & "" = "", DBNull.Value, parModifyUser)))
            End With
        End With

        Try

            ' ExecuteNonQuery sends the update and the delete as one batch; an SQL error in either
            ' one lands in the Catch below.
            parSqlCm.ExecuteNonQuery()

            ' The parameters are cleared only after a successful run. This leaves the shared
            ' command empty for the next function, which adds its own parameters under the same
            ' names. On failure the Catch leaves them attached.
            parSqlCm.Parameters.Clear()

            ' The commit happens only for an owned transaction. Otherwise the change stays pending
            ' inside the caller's transaction until the caller commits it.
            If TransFlag = True Then
                parTrans.Commit()
            End If

            ' "Y" means the statements ran without error, not that a matching row existed.
            Return "Y"


        Catch ex As Exception

            ' With an owned transaction the work is rolled back, the message is shown through
            ' WebMsgFun, and the function returns "N". Without one the exception goes straight
            ' back to the caller, who must roll back its own transaction; on that path "N" is
            ' never returned.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            ''錯誤處理程序
            Return "N"

        Finally

            ' The Finally also runs after the Return statements above. The command and connection
            ' are disposed only when this function owns them; a caller's objects stay open for its
            ' next call.
            If TransFlag Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 修改cashMain資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCsmSDate"></param>
    ''' <param name="parCsmEDate"></param>
    ''' <param name="parCsmMemo"></param>
    ''' <param name="parCsmCnt"></param>
    ''' <param name="parCsmMoney"></param>
    ''' <param name="parCsmInFlag"></param>
    ''' <param name="parCsmInDate"></param>
    ''' <param name="parCsmInMoney"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parUserName"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EditCashMainData _
       (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
        ByVal parCsmSDate As String, ByVal parCsmEDate As String, _
        Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, _
        Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing, _
        Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0, _
        Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing, _
        Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing, _
        Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
        Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' Ownership works as in DeleteCashMainData. Here the SQL is first gathered in StrSQL and
        ' is only assigned to the command inside the Try, after all parameters are attached.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ' The update overwrites every listed column, so an argument left at its default does not
        ' keep the stored value. A missing memo, zero count or zero amount writes NULL over what
        ' was there. CreateDTime and CreateUser are not in the list and keep their values.
        StrSQL &= " Update cashMain Set " & vbCrLf
        StrSQL &= "                                    csmSDate = @parcsmSDate , csmEDate = @parcsmEDate " & vbCrLf
        StrSQL &= "                                   , csmMemo = @parcsmMemo , csmCnt = @parcsmCnt " & vbCrLf
        StrSQL &= "                                   , csmMoney = @parcsmMoney , csmInFlag = @parcsmInFlag " & vbCrLf
        StrSQL &= "                                   , csmInDate = @parcsmInDate , csmInMoney = @parcsmInMoney " & vbCrLf
        StrSQL &= "                                   , ModifyDTime = @parModifyDTime , ModifyUser = @parModifyUser " & vbCrLf
        ' "Where 1=1" lets each following condition start with And. The row is picked only by
        ' csmYear and csmNo.
        StrSQL &= "      Where 1=1 " & vbCrLf
        StrSQL &= " And csmYear = @parcsmYear And csmNo = @parcsmNo " & vbCrLf

        With parSqlCm
            With .Parameters
                ' The key values go in unchanged; csmYear and csmNo themselves are never rewritten
                ' by this update.
                .Add(New SqlClient.SqlParameter("@parcsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parcsmNo", parCsmNo))
                ' IIf evaluates both branches before it chooses, so StrToDate runs twice for each
                ' date. When the converted result renders as empty text the column gets DBNull;
                ' otherwise it gets the converted value. The same rule applies to csmEDate below.
                .Add(New SqlClient.SqlParameter("@parcsmSDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0))))
                .Add(New SqlClient.SqlParameter("@parcsmEDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0))))
                ' A Nothing or empty memo becomes NULL, because appending "" turns Nothing into
                ' "".
                .Add(New SqlClient.SqlParameter("@parcsmMemo", IIf(parCsmMemo & "" = "", DBNull.Value, parCsmMemo)))
                ' The count goes through text and Val, so 0 becomes SqlInt32.Null and any other
                ' value is sent as the Double that Val returns. For example, parCsmCnt = 12 gives
                ' "12", Val gives 12.0, and csmCnt stores 12; parCsmCnt = 0 stores NULL, not zero.
                .Add(New SqlClient.SqlParameter("@parcsmCnt", IIf(Val(parCsmCnt & "") = 0, SqlTypes.SqlInt32.Null, Val(parCsmCnt & ""))))
                ' Money follows the same zero-means-NULL rule with SqlMoney.Null. An amount of
                ' 2500 is sent as 2500, while 0 leaves csmMoney NULL, so a real zero amount cannot
                ' be stored through this function.
                .Add(New SqlClient.SqlParameter("@parcsmMoney", IIf(Val(parCsmMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmMoney & ""))))
                ' An empty or missing csmInFlag is written as NULL, which clears any flag stored
                ' earlier.
                .Add(New SqlClient.SqlParameter("@parcsmInFlag", IIf(parCsmInFlag & "" = "", DBNull.Value, parCsmInFlag)))
                ' csmInDate uses the same StrToDate rule as the start and end dates, so omitting
                ' parCsmInDate clears the stored date.
                .Add(New SqlClient.SqlParameter("@parcsmInDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0))))
                ' The received amount uses the zero-means-NULL rule, like csmMoney.
                .Add(New SqlClient.SqlParameter("@parcsmInMoney", IIf(Val(parCsmInMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmInMoney & ""))))
                ' ModifyDTime always takes Date.Now; the Boolean parModifyDTime argument plays no
                ' part in it.
                .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                .Add(New SqlClient.SqlParameter("@parModifyUser", IIf(parModifyUser & "" = "", DBNull.Value, parModifyUser)))

            End With
        End With

        Try

            ' The text is attached here, after the parameters; SqlCommand binds parameters by name
            ' only when it executes, so this order is harmless.
            parSqlCm.CommandText = StrSQL

            ' Execution goes through MsDbFun.GetDbVal with a -1 argument instead of
            ' ExecuteNonQuery. Its return value is discarded, so only an exception marks a
            ' failure, and a key that matches no row still yields "Y".
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' As in DeleteCashMainData, only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            If TransFlag = True Then
                parTrans.Rollback()
                ' The message is shown and "N" returned only on the owned-transaction path;
                ' otherwise the caller receives the exception.
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            ''錯誤處理程序
            Return "N"

        Finally

            If TransFlag Then
                ' Cleanup is limited to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 新增cashMain資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCsmSDate"></param>
    ''' <param name="parCsmEDate"></param>
    ''' <param name="parCsmMemo"></param>
    ''' <param name="parCsmCnt"></param>
    ''' <param name="parCsmMoney"></param>
    ''' <param name="parCsmInFlag"></param>
    ''' <param name="parCsmInDate"></param>
    ''' <param name="parCsmInMoney"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parUserName"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 20140604 ADD parCsmBatchNo,parCsmPayDate 
    ''' </remarks>
    Public Shared Function InsertCashMainData _
     (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
        ByVal parCsmSDate As String, ByVal parCsmEDate As String, _
        Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, _
        Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing, _
        Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0, _
        Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing, _
        Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing, _
        Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
        Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing, _
        Optional ByVal parCsmBatchNo As String = Nothing, _
        Optional ByVal parCsmPayDate As String = Nothing) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ''GetSQL

        StrSQL = " Insert Into cashMain ( " & vbCrLf
        ' The column list and the Values list each hold sixteen entries in the same order; a
        ' column added to one list needs its placeholder at the same position in the other.
        StrSQL &= "   csmYear , csmNo , csmSDate " & vbCrLf
        StrSQL &= " , csmEDate , csmMemo , csmCnt " & vbCrLf
        StrSQL &= " , csmMoney , csmInFlag , csmInDate " & vbCrLf
        StrSQL &= " , csmInMoney , CreateDTime , CreateUser " & vbCrLf
        StrSQL &= " , ModifyDTime , ModifyUser " & vbCrLf
        ' The "--" text is an SQL comment that ends at its vbCrLf, so the column list continues on
        ' the next line. Removing that line break would comment out csmBatchNo and csmPayDate as
        ' well.
        StrSQL &= " -- 2014.06.04：Add " & vbCrLf
        StrSQL &= " , csmBatchNo , csmPayDate " & vbCrLf
        StrSQL &= ") Values (" & vbCrLf
        StrSQL &= "   @parcsmYear , @parcsmNo , @parcsmSDate " & vbCrLf
        StrSQL &= " , @parcsmEDate , @parcsmMemo , @parcsmCnt " & vbCrLf
        StrSQL &= " , @parcsmMoney , @parcsmInFlag , @parcsmInDate " & vbCrLf
        StrSQL &= " , @parcsmInMoney , @parCreateDTime , @parCreateUser " & vbCrLf
        StrSQL &= " , @parModifyDTime , @parModifyUser " & vbCrLf
        StrSQL &= " , @parcsmBatchNo , @parcsmPayDate " & vbCrLf
        StrSQL &= ")"

        With parSqlCm
            ' Here the Try also wraps parameter building, so an exception while converting dates
            ' goes through the same rollback, message and cleanup as an execution failure.
            Try
                With .Parameters

                    ' csmYear and csmNo are inserted as given. A duplicate key, if the table
                    ' enforces one, surfaces as an SQL exception at ExecuteNonQuery.
                    .Add(New SqlClient.SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlClient.SqlParameter("@parcsmNo", parCsmNo))
                    ' Start and end dates follow the StrToDate rule: an empty converted result
                    ' becomes DBNull.
                    .Add(New SqlClient.SqlParameter("@parcsmSDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0))))
                    .Add(New SqlClient.SqlParameter("@parcsmEDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0))))
                    .Add(New SqlClient.SqlParameter("@parcsmMemo", IIf(parCsmMemo & "" = "", DBNull.Value, parCsmMemo)))
                    ' As in EditCashMainData, a zero count, zero money or zero received amount is
                    ' stored as NULL.
                    .Add(New SqlClient.SqlParameter("@parcsmCnt", IIf(Val(parCsmCnt & "") = 0, SqlTypes.SqlInt32.Null, Val(parCsmCnt & ""))))
                    .Add(New SqlClient.SqlParameter("@parcsmMoney", IIf(Val(parCsmMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmMoney & ""))))
                    .Add(New SqlClient.SqlParameter("@parcsmInFlag", IIf(parCsmInFlag & "" = "", DBNull.Value, parCsmInFlag)))
                    .Add(New SqlClient.SqlParameter("@parcsmInDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0))))
                    .Add(New SqlClient.SqlParameter("@parcsmInMoney", IIf(Val(parCsmInMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmInMoney & ""))))
                    ' CreateDTime and ModifyDTime each call Date.Now separately, so they can
                    ' differ by a few ticks. A new row starts with both stamps set.
                    .Add(New SqlClient.SqlParameter("@parCreateDTime", Date.Now))
                    ' Nothing or an empty creator and modifier name both become NULL.
                    .Add(New SqlClient.SqlParameter("@parCreateUser", IIf(parCreateUser & "" = "", DBNull.Value, parCreateUser)))
                    .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                    .Add(New SqlClient.SqlParameter("@parModifyUser", IIf(parModifyUser & "" = "", DBNull.Value, parModifyUser)))
                    ''20140604 ADD
                    .Add(New SqlClient.SqlParameter("@parcsmBatchNo", If(parCsmBatchNo & "" <> "", parCsmBatchNo, DBNull.Value)))
                    ' The pay date follows the StrToDate rule. If the conversion renders as empty
                    ' text, DBNull is stored, otherwise the converted date.
                    .Add(New SqlClient.SqlParameter("@parcsmPayDate", If(ToolsFun.WebDateFun.StrToDate(parCsmPayDate, 0) & "" <> "", ToolsFun.WebDateFun.StrToDate(parCsmPayDate, 0), DBNull.Value)))
                End With

                ' The text is assigned after the parameters; binding happens at execution.
                .CommandText = StrSQL

                .ExecuteNonQuery()
                ' Parameters are cleared after success so the shared command can carry the next
                ' function's parameters.
                .Parameters.Clear()

                If TransFlag = True Then
                    ' Only an owned transaction is committed here.
                    parTrans.Commit()
                End If

                Return "Y"

            Catch ex As Exception

                ' Rollback, message and "N" occur only for an owned transaction; otherwise the
                ' exception propagates.
                If TransFlag = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If

                Return "N"

            Finally

                If TransFlag Then
                    ' Inside the With block, .Dispose() disposes parSqlCm, and only when this
                    ' function owns it.
                    .Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If

            End Try

        End With

    End Function
    ''' <summary>
    ''' 刪除cashDtl資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcvNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcvNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcvNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcvSubNo"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCashDtlData _
     (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
      Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, _
      Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
      Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, _
      Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, _
      Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, _
      Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' Every cashDtl row that carries the batch key is removed. None of the acm, acv or acp
            ' arguments take part, so this function cannot remove a single line.
            ' DeleteCashMainData touches only cashMain, so removing a whole batch in this class
            ' takes both calls.
            .CommandText = "Delete From  cashDtl "
            .CommandText &= " Where csmYear = @parCsmYear and csmNo=@parCsmNo "
            With .Parameters
                ' This function does not clear the parameter collection first. It relies on the
                ' command arriving without parameters, which the Parameters.Clear after each
                ' successful call in this class provides.
                .Add(New SqlClient.SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parCsmNo", parCsmNo))
            End With
        End With

        Try

            ' When the batch has no detail rows, nothing is deleted and the function still returns
            ' "Y".
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If

            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 修改cashDtl資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcvNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcvNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcvNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcvSubNo"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EditCashDtlData _
     (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
      Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, _
      Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
      Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, _
      Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, _
      Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, _
      Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' The detail line named by its payment keys is moved to batch csmYear/csmNo. A key left at
        ' -1 is not given and does not narrow the update.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' Only csmYear and csmNo change. The line is found through its payment keys, so
            ' re-pointing it to another batch keeps every identifying column as it was.
            .CommandText = "Update cashDtl Set csmYear = @parCsmYear , csmNo = @parCsmNo "
            ' acmYear, acmNo and acvNo are always compared, and so are acpPayYear, acpPayNo and
            ' acvSubNo below. Their default of 0 matches only rows that hold 0, so callers must
            ' supply them for a real line.
            .CommandText &= " Where acmYear = @parAcmYear And acmNo = @parAcmNo And acvNo = @parAcvNo "
            ' For example, with parAcmNo1 = -1 and parAcvNo1 = 7, only " And acvNo1 = @parAcvNo1 "
            ' is appended for that pair, and any acmNo1 value matches.
            If parAcmNo1 <> -1 Then .CommandText &= " And acmNo1 = @parAcmNo1 "
            If parAcvNo1 <> -1 Then .CommandText &= " And acvNo1 = @parAcvNo1 "
            If parAcmNo2 <> -1 Then .CommandText &= " And acmNo2 = @parAcmNo2 "
            If parAcvNo2 <> -1 Then .CommandText &= " And acvNo2 = @parAcvNo2 "
            .CommandText &= " And acpPayYear = @parAcpPayYear And acpPayNo = @parAcpPayNo And acvSubNo = @parAcvSubNo "
            With .Parameters
                ' All twelve parameters are added whether or not their clause was appended. A
                ' parameter the text never mentions does not change the result.
                .Add(New SqlClient.SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parCsmNo", parCsmNo))
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
            End With
        End With

        Try

            ' When no row matches the keys, nothing moves and the function still returns "Y". When
            ' several rows match, all of them move.
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If

            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 新增cashDtl資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcvNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcvNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcvNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcvSubNo"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parCsmOrderFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertCashDtlData _
   (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
     Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, _
     Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, _
     Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, _
     Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, _
     Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
     Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, _
     Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing, _
     Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parCsmOrderFlag As Integer = 0) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ''GetSQL

        StrSQL = " Insert Into cashDtl ( " & vbCrLf
        ' Fourteen columns and fourteen placeholders, in matching order.
        StrSQL &= "                      csmYear , csmNo " & vbCrLf
        StrSQL &= "                  , acmYear   , acmNo , acvNo  " & vbCrLf
        StrSQL &= "                  , acmNo1, acvNo1, acmNo2, acvNo2   " & vbCrLf
        StrSQL &= "                  , acpPayYear , acpPayNo, acvSubNo " & vbCrLf
        StrSQL &= "                  ,acmNoPrv,csmOrderFlag " & vbCrLf
        StrSQL &= "  ) Values (   " & vbCrLf
        StrSQL &= "                      @parcsmYear , @parcsmNo   " & vbCrLf
        StrSQL &= "                  , @paracmYear , @paracmNo, @paracvNo  " & vbCrLf
        StrSQL &= "                  , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2  " & vbCrLf
        StrSQL &= "                  , @paracpPayYear , @paracpPayNo , @paracvSubNo " & vbCrLf
        ' @acmNoPrv and @csmOrderFlag lack the @par prefix used elsewhere. The names added below
        ' must match these exactly, or execution fails with an undeclared variable.
        StrSQL &= "                  , @acmNoPrv,@csmOrderFlag " & vbCrLf
        StrSQL &= "  ) "

        With parSqlCm
            Try
                With .Parameters

                    ' Every key is stored exactly as given, including the default 0. Unlike
                    ' EditCashDtlData, the second account pair defaults to 0 rather than -1, so
                    ' omitted values are saved as 0.
                    .Add(New SqlClient.SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlClient.SqlParameter("@parcsmNo", parCsmNo))
                    .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                    .Add(New SqlClient.SqlParameter("@paracvNo", parAcvNo))
                    .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                    .Add(New SqlClient.SqlParameter("@paracvNo1", parAcvNo1))
                    .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))
                    .Add(New SqlClient.SqlParameter("@paracvNo2", parAcvNo2))
                    .Add(New SqlClient.SqlParameter("@paracpPayYear", parAcpPayYear))
                    .Add(New SqlClient.SqlParameter("@paracpPayNo", parAcpPayNo))
                    .Add(New SqlClient.SqlParameter("@paracvSubNo", parAcvSubNo))
                    ' acmNoPrv is stored as given, 0 included.
                    .Add(New SqlClient.SqlParameter("@acmNoPrv", parAcmNoPrv))
                    ' AddWithValue has the same effect as the Add calls above. The type is
                    ' inferred from the Integer, and a csmOrderFlag of 0 is stored as 0;
                    ' InsertCashDtl1Data turns that case into NULL.
                    .AddWithValue("@csmOrderFlag", parCsmOrderFlag)
                End With

                .CommandText = StrSQL

                ' A failed insert of a duplicate or invalid row raises an exception and ends in
                ' the Catch.
                .ExecuteNonQuery()
                .Parameters.Clear()

                If TransFlag = True Then
                    ' Only an owned transaction is committed here.
                    parTrans.Commit()
                End If

                Return "Y"

            Catch ex As Exception

                ' The rollback and message happen only for an owned transaction; otherwise the
                ' exception propagates.
                If TransFlag = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If

                Return "N"

            Finally

                If TransFlag Then
                    ' Inside the With block this disposes parSqlCm, only when this function owns
                    ' it.
                    .Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If

            End Try

        End With

    End Function
    ''' <summary>
    ''' 刪除cashMain1資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCsmSDate"></param>
    ''' <param name="parCsmEDate"></param>
    ''' <param name="parCsmMemo"></param>
    ''' <param name="parCsmCnt"></param>
    ''' <param name="parCsmMoney"></param>
    ''' <param name="parCsmInFlag"></param>
    ''' <param name="parCsmInDate"></param>
    ''' <param name="parCsmInMoney"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parUserName"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCashMain1Data _
     (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
        Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing, _
        Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, _
        Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing, _
        Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0, _
        Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing, _
        Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing, _
        Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
        Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' Same stamp-then-delete batch as DeleteCashMainData, against cashMain1. cashDtl1 rows
            ' are left in place; DeleteCashDtl1Data removes them.
            .CommandText = " Update cashMain1 set "
            .CommandText &= " ModifyDTime=@parModifyDTime, "
            .CommandText &= " ModifyUser=@parModifyUser "
            .CommandText &= " Where csmYear = @parCsmYear and csmNo=@parCsmNo "
            .CommandText &= "; "
            .CommandText &= "Delete From cashMain1 "
            .CommandText &= " Where csmYear = @parCsmYear and csmNo=@parCsmNo "
            With .Parameters
                ' As with cashMain, only the key and parModifyUser reach the SQL.
                .Add(New SqlClient.SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parCsmNo", parCsmNo))
                .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                ' Nothing or an empty user name is stored as NULL.
                .Add(New SqlClient.SqlParameter("@parModifyUser", IIf(parModifyUser & "" = "", DBNull.Value, parModifyUser)))
            End With
        End With

        Try

            ' When no header matches, both statements affect nothing and "Y" is still returned.
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            ''錯誤處理程序

            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 20130320
    ''' 修改cashMain1資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCsmKind"></param>修改cashMain1資料存取 Add 20130320
    ''' <param name="parCsmBatchNo"></param>
    ''' <param name="parCsmSDate"></param>
    ''' <param name="parCsmEDate"></param>
    ''' <param name="parCsmMemo"></param>
    ''' <param name="parCsmCnt"></param>
    ''' <param name="parCsmMoney"></param>
    ''' <param name="parCsmInFlag"></param>
    ''' <param name="parCsmInDate"></param>
    ''' <param name="parCsmInMoney"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parUserName"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EditCashMain1Data _
     (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String, _
       ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String, _
        Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, _
        Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing, _
        Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0, _
        Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing, _
        Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing, _
        Optional ByVal parUserName As String = Nothing, _
        Optional ByVal parCsmPassFlag As String = Nothing, Optional ByVal parCsmPassDate As String = Nothing, _
        Optional ByVal parCsmPassDTime As String = Nothing, Optional ByVal parCsmPassUser As String = Nothing, _
        Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
        Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing, _
        Optional ByVal parCsmUnitPassFlag As String = Nothing, _
         Optional ByVal parCsmUnitPassDate As String = Nothing, _
           Optional ByVal parCsmUnitPassDTime As String = Nothing, _
   Optional ByVal parCsmUnitPassUser As String = Nothing, _
Optional ByVal parModFlag As String = "4") As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ' Same overwrite rule as EditCashMainData, so defaults write NULL. csmKind is also
        ' rewritten on every call.
        StrSQL = " Update cashMain1 Set " & vbCrLf
        StrSQL &= "                      csmSDate = @parcsmSDate , csmEDate = @parcsmEDate " & vbCrLf
        StrSQL &= "                     , csmKind=@parCsmKind " & vbCrLf
        StrSQL &= "                     , csmMemo = @parcsmMemo , csmCnt = @parcsmCnt " & vbCrLf
        StrSQL &= "                     , csmMoney = @parcsmMoney , csmInFlag = @parcsmInFlag " & vbCrLf
        StrSQL &= "                     , csmInDate = @parcsmInDate , csmInMoney = @parcsmInMoney " & vbCrLf
        StrSQL &= "                     , ModifyDTime = @parModifyDTime , ModifyUser = @parModifyUser " & vbCrLf
        ' The "--" turns this line into an SQL comment that ends at its vbCrLf, so csmBatchNo is
        ' not set, while the lines after it still take effect. The @parCsmBatchNo parameter added
        ' below goes unreferenced.
        StrSQL &= "                     --, csmBatchNo=@parCsmBatchNo " & vbCrLf
        ' With parModFlag at its default "4", the eight csmPass and csmUnitPass columns keep their
        ' stored values whatever pass arguments are given. Any other flag writes all eight, using
        ' the values chosen below.
        If parModFlag <> "4" Then
            StrSQL &= "                     , csmPassFlag= @parCsmPassFlag, csmPassDate=@parCsmPassDate " & vbCrLf
            StrSQL &= "                     , csmPassDTime=@parCsmPassDTime, csmPassUser= @parCsmPassUser " & vbCrLf
            StrSQL &= "                     , csmUnitPassFlag= @parCsmUnitPassFlag, csmUnitPassDate=@parCsmUnitPassDate " & vbCrLf
            StrSQL &= "                     , csmUnitPassDTime=@parCsmUnitPassDTime, csmUnitPassUser= @parCsmUnitPassUser " & vbCrLf

        End If
        ' The row is picked only by csmYear and csmNo.
        StrSQL &= " Where 1=1 " & vbCrLf
        StrSQL &= " And csmYear = @parcsmYear And csmNo = @parcsmNo " & vbCrLf

        With parSqlCm
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parcsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parcsmNo", parCsmNo))
                ' parCsmKind is passed as given, with no DBNull substitution, so callers supply a
                ' real value.
                .Add(New SqlClient.SqlParameter("@parCsmKind", parCsmKind))
                ' On strings, <> Nothing compares against "", so both Nothing and "" become
                ' DBNull.
                .Add(New SqlClient.SqlParameter("@parCsmBatchNo", IIf(parCsmBatchNo <> Nothing, parCsmBatchNo, DBNull.Value)))

                ' Dates, memo, counts and amounts follow the same StrToDate, empty-to-NULL and
                ' zero-to-NULL rules as EditCashMainData.
                .Add(New SqlClient.SqlParameter("@parcsmSDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0))))
                .Add(New SqlClient.SqlParameter("@parcsmEDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0))))
                .Add(New SqlClient.SqlParameter("@parcsmMemo", IIf(parCsmMemo & "" = "", DBNull.Value, parCsmMemo)))
                .Add(New SqlClient.SqlParameter("@parcsmCnt", IIf(Val(parCsmCnt & "") = 0, SqlTypes.SqlInt32.Null, Val(parCsmCnt & ""))))
                .Add(New SqlClient.SqlParameter("@parcsmMoney", IIf(Val(parCsmMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmMoney & ""))))
                .Add(New SqlClient.SqlParameter("@parcsmInFlag", IIf(parCsmInFlag & "" = "", DBNull.Value, parCsmInFlag)))
                .Add(New SqlClient.SqlParameter("@parcsmInDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0))))
                .Add(New SqlClient.SqlParameter("@parcsmInMoney", IIf(Val(parCsmInMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmInMoney & ""))))
                ' ModifyDTime always takes Date.Now.
                .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                .Add(New SqlClient.SqlParameter("@parModifyUser", IIf(parModifyUser & "" = "", DBNull.Value, parModifyUser)))
                ' Only the exact text "1" counts as passed. Inside this branch the flag is never
                ' empty, so the inner IIf always yields "1". The pass date comes from
                ' parCsmPassDate as text, or SqlDateTime.Null when it is empty. The pass time is
                ' Date.Now, and the user is stored, or NULL when empty.
                If parCsmPassFlag & "" = "1" Then
                    .Add(New SqlClient.SqlParameter("@parCsmPassFlag", IIf(parCsmPassFlag & "" = "", "0", "1")))
                    .Add(New SqlClient.SqlParameter("@parCsmPassDate", IIf(parCsmPassDate & "" = "", SqlTypes.SqlDateTime.Null, parCsmPassDate)))
                    .Add(New SqlClient.SqlParameter("@parCsmPassDTime", Date.Now))
                    .Add(New SqlClient.SqlParameter("@parCsmPassUser", IIf(parCsmPassUser & "" = "", DBNull.Value, parCsmPassUser)))
                Else
                    ' Here the flag stores "0", with the date, time and user cleared.
                    .Add(New SqlClient.SqlParameter("@parCsmPassFlag", "0"))
                    .Add(New SqlClient.SqlParameter("@parCsmPassDate", SqlTypes.SqlDateTime.Null))
                    .Add(New SqlClient.SqlParameter("@parCsmPassDTime", SqlTypes.SqlDateTime.Null))
                    .Add(New SqlClient.SqlParameter("@parCsmPassUser", DBNull.Value))
                End If

                ' When the unit flag is "1", only flags "2" and "5" add unit-pass values. "2"
                ' appends "(代)" to the user name, so "A" is stored as "A(代)", while "5" stores the
                ' name unchanged. Both stamp the unit-pass time with Date.Now.
                If parCsmUnitPassFlag & "" = "1" Then
                    Select Case parModFlag
                        Case "2"
                            ' The stored unit flag is "0" for a Nothing or empty argument and "1"
                            ' otherwise; in this branch that is always "1".
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassFlag", IIf(parCsmUnitPassFlag & "" = "", "0", "1")))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDate", IIf(parCsmUnitPassDate & "" = "", SqlTypes.SqlDateTime.Null, parCsmUnitPassDate)))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDTime", Date.Now))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassUser", IIf(parCsmUnitPassUser & "" = "", DBNull.Value, parCsmUnitPassUser & "(代)")))
                        Case "5"
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassFlag", IIf(parCsmUnitPassFlag & "" = "", "0", "1")))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDate", IIf(parCsmUnitPassDate & "" = "", SqlTypes.SqlDateTime.Null, parCsmUnitPassDate)))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDTime", Date.Now))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassUser", IIf(parCsmUnitPassUser & "" = "", DBNull.Value, parCsmUnitPassUser))) '20130326 del =>+ "(代)"
                    End Select
                Else
                    ' When the unit flag is not "1", flag "4" adds NULL date, time and user. The
                    ' SQL under "4" leaves out the pass columns, so those values are never
                    ' written. Flags "5" and "2" still store the given date, a Date.Now stamp and
                    ' the user, with "2" appending "(代)".
                    Select Case parModFlag
                        Case "4"
                            ' The flag is "0" when parCsmUnitPassFlag is Nothing or empty and "1"
                            ' for any other text.
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassFlag", IIf(parCsmUnitPassFlag & "" = "", "0", "1")))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDate", SqlTypes.SqlDateTime.Null))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDTime", SqlTypes.SqlDateTime.Null))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassUser", DBNull.Value))
                        Case "5"
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassFlag", IIf(parCsmUnitPassFlag & "" = "", "0", "1")))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDate", IIf(parCsmUnitPassDate & "" = "", SqlTypes.SqlDateTime.Null, parCsmUnitPassDate)))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDTime", Date.Now))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassUser", IIf(parCsmUnitPassUser & "" = "", DBNull.Value, parCsmUnitPassUser)))
                        Case "2"
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassFlag", IIf(parCsmUnitPassFlag & "" = "", "0", "1")))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDate", IIf(parCsmUnitPassDate & "" = "", SqlTypes.SqlDateTime.Null, parCsmUnitPassDate)))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassDTime", Date.Now))
                            .Add(New SqlClient.SqlParameter("@parCsmUnitPassUser", IIf(parCsmUnitPassUser & "" = "", DBNull.Value, parCsmUnitPassUser & "(代)")))
                    End Select
                End If

            End With
        End With

        Try

            ' The text is attached after the parameters; binding happens at execution.
            parSqlCm.CommandText = StrSQL

            ' Execution goes through GetDbVal with the -1 argument, as in EditCashMainData. Its
            ' result is discarded, so only an exception marks a failure.
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            ''錯誤處理程序
            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 新增cashMain1資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCsmKind"></param>修改cashMain1資料存取 Add 20130320
    ''' <param name="parCsmBatchNo"></param>
    ''' <param name="parCsmSDate"></param>
    ''' <param name="parCsmEDate"></param>
    ''' <param name="parCsmMemo"></param>
    ''' <param name="parCsmCnt"></param>
    ''' <param name="parCsmMoney"></param>
    ''' <param name="parCsmInFlag"></param>
    ''' <param name="parCsmInDate"></param>
    ''' <param name="parCsmInMoney"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parUserName"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertCashMain1Data _
      (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String, _
       ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String, _
        Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, _
        Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing, _
        Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0, _
        Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing, _
        Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing, _
        Optional ByVal parUserName As String = Nothing, _
        Optional ByVal parCsmPassFlag As String = Nothing, Optional ByVal parCsmPassDate As String = Nothing, _
        Optional ByVal parCsmPassDTime As String = Nothing, Optional ByVal parCsmPassUser As String = Nothing, _
        Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
        Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ''GetSQL

        StrSQL = " Insert Into cashMain1 ( " & vbCrLf
        ' Fourteen columns and placeholders in matching order. There are no ModifyDTime,
        ' ModifyUser or pass columns, so the pass arguments and parModifyUser do not reach the new
        ' row.
        StrSQL &= "   csmYear , csmNo , csmSDate " & vbCrLf
        StrSQL &= " , csmEDate , csmMemo , csmCnt " & vbCrLf
        StrSQL &= " , csmMoney , csmInFlag , csmInDate " & vbCrLf
        StrSQL &= " , csmInMoney , CreateDTime , CreateUser " & vbCrLf
        StrSQL &= " , csmKind, csmBatchNo " & vbCrLf
        StrSQL &= ") Values (" & vbCrLf
        StrSQL &= "   @parcsmYear , @parcsmNo , @parcsmSDate " & vbCrLf
        StrSQL &= " , @parcsmEDate , @parcsmMemo , @parcsmCnt " & vbCrLf
        StrSQL &= " , @parcsmMoney , @parcsmInFlag , @parcsmInDate " & vbCrLf
        StrSQL &= " , @parcsmInMoney , @parCreateDTime , @parCreateUser " & vbCrLf
        StrSQL &= " , @parCsmKind, @parCsmBatchNo " & vbCrLf
        StrSQL &= ")"

        With parSqlCm
            Try
                With .Parameters

                    .Add(New SqlClient.SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlClient.SqlParameter("@parcsmNo", parCsmNo))
                    ' csmKind is passed as given, so callers supply a value. A batch number that
                    ' is Nothing or "" becomes DBNull.
                    .Add(New SqlClient.SqlParameter("@parCsmKind", parCsmKind))
                    .Add(New SqlClient.SqlParameter("@parCsmBatchNo", IIf(parCsmBatchNo <> Nothing, parCsmBatchNo, DBNull.Value)))

                    ' Dates, memo, counts and amounts follow the same rules as InsertCashMainData:
                    ' empty dates, zero counts and zero amounts are stored as NULL.
                    .Add(New SqlClient.SqlParameter("@parcsmSDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0))))
                    .Add(New SqlClient.SqlParameter("@parcsmEDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0))))
                    .Add(New SqlClient.SqlParameter("@parcsmMemo", IIf(parCsmMemo & "" = "", DBNull.Value, parCsmMemo)))
                    .Add(New SqlClient.SqlParameter("@parcsmCnt", IIf(Val(parCsmCnt & "") = 0, SqlTypes.SqlInt32.Null, Val(parCsmCnt & ""))))
                    .Add(New SqlClient.SqlParameter("@parcsmMoney", IIf(Val(parCsmMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmMoney & ""))))
                    .Add(New SqlClient.SqlParameter("@parcsmInFlag", IIf(parCsmInFlag & "" = "", DBNull.Value, parCsmInFlag)))
                    .Add(New SqlClient.SqlParameter("@parcsmInDate", IIf(ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0))))
                    .Add(New SqlClient.SqlParameter("@parcsmInMoney", IIf(Val(parCsmInMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parCsmInMoney & ""))))
                    ' CreateDTime takes Date.Now. Nothing or an empty creator becomes NULL.
                    .Add(New SqlClient.SqlParameter("@parCreateDTime", Date.Now))
                    .Add(New SqlClient.SqlParameter("@parCreateUser", IIf(parCreateUser & "" = "", DBNull.Value, parCreateUser)))
                End With

                .CommandText = StrSQL

                ' The insert runs inside the Try, so a conversion or SQL error reaches the Catch
                ' below.
                .ExecuteNonQuery()
                .Parameters.Clear()

                If TransFlag = True Then
                    ' Only an owned transaction is committed here.
                    parTrans.Commit()
                End If

                Return "Y"

            Catch ex As Exception

                ' The rollback and message happen only for an owned transaction; otherwise the
                ' exception propagates.
                If TransFlag = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If

                Return "N"

            Finally

                If TransFlag Then
                    ' Inside the With block this disposes parSqlCm, only when this function owns
                    ' it.
                    .Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If

            End Try

        End With

    End Function
    ''' <summary>
    ''' 刪除cashDtl1資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcvNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcvNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcvNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcvSubNo"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCashDtl1Data _
       (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
      Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, _
      Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
      Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, _
      Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, _
      Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, _
      Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' Every cashDtl1 row of the batch is removed; the line-key arguments take no part.
            .CommandText = "Delete From  cashDtl1 "
            .CommandText &= " Where csmYear = @parCsmYear and csmNo=@parCsmNo "
            With .Parameters
                ' Unlike the cashDtl functions, this one drops any leftover parameters first. A
                ' command still holding parameters from an earlier call, for example one that
                ' failed before its own Clear, is reset before the two keys are added.
                If .Count > 0 Then
                    .Clear()
                End If

                .Add(New SqlClient.SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parCsmNo", parCsmNo))
            End With
        End With
        Try

            ' When the batch has no lines, nothing is deleted and "Y" is still returned.
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 修改cashDtl1資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcvNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcvNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcvNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcvSubNo"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EditCashDtl1Data _
    (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
     Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, _
     Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
     Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, _
     Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, _
     Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
     Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, _
     Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' The detail line named by its payment keys is moved to batch csmYear/csmNo. A key left at
        ' -1 is not given and does not narrow the update.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' Same re-pointing as EditCashDtlData, against cashDtl1. Pairs left at -1 are skipped,
            ' and the other six keys are always compared.
            .CommandText = "Update cashDtl1 Set csmYear = @parCsmYear , csmNo = @parCsmNo "
            .CommandText &= " Where acmYear = @parAcmYear And acmNo = @parAcmNo And acvNo = @parAcvNo "
            If parAcmNo1 <> -1 Then .CommandText &= " And acmNo1 = @parAcmNo1 "
            If parAcvNo1 <> -1 Then .CommandText &= " And acvNo1 = @parAcvNo1 "
            If parAcmNo2 <> -1 Then .CommandText &= " And acmNo2 = @parAcmNo2 "
            If parAcvNo2 <> -1 Then .CommandText &= " And acvNo2 = @parAcvNo2 "
            .CommandText &= " And acpPayYear = @parAcpPayYear And acpPayNo = @parAcpPayNo And acvSubNo = @parAcvSubNo "
            With .Parameters
                ' Leftover parameters are cleared first, as in DeleteCashDtl1Data, so all twelve
                ' names below are added to an empty collection.
                If .Count > 0 Then
                    .Clear()
                End If

                .Add(New SqlClient.SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlClient.SqlParameter("@parCsmNo", parCsmNo))
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
            End With
        End With

        Try

            ' When no row matches, nothing moves and "Y" is still returned. When several rows
            ' match, all of them move.
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If

            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 新增cashDtl1資料存取
    ''' </summary>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcvNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parAcvNo1"></param>
    ''' <param name="parAcmNo2"></param>
    ''' <param name="parAcvNo2"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcvSubNo"></param>
    ''' <param name="parAcmNoPrv"></param>
    ''' <param name="parCsmOrderFlag"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <param name="parcsmPassFlag"></param>
    ''' <param name="parcsmUnitPassFlag"></param>
    ''' <param name="parcsmRejectCause"></param>
    ''' <param name="parcsmUnitRejectCause"></param>
    ''' <param name="parcsmReturnFlag"></param>
    ''' <param name="parcsmUnitReturnFlag"></param>
    ''' <param name="parAcpPayNo1"></param>
    ''' <param name="parAcvSubNo1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertCashDtl1Data _
  (ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
   Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, _
   Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, _
   Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, _
   Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, _
   Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
   Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parCsmOrderFlag As Integer = 0, _
   Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
     Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing, _
     Optional ByVal parcsmPassFlag As String = Nothing, Optional ByVal parcsmUnitPassFlag As String = Nothing, Optional ByVal parcsmRejectCause As String = Nothing, _
     Optional ByVal parcsmUnitRejectCause As String = Nothing, Optional ByVal parcsmReturnFlag As String = Nothing, Optional ByVal parcsmUnitReturnFlag As String = Nothing, _
     Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ''GetSQL

        StrSQL = " Insert Into cashDtl1 ( " & vbCrLf
        ' Twenty-two columns and twenty-two placeholders in matching order. The order differs from
        ' InsertCashDtlData: csmOrderFlag sits after acvSubNo, and acmNoPrv comes last.
        StrSQL &= "                      csmYear , csmNo " & vbCrLf
        StrSQL &= "                  , acmYear   , acmNo , acvNo  " & vbCrLf
        StrSQL &= "                  , acmNo1, acvNo1, acmNo2, acvNo2   " & vbCrLf
        StrSQL &= "                  , acpPayYear , acpPayNo, acvSubNo, csmOrderFlag " & vbCrLf
        StrSQL &= "                  , csmPassFlag , csmUnitPassFlag , csmRejectCause , csmUnitRejectCause " & vbCrLf
        StrSQL &= "                  , csmReturnFlag , csmUnitReturnFlag " & vbCrLf
        StrSQL &= "                  , acpPayNo1,acvSubNo1,acmNoPrv " & vbCrLf
        StrSQL &= "  ) Values (   " & vbCrLf
        StrSQL &= "                      @parcsmYear , @parcsmNo   " & vbCrLf
        StrSQL &= "                  , @paracmYear , @paracmNo, @paracvNo  " & vbCrLf
        StrSQL &= "                  , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2  " & vbCrLf
        StrSQL &= "                  , @paracpPayYear , @paracpPayNo , @paracvSubNo, @parCsmOrderFlag " & vbCrLf
        StrSQL &= "                  , @parcsmPassFlag , @parcsmUnitPassFlag , @parcsmRejectCause , @parcsmUnitRejectCause " & vbCrLf
        StrSQL &= "                  , @parcsmReturnFlag , @parcsmUnitReturnFlag " & vbCrLf
        ' @acmNoPrv lacks the @par prefix, and the parameter added below uses that same name.
        StrSQL &= "                  , @paracpPayNo1,@paracvSubNo1,@acmNoPrv " & vbCrLf
        StrSQL &= "  ) "
        With parSqlCm
            Try
                With .Parameters
                    ' The twelve key values are stored as given, 0 included.
                    .Add(New SqlClient.SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlClient.SqlParameter("@parcsmNo", parCsmNo))
                    .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                    .Add(New SqlClient.SqlParameter("@paracvNo", parAcvNo))
                    .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                    .Add(New SqlClient.SqlParameter("@paracvNo1", parAcvNo1))
                    .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))
                    .Add(New SqlClient.SqlParameter("@paracvNo2", parAcvNo2))
                    .Add(New SqlClient.SqlParameter("@paracpPayYear", parAcpPayYear))
                    .Add(New SqlClient.SqlParameter("@paracpPayNo", parAcpPayNo))
                    .Add(New SqlClient.SqlParameter("@paracvSubNo", parAcvSubNo))
                    ' Only a positive order flag is stored. For example, 3 is saved as 3, while 0
                    ' or -1 becomes SqlInt16.Null, which differs from InsertCashDtlData, where 0
                    ' is kept.
                    .Add(New SqlClient.SqlParameter("@parCsmOrderFlag", IIf(parCsmOrderFlag > 0, parCsmOrderFlag, SqlTypes.SqlInt16.Null)))
                    ' For these six text columns, <> Nothing compares against "", so both Nothing
                    ' and "" become SqlString.Null.
                    .Add(New SqlClient.SqlParameter("@parcsmPassFlag", IIf(parcsmPassFlag <> Nothing, parcsmPassFlag, SqlTypes.SqlString.Null)))
                    .Add(New SqlClient.SqlParameter("@parcsmUnitPassFlag", IIf(parcsmUnitPassFlag <> Nothing, parcsmUnitPassFlag, SqlTypes.SqlString.Null)))
                    .Add(New SqlClient.SqlParameter("@parcsmRejectCause", IIf(parcsmRejectCause <> Nothing, parcsmRejectCause, SqlTypes.SqlString.Null)))
                    .Add(New SqlClient.SqlParameter("@parcsmUnitRejectCause", IIf(parcsmUnitRejectCause <> Nothing, parcsmUnitRejectCause, SqlTypes.SqlString.Null)))
                    .Add(New SqlClient.SqlParameter("@parcsmReturnFlag", IIf(parcsmReturnFlag <> Nothing, parcsmReturnFlag, SqlTypes.SqlString.Null)))
                    .Add(New SqlClient.SqlParameter("@parcsmUnitReturnFlag", IIf(parcsmUnitReturnFlag <> Nothing, parcsmUnitReturnFlag, SqlTypes.SqlString.Null)))
                    ' acpPayNo1, acvSubNo1 and acmNoPrv are stored as given, 0 included.
                    .Add(New SqlClient.SqlParameter("@paracpPayNo1", parAcpPayNo1))
                    .Add(New SqlClient.SqlParameter("@paracvSubNo1", parAcvSubNo1))
                    .Add(New SqlClient.SqlParameter("@acmNoPrv", parAcmNoPrv))
                End With

                .CommandText = StrSQL

                ' The insert runs inside the Try, so errors reach the Catch below.
                .ExecuteNonQuery()
                .Parameters.Clear()

                If TransFlag = True Then
                    ' Only an owned transaction is committed here.
                    parTrans.Commit()
                End If

                Return "Y"

            Catch ex As Exception

                ' The rollback and message happen only for an owned transaction; otherwise the
                ' exception propagates.
                If TransFlag = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If

                Return "N"

            Finally

                If TransFlag Then
                    ' Inside the With block this disposes parSqlCm, only when this function owns
                    ' it.
                    .Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If

            End Try

        End With

    End Function
    ''' <summary>
    ''' 刪除cashIn資料存取
    ''' </summary>
    ''' <param name="parCinYear"></param>
    ''' <param name="parCinNo"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCashInData _
  (ByVal parCinYear As Integer, ByVal parCinNo As Integer, _
   Optional ByVal parModifyUser As String = Nothing, _
   Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
   Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, _
   Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        With parSqlCm
            ' The receipt is removed by cinYear and cinNo. parModifyUser does not reach the SQL,
            ' and no row is stamped before deletion.
            .CommandText = "Delete From  CashIn "
            .CommandText &= " Where cinYear = @parCinYear and cinNo=@parCinNo "
            With .Parameters
                ' Any leftover parameters are dropped before the keys are added, as in
                ' DeleteCashDtl1Data.
                If .Count > 0 Then .Clear()

                .Add(New SqlClient.SqlParameter("@parCinYear", parCinYear))
                .Add(New SqlClient.SqlParameter("@parCinNo", parCinNo))
            End With
        End With

        Try

            ' When no receipt matches, nothing is deleted and "Y" is still returned.
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 修改cashIn資料存取
    ''' </summary>
    ''' <param name="parCinYear"></param>
    ''' <param name="parCinNo"></param>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCinDate"></param>
    ''' <param name="parCinMoney"></param>
    ''' <param name="parCinMemo"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EditCashInData _
    (ByVal parCinYear As Integer, ByVal parCinNo As Integer, _
     Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, _
     Optional ByVal parCinDate As String = Nothing, Optional ByVal parCinMoney As Double = 0, _
     Optional ByVal parCinMemo As String = Nothing, Optional ByVal parCreateDTime As String = Nothing, _
     Optional ByVal parCreateUser As String = Nothing, Optional ByVal parModifyDTime As String = Nothing, _
     Optional ByVal parModifyUser As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
     Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String

        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Dim StrSQL As String = ""


        ' The update overwrites the batch link, date, amount, memo and modify stamp. CreateDTime
        ' and CreateUser keep their values, and ModifyDTime takes Date.Now rather than the
        ' parModifyDTime text.
        StrSQL = " Update cashIn Set " & vbCrLf
        StrSQL &= "            csmYear = @parcsmYear , csmNo = @parcsmNo " & vbCrLf
        StrSQL &= "          , cinDate = @parcinDate , cinMoney = @parcinMoney " & vbCrLf
        StrSQL &= "          , cinMemo = @parcinMemo " & vbCrLf
        StrSQL &= "          , ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf
        StrSQL &= " Where 1=1 " & vbCrLf
        StrSQL &= "          And cinYear = @parcinYear AND cinNo = @parcinNo  " & vbCrLf

        With parSqlCm
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parcinYear", parCinYear))
                .Add(New SqlClient.SqlParameter("@parcinNo", parCinNo))
                ' A zero year or number becomes NULL, which detaches the receipt from its batch.
                ' Each field is tested on its own, so parCsmYear = 0 with parCsmNo = 5 stores
                ' csmYear NULL and csmNo 5.
                .Add(New SqlClient.SqlParameter("@parcsmYear", IIf(parCsmYear = 0, SqlTypes.SqlInt16.Null, parCsmYear)))
                .Add(New SqlClient.SqlParameter("@parcsmNo", IIf(parCsmNo = 0, SqlTypes.SqlInt32.Null, parCsmNo)))
                ' The receipt date follows the StrToDate rule: an empty converted result becomes
                ' DBNull.
                .Add(New SqlClient.SqlParameter("@parcinDate", IIf(ToolsFun.WebDateFun.StrToDate(parCinDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCinDate, 0))))

                ' The amount is always stored, 0 included, unlike the cashMain amounts, which turn
                ' 0 into NULL.
                .Add(New SqlClient.SqlParameter("@parcinMoney", Val(parCinMoney)))
                .Add(New SqlClient.SqlParameter("@parcinMemo", IIf(parCinMemo & "" = "", DBNull.Value, parCinMemo)))
                .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                ' Only Nothing becomes NULL; an empty string is stored as "". CObj gives the If
                ' operator a common Object type for DBNull and String.
                .Add(New SqlClient.SqlParameter("@parModifyUser", If(parModifyUser Is Nothing, CObj(DBNull.Value), parModifyUser)))
            End With
        End With
        Try

            parSqlCm.CommandText = StrSQL

            ' Execution goes through GetDbVal with -1, and its result is discarded, as in
            ' EditCashMainData.
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            parSqlCm.Parameters.Clear()

            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parTrans.Commit()
            End If

            Return "Y"


        Catch ex As Exception

            ' The rollback and message happen only for an owned transaction; otherwise the
            ' exception propagates.
            If TransFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"

        Finally

            If TransFlag Then
                ' Disposal applies only to objects this function owns.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' 新增cashIn資料存取
    ''' </summary>
    ''' <param name="parCinYear"></param>
    ''' <param name="parCinNo"></param>
    ''' <param name="parCsmYear"></param>
    ''' <param name="parCsmNo"></param>
    ''' <param name="parCinDate"></param>
    ''' <param name="parCinMoney"></param>
    ''' <param name="parCinMemo"></param>
    ''' <param name="parCreateDTime"></param>
    ''' <param name="parCreateUser"></param>
    ''' <param name="parModifyDTime"></param>
    ''' <param name="parModifyUser"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertCashInData _
   (ByVal parCinYear As Integer, ByVal parCinNo As Integer, _
    Optional ByVal parCsmYear As Integer = 0, Optional ByVal parCsmNo As Integer = 0, _
    Optional ByVal parCinDate As String = Nothing, Optional ByVal parCinMoney As Double = 0, _
    Optional ByVal parCinMemo As String = Nothing, Optional ByVal parCreateDTime As String = Nothing, _
    Optional ByVal parCreateUser As String = Nothing, Optional ByVal parModifyDTime As String = Nothing, _
    Optional ByVal parModifyUser As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
    Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As Data.SqlClient.SqlConnection = Nothing) As String
        ' Ownership works as in DeleteCashMainData.
        Dim TransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim StrSQL As String = ""

        ''GetSQL

        StrSQL = " Insert Into cashIn ( " & vbCrLf
        ' Eleven columns and eleven placeholders in matching order.
        StrSQL &= "                                  cinYear , cinNo , csmYear , csmNo " & vbCrLf
        StrSQL &= "                              , cinDate , cinMoney , cinMemo  " & vbCrLf
        StrSQL &= "                              , CreateDTime , CreateUser " & vbCrLf
        StrSQL &= "                              , ModifyDTime , ModifyUser " & vbCrLf
        StrSQL &= "        ) Values (     " & vbCrLf
        StrSQL &= "                              @parcinYear , @parcinNo , @parcsmYear " & vbCrLf
        StrSQL &= "                          , @parcsmNo , @parcinDate , @parcinMoney " & vbCrLf
        StrSQL &= "                          , @parcinMemo , @parCreateDTime , @parCreateUser " & vbCrLf
        StrSQL &= "                          , @parModifyDTime , @parModifyUser " & vbCrLf
        StrSQL &= "          )"

        With parSqlCm
            Try
                ' parSqlCm.Parameters names the same collection that .Parameters would inside this
                ' With block.
                With parSqlCm.Parameters

                    .Add(New SqlClient.SqlParameter("@parcinYear", parCinYear))
                    .Add(New SqlClient.SqlParameter("@parcinNo", parCinNo))
                    ' As in EditCashInData, a zero batch year or number is stored as NULL, so a
                    ' receipt can be inserted without a batch.
                    .Add(New SqlClient.SqlParameter("@parcsmYear", IIf(parCsmYear = 0, SqlTypes.SqlInt16.Null, parCsmYear)))
                    .Add(New SqlClient.SqlParameter("@parcsmNo", IIf(parCsmNo = 0, SqlTypes.SqlInt32.Null, parCsmNo)))
                    ' The date follows the StrToDate rule, and the amount is stored even when it
                    ' is 0.
                    .Add(New SqlClient.SqlParameter("@parcinDate", IIf(ToolsFun.WebDateFun.StrToDate(parCinDate, 0) & "" = "", DBNull.Value, ToolsFun.WebDateFun.StrToDate(parCinDate, 0))))

                    .Add(New SqlClient.SqlParameter("@parcinMoney", Val(parCinMoney)))
                    ' Nothing or an empty memo becomes NULL.
                    .Add(New SqlClient.SqlParameter("@parcinMemo", IIf(parCinMemo & "" = "", DBNull.Value, parCinMemo)))
                    .Add(New SqlClient.SqlParameter("@parCreateDTime", Date.Now))
                    ' The creator is the first of parCreateUser and parModifyUser that is not
                    ' Nothing, or NULL when both are. For example, parCreateUser Nothing and
                    ' parModifyUser "X" stores "X". An empty parCreateUser is not Nothing, so ""
                    ' is stored.
                    .Add(New SqlClient.SqlParameter("@parCreateUser", If(If(parCreateUser, parModifyUser), CObj(DBNull.Value))))
                    .Add(New SqlClient.SqlParameter("@parModifyDTime", Date.Now))
                    ' Only a Nothing modifier becomes NULL; "" is stored as given.
                    .Add(New SqlClient.SqlParameter("@parModifyUser", If(parModifyUser Is Nothing, CObj(DBNull.Value), parModifyUser)))
                End With

                parSqlCm.CommandText = StrSQL

                ' The insert runs inside the Try, so errors reach the Catch below.
                parSqlCm.ExecuteNonQuery()
                parSqlCm.Parameters.Clear()

                If TransFlag = True Then
                    ' Only an owned transaction is committed here.
                    parTrans.Commit()
                End If

                Return "Y"

            Catch ex As Exception

                ' The rollback and message happen only for an owned transaction; otherwise the
                ' exception propagates.
                If TransFlag = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If

                Return "N"

            Finally

                If TransFlag Then
                    ' Inside the With block this disposes parSqlCm, only when this function owns
                    ' it.
                    .Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If

            End Try

        End With

    End Function
    ''' <summary>
    ''' 更新會計科目組別款勾對用 AutoTools page
    ''' </summary>
    ''' <param name="parOldAcpGroupNo"></param>
    ''' <returns></returns>
    ''' <remarks>20180226 add StrSQL="WHERE acpGroupNo=@parOldAcpGroupNo "</remarks>
    Public Shared Function UpdateActPayGroupNoSql(Optional ByVal parOldAcpGroupNo As String = Nothing) As String
        ' Builds the SQL text only; the caller attaches parameters named @paracpGroupNo,
        ' @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo and, when the extra clause is
        ' present, @parOldAcpGroupNo.
        Dim StrSQL As String = ""

        ' The actPay row is identified by acmYear, acmNo, acpPayYear and acpPayNo. A NULL
        ' @paracpGroupNo clears the group number.
        StrSQL = "UPDATE actPay SET acpGroupNo=@paracpGroupNo " & vbCrLf
        StrSQL &= "WHERE acmYear=@paracmYear AND acmNo=@paracmNo " & vbCrLf
        StrSQL &= "  AND acpPayYear=@paracpPayYear AND acpPayNo=@paracpPayNo " & vbCrLf
        ' A non-empty old group number adds a guard, so the row changes only if it still holds
        ' that value. For example, with old "G1" a row already moved to "G2" is left alone and
        ' nothing is updated. Nothing or "" adds no guard, because <> Nothing compares against "".
        If parOldAcpGroupNo <> Nothing Then
            StrSQL &= " AND acpGroupNo=@parOldAcpGroupNo " & vbCrLf
        End If

        Return StrSQL

    End Function
    ''' <summary>
    '''  更新會計科目組別款勾對用 AutoTools page
    ''' </summary>
    ''' <param name="parOldAcpGroupNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateActPayGroupNoData(ByVal paracmYear As Integer, ByVal paracmNo As Integer, _
                                                   ByVal paracpPayYear As Integer, ByVal paracpPayNo As Integer, _
                                                   Optional ByVal paracpGroupNo As String = Nothing, _
                                                   Optional ByVal parOldAcpGroupNo As String = Nothing, _
                                                   Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                                   Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
                                                   Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String

        '' 20170516:AutoTools 檢查資料庫連接與交易狀態
        Dim ParaCol As New MyDBTools.DBBaseTool.ParameterCollection
        ' Here the parameters are gathered into a ParameterCollection and passed to
        ' CheckConnection, instead of being added to the command directly as in the functions
        ' above.
        Dim _SqlPara As SqlClient.SqlParameter
        Dim TransFlag As Boolean = False, StrSQL As String

        ''添加參數
        _SqlPara = New SqlClient.SqlParameter("@paracpGroupNo", System.Data.SqlDbType.VarChar, 0)
        ' Nothing or an empty new group number becomes DBNull, which clears acpGroupNo on the
        ' matched row.
        _SqlPara.Value = IIf(paracpGroupNo <> Nothing, paracpGroupNo, DBNull.Value)
        ParaCol.Add(_SqlPara)
        _SqlPara = New SqlClient.SqlParameter("@parOldAcpGroupNo", System.Data.SqlDbType.VarChar, 0)
        ' @parOldAcpGroupNo is always added, even when the SQL has no guard clause; an
        ' unreferenced parameter does not change the result.
        _SqlPara.Value = IIf(parOldAcpGroupNo <> Nothing, parOldAcpGroupNo, DBNull.Value)
        ParaCol.Add(_SqlPara)
        ' Types are set explicitly here: SmallInt for the years and for acpPayNo, Int for acmNo.
        ' The values must fit those ranges; SmallInt holds up to 32767.
        _SqlPara = New SqlClient.SqlParameter("@paracmYear", System.Data.SqlDbType.SmallInt, 0)
        _SqlPara.Value = paracmYear
        ParaCol.Add(_SqlPara)
        _SqlPara = New SqlClient.SqlParameter("@paracmNo", System.Data.SqlDbType.Int, 0)
        _SqlPara.Value = paracmNo
        ParaCol.Add(_SqlPara)
        _SqlPara = New SqlClient.SqlParameter("@paracpPayYear", System.Data.SqlDbType.SmallInt, 0)
        _SqlPara.Value = paracpPayYear
        ParaCol.Add(_SqlPara)
        _SqlPara = New SqlClient.SqlParameter("@paracpPayNo", System.Data.SqlDbType.SmallInt, 0)
        _SqlPara.Value = paracpPayNo
        ParaCol.Add(_SqlPara)

        ' The old group number is passed through so that the guard clause in the SQL and the
        ' @parOldAcpGroupNo value agree.
        StrSQL = UpdateActPayGroupNoSql(parOldAcpGroupNo)
        ' CheckConnection receives the SQL and the parameters along with the connection objects
        ' and returns the ownership flag. The command that GetDBVal runs is parSqlCm as left by
        ' this call.
        TransFlag = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParaCol, StrSQL)

        ''GetSQL
        Try

            ' Execution goes through DBSQLTool.GetDBVal, and its result is discarded. A guard that
            ' matches no row changes nothing and still returns "Y".
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If TransFlag = True Then
                ' Only an owned transaction is committed here.
                parSqlTrans.Commit()
            End If
            Return "Y"

        Catch ex As Exception
            ''錯誤處理程序
            If TransFlag = True Then
                ' Unlike the other functions, this one rethrows in both cases, so it never shows a
                ' message or returns "N". On an owned transaction it rolls back first.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If

        Finally '釋放資源
            ' The owned command and connection are disposed here. parSqlCn is passed ByRef, and
            ' its position in the argument list differs from the other functions.
            If TransFlag Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try

    End Function
End Class
