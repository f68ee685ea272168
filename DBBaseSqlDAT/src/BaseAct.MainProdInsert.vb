' Inserts one row into the actMainProd table from a long list of optional values and reports
' success as "Y" or "N". Before binding, each argument is normalised: empty text becomes DBNull,
' date strings pass through StrToDate, money and quantity values of zero or less become typed SQL
' nulls, and two Boolean switches turn into the current time or null. BaseFun.ChecMSDbCon runs
' before the parameters are bound, and its result decides who owns the command, transaction and
' connection. When it returns True, this method commits or rolls back, shows any error and
' disposes everything itself; otherwise it leaves the transaction to the caller and rethrows
' failures.
Imports MyDBTools.DBTools
Imports ToolsFun
Imports MyDBTools

Partial Public Class BaseAct

    ''' <summary>
    ''' Only the year and number are required; acmNo1 and acmNo2 default to 0 and are stored as 0,
    ''' not null. acmProdChkDTime and acmProdCaseDTime are Booleans that ask for a current timestamp
    ''' rather than carrying a time. Returns "Y" after the insert, and "N" only when it owns the
    ''' connection and the insert fails.
    ''' </summary>
    Public Shared Function InsertActMainProdData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                                 Optional parAcmNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0,
                                                 Optional parAcmProdAssFlag As String = Nothing, Optional parAcmProdAssDate As String = Nothing,
                                                 Optional parAcmProdAssDTime As String = Nothing,
                                                 Optional parAcmProdAssUser As String = Nothing, Optional parAcmProdCaseKind As String = Nothing,
                                                 Optional parAcmProdChkFlag As String = Nothing,
                                                 Optional parAcmProdChkDTime As Boolean = False, Optional parAcmProdChkUser As String = Nothing,
                                                 Optional parAcmProdCaseFlag As String = Nothing,
                                                 Optional parAcmProdCaseDTime As Boolean = False,
                                                 Optional parAcmProdCaseUser As String = Nothing, Optional parAcmProdCaseNum As String = Nothing,
                                                 Optional parAcmProdCaseName As String = Nothing, Optional parAcmProdCaseDate As String = Nothing,
                                                 Optional parAcmProdCaseVDate As String = Nothing, Optional parAcmProdCaseSDate As String = Nothing, Optional parAcmProdCaseEDate As String = Nothing,
                                                 Optional parAcmProdFactory As String = Nothing, Optional parAcmProdFactory1 As String = Nothing, Optional parAcmProdFactory2 As String = Nothing, Optional parAcmProdFactory3 As String = Nothing,
                                                 Optional parAcmProdChkDate As String = Nothing,
                                                 Optional parAcmProdMoney As Double = 0, Optional parAcmProdMemo As String = Nothing,
                                                 Optional parAcmProdMoney1 As Double = 0, Optional parAcmProdMoney2 As Double = 0, Optional parAcmProdMoney3 As Double = 0,
                                                 Optional parAcmProdQry As Double = 0, Optional parAcmProdSubMemo As String = Nothing,
                                                 Optional parAcmProdMethod As String = Nothing, Optional parAcmProdResult As String = Nothing,
                                                 Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing,
                                                 Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing,
                                                 Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String
        ' The column list and the Values list are matched by position, so adding a column means
        ' adding it in the same place in both lists and binding a parameter of the same name
        ' below.
        Dim vInsert As String =
                " Insert Into actMainProd ( " & vbCrLf &
                "   acmYear , acmNo , acmNo1 , acmNo2 " & vbCrLf &
                " , acmProdAssFlag , acmProdAssDate , acmProdAssDTime " & vbCrLf &
                " , acmProdAssUser , acmProdCaseKind , acmProdChkFlag " & vbCrLf &
                " , acmProdChkDTime , acmProdChkUser , acmProdCaseFlag " & vbCrLf &
                " , acmProdCaseDTime , acmProdCaseUser , acmProdCaseNum " & vbCrLf &
                " , acmProdCaseName , acmProdCaseDate , acmProdCaseVDate " & vbCrLf &
                " , acmProdCaseSDate , acmProdCaseEDate , acmProdFactory " & vbCrLf &
                " , acmProdFactory1 , acmProdFactory2 , acmProdFactory3 " & vbCrLf &
                " , acmProdChkDate " & vbCrLf &
                " , acmProdMoney, acmProdMemo  " & vbCrLf &
                " , acmProdMoney1, acmProdMoney2, acmProdMoney3  " & vbCrLf &
                " , acmProdQry, acmProdSubMemo  " & vbCrLf &
                " , acmProdMethod, acmProdResult " & vbCrLf &
                "        ) Values (" & vbCrLf &
                "   @paracmYear , @paracmNo , @paracmNo1 , @paracmNo2 " & vbCrLf &
                " , @paracmProdAssFlag , @paracmProdAssDate , @paracmProdAssDTime " & vbCrLf &
                " , @paracmProdAssUser , @paracmProdCaseKind , @paracmProdChkFlag " & vbCrLf &
                " , @paracmProdChkDTime , @paracmProdChkUser , @paracmProdCaseFlag " & vbCrLf &
                " , @paracmProdCaseDTime , @paracmProdCaseUser , @paracmProdCaseNum " & vbCrLf &
                " , @paracmProdCaseName , @paracmProdCaseDate , @paracmProdCaseVDate " & vbCrLf &
                " , @paracmProdCaseSDate , @paracmProdCaseEDate , @paracmProdFactory " & vbCrLf &
                " , @paracmProdFactory1 , @paracmProdFactory2 , @paracmProdFactory3 " & vbCrLf &
                " , @paracmProdChkDate " & vbCrLf &
                " , @paracmProdMoney, @paracmProdMemo  " & vbCrLf &
                " , @paracmProdMoney1, @paracmProdMoney2, @paracmProdMoney3  " & vbCrLf &
                " , @paracmProdQry, @paracmProdSubMemo  " & vbCrLf &
                " , @parAcmProdMethod, @parAcmProdResult " & vbCrLf &
                " )"
        ' The rest of the method uses parSqlCm, parTrans and parCn after this call, and a True
        ' result is what makes this method commit, roll back and dispose them itself.
        Dim vIsNewCn As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            .CommandText = vInsert
            With .Parameters

                ' Integer keys are bound as given, so an omitted acmNo1 or acmNo2 is written as 0.
                .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))

                ' Concatenating with "" turns Nothing into an empty string, so Nothing and "" both
                ' store DBNull, while any other text, including a space, is stored as is.
                .Add(New SqlClient.SqlParameter("@paracmProdAssFlag", IIf(parAcmProdAssFlag & "" = "", DBNull.Value, parAcmProdAssFlag)))
                ' vDate is reused for every date column below; each one is converted by StrToDate
                ' and stored as DBNull when the result is empty.
                Dim vDate As String = ToolsFun.WebDateFun.StrToDate(parAcmProdAssDate, 0)
                If vDate <> "" Then
                    .Add(New SqlClient.SqlParameter("@paracmProdAssDate", vDate))
                Else
                    .Add(New SqlClient.SqlParameter("@paracmProdAssDate", DBNull.Value))
                End If
                ' The assignment time is stored only when the flag is exactly "1". With flag "1"
                ' and no time given, it is stamped with DateTime.Now. With flag "1" and a time
                ' given, it goes through CDate. With any other flag, it is null even if a time was
                ' passed.
                If parAcmProdAssFlag & "" = "1" Then
                    If parAcmProdAssDTime & "" = "" Then
                        .Add(New SqlClient.SqlParameter("@paracmProdAssDTime", DateTime.Now))
                    Else
                        ' IIf evaluates both branches, so CDate always runs on this path; a string
                        ' it cannot parse throws here, before the Try block below.
                        .Add(New SqlClient.SqlParameter("@paracmProdAssDTime", IIf(parAcmProdAssDTime & "" = "", DBNull.Value, CDate(parAcmProdAssDTime))))
                    End If
                Else
                    .Add(New SqlClient.SqlParameter("@paracmProdAssDTime", DBNull.Value))
                End If
                .Add(New SqlClient.SqlParameter("@paracmProdAssUser", IIf(parAcmProdAssUser & "" = "", DBNull.Value, parAcmProdAssUser)))
                .Add(New SqlClient.SqlParameter("@paracmProdCaseKind", IIf(parAcmProdCaseKind & "" = "", DBNull.Value, parAcmProdCaseKind)))
                .Add(New SqlClient.SqlParameter("@paracmProdChkFlag", IIf(parAcmProdChkFlag & "" = "", DBNull.Value, parAcmProdChkFlag)))
                ' True stamps the check time with the application's current clock, and False
                ' stores null; no explicit time can be passed for this column.
                .Add(New SqlClient.SqlParameter("@paracmProdChkDTime", IIf(parAcmProdChkDTime, DateTime.Now, DBNull.Value)))
                .Add(New SqlClient.SqlParameter("@paracmProdChkUser", IIf(parAcmProdChkUser & "" = "", DBNull.Value, parAcmProdChkUser)))
                .Add(New SqlClient.SqlParameter("@paracmProdCaseFlag", IIf(parAcmProdCaseFlag & "" = "", DBNull.Value, parAcmProdCaseFlag)))
                ' Same rule as the check time: True means DateTime.Now and False means null.
                .Add(New SqlClient.SqlParameter("@paracmProdCaseDTime", IIf(parAcmProdCaseDTime, DateTime.Now, DBNull.Value)))
                .Add(New SqlClient.SqlParameter("@paracmProdCaseUser", IIf(parAcmProdCaseUser & "" = "", DBNull.Value, parAcmProdCaseUser)))
                .Add(New SqlClient.SqlParameter("@paracmProdCaseNum", IIf(parAcmProdCaseNum & "" = "", DBNull.Value, parAcmProdCaseNum)))
                .Add(New SqlClient.SqlParameter("@paracmProdCaseName", IIf(parAcmProdCaseName & "" = "", DBNull.Value, parAcmProdCaseName)))
                vDate = ToolsFun.WebDateFun.StrToDate(parAcmProdCaseDate, 0)
                .Add(New SqlClient.SqlParameter("@paracmProdCaseDate", IIf(vDate & "" = "", DBNull.Value, vDate)))
                vDate = ToolsFun.WebDateFun.StrToDate(parAcmProdCaseVDate, 0)
                .Add(New SqlClient.SqlParameter("@paracmProdCaseVDate", IIf(vDate & "" = "", DBNull.Value, vDate)))
                vDate = ToolsFun.WebDateFun.StrToDate(parAcmProdCaseSDate, 0)
                .Add(New SqlClient.SqlParameter("@paracmProdCaseSDate", IIf(vDate & "" = "", DBNull.Value, vDate)))
                vDate = ToolsFun.WebDateFun.StrToDate(parAcmProdCaseEDate, 0)
                .Add(New SqlClient.SqlParameter("@paracmProdCaseEDate", IIf(vDate & "" = "", DBNull.Value, vDate)))
                .Add(New SqlClient.SqlParameter("@paracmProdFactory", IIf(parAcmProdFactory & "" = "", DBNull.Value, parAcmProdFactory)))
                .Add(New SqlClient.SqlParameter("@paracmProdFactory1", IIf(parAcmProdFactory1 & "" = "", DBNull.Value, parAcmProdFactory1)))
                .Add(New SqlClient.SqlParameter("@paracmProdFactory2", IIf(parAcmProdFactory2 & "" = "", DBNull.Value, parAcmProdFactory2)))
                .Add(New SqlClient.SqlParameter("@paracmProdFactory3", IIf(parAcmProdFactory3 & "" = "", DBNull.Value, parAcmProdFactory3)))
                vDate = ToolsFun.WebDateFun.StrToDate(parAcmProdChkDate, 0)
                .Add(New SqlClient.SqlParameter("@paracmProdChkDate", IIf(vDate & "" = "", DBNull.Value, vDate)))
                ' The Double is turned into text and read back with Val, so only positive amounts
                ' are stored. For example, 1500.5 is kept, while 0 (the default) or -20 becomes
                ' SqlMoney.Null.
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney", IIf(Val(parAcmProdMoney & "") > 0, parAcmProdMoney, SqlTypes.SqlMoney.Null)))
                .Add(New SqlClient.SqlParameter("@parAcmProdMemo", IIf(parAcmProdMemo & "" = "", DBNull.Value, parAcmProdMemo)))
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney1", IIf(Val(parAcmProdMoney1 & "") > 0, parAcmProdMoney1, SqlTypes.SqlMoney.Null)))
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney2", IIf(Val(parAcmProdMoney2 & "") > 0, parAcmProdMoney2, SqlTypes.SqlMoney.Null)))
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney3", IIf(Val(parAcmProdMoney3 & "") > 0, parAcmProdMoney3, SqlTypes.SqlMoney.Null)))
                ' Same positive-only rule as the money columns, but a missing quantity is sent as
                ' SqlDouble.Null.
                .Add(New SqlClient.SqlParameter("@parAcmProdQry", IIf(Val(parAcmProdQry & "") > 0, parAcmProdQry, SqlTypes.SqlDouble.Null)))
                .Add(New SqlClient.SqlParameter("@parAcmProdSubMemo", IIf(parAcmProdSubMemo & "" = "", DBNull.Value, parAcmProdSubMemo)))
                .Add(New SqlClient.SqlParameter("@parAcmProdMethod", IIf(parAcmProdMethod & "" = "", DBNull.Value, parAcmProdMethod)))
                .Add(New SqlClient.SqlParameter("@parAcmProdResult", IIf(parAcmProdResult & "" = "", DBNull.Value, parAcmProdResult)))
            End With
        End With

        Try
            parSqlCm.CommandText = vInsert
            ' ExecuteNonQuery runs inside whatever transaction parTrans represents; its
            ' affected-row count is not checked.
            parSqlCm.ExecuteNonQuery()
            ' Clearing the parameters lets a command shared with the caller run its next statement
            ' without this insert's parameter set still attached.
            parSqlCm.Parameters.Clear()
            ' Commits only a transaction this method owns; with a caller-supplied transaction,
            ' nothing is committed until the caller does it.
            If vIsNewCn Then parTrans.Commit()

            Return "Y"

        Catch Ex As Exception
            ' The owning path rolls back, shows the message through WebMsgFun and falls through to
            ' return "N". With a caller-supplied connection, the exception is rethrown so the
            ' caller can roll back its own transaction.
            If vIsNewCn Then
                parTrans.Rollback()
                WebMsgFun.Show(Ex.Message)
            Else
                Throw Ex
            End If
            Return "N"
        Finally
            ' Disposal happens only for objects this method owns, so a caller's connection and
            ' command stay open for further work after both success and failure.
            If vIsNewCn Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try
    End Function

End Class
