' Deletes accounting rows by key: detail rows from a table that defaults to actVisa1, and main
' rows from actMain1. Both methods take an optional command, transaction and connection, and pass
' them to BaseFun.ChecMSDbCon. The flag it returns decides who owns them. When the flag is set,
' the method commits or rolls back itself, then disposes the command and closes the connection.
' Otherwise it leaves all three to the caller and rethrows any error.
Partial Public Class BaseAct


#Region "Update"

#Region "DeleteAct "
   Public Shared Function DeleteActVisa1Data(parAcmYear As Integer, parAcmNoPrv As Integer, _
                                        parAcmNo1 As Integer, Optional parAcvNo1 As Integer = 0, _
                                         Optional parAcmNo As Integer = 0, Optional parAcvNo As Integer = 0, _
                                         Optional parTableName As String = "actVisa1", _
                                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                        Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing, _
                                         Optional parCn As SqlClient.SqlConnection = Nothing) As String
       Dim errMsg As String = ""
       ' True means this method commits or rolls back parTrans and releases parSqlCm and parCn.
       ' False means the caller does.
       Dim lsCallTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

       ' Year and prior number are the minimum key; without both, nothing runs and an exception is
       ' thrown.
       If parAcmYear > 0 And parAcmNoPrv > 0 Then
           Dim CommText As String
           ' IsNull(acmNoPrv, acmNo) lets rows with no prior number match on their own acmNo. The
           ' table name is joined into the text as given.
           CommText = " Delete From " & parTableName & _
                      "  Where acmYear = @paracmYear " & _
                      "And  IsNull(acmNoPrv, acmNo)=@paracmNoPrv  And acmNo1=@paracmNo1"
           ' A value of zero or less leaves its filter out. With parAcmNo = 0 and parAcvNo = 0,
           ' every row matching year, prior number and acmNo1 is deleted.
           If parAcmNo > 0 Then
               CommText = CommText & " And acmNo=@paracmNo "
           End If
           If parAcvNo > 0 Then
               CommText = CommText & " And acvNo=@parAcvNo "
           End If

           With parSqlCm
               .CommandText = CommText

               With .Parameters
                   .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                   .Add(New SqlClient.SqlParameter("@paracmNoPrv", parAcmNoPrv))
                   .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                   ' These parameters are added under the same tests as their WHERE clauses, so
                   ' each placeholder in the text has a value.
                   If parAcmNo > 0 Then
                       .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                   End If

                   If parAcvNo > 0 Then
                       .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                   End If
               End With

               Try
                   parSqlCm.CommandText = CommText

                   parSqlCm.ExecuteNonQuery()
                   ' Clearing lets the caller reuse the same command for its next statement
                   ' without duplicate parameter names.
                   parSqlCm.Parameters.Clear()

                   If lsCallTrans Then
                       parTrans.Commit()
                   End If

                   errMsg = "Y"
               Catch ex As Exception
                   ' In its own transaction the method rolls back, shows the message and returns
                   ' "N". Under the caller's transaction it rethrows so the caller can decide.
                   If lsCallTrans Then
                       parTrans.Rollback()
                       ToolsFun.WebMsgFun.Show(ex.Message)
                   Else
                       Throw ex
                   End If
                   errMsg = "N"
               Finally
                   If lsCallTrans Then
                       parSqlCm.Dispose()
                       parCn.Close()
                       parCn.Dispose()
                   End If
               End Try
           End With
       Else
           ' The rollback and release run before the throw, so an invalid key does not leave the
           ' method's own connection open.
           If lsCallTrans Then
               parTrans.Rollback()
               parSqlCm.Dispose()
               parCn.Close()
               parCn.Dispose()
           End If
           Throw New Exception("沒有Key值可以刪除。")
       End If
       Return errMsg
   End Function

   ''' <summary>
   ''' Stamps actMain1 with the modify time and user, then deletes the same key in one batch. It
   ''' returns "Y", "N" or rethrows under the same ownership rules as DeleteActVisa1Data.
   ''' </summary>
   Public Shared Function DeleteActMain1Data(parAcmYear As Integer, parAcmNo As Integer, _
                                              parAcmNo1 As Integer, _
                                         Optional parUserName As String = Nothing, _
                                         Optional parAcvNo As Integer = 0, _
                                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                         Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing, _
                                         Optional parCn As SqlClient.SqlConnection = Nothing) As String
       Dim errMsg As String = ""
       Dim lsCallTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
       Dim CommText As String

       '先記錄刪除人日期
       CommText = " Update actMain1 set acmModifyDTime=@paracmModifyDTime, acmModifyUser=@paracmModifyUser " & _
             " Where acmYear = @paracmYear and acmNo=@paracmNo  And acmNo1=@paracmNo1 "


       ' Both statements share the three key parameters and run in a single ExecuteNonQuery.
       CommText = CommText & "; " & "Delete From actMain1 " & _
                      " Where acmYear = @paracmYear and acmNo  =@paracmNo And acmNo1=@paracmNo1  "

       With parSqlCm
           .CommandText = CommText

           With .Parameters
               .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
               .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
               .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
               .Add(New SqlClient.SqlParameter("@paracmModifyDTime", Date.Now))
               ' In VB, Nothing = "" is True, so both an omitted and an empty user name store NULL
               ' in acmModifyUser.
               .Add(New SqlClient.SqlParameter("@paracmModifyUser", IIf(parUserName = "", DBNull.Value, parUserName)))
           End With

           Try

               parSqlCm.ExecuteNonQuery()
               parSqlCm.Parameters.Clear()

               If lsCallTrans Then
                   parTrans.Commit()
               End If

               errMsg = "Y"
           Catch ex As Exception
               If lsCallTrans Then
                   parTrans.Rollback()
                   ToolsFun.WebMsgFun.Show(ex.Message)
               Else
                   Throw ex
               End If
               errMsg = "N"
           Finally
               If lsCallTrans Then
                   parSqlCm.Dispose()
                   parCn.Close()
                   parCn.Dispose()
               End If
           End Try
       End With
       Return errMsg
   End Function

#End Region

#End Region

End Class
