' Inserts, edits and deletes rows of the actPay1, actPayVisa1 and actPayVisa1GBA tables through
' parameterized SQL on one SqlCommand. Every method first passes its command, transaction and
' connection to CheckConnection, and the Boolean it gets back decides who owns the transaction.
' When the method owns it, the method commits on success, or rolls back and passes the message to
' Show on failure, then disposes the command and closes the connection. When it does not, the
' method commits nothing, disposes nothing and rethrows errors, so a caller can run several of
' these calls on the same command and transaction and commit once. The functions report "Y" or
' "N", and most of them turn blank strings and zero amounts into database NULLs before binding.
Option Strict On
Imports MyDBTools.DBSQLTool
Imports ToolsFun
Imports ToolsFun.WebMsgFun
Imports System.Data.SqlClient

''' <summary>
''' Holds only Shared methods and no fields, so it keeps no state of its own. The only state carried
''' from one call to the next is the SqlCommand, transaction and connection a caller passes in,
''' together with whatever parameters a failed call leaves on that command.
''' </summary>
Public Class DML

   ''' <summary>
   ''' Inserts one actPay1 row and returns "Y" on success. "N" can only come back when this method
   ''' owns the transaction, because with a caller's transaction the exception is rethrown instead.
   ''' The create and modify timestamps, the pass date and the pass time are read from the clock
   ''' rather than from the matching optional arguments. Whether the pass columns are filled depends
   ''' on the pass flag alone.
   ''' </summary>
   Public Shared Function InsertActPay1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                          ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                            ByVal parAcpPayNo1 As Integer, ByVal parAcpPayYear1 As Integer, ByVal parAcpPayMonth As Integer,
                                          ByVal parAcpPayDay As Integer, ByVal parAcmDate As String,
                                          Optional ByVal paracpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing,
                                          Optional ByVal parAcpMarkUnitSubNo As String = Nothing, Optional ByVal parAcpMarkUserNo As String = Nothing,
                                          Optional ByVal parAcpMoney As Double = 0.0, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpGroupNo As String = Nothing,
                                          Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing,
                                          Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing,
                                          Optional ByVal parAcpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing,
                                          Optional ByVal parAcpPassMoney As Double = 0.0, Optional ByVal parAcpPassDTime As String = Nothing,
                                          Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassBat As Integer = 0,
                                          Optional ByVal parAcpPassMemo As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing,
                                          Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByRef parCn As SqlConnection = Nothing,
                                          Optional ByVal parAcpSubMemo As String = Nothing, Optional ByVal parAcpPayKind As String = Nothing) As String

       ' isOwnTrans controls the Commit, the Rollback and the Show call, and the Finally block's
       ' disposal further down. When it is False, the command, transaction and connection stay
       ' open for the caller's next step.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       ' sqlstr holds the INSERT text. sqlstrFun first holds the converted mark date and is later
       ' reused for the "Y"/"N" result.
       Dim sqlstr As String, sqlstrFun As String
       With parSqlCm
           ' Columns and placeholders pair up by position, so a new column needs its placeholder
           ' at the same place in the Values list and a matching Add below. The vbCrLf breaks are
           ' only whitespace inside the SQL and do not change its meaning.
           sqlstr = " Insert Into actPay1 (  " & vbCrLf &
                   "           acmYear, acmNo, acpPayYear, acpPayNo,acpPayYear1, acpPayNo1, acpPayMonth, acpPayDay " &
                   " " & vbCrLf & "           , acpMarkDate, acpTeaCode, acpMarkUnitNo " &
                   " " & vbCrLf & "           , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo " &
                   " " & vbCrLf & "           , acpGroupNo " &
                   " " & vbCrLf & "           , acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser " &
                   " " & vbCrLf & "           , acpPassFlag, acpPassDate, acpPassDTime, acpPassUser " &
                   " " & vbCrLf & "           , acpPassBat, acpPassMemo, acmDate  " &
                   " " & vbCrLf & "           , acpSubMemo, acpPayKind" &
                   " " & vbCrLf & "       ) Values ( " &
                   "          @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracpPayYear1, @parAcpPayNo1, @paracpPayMonth, @paracpPayDay " &
                   " " & vbCrLf & "           , @paracpMarkDate, @paracpTeaCode, @paracpMarkUnitNo " &
                   " " & vbCrLf & "           , @paracpMarkUnitSubNo, @paracpMarkUserNo, @paracpMoney, @paracpMemo" &
                   " " & vbCrLf & "           , @paracpGroupNo  " &
                   "          , @paracpCreateDTime, @paracpCreateUser, @paracpModifyDTime, @paracpModifyUser" &
                   " " & vbCrLf & "           , @paracpPassFlag, @paracpPassDate, @paracpPassDTime, @paracpPassUser" &
                   " " & vbCrLf & "           ,@parAcpPassBat, @parAcpPassMemo, @parAcmDate" &
                   " " & vbCrLf & "           , @parAcpSubMemo, @parAcpPayKind" &
                   " " & vbCrLf & "       ) "


           ' Clears any parameters an earlier failed call left on a shared command, so each
           ' placeholder is bound exactly once.
           .Parameters.Clear()
           With .Parameters
               ' The eight period and key numbers are bound as given, so 0 is written as 0. Only
               ' the optional text fields below go through the blank-to-NULL test.
               .Add(New SqlParameter("@paracmYear", parAcmYear))
               .Add(New SqlParameter("@paracmNo", parAcmNo))
               .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
               .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
               .Add(New SqlParameter("@paracpPayMonth", parAcpPayMonth))
               .Add(New SqlParameter("@paracpPayDay", parAcpPayDay))
               .Add(New SqlParameter("@paracpPayYear1", parAcpPayYear1))
               .Add(New SqlParameter("@paracpPayNo1", parAcpPayNo1))
               ' The mark date goes through StrToDate and is bound as the text it returns. If that
               ' result is Nothing or an empty string, the column gets NULL.
               sqlstrFun = WebDateFun.StrToDate(paracpMarkDate, 0)
               .Add(New SqlParameter("@paracpMarkDate", IIf((sqlstrFun & "") = "", System.DBNull.Value, sqlstrFun)))
               ' Appending "" turns a Nothing string into "", so Nothing and "" both map to
               ' DBNull. A string made only of spaces is not blank by this test and is stored as
               ' it is.
               .Add(New SqlParameter("@paracpTeaCode", IIf((parAcpTeaCode & "") = "", System.DBNull.Value, parAcpTeaCode)))
               .Add(New SqlParameter("@paracpMarkUnitNo", IIf((parAcpMarkUnitNo & "") = "", System.DBNull.Value, parAcpMarkUnitNo)))
               .Add(New SqlParameter("@paracpMarkUnitSubNo", IIf((parAcpMarkUnitSubNo & "") = "", System.DBNull.Value, parAcpMarkUnitSubNo)))
               .Add(New SqlParameter("@paracpMarkUserNo", IIf((parAcpMarkUserNo & "") = "", System.DBNull.Value, parAcpMarkUserNo)))
               ' The amount goes through CStr, comma removal and Val before binding. For example,
               ' 1500 becomes "1500" and binds as 1500. A zero amount binds as 0, not NULL, unlike
               ' the money fields of the actPayVisa1 inserts.
               .Add(New SqlParameter("@paracpMoney", Val(Replace(CStr(parAcpMoney), ",", ""))))
               .Add(New SqlParameter("@paracpMemo", IIf((parAcpMemo & "") = "", System.DBNull.Value, parAcpMemo)))
               .Add(New SqlParameter("@paracpGroupNo", IIf((parAcpGroupNo & "") = "", System.DBNull.Value, parAcpGroupNo)))
               ' Both timestamps are read from the clock at bind time, so every new row starts
               ' with create and modify times set. They come from two separate reads of Date.Now.
               .Add(New SqlParameter("@paracpCreateDTime", Date.Now))
               .Add(New SqlParameter("@paracpCreateUser", IIf((parAcpCreateUser & "") = "", System.DBNull.Value, parAcpCreateUser)))
               .Add(New SqlParameter("@paracpModifyDTime", Date.Now))
               ' The modify user is filled from the create-user argument. On insert, the two user
               ' columns therefore both hold the same value or are both NULL.
               .Add(New SqlParameter("@paracpModifyUser", IIf((parAcpCreateUser & "") = "", System.DBNull.Value, parAcpCreateUser)))
               ' A blank pass flag is stored as "0", and any other flag is stored exactly as
               ' passed.
               .Add(New SqlParameter("@paracpPassFlag", IIf((parAcpPassFlag & "") = "", "0", parAcpPassFlag)))
               ' Only acmDate is trimmed before the blank test. An acmDate of spaces becomes NULL,
               ' while spaces in the other text fields are kept.
               .Add(New SqlParameter("@parAcmDate", IIf(Trim(parAcmDate & "") = "", System.DBNull.Value, parAcmDate)))
               ' Only a flag of exactly "1" fills the five pass columns. "0", blank or any other
               ' value binds all five as NULL, whatever pass arguments were supplied, even though
               ' the flag itself is still stored as given.
               If (parAcpPassFlag & "") = "1" Then
                   ' The pass date is today's date with no time part, and the pass time is the
                   ' current moment.
                   .Add(New SqlParameter("@paracpPassDate", Date.Today.Date))
                   .Add(New SqlParameter("@paracpPassDTime", Date.Now))
                   ' The pass user is bound as passed, without the blank-to-NULL test the other
                   ' text fields get.
                   .Add(New SqlParameter("@paracpPassUser", parAcpPassUser))
                   ' A batch number of 0 becomes a typed SqlInt16 null. Any other number goes
                   ' through Val and binds as a Double, so 3 becomes 3.0. IIf evaluates both
                   ' branches before choosing, which does no harm here.
                   .Add(New SqlParameter("@parAcpPassBat", IIf(Val((parAcpPassBat) & "") = 0, SqlTypes.SqlInt16.Null, Val((parAcpPassBat) & ""))))
                   .Add(New SqlParameter("@parAcpPassMemo", IIf((parAcpPassMemo & "") = "", System.DBNull.Value, parAcpPassMemo)))
               Else
                   .Add(New SqlParameter("@paracpPassDate", System.DBNull.Value))
                   .Add(New SqlParameter("@paracpPassDTime", System.DBNull.Value))
                   .Add(New SqlParameter("@paracpPassUser", System.DBNull.Value))
                   ' A typed SqlInt16 null is used here as well, so the batch parameter has the
                   ' same kind of null on both branches.
                   .Add(New SqlParameter("@parAcpPassBat", SqlTypes.SqlInt16.Null))
                   .Add(New SqlParameter("@parAcpPassMemo", System.DBNull.Value))
               End If
               ' SubMemo and PayKind follow the same Nothing-or-empty-to-NULL rule. They are the
               ' last two columns of the INSERT.
               .Add(New SqlParameter("@parAcpSubMemo", IIf((parAcpSubMemo & "") = "", System.DBNull.Value, parAcpSubMemo)))
               .Add(New SqlParameter("@parAcpPayKind", IIf((parAcpPayKind & "") = "", System.DBNull.Value, parAcpPayKind)))
           End With

           ' The text is assigned only after every parameter is bound. Nothing reaches the
           ' database until ExecuteNonQuery.
           .CommandText = sqlstr

           ' The result defaults to "Y". The Catch block replaces it with "N" only on the path
           ' where the exception is not rethrown.
           sqlstrFun = "Y"
           Try
               ' Any SQL error, such as a key conflict or a value that cannot be converted, is
               ' thrown here and handled in the Catch block.
               .ExecuteNonQuery()
               ' Clearing after success leaves the shared command empty for the next method in a
               ' chained sequence. After a failure the parameters stay on the command.
               parSqlCm.Parameters.Clear()
               ' Commits only a transaction this method owns. A caller's transaction stays open
               ' for further statements.
               If isOwnTrans Then
                   parTrans.Commit()
               End If
           Catch ex As Exception
               ' With its own transaction, the method rolls back, passes the message to Show and
               ' returns "N". With a caller's transaction, it rethrows and leaves the rollback to
               ' the caller.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               sqlstrFun = "N"
           Finally
               ' Finally runs on every path, including after a rethrow. It releases the command
               ' and connection only when this method owns the transaction, so a caller's objects
               ' stay usable.
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With 'parSqlcm
       ' By the time the caller receives this value, the Finally block has already run, so an
       ' owned connection is closed.
       Return sqlstrFun
End Function

   ''' <summary>
   ''' Deletes the actPay1 rows matching acmYear, acmNo, acpPayYear, acpPayNo and acpPayNo1, and
   ''' returns "Y" or "N" under the same ownership rules as the insert. If the key matches nothing,
   ''' both statements affect no rows and "Y" is still returned.
   ''' </summary>
   Public Shared Function DeleteActPay1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer,
                                            ByVal parModifyUserNo As String,
                                            Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing,
                                            Optional ByVal parCn As SqlConnection = Nothing) As String

       ' As in the insert, True here means this method commits, rolls back and disposes by itself.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       With parSqlCm
           ' The update runs first in the same batch, so the row's modify time and user record
           ' this delete just before the row is removed.
           .CommandText = "Update actPay1 Set acpModifyDTime=@paracpModifyDTime, acpModifyUser=@paracpModifyUser " &
                       " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo " &
                       " And acpPayNo1=@paracpPayNo1 "

           ' The semicolon separates the two statements, which are sent together in one
           ' ExecuteNonQuery call and share one parameter set.
           .CommandText &= " ; "

           ' This uses the same Where clause as the update, so both statements work on the same
           ' rows.
           .CommandText &= "Delete From actPay1 " &
                       " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo " &
                       " And acpPayNo1=@paracpPayNo1 "

           ' Cleared before binding, so nothing an earlier call left on a shared command can clash
           ' with these names.
           .Parameters.Clear()
           With .Parameters
               .Add(New SqlParameter("@paracmYear", parAcmYear))
               .Add(New SqlParameter("@paracmNo", parAcmNo))
               ' A pay year of 0 falls back to the record year. With parAcmYear 5 and
               ' parAcpPayYear 0, the filter uses acpPayYear 5. A nonzero pay year is used as
               ' given.
               .Add(New SqlParameter("@paracpPayYear", IIf(Val(parAcpPayYear) = 0, parAcmYear, parAcpPayYear)))
               .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
               .Add(New SqlParameter("@paracpPayNo1", parAcpPayNo1))
               ' Only the update statement uses these two. The delete filters on the key
               ' parameters alone.
               .Add(New SqlParameter("@paracpModifyDTime", Date.Now))
               .Add(New SqlParameter("@paracpModifyUser", parModifyUserNo))
           End With

           Try
               ' Both statements run in one round trip. A failure in either one takes the Catch
               ' path, and an owned transaction then undoes both.
               .ExecuteNonQuery()
               parSqlCm.Parameters.Clear()
               If isOwnTrans Then
                   parTrans.Commit()
               End If
               ' Returning from inside Try still runs the Finally block before control reaches the
               ' caller.
               Return "Y"
           Catch ex As Exception
               ' "N" is reachable only with an owned transaction. A caller's transaction gets the
               ' exception instead.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               Return "N"
           Finally
               ' Disposal happens only for an owned transaction, as in the insert.
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With ' parSqlcm
   End Function


   ''' <summary>
   ''' Rewrites the non-key columns of the actPay1 row found by acmYear, acmNo, acpPayYear, acpPayNo
   ''' and acpPayNo1, and returns "Y" or "N". The create columns and acpPayKind are not in the SET
   ''' list, so they keep their values. acpModifyDTime always takes the current time. Every other
   ''' listed column is overwritten on each call, so an omitted optional text argument clears its
   ''' column to NULL rather than keeping the old value.
   ''' </summary>
   Public Shared Function EditActPay1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                          ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                          ByVal parAcpPayNo1 As Integer, ByVal parAcpPayYear1 As Integer, ByVal parAcpPayMonth As Integer,
                                          ByVal parAcpPayDay As Integer, ByVal parAcmDate As String,
                                          Optional ByVal parAcpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing,
                                          Optional ByVal parAcpMarkUnitSubNo As String = Nothing, Optional ByVal parAcpMarkUserNo As String = Nothing,
                                          Optional ByVal parAcpMoney As Double = 0.0, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpGroupNo As String = Nothing,
                                          Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing,
                                          Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing,
                                          Optional ByVal paracpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing,
                                          Optional ByVal parAcpPassMoney As Double = 0.0, Optional ByVal parAcpPassDTime As String = Nothing,
                                          Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassBat As Integer = 0,
                                          Optional ByVal parAcpPassMemo As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing,
                                          Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing,
                                          Optional ByVal parAcpSubMemo As String = Nothing) As String
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       ' sqlstrFun again does double duty: it holds the mark date text first and the "Y"/"N"
       ' result later.
       Dim sqlstr As String, sqlstrFun As String
       With parSqlCm
           ' The five key columns appear only in the Where clause, so this method cannot move a
           ' row to a different key. acpPayYear1, acpPayMonth and acpPayDay are the period numbers
           ' it does change.
           sqlstr = " Update actPay1 Set " & vbCrLf &
                    "  acpPayYear1=@parAcpPayYear1, acpPayMonth=@paracpPayMonth, acpPayDay=@paracpPayDay  " & vbCrLf &
                    "  , acpMarkDate=@paracpMarkDate, acpTeaCode=@paracpTeaCode, acpMarkUnitNo=@paracpMarkUnitNo " & vbCrLf &
                    "   , acpMarkUnitSubNo=@paracpMarkUnitSubNo, acpMarkUserNo=@paracpMarkUserNo, acpMoney=@paracpMoney " & vbCrLf &
                    "   , acpMemo=@paracpMemo, acpGroupNo=@paracpGroupNo   " & vbCrLf &
                    "   , acpModifyDTime=@paracpModifyDTime, acpModifyUser=@paracpModifyUser  " & vbCrLf &
                    "   , acpPassFlag=@paracpPassFlag, acpPassDate=@paracpPassDate  " & vbCrLf &
                    "   , acpPassDTime=@paracpPassDTime, acpPassUser=@paracpPassUser " & vbCrLf &
                    "   , acpPassBat=@parAcpPassBat, acpPassMemo=@parAcpPassMemo  " & vbCrLf &
                    "    , acmDate =@parAcmDate " & vbCrLf &
                    "    , acpSubMemo =@parAcpSubMemo " & vbCrLf &
                    " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo And acpPayNo1=@parAcpPayNo1 "

           ' Unlike the insert, this method adds to the list without clearing it first. The
           ' command must therefore arrive with no parameters, which holds after any successful
           ' call here, since each clears the list on success.
           With .Parameters
               .Add(New SqlParameter("@paracmYear", parAcmYear))
               .Add(New SqlParameter("@paracmNo", parAcmNo))
               .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
               .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
               .Add(New SqlParameter("@paracpPayYear1", parAcpPayYear1))
               .Add(New SqlParameter("@paracpPayNo1", parAcpPayNo1))
               .Add(New SqlParameter("@paracpPayMonth", parAcpPayMonth))
               .Add(New SqlParameter("@paracpPayDay", parAcpPayDay))
               ' acmDate is trimmed before the blank test, so a value of spaces writes NULL.
               .Add(New SqlParameter("@parAcmDate", IIf((Trim(parAcmDate & "") = ""), System.DBNull.Value, parAcmDate)))
               ' The mark date goes through StrToDate as on insert. A Nothing or empty result
               ' clears the column to NULL.
               sqlstrFun = WebDateFun.StrToDate(parAcpMarkDate, 0)
               .Add(New SqlParameter("@paracpMarkDate", IIf((sqlstrFun & "") = "", System.DBNull.Value, sqlstrFun)))
               .Add(New SqlParameter("@paracpTeaCode", IIf((parAcpTeaCode & "") = "", System.DBNull.Value, parAcpTeaCode)))
               .Add(New SqlParameter("@paracpMarkUnitNo", IIf((parAcpMarkUnitNo & "") = "", System.DBNull.Value, parAcpMarkUnitNo)))
               .Add(New SqlParameter("@paracpMarkUnitSubNo", IIf((parAcpMarkUnitSubNo & "") = "", System.DBNull.Value, parAcpMarkUnitSubNo)))
               .Add(New SqlParameter("@paracpMarkUserNo", IIf((parAcpMarkUserNo & "") = "", System.DBNull.Value, parAcpMarkUserNo)))
               ' A zero amount is written as 0, as on insert, not as NULL.
               .Add(New SqlParameter("@paracpMoney", Val(Replace(CStr(parAcpMoney), ",", ""))))
               .Add(New SqlParameter("@paracpMemo", IIf((parAcpMemo & "") = "", System.DBNull.Value, parAcpMemo)))
               .Add(New SqlParameter("@paracpGroupNo", IIf((parAcpGroupNo & "") = "", System.DBNull.Value, parAcpGroupNo)))
               .Add(New SqlParameter("@paracpModifyDTime", Date.Now))
               ' The modify user comes from its own argument here, not from the create user as on
               ' insert. A blank modify user writes NULL.
               .Add(New SqlParameter("@paracpModifyUser", IIf((parAcpModifyUser & "") = "", System.DBNull.Value, parAcpModifyUser)))
               ' A blank flag is stored as "0".
               .Add(New SqlParameter("@paracpPassFlag", IIf((paracpPassFlag & "") = "", "0", paracpPassFlag)))
               ' Only "1" keeps the pass columns filled. Any other flag sets all five to NULL, so
               ' editing a passed row with flag "0" erases its pass data.
               If (paracpPassFlag & "") = "1" Then
                   ' Unlike the insert, the pass date comes from the argument rather than from
                   ' today's date, and it is bound as the text given. A blank pass date writes
                   ' NULL.
                   .Add(New SqlParameter("@paracpPassDate", IIf((parAcpPassDate & "") = "", System.DBNull.Value, parAcpPassDate)))
                   .Add(New SqlParameter("@paracpPassDTime", Date.Now))
                   ' A blank pass user is stored as the string "0" here, whereas the insert binds
                   ' the pass user exactly as passed.
                   .Add(New SqlParameter("@paracpPassUser", IIf((parAcpPassUser & "") = "", "0", parAcpPassUser)))
                   ' Same batch rule as the insert: 0 writes a typed SqlInt16 null, and 4 is bound
                   ' as 4.0 from Val.
                   .Add(New SqlParameter("@parAcpPassBat", IIf(Val((parAcpPassBat) & "") = 0, SqlTypes.SqlInt16.Null, Val((parAcpPassBat) & ""))))
                   .Add(New SqlParameter("@parAcpPassMemo", IIf((parAcpPassMemo & "") = "", System.DBNull.Value, parAcpPassMemo)))
               Else
                   ' With any flag other than "1", the pass arguments are ignored and the columns
                   ' are cleared.
                   .Add(New SqlParameter("@paracpPassDate", System.DBNull.Value))
                   .Add(New SqlParameter("@paracpPassDTime", System.DBNull.Value))
                   .Add(New SqlParameter("@paracpPassUser", System.DBNull.Value))
                   .Add(New SqlParameter("@parAcpPassBat", SqlTypes.SqlInt16.Null))
                   .Add(New SqlParameter("@parAcpPassMemo", System.DBNull.Value))
               End If
               ' Bound last, after the flag branch, because the SQL names parameters, so the order
               ' of Add calls does not matter.
               .Add(New SqlParameter("@parAcpSubMemo", IIf((parAcpSubMemo & "") = "", System.DBNull.Value, parAcpSubMemo)))
           End With 'with parSqlCm.Parameters
           Try
               ' CommandText is set inside Try, so a failure while running the statement follows
               ' the same rollback-or-rethrow rules.
               .CommandText = sqlstr
               ' The update runs through MsDbFun.GetDbVal rather than ExecuteNonQuery. The call's
               ' return value is discarded, and only whether it throws decides between "Y" and
               ' "N".
               MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

               ' Clearing on success is what lets the next call on this command add its parameters
               ' without duplicates.
               .Parameters.Clear()
               If isOwnTrans Then
                   parTrans.Commit()
               End If
               sqlstrFun = "Y"
           Catch ex As Exception
               ' With an owned transaction, the update is rolled back, shown and reported as "N".
               ' Otherwise the exception is rethrown.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               ' This assignment is reached only on the owned path, because the other branch has
               ' already rethrown.
               sqlstrFun = "N"
           Finally
               ' The owned command and connection are released here on both success and failure.
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
           ' Assigning to the function name sets the return value. This line is not reached when
           ' the exception was rethrown.
           EditActPay1Data = sqlstrFun
       End With ' parSqlCm
   End Function

   ''' <summary>
   ''' Inserts one actPayVisa1 row identified by the thirteen required numbers, acmNoPrv among them,
   ''' and returns "Y" or "N" under the same ownership rules. Blank text becomes NULL, zero amounts
   ''' and a zero outlay year become typed NULLs, and the pre-pay flag is reduced to "0" or "1". The
   ''' visa money and the two pass amounts are not among the inserted columns.
   ''' </summary>
   Public Shared Function InsertActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer,
                                                ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer,
                                                ByVal parAcvNo2 As Integer, ByVal paracvSubNo As Integer, ByVal paracmNoPrv As Integer,
                                                ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer,
                                                Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0,
                                                Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing,
                                                Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing,
                                                Optional ByVal parAcvPrePayFlag As String = Nothing,
                                                Optional ByVal parAcvVisaMoney As Double = 0.0, Optional ByVal parAcvMoney As Double = 0.0,
                                                Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvFinalKind As String = Nothing,
                                                Optional ByVal parAcvFinalDate As String = Nothing, Optional ByVal parAcvAdjustMoney As Double = 0.0,
                                                Optional ByVal parAcvRePayNo As String = Nothing, Optional ByVal parAcvTranID As String = Nothing,
                                                Optional ByVal parAcvTranBNo As String = Nothing, Optional ByVal parAcvTranDTime As String = Nothing,
                                                Optional ByVal parAcvTranUser As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing,
                                                Optional ByVal parAcvTranID1 As String = Nothing, Optional ByVal parAcvExchNo1 As String = Nothing,
                                                Optional ByVal parAcvPassMoney As Double = 0.0, Optional ByVal parAcvPassAdjustMoney As Double = 0.0,
                                                Optional ByVal parInspect As String = Nothing,
                                                Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing,
                                                Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parAcvBgtKindSet As String = Nothing,
                                                Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parAcvDesc As String = Nothing) As String

       ' An owned transaction makes this method commit or roll back the single insert and then
       ' dispose the command and connection.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       Dim sqlstr As String
       ' Thirty-seven columns are inserted, paired by position with the Values list. A new column
       ' needs a placeholder at the same place and a matching Add and value assignment below.
       sqlstr = " Insert Into actPayVisa1 ( " & vbCrLf &
                " acmYear, acmNo, acpPayYear, acpPayNo, acvNo " & vbCrLf &
                " , acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo " & vbCrLf &
                " , acpPayNo1, acvSubNo1 " & vbCrLf &
                " , acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf &
                " , acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf &
                " , acvPrePayFlag, acvMoney, acvMemo, acvRePayNo  " & vbCrLf &
                " , acvFinalKind, acvFinalDate, acvAdjustMoney, inspect " & vbCrLf &
                " , acmNoPrv " & vbCrLf &
                " , acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo " & vbCrLf &
                " , acvTranID1, acvExchNo1, acvBgtKindSet, acvBgtDepCode " & vbCrLf &
                ", acvDesc " & vbCrLf &
                " ) Values ( " &
                " @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracvNo " & vbCrLf &
                " , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2, @paracvSubNo " & vbCrLf &
                " , @paracpPayNo1, @paracvSubNo1 " & vbCrLf &
                " , @paracvPlanCode, @paracvOutlayYear, @paracvOutlayCode " & vbCrLf &
                " , @paracvBgtSourceCode, @paracvAccKind, @paracvBizCode " & vbCrLf &
                " , @paracvPrePayFlag, @paracvMoney, @paracvMemo, @paracvRePayNo " & vbCrLf &
                " , @paracvFinalKind, @paracvFinalDate, @paracvAdjustMoney, @parInspect  " & vbCrLf &
                " , @parAcmNoPrv " & vbCrLf &
                " , @paracvTranID, @paracvTranBNo, @paracvTranDTime, @paracvTranUser, @paracvExchNo " & vbCrLf &
                " , @paracvTranID1,  @paracvExchNo1, @parAcvBgtKindSet, @parAcvBgtDepCode " & vbCrLf &
                " , @parAcvDesc " & vbCrLf &
                " )"

       ' The statement text is built before the command is touched, then assigned here.
       With parSqlCm
           .CommandText = sqlstr
           .Parameters.Clear()
           ' Parameters are first declared with explicit SQL types and given values only
           ' afterwards. Each value is therefore converted to its declared type when the command
           ' runs, not when it is assigned.
           With .Parameters
               ' acmYear, acvSubNo, acvSubNo1 and acvOutlayYear are SmallInt, so a value outside
               ' -32768 to 32767 fails when the command runs and takes the Catch path.
               .Add(New SqlParameter("@paracmYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracmNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayYear", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracvNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo1", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo2", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo2", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracpPayNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt))
               ' Plan, outlay, source, kind, biz, flag, final kind, inspect, transfer IDs,
               ' exchange numbers and budget codes are VarChar, so they are sent as non-Unicode
               ' text.
               .Add(New SqlParameter("@paracvPlanCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvOutlayYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvOutlayCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBgtSourceCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvAccKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBizCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvPrePayFlag", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvMoney", SqlDbType.Money))
               ' Memo, repay number, transfer user and description are NVarChar, so they carry
               ' Unicode text.
               .Add(New SqlParameter("@paracvMemo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvRePayNo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvFinalKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvFinalDate", SqlDbType.DateTime))
               .Add(New SqlParameter("@paracvAdjustMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracmNoPrv", SqlDbType.Int))
               .Add(New SqlParameter("@parInspect", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranID", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranBNo", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranDTime", SqlDbType.DateTime))
               .Add(New SqlParameter("@paracvTranUser", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvExchNo", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranID1", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvExchNo1", SqlDbType.VarChar))
               .Add(New SqlParameter("@parAcvBgtKindSet", SqlDbType.VarChar))
               .Add(New SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvDesc", SqlDbType.NVarChar))
           End With
           ' Key numbers are assigned as given with no NULL mapping, so 0 is stored as 0.
           .Parameters("@paracmYear").Value = parAcmYear
           .Parameters("@paracmNo").Value = parAcmNo
           .Parameters("@paracpPayYear").Value = parAcpPayYear
           .Parameters("@paracpPayNo").Value = parAcpPayNo
           .Parameters("@paracvNo").Value = parAcvNo
           .Parameters("@paracmNo1").Value = parAcmNo1
           .Parameters("@parAcvNo1").Value = parAcvNo1
           .Parameters("@paracmNo2").Value = parAcmNo2
           .Parameters("@parAcvNo2").Value = parAcvNo2
           .Parameters("@paracvSubNo").Value = paracvSubNo
           .Parameters("@paracpPayNo1").Value = parAcpPayNo1
           .Parameters("@paracvSubNo1").Value = parAcvSubNo1
           ' Nothing and "" become DBNull through the appended "" trick. A string of spaces is
           ' kept.
           .Parameters("@paracvPlanCode").Value = IIf((parAcvPlanCode & "") = "", System.DBNull.Value, parAcvPlanCode)
           ' An outlay year of 0, which is also the default when the argument is omitted, becomes
           ' a typed SqlInt16 null. For example, 0 writes NULL and 7 writes 7.
           .Parameters("@paracvOutlayYear").Value = IIf(Val(parAcvOutlayYear & "") = 0, SqlTypes.SqlInt16.Null, parAcvOutlayYear)
           .Parameters("@paracvOutlayCode").Value = IIf((parAcvOutlayCode & "") = "", System.DBNull.Value, parAcvOutlayCode)
           .Parameters("@paracvBgtSourceCode").Value = IIf((parAcvBgtSourceCode & "") = "", System.DBNull.Value, parAcvBgtSourceCode)
           .Parameters("@paracvAccKind").Value = IIf((parAcvAccKind & "") = "", System.DBNull.Value, parAcvAccKind)
           .Parameters("@paracvBizCode").Value = IIf((parAcvBizCode & "") = "", System.DBNull.Value, parAcvBizCode)
           ' Only "1" counts as pre-pay. Blank, "0", "Y" or anything else is stored as "0".
           .Parameters("@paracvPrePayFlag").Value = IIf((parAcvPrePayFlag & "") = "1", "1", "0")
           ' A zero amount is stored as NULL rather than 0. For example, 0 writes SqlMoney.Null
           ' and 250.5 writes 250.5.
           .Parameters("@paracvMoney").Value = IIf(Val(parAcvMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvMoney)
           .Parameters("@paracvMemo").Value = IIf((parAcvMemo & "") = "", System.DBNull.Value, parAcvMemo)
           .Parameters("@paracvRePayNo").Value = IIf((parAcvRePayNo & "") = "", System.DBNull.Value, parAcvRePayNo)
           .Parameters("@paracvFinalKind").Value = IIf((parAcvFinalKind & "") = "", System.DBNull.Value, parAcvFinalKind)
           ' Dates arrive as strings. A blank one becomes NULL, and a non-blank one is converted
           ' to DateTime when the command runs, so a string that cannot be read as a date fails at
           ' that point.
           .Parameters("@paracvFinalDate").Value = IIf((parAcvFinalDate & "") = "", System.DBNull.Value, parAcvFinalDate)
           ' Adjust money follows the same zero-to-NULL rule. A nonzero amount is passed through
           ' Val before binding.
           .Parameters("@paracvAdjustMoney").Value = IIf(Val(parAcvAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcvAdjustMoney))
           ' acmNoPrv is stored exactly as given, and 0 stays 0. The deletes below match on
           ' acmNoPrv when it is set and fall back to acmNo only when it is NULL.
           .Parameters("@paracmNoPrv").Value = paracmNoPrv
           .Parameters("@parInspect").Value = IIf((parInspect & "") = "", System.DBNull.Value, parInspect)
           .Parameters("@paracvTranID").Value = IIf((parAcvTranID & "") = "", System.DBNull.Value, parAcvTranID)
           .Parameters("@paracvTranBNo").Value = IIf((parAcvTranBNo & "") = "", System.DBNull.Value, parAcvTranBNo)
           .Parameters("@paracvTranDTime").Value = IIf((parAcvTranDTime & "") = "", System.DBNull.Value, parAcvTranDTime)
           .Parameters("@paracvTranUser").Value = IIf((parAcvTranUser & "") = "", System.DBNull.Value, parAcvTranUser)
           .Parameters("@paracvExchNo").Value = IIf((parAcvExchNo & "") = "", System.DBNull.Value, parAcvExchNo)
           .Parameters("@paracvTranID1").Value = IIf((parAcvTranID1 & "") = "", System.DBNull.Value, parAcvTranID1)
           .Parameters("@paracvExchNo1").Value = IIf((parAcvExchNo1 & "") = "", System.DBNull.Value, parAcvExchNo1)
           .Parameters("@parAcvBgtKindSet").Value = IIf((parAcvBgtKindSet & "") = "", System.DBNull.Value, parAcvBgtKindSet)
           .Parameters("@parAcvBgtDepCode").Value = IIf((parAcvBgtDepCode & "") = "", System.DBNull.Value, parAcvBgtDepCode)
           .Parameters("@parAcvDesc").Value = IIf((parAcvDesc & "") = "", System.DBNull.Value, parAcvDesc)

           .CommandText = sqlstr
           Try
               ' ExecuteNonQuery sends the insert. A key conflict or a failed type conversion is
               ' thrown here and handled in Catch.
               .ExecuteNonQuery()
               parSqlCm.Parameters.Clear()

               ' Commit happens only for an owned transaction. A caller's transaction keeps this
               ' insert pending until the caller commits.
               If isOwnTrans Then
                   parTrans.Commit()
               End If
               Return "Y"
           Catch ex As Exception
               ' With an owned transaction, the row is rolled back and the message is shown. With
               ' a caller's transaction, the exception goes back to the caller.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               Return "N"
           Finally
               ' The owned command and connection are released after the Return in Try or Catch
               ' has been decided.
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
   End Function

   ''' <summary>
   ''' Performs the same insert as InsertActPayVisa1Data with one extra column, acvBgtKindMoney,
   ''' which also follows the zero-to-NULL rule. The mappings, the thirteen required numbers and the
   ''' transaction ownership rules are otherwise identical, so a change to one of the two methods
   ''' usually belongs in the other.
   ''' </summary>
   Public Shared Function InsertActPayVisa1DataForCarryOver(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer,
                                                ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer,
                                                ByVal parAcvNo2 As Integer, ByVal paracvSubNo As Integer, ByVal paracmNoPrv As Integer,
                                                ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer,
                                                Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0,
                                                Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing,
                                                Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing,
                                                Optional ByVal parAcvPrePayFlag As String = Nothing,
                                                Optional ByVal parAcvVisaMoney As Double = 0.0, Optional ByVal parAcvMoney As Double = 0.0,
                                                Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvFinalKind As String = Nothing,
                                                Optional ByVal parAcvFinalDate As String = Nothing, Optional ByVal parAcvAdjustMoney As Double = 0.0,
                                                Optional ByVal parAcvRePayNo As String = Nothing, Optional ByVal parAcvTranID As String = Nothing,
                                                Optional ByVal parAcvTranBNo As String = Nothing, Optional ByVal parAcvTranDTime As String = Nothing,
                                                Optional ByVal parAcvTranUser As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing,
                                                Optional ByVal parAcvTranID1 As String = Nothing, Optional ByVal parAcvExchNo1 As String = Nothing,
                                                Optional ByVal parAcvPassMoney As Double = 0.0, Optional ByVal parAcvPassAdjustMoney As Double = 0.0,
                                                Optional ByVal parInspect As String = Nothing,
                                                Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing,
                                                Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parAcvBgtKindSet As String = Nothing,
                                                Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parAcvDesc As String = Nothing,
                                                Optional ByVal parAcvBgtKindMoney As Double = 0.0) As String

       ' Same ownership test as the other methods: True means commit or rollback and disposal
       ' happen here.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       Dim sqlstr As String
       ' Thirty-eight columns: the thirty-seven of the plain insert, plus acvBgtKindMoney at the
       ' end of both lists.
       sqlstr = " Insert Into actPayVisa1 ( " & vbCrLf &
                " acmYear, acmNo, acpPayYear, acpPayNo, acvNo " & vbCrLf &
                " , acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo " & vbCrLf &
                " , acpPayNo1, acvSubNo1 " & vbCrLf &
                " , acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf &
                " , acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf &
                " , acvPrePayFlag, acvMoney, acvMemo, acvRePayNo  " & vbCrLf &
                " , acvFinalKind, acvFinalDate, acvAdjustMoney, inspect " & vbCrLf &
                " , acmNoPrv " & vbCrLf &
                " , acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo " & vbCrLf &
                " , acvTranID1, acvExchNo1, acvBgtKindSet, acvBgtDepCode " & vbCrLf &
                ", acvDesc ,acvBgtKindMoney " & vbCrLf &
                " ) Values ( " &
                " @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracvNo " & vbCrLf &
                " , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2, @paracvSubNo " & vbCrLf &
                " , @paracpPayNo1, @paracvSubNo1 " & vbCrLf &
                " , @paracvPlanCode, @paracvOutlayYear, @paracvOutlayCode " & vbCrLf &
                " , @paracvBgtSourceCode, @paracvAccKind, @paracvBizCode " & vbCrLf &
                " , @paracvPrePayFlag, @paracvMoney, @paracvMemo, @paracvRePayNo " & vbCrLf &
                " , @paracvFinalKind, @paracvFinalDate, @paracvAdjustMoney, @parInspect  " & vbCrLf &
                " , @parAcmNoPrv " & vbCrLf &
                " , @paracvTranID, @paracvTranBNo, @paracvTranDTime, @paracvTranUser, @paracvExchNo " & vbCrLf &
                " , @paracvTranID1,  @paracvExchNo1, @parAcvBgtKindSet, @parAcvBgtDepCode " & vbCrLf &
                " , @parAcvDesc ,@parAcvBgtKindMoney " & vbCrLf &
                " )"

       With parSqlCm
           .CommandText = sqlstr
           ' Cleared first so that leftovers from an earlier failed call on a shared command
           ' cannot duplicate these names.
           .Parameters.Clear()

           With .Parameters
               .Add(New SqlParameter("@paracmYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracmNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayYear", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracvNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo1", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo2", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo2", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracpPayNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvPlanCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvOutlayYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvOutlayCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBgtSourceCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvAccKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBizCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvPrePayFlag", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracvMemo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvRePayNo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvFinalKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvFinalDate", SqlDbType.DateTime))
               .Add(New SqlParameter("@paracvAdjustMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracmNoPrv", SqlDbType.Int))
               .Add(New SqlParameter("@parInspect", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranID", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranBNo", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranDTime", SqlDbType.DateTime))
               .Add(New SqlParameter("@paracvTranUser", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvExchNo", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranID1", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvExchNo1", SqlDbType.VarChar))
               .Add(New SqlParameter("@parAcvBgtKindSet", SqlDbType.VarChar))
               .Add(New SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvDesc", SqlDbType.NVarChar))
               ' The extra Money parameter is declared last, matching its position at the end of
               ' the SQL text.
               .Add(New SqlParameter("@parAcvBgtKindMoney", SqlDbType.Money))
           End With
           .Parameters("@paracmYear").Value = parAcmYear
           .Parameters("@paracmNo").Value = parAcmNo
           .Parameters("@paracpPayYear").Value = parAcpPayYear
           .Parameters("@paracpPayNo").Value = parAcpPayNo
           .Parameters("@paracvNo").Value = parAcvNo
           .Parameters("@paracmNo1").Value = parAcmNo1
           .Parameters("@parAcvNo1").Value = parAcvNo1
           .Parameters("@paracmNo2").Value = parAcmNo2
           .Parameters("@parAcvNo2").Value = parAcvNo2
           .Parameters("@paracvSubNo").Value = paracvSubNo
           .Parameters("@paracpPayNo1").Value = parAcpPayNo1
           .Parameters("@paracvSubNo1").Value = parAcvSubNo1
           .Parameters("@paracvPlanCode").Value = IIf((parAcvPlanCode & "") = "", System.DBNull.Value, parAcvPlanCode)
           ' An outlay year of 0, including an omitted one, is written as a typed SqlInt16 null.
           .Parameters("@paracvOutlayYear").Value = IIf(Val(parAcvOutlayYear & "") = 0, SqlTypes.SqlInt16.Null, parAcvOutlayYear)
           .Parameters("@paracvOutlayCode").Value = IIf((parAcvOutlayCode & "") = "", System.DBNull.Value, parAcvOutlayCode)
           .Parameters("@paracvBgtSourceCode").Value = IIf((parAcvBgtSourceCode & "") = "", System.DBNull.Value, parAcvBgtSourceCode)
           .Parameters("@paracvAccKind").Value = IIf((parAcvAccKind & "") = "", System.DBNull.Value, parAcvAccKind)
           .Parameters("@paracvBizCode").Value = IIf((parAcvBizCode & "") = "", System.DBNull.Value, parAcvBizCode)
           ' Only "1" is stored as pre-pay. Everything else becomes "0".
           .Parameters("@paracvPrePayFlag").Value = IIf((parAcvPrePayFlag & "") = "1", "1", "0")
           ' Zero money is written as NULL: 0 becomes SqlMoney.Null and 90 becomes 90.
           .Parameters("@paracvMoney").Value = IIf(Val(parAcvMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvMoney)
           .Parameters("@paracvMemo").Value = IIf((parAcvMemo & "") = "", System.DBNull.Value, parAcvMemo)
           .Parameters("@paracvRePayNo").Value = IIf((parAcvRePayNo & "") = "", System.DBNull.Value, parAcvRePayNo)
           .Parameters("@paracvFinalKind").Value = IIf((parAcvFinalKind & "") = "", System.DBNull.Value, parAcvFinalKind)
           .Parameters("@paracvFinalDate").Value = IIf((parAcvFinalDate & "") = "", System.DBNull.Value, parAcvFinalDate)
           .Parameters("@paracvAdjustMoney").Value = IIf(Val(parAcvAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcvAdjustMoney))
           .Parameters("@paracmNoPrv").Value = paracmNoPrv
           .Parameters("@parInspect").Value = IIf((parInspect & "") = "", System.DBNull.Value, parInspect)
           .Parameters("@paracvTranID").Value = IIf((parAcvTranID & "") = "", System.DBNull.Value, parAcvTranID)
           .Parameters("@paracvTranBNo").Value = IIf((parAcvTranBNo & "") = "", System.DBNull.Value, parAcvTranBNo)
           .Parameters("@paracvTranDTime").Value = IIf((parAcvTranDTime & "") = "", System.DBNull.Value, parAcvTranDTime)
           .Parameters("@paracvTranUser").Value = IIf((parAcvTranUser & "") = "", System.DBNull.Value, parAcvTranUser)
           .Parameters("@paracvExchNo").Value = IIf((parAcvExchNo & "") = "", System.DBNull.Value, parAcvExchNo)
           .Parameters("@paracvTranID1").Value = IIf((parAcvTranID1 & "") = "", System.DBNull.Value, parAcvTranID1)
           .Parameters("@paracvExchNo1").Value = IIf((parAcvExchNo1 & "") = "", System.DBNull.Value, parAcvExchNo1)
           .Parameters("@parAcvBgtKindSet").Value = IIf((parAcvBgtKindSet & "") = "", System.DBNull.Value, parAcvBgtKindSet)
           .Parameters("@parAcvBgtDepCode").Value = IIf((parAcvBgtDepCode & "") = "", System.DBNull.Value, parAcvBgtDepCode)
           .Parameters("@parAcvDesc").Value = IIf((parAcvDesc & "") = "", System.DBNull.Value, parAcvDesc)
           ' Budget-kind money uses the same rule: 0, including an omitted value, becomes NULL,
           ' and 1200 becomes 1200.
           .Parameters("@parAcvBgtKindMoney").Value = IIf(Val(parAcvBgtKindMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvBgtKindMoney)

           .CommandText = sqlstr
           Try
               ' A key conflict or a value that cannot be converted is thrown here and handled by
               ' the same rollback-or-rethrow logic.
               .ExecuteNonQuery()
               parSqlCm.Parameters.Clear()

               If isOwnTrans Then
                   parTrans.Commit()
               End If
               Return "Y"
           Catch ex As Exception
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               Return "N"
           Finally
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
   End Function


   ''' <summary>
   ''' Deletes every actPayVisa1 row under one pay key rather than a single line, and returns "Y" or
   ''' "N". Matching no rows is not an error and still returns "Y" on success.
   ''' </summary>
   Public Shared Function DeleteActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer,
                                                Optional ByVal parAcmNo1 As Integer = -1, Optional ByRef parSqlCm As SqlCommand = Nothing,
                                                Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String
       ' When the transaction is owned, the delete is committed or rolled back here and the
       ' objects are disposed.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       Dim sqlstr As String
       ' IsNull(acmNoPrv, acmNo) compares acmNoPrv when it is set, and acmNo only when acmNoPrv is
       ' NULL. For example, a row with acmNo 7 and acmNoPrv 3 is deleted by parAcmNo 3 but not by
       ' 7, while a row with acmNo 7 and a NULL acmNoPrv is deleted by 7. A row inserted with
       ' acmNoPrv 0 is matched only by parAcmNo 0.
       sqlstr = " Delete From actPayVisa1 Where acmYear = @paracmYear and IsNull(acmNoPrv, acmNo)=@paracmNo  " & vbCrLf &
                " And acpPayYear=@paracpPayYear and acpPayNo=@paracpPayNo And acpPayNo1=@parAcpPayNo1"

       With parSqlCm
           .CommandText = sqlstr
           ' Cleared before binding, so names left by an earlier call cannot collide with these.
           .Parameters.Clear()
           With .Parameters
               .Add(New SqlParameter("@paracmYear", parAcmYear))
               .Add(New SqlParameter("@paracmNo", parAcmNo))
               .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
               .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
               .Add(New SqlParameter("@paracpPayNo1", parAcpPayNo1))
           End With
           Try
               ' Any number of deleted rows, zero included, counts as success.
               .ExecuteNonQuery()
               .Parameters.Clear()
               If isOwnTrans Then
                   parTrans.Commit()
               End If
               ' The Finally block still runs before this value reaches the caller.
               Return "Y"
           Catch ex As Exception
               ' "N" is possible only with an owned transaction. Otherwise the caller receives the
               ' exception.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               Return "N"
           Finally
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
   End Function

   ''' <summary>
   ''' Updates the non-key columns of one actPayVisa1 row matched on all thirteen key numbers.
   ''' Because it is a Sub, an owned-transaction failure is only rolled back and passed to Show, and
   ''' the caller gets no "Y"/"N" result to check. With a caller's transaction, the exception is
   ''' rethrown. Every column in the SET list is written on each call, so an omitted optional
   ''' argument clears its column to NULL, or for the pre-pay flag to "0", rather than keeping the
   ''' stored value.
   ''' </summary>
   Public Shared Sub EditActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                     ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer,
                                     ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                                     ByVal paracvSubNo As Integer, ByVal paracmNoPrv As Integer, ByVal parAcpPayNo1 As Integer,
                                     ByVal parAcvSubNo1 As Integer,
                                     Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0,
                                     Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing,
                                     Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing,
                                     Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvVisaMoney As Double = 0.0,
                                     Optional ByVal parAcvMoney As Double = 0.0, Optional ByVal parAcvMemo As String = Nothing,
                                     Optional ByVal parAcvFinalKind As String = Nothing, Optional ByVal parAcvFinalDate As String = Nothing,
                                     Optional ByVal parAcvAdjustMoney As Double = 0.0, Optional ByVal parAcvRePayNo As String = Nothing,
                                     Optional ByVal parAcvTranID As String = Nothing, Optional ByVal parAcvTranBNo As String = Nothing,
                                     Optional ByVal parAcvTranDTime As String = Nothing, Optional ByVal parAcvTranUser As String = Nothing,
                                     Optional ByVal parAcvExchNo As String = Nothing, Optional ByVal parAcvTranID1 As String = Nothing,
                                     Optional ByVal parAcvExchNo1 As String = Nothing, Optional ByVal parAcvPassMoney As Double = 0.0,
                                     Optional ByVal parAcvPassAdjustMoney As Double = 0.0, Optional ByVal parInspect As String = Nothing,
                                     Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing,
                                     Optional ByVal parCn As SqlConnection = Nothing)
       ' When the transaction is owned, this method commits or rolls back the update and then
       ' disposes the command and connection.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       Dim sqlstr As String
       With parSqlCm
           ' The Where clause compares all thirteen numbers with plain equality. Because NULL
           ' never equals a value in SQL, a row whose acmNoPrv is NULL is never matched here,
           ' unlike the deletes, which go through IsNull. The SET list also writes acvVisaMoney,
           ' acvPassMoney and acvPassAdjustMoney, none of which the inserts fill.
           sqlstr = " Update actPayVisa1 Set " & vbCrLf &
                    "              acvPlanCode=@paracvPlanCode  " & vbCrLf &
                    "            , acvOutlayYear=@paracvOutlayYear, acvOutlayCode=@paracvOutlayCode  " & vbCrLf &
                    "            , acvBgtSourceCode=@paracvBgtSourceCode, acvAccKind=@paracvAccKind  " & vbCrLf &
                    "            , acvBizCode=@paracvBizCode, acvPrePayFlag=@paracvPrePayFlag, acvVisaMoney=@paracvVisaMoney  " & vbCrLf &
                    "            , acvMoney=@paracvMoney, acvDateMemo=@paracvDateMemo, acvMemo=@paracvMemo  " & vbCrLf &
                    "            , acvFinalKind=@paracvFinalKind, acvFinalDate=@paracvFinalDate, acvAdjustMoney=@paracvAdjustMoney  " & vbCrLf &
                    "            , acvTranID=@paracvTranID, acvTranBNo=@paracvTranBNo, acvTranDTime=@paracvTranDTime  " & vbCrLf &
                    "            , acvTranUser=@paracvTranUser, acvExchNo=@paracvExchNo, acvPassMoney=@paracvPassMoney  " & vbCrLf &
                    "            , acvPassAdjustMoney=@paracvPassAdjustMoney, inspect=@parinspect    " & vbCrLf &
                    " Where     acmYear=@paracmYear And  acmNo=@paracmNo And acpPayYear=@paracpPayYear  " & vbCrLf &
                    "             And acpPayNo=@paracpPayNo And  acvNo=@paracvNo And  acmNo1=@paracmNo1  " & vbCrLf &
                    "             And  acvNo1=@paracvNo1 And acmNo2=@paracmNo2 And  acvNo2=@paracvNo2  " & vbCrLf &
                    "             And  acvSubNo=@paracvSubNo And  acmNoPrv=@paracmNoPrv  " & vbCrLf &
                    "             And  acpPayNo1=@paracpPayNo1 And  acvSubNo1=@paracvSubNo1  " & vbCrLf
           ' The text is assigned before binding and again inside Try, so the statement that runs
           ' is always this one.
           .CommandText = sqlstr

           With .Parameters
               ' The list is cleared only when it is not empty. Then all thirty-eight parameters
               ' are declared with explicit SQL types, and values follow below.
               If .Count > 0 Then .Clear()
               .Add(New SqlParameter("@paracmYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracmNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayYear", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracvNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo1", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo2", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo2", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracpPayNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvPlanCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvOutlayYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvOutlayCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBgtSourceCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvAccKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBizCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvPrePayFlag", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracvMemo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvRePayNo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvFinalKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvFinalDate", SqlDbType.DateTime))
               .Add(New SqlParameter("@paracvAdjustMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracmNoPrv", SqlDbType.Int))
               .Add(New SqlParameter("@parInspect", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranID", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranBNo", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranDTime", SqlDbType.DateTime))
               .Add(New SqlParameter("@paracvTranUser", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvExchNo", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvTranID1", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvExchNo1", SqlDbType.VarChar))
               ' These four parameters exist only in this update: visa money, date memo, pass
               ' money and pass adjust money.
               .Add(New SqlParameter("@paracvVisaMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracvDateMemo", SqlDbType.NVarChar))
               .Add(New SqlParameter("@paracvPassMoney", SqlDbType.Money))
               .Add(New SqlParameter("@paracvPassAdjustMoney", SqlDbType.Money))
           End With
           .Parameters("@paracmYear").Value = parAcmYear
           .Parameters("@paracmNo").Value = parAcmNo
           .Parameters("@paracpPayYear").Value = parAcpPayYear
           .Parameters("@paracpPayNo").Value = parAcpPayNo
           .Parameters("@paracvNo").Value = parAcvNo
           .Parameters("@paracmNo1").Value = parAcmNo1
           .Parameters("@parAcvNo1").Value = parAcvNo1
           .Parameters("@paracmNo2").Value = parAcmNo2
           .Parameters("@parAcvNo2").Value = parAcvNo2
           .Parameters("@paracvSubNo").Value = paracvSubNo
           .Parameters("@paracpPayNo1").Value = parAcpPayNo1
           .Parameters("@paracvSubNo1").Value = parAcvSubNo1
           ' Each text field becomes NULL when Nothing or "", so leaving an optional argument out
           ' clears that column.
           .Parameters("@paracvPlanCode").Value = IIf((parAcvPlanCode & "") = "", System.DBNull.Value, parAcvPlanCode)
           .Parameters("@paracvOutlayYear").Value = IIf((parAcvOutlayYear & "") = "", SqlTypes.SqlInt16.Null, parAcvOutlayYear)
           .Parameters("@paracvOutlayCode").Value = IIf((parAcvOutlayCode & "") = "", System.DBNull.Value, parAcvOutlayCode)
           .Parameters("@paracvBgtSourceCode").Value = IIf((parAcvBgtSourceCode & "") = "", System.DBNull.Value, parAcvBgtSourceCode)
           .Parameters("@paracvAccKind").Value = IIf((parAcvAccKind & "") = "", System.DBNull.Value, parAcvAccKind)
           .Parameters("@paracvBizCode").Value = IIf((parAcvBizCode & "") = "", System.DBNull.Value, parAcvBizCode)
           ' The pre-pay flag is reduced to "0" or "1" as on insert, and an omitted flag writes
           ' "0".
           .Parameters("@paracvPrePayFlag").Value = IIf((parAcvPrePayFlag & "") = "1", "1", "0")
           ' Zero money is written as NULL. Passing 0, or leaving the amount out, clears the
           ' stored amount instead of setting it to 0.
           .Parameters("@paracvMoney").Value = IIf(Val(parAcvMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvMoney)
           .Parameters("@paracvMemo").Value = IIf((parAcvMemo & "") = "", System.DBNull.Value, parAcvMemo)
           .Parameters("@paracvRePayNo").Value = IIf((parAcvRePayNo & "") = "", System.DBNull.Value, parAcvRePayNo)
           .Parameters("@paracvFinalKind").Value = IIf((parAcvFinalKind & "") = "", System.DBNull.Value, parAcvFinalKind)
           .Parameters("@paracvFinalDate").Value = IIf((parAcvFinalDate & "") = "", System.DBNull.Value, parAcvFinalDate)
           .Parameters("@paracvAdjustMoney").Value = IIf(Val(parAcvAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcvAdjustMoney))
           ' Bound as given. Because the Where clause uses plain equality, 0 matches only rows
           ' that were stored with acmNoPrv 0.
           .Parameters("@paracmNoPrv").Value = paracmNoPrv
           .Parameters("@parInspect").Value = IIf((parInspect & "") = "", System.DBNull.Value, parInspect)
           .Parameters("@paracvTranID").Value = IIf((parAcvTranID & "") = "", System.DBNull.Value, parAcvTranID)
           .Parameters("@paracvTranBNo").Value = IIf((parAcvTranBNo & "") = "", System.DBNull.Value, parAcvTranBNo)
           .Parameters("@paracvTranDTime").Value = IIf((parAcvTranDTime & "") = "", System.DBNull.Value, parAcvTranDTime)
           .Parameters("@paracvTranUser").Value = IIf((parAcvTranUser & "") = "", System.DBNull.Value, parAcvTranUser)
           .Parameters("@paracvExchNo").Value = IIf((parAcvExchNo & "") = "", System.DBNull.Value, parAcvExchNo)
           .Parameters("@paracvTranID1").Value = IIf((parAcvTranID1 & "") = "", System.DBNull.Value, parAcvTranID1)
           .Parameters("@paracvExchNo1").Value = IIf((parAcvExchNo1 & "") = "", System.DBNull.Value, parAcvExchNo1)
           ' Visa money follows the zero-to-NULL rule: 0 becomes NULL and 80 becomes 80.
           .Parameters("@paracvVisaMoney").Value = IIf(Val(parAcvVisaMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvVisaMoney)
           ' No argument carries acvDateMemo; the inserts leave it NULL, and so does the edit.
           .Parameters("@paracvDateMemo").Value = System.DBNull.Value
           ' Both pass amounts follow the same rule, so an omitted pass amount clears the column.
           .Parameters("@paracvPassMoney").Value = IIf(Val(parAcvPassMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvPassMoney)
           .Parameters("@paracvPassAdjustMoney").Value = IIf(Val(parAcvPassAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)


           ' All the work that can fail sits inside Try, so an owned transaction is always either
           ' committed or rolled back.
           Try
               .CommandText = sqlstr
               ' The update runs through MsDbFun.GetDbVal, as in EditActPay1Data. Its return value
               ' is ignored, and only an exception signals failure.
               MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
               ' Clearing on success leaves the command empty for the next call, which matters for
               ' the methods that add parameters without clearing first.
               .Parameters.Clear()
               If isOwnTrans Then
                   parTrans.Commit()
               End If
           Catch ex As Exception
               ' An owned failure is rolled back and shown but not rethrown, so execution
               ' continues in the caller as if the call had returned.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
           Finally
               ' The owned command and connection are released on both paths.
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
   End Sub
   ''' <summary>
   ''' Inserts one actPayVisa1GBA row with the key numbers, acmNoPrv and a subset of the visa
   ''' columns, and returns "Y" or "N". Unlike the actPayVisa1 inserts, it binds every value exactly
   ''' as passed: there is no blank-to-NULL or zero-to-NULL mapping, and the pre-pay flag is not
   ''' reduced to "0" or "1".
   ''' </summary>
   Public Shared Function InsertPayVisa1GBAData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                                          ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer,
                                          ByVal parAcvNo2 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                          ByVal parAcvSubNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer,
                                          ByVal parAcmNoPrv As Integer, Optional ByVal parAcvPlanCode As String = Nothing,
                                          Optional ByVal parAcvOutlayYear As String = Nothing, Optional ByVal parAcvOutlayCode As String = Nothing,
                                          Optional ByVal parAcvBgtSourceCode As String = Nothing, Optional ByVal parAcvAccKind As String = Nothing,
                                          Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                          Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, _
                                          Optional ByVal parCn As SqlConnection = Nothing) As String

       ' Same ownership test: True means this method commits or rolls back the insert and then
       ' disposes.
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       With parSqlCm
           ' Nineteen columns, paired by position with the Values list. They are the key numbers,
           ' plan, outlay year and code, budget source, account kind, pre-pay flag and acmNoPrv.
           .CommandText = " Insert Into actPayVisa1GBA ( " & _
                         " acmYear, acmNo, acpPayYear, acpPayNo, acvNo " & _
                         " , acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo " & _
                         " , acpPayNo1, acvSubNo1 " & _
                         " , acvPlanCode, acvOutlayYear, acvOutlayCode " & _
                         " , acvBgtSourceCode, acvAccKind, acvPrePayFlag" & _
                         " , acmNoPrv " & _
                         " ) Values ( " & _
                         " @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracvNo " & _
                         " , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2, @paracvSubNo " & _
                         " , @paracpPayNo1, @paracvSubNo1 " & _
                         " , @paracvPlanCode, @paracvOutlayYear, @paracvOutlayCode " & _
                         " , @paracvBgtSourceCode, @paracvAccKind, @paracvPrePayFlag" & _
                         " , @parAcmNoPrv " & _
                         " )"

           ' Parameters are added without clearing the list first, so the command must arrive
           ' empty. The methods here clear it after every successful run.
           With .Parameters
               .Add(New SqlParameter("@paracmYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracmNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayYear", SqlDbType.Int))
               .Add(New SqlParameter("@paracpPayNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracvNo", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo1", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracmNo2", SqlDbType.Int))
               .Add(New SqlParameter("@parAcvNo2", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracpPayNo1", SqlDbType.Int))
               .Add(New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvPlanCode", SqlDbType.VarChar))
               ' acvOutlayYear is declared SmallInt, but the argument is a string in this method.
               ' The text is converted when the command runs, so a value that is not a number in
               ' the SmallInt range fails there.
               .Add(New SqlParameter("@paracvOutlayYear", SqlDbType.SmallInt))
               .Add(New SqlParameter("@paracvOutlayCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvBgtSourceCode", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvAccKind", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracvPrePayFlag", SqlDbType.VarChar))
               .Add(New SqlParameter("@paracmNoPrv", SqlDbType.Int))
           End With
           ' Key numbers are assigned as given, and 0 is stored as 0.
           .Parameters("@paracmYear").Value = parAcmYear
           .Parameters("@paracmNo").Value = parAcmNo
           .Parameters("@paracpPayYear").Value = parAcpPayYear
           .Parameters("@paracpPayNo").Value = parAcpPayNo
           .Parameters("@paracvNo").Value = parAcvNo
           .Parameters("@paracmNo1").Value = parAcmNo1
           .Parameters("@parAcvNo1").Value = parAcvNo1
           .Parameters("@paracmNo2").Value = parAcmNo2
           .Parameters("@parAcvNo2").Value = parAcvNo2
           .Parameters("@paracvSubNo").Value = parAcvSubNo
           .Parameters("@paracpPayNo1").Value = parAcpPayNo1
           .Parameters("@paracvSubNo1").Value = parAcvSubNo1
           ' Strings are assigned exactly as they arrive, with no blank-to-NULL step.
           .Parameters("@paracvPlanCode").Value = parAcvPlanCode
           ' The outlay year string is converted to SmallInt only when the command executes.
           .Parameters("@paracvOutlayYear").Value = parAcvOutlayYear
           .Parameters("@paracvOutlayCode").Value = parAcvOutlayCode
           .Parameters("@paracvBgtSourceCode").Value = parAcvBgtSourceCode
           .Parameters("@paracvAccKind").Value = parAcvAccKind
           ' The pre-pay flag is stored as passed rather than reduced to "0" or "1" as in
           ' actPayVisa1.
           .Parameters("@paracvPrePayFlag").Value = parAcvPrePayFlag
           .Parameters("@paracmNoPrv").Value = parAcmNoPrv

           Try
               ' The insert runs here. Any error, including a failed conversion of a string value,
               ' takes the Catch path.
               .ExecuteNonQuery()
               parSqlCm.Parameters.Clear()

               If isOwnTrans Then
                   parTrans.Commit()
               End If
               Return "Y"
           Catch ex As Exception
               ' With an owned transaction, the method rolls back, shows the message and returns
               ' "N". Otherwise it rethrows.
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               Return "N"
           Finally
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
   End Function

   ''' <summary>
   ''' Deletes every actPayVisa1GBA row under one pay key, using the same acmNoPrv-or-acmNo rule as
   ''' DeleteActPayVisa1Data, and returns "Y" or "N". No matching rows still returns "Y".
   ''' </summary>
   Public Shared Function DeleteActPayVisa1GBAData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                                   ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                                   Optional ByVal parAcmNo1 As Integer = -1, Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                                   Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String
       Dim isOwnTrans As Boolean = CheckConnection(parSqlCm, parTrans, parCn)

       With parSqlCm
           ' The same IsNull filter applies: rows with acmNoPrv set are matched on it, and all
           ' others on acmNo. For example, acmNo 7 with acmNoPrv 3 is removed by parAcmNo 3.
           .CommandText = " Delete From actPayVisa1GBA Where acmYear = @paracmYear and IsNull(acmNoPrv, acmNo)=@paracmNo  " & vbCrLf & _
                          " And acpPayYear=@paracpPayYear and acpPayNo=@paracpPayNo And acpPayNo1=@parAcpPayNo1"

           ' Parameters are added without clearing first, so the command must arrive with an empty
           ' parameter list.
           With .Parameters
               .Add(New SqlParameter("@paracmYear", parAcmYear))
               .Add(New SqlParameter("@paracmNo", parAcmNo))
               .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
               .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
               .Add(New SqlParameter("@paracpPayNo1", parAcpPayNo1))
           End With
           Try
               ' Any row count, zero included, counts as success. Clearing afterwards leaves the
               ' command ready for the next call.
               .ExecuteNonQuery()
               .Parameters.Clear()
               If isOwnTrans Then
                   parTrans.Commit()
               End If
               Return "Y"
           Catch ex As Exception
               If isOwnTrans Then
                   parTrans.Rollback()
                   Show(ex.Message)
               Else
                   Throw ex
               End If
               Return "N"
           Finally
               If isOwnTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
   End Function
End Class
