' Updates or deletes rows of the actMainProd table, each row picked out by the four-part key
' acmYear, acmNo, acmNo1, acmNo2. Both functions take the same path: build a parameterized
' statement, let BaseFun.ChecMSDbCon settle which command, transaction and connection to use, bind
' the parameters, execute, and then either finish the transaction themselves or leave it to the
' caller. The Boolean returned by ChecMSDbCon decides who finishes it. When it is True, the
' function commits or rolls back, disposes the command and closes the connection. When it is
' False, the caller's transaction stays open and any error is rethrown to the caller.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports ToolsFun

Partial Public Class BaseAct

    ''' <summary>
    ''' 更新反賄選主表產品明細
    ''' </summary>
    ''' <returns>Y:成功 N:失敗</returns>
    ''' <remarks>他類更新</remarks>
    Public Shared Function EditActMainProdData(ByVal parAcmYear As Integer _
                                        , ByVal parAcmNo As Integer _
                                        , Optional ByVal parAcmNo1 As Integer = 0 _
                                        , Optional ByVal parAcmNo2 As Integer = 0 _
                                        , Optional ByVal parAcmProdAssFlag As String = Nothing _
                                        , Optional ByVal parAcmProdAssDate As String = Nothing _
                                        , Optional ByVal parAcmProdAssDTime As Boolean = Nothing _
                                        , Optional ByVal parAcmProdAssUser As String = Nothing _
                                        , Optional ByVal parAcmProdCaseKind As String = Nothing _
                                        , Optional ByVal parAcmProdChkFlag As String = Nothing _
                                        , Optional ByVal parAcmProdChkDTime As Boolean = Nothing _
                                        , Optional ByVal parAcmProdChkUser As String = Nothing _
                                        , Optional ByVal parAcmProdCaseFlag As String = Nothing _
                                        , Optional ByVal parAcmProdCaseDTime As Boolean = Nothing _
                                        , Optional ByVal parAcmProdCaseUser As String = Nothing _
                                        , Optional ByVal parAcmProdCaseNum As String = Nothing _
                                        , Optional ByVal parAcmProdCaseName As String = Nothing _
                                        , Optional ByVal parAcmProdCaseDate As String = Nothing _
                                        , Optional ByVal parAcmProdCaseVDate As String = Nothing _
                                        , Optional ByVal parAcmProdCaseSDate As String = Nothing _
                                        , Optional ByVal parAcmProdCaseEDate As String = Nothing _
                                        , Optional ByVal parAcmProdFactory As String = Nothing _
                                        , Optional ByVal parAcmProdFactory1 As String = Nothing _
                                        , Optional ByVal parAcmProdFactory2 As String = Nothing _
                                        , Optional ByVal parAcmProdFactory3 As String = Nothing _
                                        , Optional ByVal parAcmProdChkDate As String = Nothing _
                                        , Optional ByVal parAcmProdMoney As Double = Nothing _
                                          , Optional ByVal parAcmProdMemo As String = Nothing _
                                        , Optional ByVal parAcmProdMoney1 As Double = Nothing _
                                        , Optional ByVal parAcmProdMoney2 As Double = Nothing _
                                        , Optional ByVal parAcmProdMoney3 As Double = Nothing _
                                        , Optional ByVal parAcmProdQry As Double = Nothing _
                                        , Optional ByVal parAcmProdSubMemo As String = Nothing _
                                        , Optional ByVal parAcmProdMethod As String = Nothing _
                                        , Optional ByVal parAcmProdResult As String = Nothing _
                                        , Optional ByVal parSqlCm As SqlCommand = Nothing _
                                        , Optional ByVal parTrans As SqlTransaction = Nothing _
                                        , Optional ByVal parCn As SqlConnection = Nothing _
                                        ) As String

        '更新
        Dim resMsg As String
        ' The WHERE clause matches on all four key parts, and acmNo1 and acmNo2 default to 0. A
        ' call that omits them therefore updates only the row whose last two key parts are 0, not
        ' every row under the same acmYear and acmNo.
        Dim sql As String
        ' Every listed column is overwritten on each call, so any optional argument the caller
        ' leaves out clears that column to NULL. Pass the current value of each field that must be
        ' kept. The money, quantity, memo and sub-memo columns are the exception: when their
        ' argument is left out they keep their stored value.
        sql = " Update actMainProd Set " & vbCrLf _
                          & "  acmProdAssFlag = @paracmProdAssFlag " & vbCrLf _
                          & " , acmProdAssDate = @paracmProdAssDate , acmProdAssDTime = @paracmProdAssDTime " & vbCrLf _
                          & " , acmProdAssUser = @paracmProdAssUser , acmProdCaseKind = @paracmProdCaseKind " & vbCrLf _
                          & " , acmProdChkFlag = @paracmProdChkFlag , acmProdChkDTime = @paracmProdChkDTime " & vbCrLf _
                          & " , acmProdChkUser = @paracmProdChkUser , acmProdCaseFlag = @paracmProdCaseFlag " & vbCrLf _
                          & " , acmProdCaseDTime = @paracmProdCaseDTime , acmProdCaseUser = @paracmProdCaseUser " & vbCrLf _
                          & " , acmProdCaseNum = @paracmProdCaseNum , acmProdCaseName = @paracmProdCaseName " & vbCrLf _
                          & " , acmProdCaseDate = @paracmProdCaseDate , acmProdCaseVDate = @paracmProdCaseVDate " & vbCrLf _
                          & " , acmProdCaseSDate = @paracmProdCaseSDate , acmProdCaseEDate = @paracmProdCaseEDate " & vbCrLf _
                          & " , acmProdFactory = @paracmProdFactory , acmProdFactory1 = @paracmProdFactory1 " & vbCrLf _
                          & " , acmProdFactory2 = @paracmProdFactory2 , acmProdFactory3 = @paracmProdFactory3 " & vbCrLf _
                          & " , acmProdChkDate = @paracmProdChkDate " & vbCrLf _
                          & " , acmProdMoney = COALESCE(@parAcmProdMoney, acmProdMoney) , acmProdMemo = COALESCE(@parAcmProdMemo, acmProdMemo) " & vbCrLf _
                          & " , acmProdMoney1 = COALESCE(@parAcmProdMoney1, acmProdMoney1) , acmProdMoney2 = COALESCE(@parAcmProdMoney2, acmProdMoney2) " & vbCrLf _
                          & " , acmProdMoney3 = COALESCE(@parAcmProdMoney3, acmProdMoney3) , acmProdQry = COALESCE(@parAcmProdQry, acmProdQry) " & vbCrLf _
                          & " , acmProdSubMemo = COALESCE(@parAcmProdSubMemo, acmProdSubMemo) " & vbCrLf _
                          & "  , acmProdMethod=@parAcmProdMethod , acmProdResult=@parAcmProdResult " & vbCrLf _
                          & " Where 1=1 " & vbCrLf _
                          & " And acmYear = @paracmYear And acmNo = @paracmNo " & vbCrLf _
                          & " And acmNo1 = @paracmNo1 And acmNo2=@parAcmNo2 "
        'end sql
        Dim parTransChk As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' Parameters are added to whatever command is in parSqlCm after ChecMSDbCon, so its
        ' parameter collection must not already hold these names. The Clear that follows each
        ' successful execute in both functions keeps a shared command ready for its next
        ' statement.
        With parSqlCm
            .CommandText = sql
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                ' For text columns, concatenating with "" turns Nothing into an empty string. Both
                ' an omitted argument and "" are therefore written as NULL, while a single space
                ' is not empty and is stored as given.
                .Add(New SqlParameter("@paracmProdAssFlag", IIf(parAcmProdAssFlag & "" = "", DBNull.Value, parAcmProdAssFlag)))
                ' Each date argument goes through WebDateFun.StrToDate first, and only the
                ' converted result is tested. An empty result sends NULL; otherwise the converted
                ' string is sent.
                Dim strDate As String = WebDateFun.StrToDate(parAcmProdAssDate, 0)
                .Add(New SqlParameter("@paracmProdAssDate", IIf(strDate & "" = "", DBNull.Value, strDate)))
                ' The DTime columns take a Boolean, not a value. True stamps the column with Now,
                ' the clock of the process running this code. False, which is also what an omitted
                ' Boolean defaults to, writes NULL, so leaving the flag out erases an existing
                ' timestamp.
                .Add(New SqlParameter("@paracmProdAssDTime", IIf(parAcmProdAssDTime, Now, DBNull.Value)))
                .Add(New SqlParameter("@paracmProdAssUser", IIf(parAcmProdAssUser & "" = "", DBNull.Value, parAcmProdAssUser)))
                .Add(New SqlParameter("@paracmProdCaseKind", IIf(parAcmProdCaseKind & "" = "", DBNull.Value, parAcmProdCaseKind)))
                .Add(New SqlParameter("@paracmProdChkFlag", IIf(parAcmProdChkFlag & "" = "", DBNull.Value, parAcmProdChkFlag)))
                .Add(New SqlParameter("@paracmProdChkDTime", IIf(parAcmProdChkDTime, Now, DBNull.Value)))
                .Add(New SqlParameter("@paracmProdChkUser", IIf(parAcmProdChkUser & "" = "", DBNull.Value, parAcmProdChkUser)))
                .Add(New SqlParameter("@paracmProdCaseFlag", IIf(parAcmProdCaseFlag & "" = "", DBNull.Value, parAcmProdCaseFlag)))
                .Add(New SqlParameter("@paracmProdCaseDTime", IIf(parAcmProdCaseDTime, Now, DBNull.Value)))
                .Add(New SqlParameter("@paracmProdCaseUser", IIf(parAcmProdCaseUser & "" = "", DBNull.Value, parAcmProdCaseUser)))
                .Add(New SqlParameter("@paracmProdCaseNum", IIf(parAcmProdCaseNum & "" = "", DBNull.Value, parAcmProdCaseNum)))
                .Add(New SqlParameter("@paracmProdCaseName", IIf(parAcmProdCaseName & "" = "", DBNull.Value, parAcmProdCaseName)))
                strDate = WebDateFun.StrToDate(parAcmProdCaseDate, 0)
                .Add(New SqlParameter("@paracmProdCaseDate", IIf(strDate & "" = "", DBNull.Value, strDate)))
                strDate = WebDateFun.StrToDate(parAcmProdCaseVDate, 0)
                .Add(New SqlParameter("@paracmProdCaseVDate", IIf(strDate & "" = "", DBNull.Value, strDate)))
                strDate = WebDateFun.StrToDate(parAcmProdCaseSDate, 0)
                .Add(New SqlParameter("@paracmProdCaseSDate", IIf(strDate & "" = "", DBNull.Value, strDate)))
                strDate = WebDateFun.StrToDate(parAcmProdCaseEDate, 0)
                .Add(New SqlParameter("@paracmProdCaseEDate", IIf(strDate & "" = "", DBNull.Value, strDate)))
                .Add(New SqlParameter("@paracmProdFactory", IIf(parAcmProdFactory & "" = "", DBNull.Value, parAcmProdFactory)))
                .Add(New SqlParameter("@paracmProdFactory1", IIf(parAcmProdFactory1 & "" = "", DBNull.Value, parAcmProdFactory1)))
                .Add(New SqlParameter("@paracmProdFactory2", IIf(parAcmProdFactory2 & "" = "", DBNull.Value, parAcmProdFactory2)))
                .Add(New SqlParameter("@paracmProdFactory3", IIf(parAcmProdFactory3 & "" = "", DBNull.Value, parAcmProdFactory3)))
                strDate = WebDateFun.StrToDate(parAcmProdChkDate, 0)
                .Add(New SqlParameter("@paracmProdChkDate", IIf(strDate & "" = "", DBNull.Value, strDate)))
                ' Money and quantity use a positive test: Val of the number's string form must be
                ' greater than 0. An omitted Double is 0, so it becomes a typed null and COALESCE
                ' keeps the stored amount. Passing 1500 writes 1500, but passing 0 or -20 also
                ' keeps the old amount, so this call cannot set these columns to zero or a
                ' negative value.
                .Add(New SqlParameter("@parAcmProdMoney", IIf(Val(parAcmProdMoney & "") > 0, parAcmProdMoney, SqlMoney.Null)))
                ' Memo follows the same empty-to-NULL rule as the other text fields. Because its
                ' SET uses COALESCE, an empty string keeps the stored text as well, so this call
                ' cannot blank an existing memo.
                .Add(New SqlParameter("@parAcmProdMemo", IIf(parAcmProdMemo & "" = "", DBNull.Value, parAcmProdMemo)))
                .Add(New SqlParameter("@parAcmProdMoney1", IIf(Val(parAcmProdMoney1 & "") > 0, parAcmProdMoney1, SqlMoney.Null)))
                .Add(New SqlParameter("@parAcmProdMoney2", IIf(Val(parAcmProdMoney2 & "") > 0, parAcmProdMoney2, SqlMoney.Null)))
                .Add(New SqlParameter("@parAcmProdMoney3", IIf(Val(parAcmProdMoney3 & "") > 0, parAcmProdMoney3, SqlMoney.Null)))
                ' Quantity uses SqlDouble.Null rather than SqlMoney.Null, so its null parameter is
                ' typed as a floating-point value. The keep-on-null behaviour through COALESCE is
                ' the same as for the money columns.
                .Add(New SqlParameter("@parAcmProdQry", IIf(Val(parAcmProdQry & "") > 0, parAcmProdQry, SqlDouble.Null)))
                .Add(New SqlParameter("@parAcmProdSubMemo", IIf(parAcmProdSubMemo & "" = "", DBNull.Value, parAcmProdSubMemo)))
                .Add(New SqlParameter("@parAcmProdMethod", IIf(parAcmProdMethod & "" = "", DBNull.Value, parAcmProdMethod)))
                .Add(New SqlParameter("@parAcmProdResult", IIf(parAcmProdResult & "" = "", DBNull.Value, parAcmProdResult)))

            End With '.parameters  
        End With 'parSqlCm
        Try
            With parSqlCm
                .CommandText = sql
                ' The affected-row count from ExecuteNonQuery is discarded. "Y" therefore means
                ' only that the statement ran without an exception, and a key that matches no row
                ' still returns "Y".
                .ExecuteNonQuery()
                ' Clearing the parameters after a successful run lets a caller reuse the same
                ' command object for its next statement inside one shared transaction.
                .Parameters.Clear()
                ' Commit happens only when this function owns the transaction. With a
                ' caller-supplied transaction, the change stays uncommitted until the caller
                ' commits it.
                If parTransChk = True Then parTrans.Commit()
            End With 'parSqlCm  

            resMsg = "Y"

        Catch ex As Exception
            ' Error handling splits on ownership. An owned transaction is rolled back, the message
            ' goes to WebMsgFun.Show and "N" is returned. With a caller's transaction the
            ' exception propagates instead, so that caller never receives "N" and must roll back
            ' its own transaction.
            If parTransChk = True Then
                parTrans.Rollback()
                Call WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            resMsg = "N"
        Finally
            ' Cleanup runs on success and failure alike, but only for owned objects, so a caller's
            ' command and connection stay open for further statements. parTrans itself is not
            ' disposed here.
            If parTransChk = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        Return resMsg
    End Function
    ''' <summary>
    ''' 刪除反賄選主表產品明細
    ''' </summary>
    ''' <returns>Y:成功 N:失敗</returns>
    ''' <remarks>刪除</remarks>
    Public Shared Function DeleteActMainProdData(ByVal parAcmYear As Integer _
                                        , ByVal parAcmNo As Integer _
                                        , Optional ByVal parAcmNo1 As Integer = 0 _
                                        , Optional ByVal parAcmNo2 As Integer = 0 _
                                        , Optional ByVal parSqlCm As SqlCommand = Nothing _
                                        , Optional ByVal parTrans As SqlTransaction = Nothing _
                                        , Optional ByVal parCn As SqlConnection = Nothing _
                                        ) As String

        '刪除
        Dim resMsg As String
        ' Deletes by the same four-part key that EditActMainProdData updates, with the same
        ' ownership, commit and error rules.
        Dim sql As String
        ' Because acmNo1 and acmNo2 default to 0, passing only an acmYear and acmNo 5 removes just
        ' the row with acmNo 5 and both sub-numbers 0. Rows under acmNo 5 with other sub-numbers
        ' stay in place.
        sql = " Delete From  actMainProd    " & vbCrLf _
                                          & "                                          Where 1=1 " & vbCrLf _
                                          & "                                          And acmYear = @paracmYear And acmNo = @paracmNo " & vbCrLf _
                                          & "                                          And acmNo1 = @paracmNo1 " & vbCrLf _
                                          & "                                          And acmNo2=@parAcmNo2 " & vbCrLf _
                                          & ""
        'end sql
        Dim parTransChk As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = sql
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
            End With '.parameters  
        End With 'parSqlCm
        Try
            With parSqlCm
                .CommandText = sql
                ' As in the update, the affected-row count is ignored. Deleting a key that is
                ' already gone reports "Y" again.
                .ExecuteNonQuery()
                .Parameters.Clear()
                If parTransChk = True Then parTrans.Commit()
            End With 'parSqlCm  

            resMsg = "Y"

        Catch ex As Exception
            ' This is the same split as in the update. An owned transaction is rolled back, the
            ' message is shown and "N" is returned; otherwise the exception is rethrown and no "N"
            ' is returned.
            If parTransChk = True Then
                parTrans.Rollback()
                Call WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            resMsg = "N"
        Finally
            If parTransChk = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        ' The result is only "Y" or "N". Callers that pass their own transaction get "Y" or an
        ' exception, never "N".
        Return resMsg
    End Function
End Class
