' Writes rows of the cashMain, cashMain1, cashDtl, cashDtl1 and cashIn tables to SQL Server with
' parameterized Insert, Update and Delete statements, one Shared function per table and operation.
' Each working function first calls BaseFun.ChecMSDbCon with the ByRef command, the ByRef
' transaction and the connection, and keeps the Boolean result as tSelf, which decides ownership
' for the rest of the call. It then loads parameters onto that shared SqlCommand, sets
' CommandText, executes, clears the parameters and returns "Y". When tSelf is True the function
' commits, or on error rolls back, passes the message to ToolsFun.WebMsgFun.Show and returns "N",
' and finally disposes the command and connection; when it is False the transaction stays with the
' caller across several calls, and the caller receives any exception. EditCashDtlData and
' EditCashDtl1Data exit at once without writing.
Imports System.Data.SqlClient
''' <summary>
''' Holds only Shared functions, so it is used without an instance; it has no fields, and all state
''' shared between calls lives in the SqlCommand, SqlTransaction and SqlConnection that callers pass
''' in.
''' </summary>
Public Class BaseCash

#Region "----- CashMain -----"
    ''' <summary>
    ''' Stamps and then removes the one cashMain row keyed by parCsmYear and parCsmNo, in a single
    ''' batch. The ModifyDTime/ModifyUser stamp is written just before the Delete, so the row
    ''' carries the deleting user and time at the moment it goes. Detail rows in cashDtl are not
    ''' touched by this SQL; DeleteCashDtlData removes those separately, and a caller sharing one
    ''' transaction can run both so they commit together.
    ''' </summary>
    Public Shared Function DeleteCashMainData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                     , Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing _
                                     , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                     , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                     , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                     , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                     , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                     , Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
                                     , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()


        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        ' CommandText is overwritten here, so text left on a shared command by an earlier call is
        ' discarded; the parameter collection is not reset, so it must arrive empty.
        With parSqlCm
            ' If no row matches the key, the Update affects zero rows and the Delete removes
            ' nothing; ExecuteNonQuery raises no error for that, so the method still returns "Y".
            .CommandText = " Update cashMain set " _
                           & " ModifyDTime=@parModifyDTime, " _
                           & " ModifyUser=@parModifyUser " _
                           & " Where csmYear = @parCsmYear and csmNo=@parCsmNo  "
            ' The semicolon lets the Update and the Delete run as one batch in a single round
            ' trip, both reading @parCsmYear and @parCsmNo. The Update must come first, since
            ' after the Delete there is no row left to stamp.
            .CommandText &= "; "
            .CommandText &= "Delete From cashMain " _
                    & " Where csmYear = @parCsmYear and csmNo=@parCsmNo "

            ' Parameters are added straight onto the shared collection without clearing it first;
            ' this method relies on the previous user of the command having cleared it.
            With .Parameters
                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
                ' The modify time comes from the application's clock at the moment this parameter
                ' is built, not from the database server.
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                ' IIf evaluates both arguments, and in VB a Nothing string compares equal to "",
                ' so both Nothing and an empty name are stored as NULL; any other text, even a
                ' single space, is stored as given.
                .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))

            End With

            Try
                ' Executes inside whatever transaction the command carries; on failure control
                ' jumps to the Catch with the four parameters still attached.
                .ExecuteNonQuery()
                ' Reached only after a successful execute, leaving the collection empty for the
                ' next function that reuses this command in the same transaction.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Returning inside Try still runs the Finally block, so an owned command and
                ' connection are released after the commit above.
                Return "Y"
            Catch ex As Exception

                ' tSelf marks who owns the transaction. When this call owns it, the work is
                ' undone, the error text goes to ToolsFun.WebMsgFun.Show, and "N" is returned
                ' instead of an exception.
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' A caller-owned transaction is left as it is: the exception goes back to the
                    ' caller, which decides whether to roll back the whole unit of work.
                    Throw ex
                End If

                ' Reached only on the owned path; callers that own the transaction never see "N",
                ' because they get the exception instead.
                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Runs on success and failure alike, but only for objects this call owns; a
                    ' caller-supplied command and connection stay open for further calls.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- DeleteCashMain
    ''' <summary>
    ''' Overwrites every data column of the cashMain row chosen by parCsmYear and parCsmNo with the
    ''' values passed; omitted optional values clear their columns rather than keeping what is
    ''' stored. For example, calling with only year, number and the two dates sets csmMemo, csmCnt,
    ''' csmMoney, csmInFlag and csmInMoney to NULL. CreateDTime and CreateUser are not in the Set
    ''' list, so they keep their insert-time values.
    ''' </summary>
    Public Shared Function EditCashMainData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                   , ByVal parCsmSDate As String, ByVal parCsmEDate As String _
                                   , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                   , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                   , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                   , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                   , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                   , Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
                                   , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' Where 1=1 is always true; it lets each real condition begin with And, so conditions can
        ' be added or removed independently. The vbCrLf breaks only split the text into lines,
        ' which SQL Server reads as whitespace.
        trSemt = " Update cashMain Set " & vbCrLf _
                               & "                                    csmSDate = @parcsmSDate , csmEDate = @parcsmEDate " & vbCrLf _
                               & "                                   , csmMemo = @parcsmMemo , csmCnt = @parcsmCnt " & vbCrLf _
                               & "                                   , csmMoney = @parcsmMoney , csmInFlag = @parcsmInFlag " & vbCrLf _
                               & "                                   , csmInDate = @parcsmInDate , csmInMoney = @parcsmInMoney " & vbCrLf _
                               & "                                   , ModifyDTime = @parModifyDTime , ModifyUser = @parModifyUser " & vbCrLf _
                               & "      Where 1=1 " & vbCrLf _
                               & " And csmYear = @parcsmYear And csmNo = @parcsmNo " & vbCrLf

        ' Unlike the delete functions, CommandText is assigned later, inside the Try, while the
        ' parameters below are added before it.
        With parSqlCm

            With .Parameters
                ' Year and number act only as the key; since they are absent from the Set list,
                ' this function cannot change them.
                .Add(New SqlParameter("@parcsmYear", parCsmYear))
                .Add(New SqlParameter("@parcsmNo", parCsmNo))

                Dim tStrDate As String = ""
                ' Each date passes through StrToDate with 0 as its second argument; a result of ""
                ' is taken to mean no date and becomes NULL, otherwise the returned string is sent
                ' and SQL Server converts it to the column's type.
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0)
                .Add(New SqlParameter("@parcsmSDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                ' The same tStrDate variable is reused for each date, so each result must be
                ' turned into its parameter before the next call overwrites it.
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0)
                .Add(New SqlParameter("@parcsmEDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))

                ' Memo text follows the same rule as the modify user: Nothing and "" both store
                ' NULL.
                .Add(New SqlParameter("@parcsmMemo", IIf(parCsmMemo = "", DBNull.Value, parCsmMemo)))
                ' The Integer is turned to text and back through Val, which yields a Double; zero
                ' means no count and is sent as SqlInt32.Null. Worked example: parCsmCnt = 0 gives
                ' CStr "0", Val 0, so NULL; parCsmCnt = 12 gives Val 12.0, sent as that Double.
                ' Negative counts are non-zero and are stored as given.
                .Add(New SqlParameter("@parcsmCnt", IIf(Val(CStr(parCsmCnt)) = 0, SqlTypes.SqlInt32.Null, Val(CStr(parCsmCnt)))))
                ' Same zero-to-NULL rule for money: parCsmMoney = 0 stores NULL, so a zero amount
                ' is never written as 0; 2500.5 passes through CStr and Val and is sent as 2500.5.
                .Add(New SqlParameter("@parcsmMoney", IIf(Val(CStr(parCsmMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmMoney)))))
                ' The flag is sent unchanged unless it is empty or Nothing; nothing here restricts
                ' which values it may hold.
                .Add(New SqlParameter("@parcsmInFlag", IIf(parCsmInFlag = "", DBNull.Value, parCsmInFlag)))

                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0)
                .Add(New SqlParameter("@parcsmInDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                ' A received amount of 0 is likewise stored as NULL rather than 0.
                .Add(New SqlParameter("@parcsmInMoney", IIf(Val(CStr(parCsmInMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmInMoney)))))

                ' Each update refreshes ModifyDTime from the current clock, regardless of what the
                ' caller passes.
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))

            End With

            ' The parameters were built before this Try, so only setting the text, executing and
            ' committing are covered by the rollback and disposal below.
            Try
                .CommandText = trSemt
                ' Execution goes through ToolsFun.MsDbFun.GetDbVal rather than ExecuteNonQuery;
                ' any value it returns is discarded, and an exception it raises lands in the Catch
                ' below.
                ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' With the collection emptied, the next function sharing this command in the
                ' transaction can add its own parameters without name clashes.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                Return "Y"
            Catch ex As Exception

                If tSelf = True Then
                    ' Only reached when this call created the transaction, so rolling back here
                    ' cannot undo work belonging to another caller's unit of work.
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Callers that passed their own transaction must catch this and decide whether
                    ' to roll back.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' The command and connection are released only when this call owns them,
                    ' matching the commit rule above.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- EditCashMain
    ''' <summary>
    ''' Same column updates as EditCashMainData, plus csmPayDate taken from parCsmPayDate. Because
    ''' parCsmPayDate comes after parSqlCm, parTrans and parCn in the signature, callers must pass
    ''' it by name or fill those three positions first. csmBatchNo is not updated.
    ''' </summary>
    Public Shared Function EditCashMainData_BELBERA(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                   , ByVal parCsmSDate As String, ByVal parCsmEDate As String _
                                   , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                   , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                   , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                   , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                   , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                   , Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
                                   , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing _
                                   , Optional ByVal parCsmPayDate As String = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        trSemt = " Update cashMain Set " & vbCrLf _
                               & "                                    csmSDate = @parcsmSDate , csmEDate = @parcsmEDate " & vbCrLf _
                               & "                                   , csmMemo = @parcsmMemo , csmCnt = @parcsmCnt " & vbCrLf _
                               & "                                   , csmMoney = @parcsmMoney , csmInFlag = @parcsmInFlag " & vbCrLf _
                               & "                                   , csmInDate = @parcsmInDate , csmInMoney = @parcsmInMoney " & vbCrLf _
                               & "                                   , ModifyDTime = @parModifyDTime , ModifyUser = @parModifyUser " & vbCrLf _
                               & "                                   -- 2014.06.04：Add " & vbCrLf _
                               & "                                   /*, csmBatchNo = @parcsmBatchNo*/ , csmPayDate = @parcsmPayDate " & vbCrLf _
                               & "      Where 1=1 " & vbCrLf _
                               & " And csmYear = @parcsmYear And csmNo = @parcsmNo " & vbCrLf

        ' Parameters are added to the shared collection before the Try, as in EditCashMainData.
        With parSqlCm

            With .Parameters
                ' The key pair selects the row; as in EditCashMainData, it is not itself updated.
                .Add(New SqlParameter("@parcsmYear", parCsmYear))
                .Add(New SqlParameter("@parcsmNo", parCsmNo))

                Dim tStrDate As String = ""
                ' Start and end dates use the StrToDate and empty-to-NULL rule of
                ' EditCashMainData.
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0)
                .Add(New SqlParameter("@parcsmSDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0)
                .Add(New SqlParameter("@parcsmEDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))

                .Add(New SqlParameter("@parcsmMemo", IIf(parCsmMemo = "", DBNull.Value, parCsmMemo)))
                ' Zero count and zero money become NULL exactly as in EditCashMainData.
                .Add(New SqlParameter("@parcsmCnt", IIf(Val(CStr(parCsmCnt)) = 0, SqlTypes.SqlInt32.Null, Val(CStr(parCsmCnt)))))
                .Add(New SqlParameter("@parcsmMoney", IIf(Val(CStr(parCsmMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmMoney)))))
                .Add(New SqlParameter("@parcsmInFlag", IIf(parCsmInFlag = "", DBNull.Value, parCsmInFlag)))

                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0)
                .Add(New SqlParameter("@parcsmInDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                ' Zero received money is stored as NULL.
                .Add(New SqlParameter("@parcsmInMoney", IIf(Val(CStr(parCsmInMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmInMoney)))))

                ' ModifyDTime is stamped from the current clock on every call.
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))
                '2014.06.04：Add
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmPayDate, 0)
                ' The If operator evaluates only the branch it picks, and CObj gives both branches
                ' the common type Object; the result matches the IIf lines above: "" becomes NULL,
                ' any other result is sent as text.
                .Add(New SqlParameter("@parcsmPayDate", If(tStrDate <> "", CObj(tStrDate), DBNull.Value)))

            End With

            Try
                .CommandText = trSemt
                ' Executes through GetDbVal with the same arguments as EditCashMainData.
                ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' Emptying the collection here keeps the next function on this command from
                ' inheriting @parcsmPayDate or any other name.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return, so owned resources are released after the
                ' commit.
                Return "Y"
            Catch ex As Exception

                If tSelf = True Then
                    ' Undoes only the transaction this call created, then reports the message.
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' A caller-owned transaction receives the exception and decides the outcome.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Releases the command and connection only when this call created them.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- EditCashMainData_BELBERA（含收退日期csmPayDate）
    ''' <summary>
    ''' Adds one cashMain row keyed by parCsmYear and parCsmNo, with the same NULL mapping for empty
    ''' text, empty dates and zero numbers as the edit functions. Any database error, such as a
    ''' constraint violation, follows the usual ownership rule: "N" on an owned transaction, an
    ''' exception otherwise.
    ''' </summary>
    Public Shared Function InsertCashMainData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                     , ByVal parCsmSDate As String, ByVal parCsmEDate As String _
                                     , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                     , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                     , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                     , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                     , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                     , Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
                                     , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' The column list and the Values list are matched by position: fourteen columns and
        ' fourteen placeholders; adding a column means adding its placeholder at the same position
        ' and a matching parameter below.
        trSemt = " Insert Into cashMain ( " & vbCrLf _
                        & "   csmYear , csmNo , csmSDate " & vbCrLf _
                        & " , csmEDate , csmMemo , csmCnt " & vbCrLf _
                        & " , csmMoney , csmInFlag , csmInDate " & vbCrLf _
                        & " , csmInMoney , CreateDTime , CreateUser " & vbCrLf _
                        & " , ModifyDTime , ModifyUser " & vbCrLf _
                        & ") Values (" & vbCrLf _
                            & "   @parcsmYear , @parcsmNo , @parcsmSDate " & vbCrLf _
                            & " , @parcsmEDate , @parcsmMemo , @parcsmCnt " & vbCrLf _
                            & " , @parcsmMoney , @parcsmInFlag , @parcsmInDate " & vbCrLf _
                            & " , @parcsmInMoney , @parCreateDTime , @parCreateUser " & vbCrLf _
                            & " , @parModifyDTime , @parModifyUser " & vbCrLf _
                        & ")"


        With parSqlCm
            ' The Try begins before the parameters are built, so a failure while computing them,
            ' for example inside StrToDate, also goes through rollback and disposal.
            Try
                With .Parameters
                    ' Year and number are the row key and are sent as the Integers given, with no
                    ' NULL mapping.
                    .Add(New SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlParameter("@parcsmNo", parCsmNo))

                    Dim tStrDate As String = ""
                    ' Dates take the StrToDate path: "" becomes NULL, any other result is sent as
                    ' text.
                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0)
                    .Add(New SqlParameter("@parcsmSDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0)
                    .Add(New SqlParameter("@parcsmEDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))

                    .Add(New SqlParameter("@parcsmMemo", IIf(parCsmMemo = "", DBNull.Value, parCsmMemo)))
                    ' Count, money and received money use the zero-to-NULL rule of the edit
                    ' functions.
                    .Add(New SqlParameter("@parcsmCnt", IIf(Val(CStr(parCsmCnt)) = 0, SqlTypes.SqlInt32.Null, Val(CStr(parCsmCnt)))))
                    .Add(New SqlParameter("@parcsmMoney", IIf(Val(CStr(parCsmMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmMoney)))))
                    .Add(New SqlParameter("@parcsmInFlag", IIf(parCsmInFlag = "", DBNull.Value, parCsmInFlag)))

                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0)
                    .Add(New SqlParameter("@parcsmInDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                    .Add(New SqlParameter("@parcsmInMoney", IIf(Val(CStr(parCsmInMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmInMoney)))))

                    ' CreateDTime and ModifyDTime each call DateTime.Now separately, so on a new
                    ' row the two stamps can differ by a few ticks.
                    .Add(New SqlParameter("@parCreateDTime", DateTime.Now))
                    ' The create user follows the same rule as the modify user: Nothing or ""
                    ' stores NULL.
                    .Add(New SqlParameter("@parCreateUser", IIf(parCreateUser = "", DBNull.Value, parCreateUser)))
                    .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                    .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))

                End With


                .CommandText = trSemt
                ' Insert runs through ExecuteNonQuery directly, unlike the edit functions, which
                ' use GetDbVal.
                .ExecuteNonQuery()
                ' Reached only after a successful insert; the emptied collection can then take the
                ' next statement's parameters.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return and releases owned resources.
                Return "Y"
            Catch ex As Exception

                ' An owned transaction is rolled back and the error text shown; the caller sees
                ' "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' With a caller-owned transaction the exception propagates and nothing is
                    ' rolled back here.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Disposal is limited to objects this call created.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- InsertCashMain

#End Region


#Region "----- CashDtl -----"
    ''' <summary>
    ''' Removes every cashDtl row whose csmYear and csmNo match, however many there are, including
    ''' none. Only the header key is used in the Where clause, so one detail line cannot be removed
    ''' on its own through this function.
    ''' </summary>
    Public Shared Function DeleteCashDtlData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                             , Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0 _
                                    , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo1 As Integer = -1 _
                                    , Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = -1 _
                                    , Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0 _
                                    , Optional ByVal parAcvSubNo As Integer = 0 _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                    , Optional ByVal parCn As SqlConnection = Nothing) As String

        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()


        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' No ModifyUser stamp is written here, unlike the header deletes; the detail rows for
            ' that header go in one statement.
            .CommandText = "Delete From  cashDtl " _
                    & " Where csmYear = @parCsmYear and csmNo=@parCsmNo "

            ' Added without clearing the collection first, unlike DeleteCashDtl1Data; the command
            ' must arrive with no parameters.
            With .Parameters
                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))

            End With

            Try
                ' Deleting zero rows is not an error, so "Y" is returned even when the header had
                ' no details.
                .ExecuteNonQuery()
                ' Cleared only on success, so the next function sharing this command starts with
                ' an empty collection.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs and releases owned resources.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception goes back to the caller.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Owned command and connection are released here, whatever the outcome.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- DeleteCashDtl
    ''' <summary>
    ''' Returns immediately through Exit Function, so the result is the String default Nothing,
    ''' neither "Y" nor "N"; BaseFun.ChecMSDbCon is not called and nothing is written.
    ''' </summary>
    Public Shared Function EditCashDtlData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                  , Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0 _
                                  , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1 _
                                  , Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1 _
                                  , Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0 _
                                  , Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0 _
                                  , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                  , Optional ByVal parCn As SqlConnection = Nothing) As String

        '此函式已停用!!!使用cashDtl1
        Exit Function


    End Function       '--- EditCashDtl
    ''' <summary>
    ''' Writes one cashDtl row under the header key csmYear/csmNo with the acm, acv and acp values
    ''' passed. Every field is sent as the Integer given, with no NULL mapping, so omitted values
    ''' are stored as 0.
    ''' </summary>
    Public Shared Function InsertCashDtlData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                     , Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0 _
                                     , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0 _
                                     , Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0 _
                                     , Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0 _
                                     , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                     , Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()


        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' Twelve columns and twelve placeholders, matched by position; the parameter block below
        ' adds the same twelve names.
        trSemt = " Insert Into cashDtl ( " & vbCrLf _
                        & "                      csmYear , csmNo " & vbCrLf _
                        & "                  , acmYear   , acmNo , acvNo  " & vbCrLf _
                        & "                  , acmNo1, acvNo1, acmNo2, acvNo2   " & vbCrLf _
                        & "                  , acpPayYear , acpPayNo, acvSubNo " & vbCrLf _
            & "  ) Values (   " & vbCrLf _
                        & "                      @parcsmYear , @parcsmNo   " & vbCrLf _
                        & "                  , @paracmYear , @paracmNo, @paracvNo  " & vbCrLf _
                        & "                  , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2  " & vbCrLf _
                        & "                  , @paracpPayYear , @paracpPayNo , @paracvSubNo " & vbCrLf _
               & "  ) "


        With parSqlCm
            ' The Try covers parameter building too, so any failure before execution also reaches
            ' rollback and disposal.
            Try
                With .Parameters
                    ' Integer arguments are never Nothing, so each of these parameters always
                    ' carries a value.
                    .Add(New SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlParameter("@parcsmNo", parCsmNo))
                    .Add(New SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlParameter("@paracmNo", parAcmNo))
                    .Add(New SqlParameter("@paracvNo", parAcvNo))
                    ' The numbered pairs acmNo1/acvNo1 and acmNo2/acvNo2 default to 0 in this
                    ' signature, whereas the Delete and Edit signatures default them to -1; a
                    ' caller relying on defaults gets 0 stored.
                    .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                    .Add(New SqlParameter("@paracvNo1", parAcvNo1))
                    .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                    .Add(New SqlParameter("@paracvNo2", parAcvNo2))
                    .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                    .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                    .Add(New SqlParameter("@paracvSubNo", parAcvSubNo))

                End With

                .CommandText = trSemt
                ' Runs the insert on the shared command inside its transaction.
                .ExecuteNonQuery()
                ' The emptied collection lets the next detail row be inserted on the same command.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates, so a loop inserting
                    ' several detail rows stops at the first failure.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Only objects this call created are disposed.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- InsertCashDtl

    '----------------------------------------------------------------------------------------------------------------------------
#End Region


#Region "----- CashMain1 -----"
    ''' <summary>
    ''' Same stamp-then-delete batch as DeleteCashMainData, aimed at cashMain1; the cashDtl1 rows
    ''' under the same key are left for DeleteCashDtl1Data.
    ''' </summary>
    Public Shared Function DeleteCashMain1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                     , Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing _
                                     , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                     , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                     , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                     , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                     , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                     , Optional ByVal parUserName As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing _
                                     , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()


        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' The stamp must run before the Delete in the same batch, because afterwards no row is
            ' left to update.
            .CommandText = " Update cashMain1 set " _
                           & " ModifyDTime=@parModifyDTime, " _
                           & " ModifyUser=@parModifyUser " _
                           & " Where csmYear = @parCsmYear and csmNo=@parCsmNo  "
            ' Both statements share the key parameters added below, so they must keep using the
            ' same names.
            .CommandText &= "; "
            .CommandText &= "Delete From cashMain1 " _
                    & " Where csmYear = @parCsmYear and csmNo=@parCsmNo "

            ' No clear before adding here; the command must arrive with an empty collection.
            With .Parameters
                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                ' Nothing or "" stores a NULL modify user, as in DeleteCashMainData.
                .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))

            End With

            Try
                ' A key that matches nothing is not an error; "Y" is still returned.
                .ExecuteNonQuery()
                ' Reached only on success, leaving the collection ready for the next function.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Owned command and connection are released on every path.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- DeleteCashMain1
    ''' <summary>
    ''' Rewrites one cashMain1 row, adding csmKind, csmBatchNo and the four pass fields to the
    ''' columns EditCashMainData sets. parCsmKind, parCsmSDate, parCsmEDate and parCsmBatchNo are
    ''' required by position; the pass fields are written according to parCsmPassFlag, as the branch
    ''' below shows.
    ''' </summary>
    Public Shared Function EditCashMain1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String _
                                   , ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String _
                                   , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                   , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                   , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                   , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                   , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                   , Optional ByVal parUserName As String = Nothing _
                                   , Optional ByVal parCsmPassFlag As String = Nothing, Optional ByVal parCsmPassDate As String = Nothing _
                                   , Optional ByVal parCsmPassDTime As String = Nothing, Optional ByVal parCsmPassUser As String = Nothing _
                                   , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                   , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' csmPassFlag, csmPassDate, csmPassDTime and csmPassUser are always in the Set list, so
        ' each edit rewrites them; this function cannot change other columns while keeping the
        ' stored pass data.
        trSemt = " Update cashMain1 Set " & vbCrLf _
                               & "                                    csmSDate = @parcsmSDate , csmEDate = @parcsmEDate " & vbCrLf _
                               & "                                   , csmKind=@parCsmKind " & vbCrLf _
                               & "                                   , csmMemo = @parcsmMemo , csmCnt = @parcsmCnt " & vbCrLf _
                               & "                                   , csmMoney = @parcsmMoney , csmInFlag = @parcsmInFlag " & vbCrLf _
                               & "                                   , csmInDate = @parcsmInDate , csmInMoney = @parcsmInMoney " & vbCrLf _
                               & "                                   , ModifyDTime = @parModifyDTime , ModifyUser = @parModifyUser " & vbCrLf _
                               & "                                   , csmBatchNo=@parCsmBatchNo " & vbCrLf _
                               & "                                   , csmPassFlag= @parCsmPassFlag, csmPassDate=@parCsmPassDate " & vbCrLf _
                               & "                                   , csmPassDTime=@parCsmPassDTime, csmPassUser= @parCsmPassUser " & vbCrLf _
                               & "      Where 1=1 " & vbCrLf _
                               & " And csmYear = @parcsmYear And csmNo = @parcsmNo " & vbCrLf

        With parSqlCm

            With .Parameters
                ' The key pair selects the row and is not itself updated.
                .Add(New SqlParameter("@parcsmYear", parCsmYear))
                .Add(New SqlParameter("@parcsmNo", parCsmNo))
                ' csmKind is sent as given, with no empty-to-NULL step, so the caller must pass
                ' the exact kind text to store.
                .Add(New SqlParameter("@parCsmKind", parCsmKind))
                ' Comparing a String with Nothing in VB treats Nothing as "", so both Nothing and
                ' "" select DBNull.Value; for example "A1" is stored, while "" stores NULL.
                .Add(New SqlParameter("@parCsmBatchNo", IIf(parCsmBatchNo <> Nothing, parCsmBatchNo, DBNull.Value)))

                Dim tStrDate As String = ""
                ' Start and end dates use StrToDate; an empty result stores NULL.
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0)
                .Add(New SqlParameter("@parcsmSDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0)
                .Add(New SqlParameter("@parcsmEDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))

                .Add(New SqlParameter("@parcsmMemo", IIf(parCsmMemo = "", DBNull.Value, parCsmMemo)))
                ' Zero count and zero money become NULL, as in EditCashMainData.
                .Add(New SqlParameter("@parcsmCnt", IIf(Val(CStr(parCsmCnt)) = 0, SqlTypes.SqlInt32.Null, Val(CStr(parCsmCnt)))))
                .Add(New SqlParameter("@parcsmMoney", IIf(Val(CStr(parCsmMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmMoney)))))
                .Add(New SqlParameter("@parcsmInFlag", IIf(parCsmInFlag = "", DBNull.Value, parCsmInFlag)))

                tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0)
                .Add(New SqlParameter("@parcsmInDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                ' A received amount of 0 is stored as NULL.
                .Add(New SqlParameter("@parcsmInMoney", IIf(Val(CStr(parCsmInMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmInMoney)))))

                ' Stamped from the current clock on every edit.
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))

                ' The branch is chosen by exact text: only "1" counts as passed. Worked example:
                ' "1" takes the first branch; "0", "", Nothing or " 1" all take the Else branch.
                If parCsmPassFlag = "1" Then
                    '2014.4.28：正取生才需儲存maildate，退件生則將檢附郵戳(csmPassDate)設定為null
                    .Add(New SqlParameter("@parCsmPassFlag", IIf(parCsmPassFlag = "", "0", "1")))
                    ' Inside this branch the flag is already "1", so the IIf above it always
                    ' yields "1". The pass date is the caller's raw string, not run through
                    ' StrToDate like the other dates; "" or Nothing gives SqlDateTime.Null.
                    .Add(New SqlParameter("@parCsmPassDate", IIf(parCsmPassDate = "", SqlTypes.SqlDateTime.Null, parCsmPassDate)))

                    ' csmPassDTime takes the current clock each time the row is saved as passed,
                    ' so re-saving a passed row moves this time forward.
                    .Add(New SqlParameter("@parCsmPassDTime", DateTime.Now))
                    ' Pass user follows the empty-to-NULL rule.
                    .Add(New SqlParameter("@parCsmPassUser", IIf(parCsmPassUser = "", DBNull.Value, parCsmPassUser)))
                Else
                    '20140706Modifyby：UI不會傳csmPassFlag為空的情況，故修改條件（原本parCsmPassFlag = "" then parCsmPassFlag = "0" else parCsmPassFlag = "1"）                         
                    .Add(New SqlParameter("@parCsmPassFlag", "0"))
                    ' In this branch the flag is always "0", while date, time and user are
                    ' always NULL.
                    .Add(New SqlParameter("@parCsmPassDate", SqlTypes.SqlDateTime.Null))
                    .Add(New SqlParameter("@parCsmPassDTime", SqlTypes.SqlDateTime.Null))
                    .Add(New SqlParameter("@parCsmPassUser", DBNull.Value))
                End If

            End With

            Try
                ' Text is set inside the Try, after all parameters exist.
                .CommandText = trSemt
                ' Executes through GetDbVal, as in EditCashMainData; a pass date SQL Server cannot
                ' read as a date fails here and goes to the Catch.
                ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' Cleared only on success, leaving the shared command ready for the next
                ' statement.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Owned command and connection are released on every path.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- EditCashMain1
    ''' <summary>
    ''' Adds one cashMain1 row with the columns EditCashMain1Data writes plus CreateDTime and
    ''' CreateUser, and the same pass-flag branching. A row inserted with any flag other than "1"
    ''' starts with flag "0" and NULL pass date, time and user.
    ''' </summary>
    Public Shared Function InsertCashMain1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String _
                                     , ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String _
                                     , Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Integer = 0 _
                                     , Optional ByVal parCsmMoney As Double = 0, Optional ByVal parCsmInFlag As String = Nothing _
                                     , Optional ByVal parCsmInDate As String = Nothing, Optional ByVal parCsmInMoney As Double = 0 _
                                     , Optional ByVal parCreateDTime As Boolean = False, Optional ByVal parCreateUser As String = Nothing _
                                     , Optional ByVal parModifyDTime As Boolean = False, Optional ByVal parModifyUser As String = Nothing _
                                     , Optional ByVal parUserName As String = Nothing _
                                     , Optional ByVal parCsmPassFlag As String = Nothing, Optional ByVal parCsmPassDate As String = Nothing _
                                     , Optional ByVal parCsmPassDTime As String = Nothing, Optional ByVal parCsmPassUser As String = Nothing _
                                     , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                     , Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' Positional lists: twenty columns matched by twenty placeholders; keep both lists and the
        ' parameters below aligned when adding a field.
        trSemt = " Insert Into cashMain1 ( " & vbCrLf _
                        & "   csmYear , csmNo , csmSDate " & vbCrLf _
                        & " , csmEDate , csmMemo , csmCnt " & vbCrLf _
                        & " , csmMoney , csmInFlag , csmInDate " & vbCrLf _
                        & " , csmInMoney , CreateDTime , CreateUser " & vbCrLf _
                        & " , ModifyDTime , ModifyUser, csmKind, csmBatchNo " & vbCrLf _
                        & " , csmPassFlag, csmPassDate, csmPassDTime, csmPassUser " & vbCrLf _
                        & ") Values (" & vbCrLf _
                            & "   @parcsmYear , @parcsmNo , @parcsmSDate " & vbCrLf _
                            & " , @parcsmEDate , @parcsmMemo , @parcsmCnt " & vbCrLf _
                            & " , @parcsmMoney , @parcsmInFlag , @parcsmInDate " & vbCrLf _
                            & " , @parcsmInMoney , @parCreateDTime , @parCreateUser " & vbCrLf _
                            & " , @parModifyDTime , @parModifyUser, @parCsmKind, @parCsmBatchNo " & vbCrLf _
                            & " , @parCsmPassFlag, @parCsmPassDate, @parCsmPassDTime, @parCsmPassUser " & vbCrLf _
                        & ")"


        With parSqlCm
            ' The Try covers parameter building as well as execution.
            Try
                With .Parameters
                    .Add(New SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlParameter("@parcsmNo", parCsmNo))
                    ' Kind is sent as given, with no NULL mapping.
                    .Add(New SqlParameter("@parCsmKind", parCsmKind))
                    ' Nothing or "" stores NULL, as in EditCashMain1Data.
                    .Add(New SqlParameter("@parCsmBatchNo", IIf(parCsmBatchNo <> Nothing, parCsmBatchNo, DBNull.Value)))

                    Dim tStrDate As String = ""
                    ' Dates go through StrToDate; "" stores NULL.
                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmSDate, 0)
                    .Add(New SqlParameter("@parcsmSDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmEDate, 0)
                    .Add(New SqlParameter("@parcsmEDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))

                    .Add(New SqlParameter("@parcsmMemo", IIf(parCsmMemo = "", DBNull.Value, parCsmMemo)))
                    ' Zero count and zero money store NULL.
                    .Add(New SqlParameter("@parcsmCnt", IIf(Val(CStr(parCsmCnt)) = 0, SqlTypes.SqlInt32.Null, Val(CStr(parCsmCnt)))))
                    .Add(New SqlParameter("@parcsmMoney", IIf(Val(CStr(parCsmMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmMoney)))))
                    .Add(New SqlParameter("@parcsmInFlag", IIf(parCsmInFlag = "", DBNull.Value, parCsmInFlag)))

                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCsmInDate, 0)
                    .Add(New SqlParameter("@parcsmInDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                    .Add(New SqlParameter("@parcsmInMoney", IIf(Val(CStr(parCsmInMoney)) = 0, SqlTypes.SqlMoney.Null, Val(CStr(parCsmInMoney)))))

                    ' Creation and modification stamps come from two separate DateTime.Now calls
                    ' and may differ slightly.
                    .Add(New SqlParameter("@parCreateDTime", DateTime.Now))
                    ' Nothing or "" stores a NULL create user.
                    .Add(New SqlParameter("@parCreateUser", IIf(parCreateUser = "", DBNull.Value, parCreateUser)))
                    .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                    .Add(New SqlParameter("@parModifyUser", IIf(parModifyUser = "", DBNull.Value, parModifyUser)))

                    ' Same exact "1" test as in EditCashMain1Data; every other value takes the
                    ' Else branch.
                    If parCsmPassFlag = "1" Then
                        '2014.4.28：正取生才需儲存maildate，退件生則將檢附郵戳(csmPassDate)設定為null
                        .Add(New SqlParameter("@parCsmPassFlag", IIf(parCsmPassFlag = "", "0", "1")))
                        ' The raw string goes straight to the parameter; SQL Server must be able
                        ' to read it as a date, or the insert fails and goes through the Catch.
                        .Add(New SqlParameter("@parCsmPassDate", IIf(parCsmPassDate = "", SqlTypes.SqlDateTime.Null, parCsmPassDate)))

                        ' The pass time is stamped at insert when the flag is "1".
                        .Add(New SqlParameter("@parCsmPassDTime", DateTime.Now))
                        ' Empty or Nothing pass user stores NULL.
                        .Add(New SqlParameter("@parCsmPassUser", IIf(parCsmPassUser = "", DBNull.Value, parCsmPassUser)))
                    Else
                        '20140706Modifyby：UI不會傳csmPassFlag為空的情況，故修改條件（原本parCsmPassFlag = "" then parCsmPassFlag = "0" else parCsmPassFlag = "1"）                         
                        .Add(New SqlParameter("@parCsmPassFlag", "0"))
                        ' SqlDateTime.Null is used for the date columns and DBNull.Value for the
                        ' user; both send NULL.
                        .Add(New SqlParameter("@parCsmPassDate", SqlTypes.SqlDateTime.Null))
                        .Add(New SqlParameter("@parCsmPassDTime", SqlTypes.SqlDateTime.Null))
                        .Add(New SqlParameter("@parCsmPassUser", DBNull.Value))
                    End If

                End With


                .CommandText = trSemt
                ' Insert runs through ExecuteNonQuery directly.
                .ExecuteNonQuery()
                ' Reached only after a successful insert.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Only objects this call created are disposed.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- InsertCashMain1
#End Region

#Region "----- CashDtl1 -----"
    ''' <summary>
    ''' Removes all cashDtl1 rows for one header key. It is one of two delete functions that empty
    ''' the parameter collection before adding to it, so it also works when the shared command still
    ''' holds parameters from an earlier failed call.
    ''' </summary>
    Public Shared Function DeleteCashDtl1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                         , Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0 _
                                , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo1 As Integer = -1 _
                                , Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = -1 _
                                , Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0 _
                                , Optional ByVal parAcvSubNo As Integer = 0 _
                                , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                , Optional ByVal parCn As SqlConnection = Nothing) As String

        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()


        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' Only the header key is in the Where clause, so every detail row under it goes, and
            ' zero matches is not an error.
            .CommandText = "Delete From  cashDtl1 " _
                    & " Where csmYear = @parCsmYear and csmNo=@parCsmNo "

            With .Parameters
                ' Clearing first drops leftover parameters from an earlier statement on the same
                ' command instead of sending them with this Delete.
                If .Count > 0 Then .Clear()

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))

            End With

            Try
                ' Runs the delete inside the command's transaction.
                .ExecuteNonQuery()
                ' Cleared again on success so the next function starts empty.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Owned command and connection are released on every path.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- DeleteCashDtl1
    ''' <summary>
    ''' Exits at once, returning Nothing without touching the database; the transaction helper is
    ''' not called.
    ''' </summary>
    Public Shared Function EditCashDtl1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                  , Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0 _
                                  , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1 _
                                  , Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1 _
                                  , Optional ByVal parAcvNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0 _
                                  , Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0 _
                                  , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                  , Optional ByVal parCn As SqlConnection = Nothing) As String

        '此函式已停用!!!
        Exit Function
    End Function       '--- EditCashDtl1
    ''' <summary>
    ''' Writes one cashDtl1 row: the same twelve key and link fields as InsertCashDtlData, sent as
    ''' given, plus csmOrderFlag, which is NULL unless positive.
    ''' </summary>
    Public Shared Function InsertCashDtl1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                     , Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0 _
                                     , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0 _
                                     , Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0 _
                                     , Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0 _
                                     , Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parCsmOrderFlag As Integer = 0 _
                                     , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                     , Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()


        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' Thirteen columns and thirteen placeholders, positional; csmOrderFlag is the last of
        ' each.
        trSemt = " Insert Into cashDtl1 ( " & vbCrLf _
                        & "                      csmYear , csmNo " & vbCrLf _
                        & "                  , acmYear   , acmNo , acvNo  " & vbCrLf _
                        & "                  , acmNo1, acvNo1, acmNo2, acvNo2   " & vbCrLf _
                        & "                  , acpPayYear , acpPayNo, acvSubNo, csmOrderFlag " & vbCrLf _
            & "  ) Values (   " & vbCrLf _
                        & "                      @parcsmYear , @parcsmNo   " & vbCrLf _
                        & "                  , @paracmYear , @paracmNo, @paracvNo  " & vbCrLf _
                        & "                  , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2  " & vbCrLf _
                        & "                  , @paracpPayYear , @paracpPayNo , @paracvSubNo, @parCsmOrderFlag " & vbCrLf _
               & "  ) "


        With parSqlCm
            ' The Try covers parameter building as well as execution.
            Try
                With .Parameters
                    ' The header key and the acm/acv/acp fields are sent as the Integers given, so
                    ' omitted values store 0.
                    .Add(New SqlParameter("@parcsmYear", parCsmYear))
                    .Add(New SqlParameter("@parcsmNo", parCsmNo))
                    .Add(New SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlParameter("@paracmNo", parAcmNo))
                    .Add(New SqlParameter("@paracvNo", parAcvNo))
                    .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                    .Add(New SqlParameter("@paracvNo1", parAcvNo1))
                    .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                    .Add(New SqlParameter("@paracvNo2", parAcvNo2))
                    .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                    .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                    .Add(New SqlParameter("@paracvSubNo", parAcvSubNo))
                    ' Worked example: parCsmOrderFlag = 2 sends 2; 0 (the default) or -1 sends
                    ' SqlInt16.Null, so a row with no order flag stores NULL rather than 0.
                    .Add(New SqlParameter("@parCsmOrderFlag", IIf(parCsmOrderFlag > 0, parCsmOrderFlag, SqlTypes.SqlInt16.Null)))

                End With

                .CommandText = trSemt
                ' Insert runs through ExecuteNonQuery directly.
                .ExecuteNonQuery()
                ' The emptied collection lets several detail rows be inserted in a row on the same
                ' command.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates and later rows are not
                    ' inserted.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Only objects this call created are disposed.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- InsertCashDtl1

    '----------------------------------------------------------------------------------------------------------------------------
#End Region

#Region "----- CashIn -----"
    ''' <summary>
    ''' Stamps and deletes one cashIn row keyed by cinYear and cinNo, in the same Update-then-Delete
    ''' batch pattern as the cashMain deletes, but with a short signature carrying only the key and
    ''' the modify user.
    ''' </summary>
    Public Shared Function DeleteCashInData(ByVal parCinYear As Integer, ByVal parCinNo As Integer _
                         , Optional ByVal parModifyUser As String = Nothing _
                         , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                         , Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' The Update stamps the row so that it holds the deleting user and time just before
            ' removal.
            .CommandText = " Update cashIn set ModifyDTime =@parModifyDTime , ModifyUser=@parModifyUser Where " _
                                   & " cinYear = @parCinYear and cinNo=@parCinNo "
            ' The leading semicolon joins the Delete to the Update as one batch; both read
            ' @parCinYear and @parCinNo.
            .CommandText &= " ; Delete From  CashIn " _
                        & " Where cinYear = @parCinYear and cinNo=@parCinNo "

            With .Parameters

                ' The collection is emptied before use, so this delete does not depend on earlier
                ' callers having cleared it.
                If .Count > 0 Then .Clear()

                .Add(New SqlParameter("@parCinYear", parCinYear))
                .Add(New SqlParameter("@parCinNo", parCinNo))
                ' Stamped from the application's clock.
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                ' parModifyUser goes in as given, and Nothing stores NULL. Unlike the cashMain
                ' deletes, an empty value is not mapped to DBNull.
                .Add(New SqlParameter("@parModifyUser", If(parModifyUser Is Nothing, CObj(DBNull.Value), parModifyUser)))

            End With

            Try
                ' A key that matches nothing is not an error; "Y" is still returned.
                .ExecuteNonQuery()
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Owned command and connection are released on every path.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function       '--- DeleteCashIn
    ''' <summary>
    ''' Rewrites one cashIn row chosen by cinYear and cinNo, including its csmYear and csmNo
    ''' columns; passing 0 for either stores NULL there. Like the other cashIn functions it returns
    ''' "Y", or "N" after an owned rollback.
    ''' </summary>
    Public Shared Function EditCashInData(ByVal parCinYear As Integer, ByVal parCinNo As Integer _
                                  , Optional ByVal parCsmYear As Integer = 0 _
                                  , Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCinDate As String = Nothing _
                                  , Optional ByVal parCinMoney As Double = 0, Optional ByVal parCinMemo As String = Nothing _
                                  , Optional ByVal parCreateDTime As String = Nothing, Optional ByVal parCreateUser As String = Nothing _
                                  , Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing _
                                  , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                  , Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String

        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' CreateDTime and CreateUser are left out of the Set list, so they keep the values written
        ' at insert.
        trSemt = " Update cashIn Set " & vbCrLf _
                              & "                              csmYear = @parcsmYear , csmNo = @parcsmNo " & vbCrLf _
                              & "                          , cinDate = @parcinDate , cinMoney = @parcinMoney " & vbCrLf _
                              & "                          , cinMemo = @parcinMemo " & vbCrLf _
                              & "                           , ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf _
                              & " Where 1=1 " & vbCrLf _
                              & "                      And cinYear = @parcinYear And cinNo = @parcinNo  " & vbCrLf

        With parSqlCm

            With .Parameters
                ' The key pair selects the row and is not itself updated.
                .Add(New SqlParameter("@parcinYear", parCinYear))
                .Add(New SqlParameter("@parcinNo", parCinNo))
                ' csmYear zero maps to SqlInt16.Null and csmNo zero to SqlInt32.Null; any other
                ' value, negative ones included, is stored as given. Example: year 0 and number 15
                ' store NULL and 15.
                .Add(New SqlParameter("@parcsmYear", IIf(parCsmYear = 0, SqlTypes.SqlInt16.Null, parCsmYear)))
                .Add(New SqlParameter("@parcsmNo", IIf(parCsmNo = 0, SqlTypes.SqlInt32.Null, parCsmNo)))
                Dim tStrDate As String = ""
                ' The date goes through StrToDate; "" stores NULL.
                tStrDate = ToolsFun.WebDateFun.StrToDate(parCinDate, 0)
                .Add(New SqlParameter("@parcinDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                ' Money has no zero-to-NULL rule here: Val returns a Double and 0 is stored as 0,
                ' unlike csmMoney in the cashMain functions.
                .Add(New SqlParameter("@parcinMoney", Val(parCinMoney)))
                ' Nothing or "" stores a NULL memo.
                .Add(New SqlParameter("@parcinMemo", IIf(parCinMemo = "", DBNull.Value, parCinMemo)))
                ' Stamped from the current clock on every edit.
                .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                ' parModifyUser goes in as given, and Nothing stores NULL; an empty value is
                ' not mapped to DBNull.
                .Add(New SqlParameter("@parModifyUser", If(parModifyUser Is Nothing, CObj(DBNull.Value), parModifyUser)))
            End With

            Try
                ' Text is set inside the Try, after all parameters exist.
                .CommandText = trSemt
                ' Executes through GetDbVal, as the other edit functions do.
                ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' Cleared only on success.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Owned command and connection are released on every path.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function        '--- EditCashIn
    ''' <summary>
    ''' Adds one cashIn row with the same value rules as EditCashInData, plus creation stamps. The
    ''' create user falls back to the modify user when none is given.
    ''' </summary>
    Public Shared Function InsertCashInData(ByVal parCinYear As Integer, ByVal parCinNo As Integer _
                                     , Optional ByVal parCsmYear As Integer = 0 _
                                     , Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCinDate As String = Nothing _
                                     , Optional ByVal parCinMoney As Double = 0, Optional ByVal parCinMemo As String = Nothing _
                                     , Optional ByVal parCreateDTime As String = Nothing, Optional ByVal parCreateUser As String = Nothing _
                                     , Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing _
                                     , Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing _
                                     , Optional ByVal parCn As SqlConnection = Nothing) As String


        '  多個Command 共用SqlCommnad時，一定要 .Parameters.Clear()

        Dim tSelf As Boolean, trSemt As String


        '檢查資料庫連線 檔以及 SqlCommand, SqlTransaction
        tSelf = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        ' Eleven columns and eleven placeholders, matched by position.
        trSemt = " Insert Into cashIn ( " & vbCrLf _
                  & "                                  cinYear , cinNo , csmYear , csmNo " & vbCrLf _
                  & "                              , cinDate , cinMoney , cinMemo  " & vbCrLf _
                  & "                              , CreateDTime , CreateUser " & vbCrLf _
                  & "                              , ModifyDTime , ModifyUser " & vbCrLf _
                  & "        ) Values (     " & vbCrLf _
                  & "                              @parcinYear , @parcinNo , @parcsmYear " & vbCrLf _
                  & "                          , @parcsmNo , @parcinDate , @parcinMoney " & vbCrLf _
                  & "                          , @parcinMemo , @parCreateDTime , @parCreateUser " & vbCrLf _
                  & "                          , @parModifyDTime , @parModifyUser " & vbCrLf _
                  & "          )"


        With parSqlCm
            ' The Try covers parameter building as well as execution.
            Try
                With .Parameters
                    .Add(New SqlParameter("@parcinYear", parCinYear))
                    .Add(New SqlParameter("@parcinNo", parCinNo))
                    ' Zero header year or number stores NULL, as in EditCashInData.
                    .Add(New SqlParameter("@parcsmYear", IIf(parCsmYear = 0, SqlTypes.SqlInt16.Null, parCsmYear)))
                    .Add(New SqlParameter("@parcsmNo", IIf(parCsmNo = 0, SqlTypes.SqlInt32.Null, parCsmNo)))
                    Dim tStrDate As String = ""
                    ' The date goes through StrToDate; "" stores NULL.
                    tStrDate = ToolsFun.WebDateFun.StrToDate(parCinDate, 0)
                    .Add(New SqlParameter("@parcinDate", IIf(tStrDate = "", DBNull.Value, tStrDate)))
                    ' A zero amount is stored as 0, not NULL.
                    .Add(New SqlParameter("@parcinMoney", Val(parCinMoney)))
                    ' Nothing or "" stores a NULL memo.
                    .Add(New SqlParameter("@parcinMemo", IIf(parCinMemo = "", DBNull.Value, parCinMemo)))

                    ' Creation and modification stamps come from two separate DateTime.Now calls.
                    .Add(New SqlParameter("@parCreateDTime", DateTime.Now))
                    ' The nested If picks parCreateUser when it is not Nothing, else
                    ' parModifyUser, else DBNull. Example: Nothing and "clerk" store "clerk"; both
                    ' Nothing store NULL; an empty parCreateUser is not Nothing, so "" is stored.
                    .Add(New SqlParameter("@parCreateUser", If(If(parCreateUser, parModifyUser), CObj(DBNull.Value))))
                    .Add(New SqlParameter("@parModifyDTime", DateTime.Now))
                    ' Only Nothing becomes NULL here; "" is stored as empty text.
                    .Add(New SqlParameter("@parModifyUser", If(parModifyUser Is Nothing, CObj(DBNull.Value), parModifyUser)))
                End With

                .CommandText = trSemt
                ' Insert runs through ExecuteNonQuery directly.
                .ExecuteNonQuery()
                ' Reached only after a successful insert.
                .Parameters.Clear()

                '檢查是否要commit sqltransaction, 
                If tSelf = True Then parTrans.Commit()

                ' Finally still runs after this Return.
                Return "Y"
            Catch ex As Exception

                ' Owned transaction: roll back, show the message, return "N".
                If tSelf = True Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)

                Else
                    ' Caller-owned transaction: the exception propagates.
                    Throw ex
                End If

                Return "N"

            Finally
                '都要dispose    
                If tSelf = True Then
                    ' Only objects this call created are disposed.
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try

        End With
    End Function        '--- InsertCashIn
#End Region
End Class
