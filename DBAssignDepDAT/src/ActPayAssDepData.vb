Imports MyDBTools
Imports MyDBTools.DBBaseTool

''' <summary>
''' Holds only Shared functions for the ActPayAssDepData table. Each data method builds its
''' parameter collection, takes its statement text from the matching Get...Sql builder in this
''' class, and runs it through DBSQLTool. A placeholder added to a builder therefore needs a
''' parameter added under the same condition in its caller.
''' </summary>
Public Class ActPayAssDepData
    ''' <summary>
    ''' Returns matching rows as a DataTable. Every filter argument is optional: a number of zero or
    ''' less, or a string left as Nothing, adds neither a parameter nor a Where clause. Calling with
    ''' no arguments therefore returns the whole table ordered by its first column. When a
    ''' transaction is passed it is used, and the connection is left open for the caller.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = 0,
                                         Optional ByVal parAcmNo As Integer = 0,
                                         Optional ByVal parAcpPayYear As Integer = 0,
                                         Optional ByVal parAcpPayNo As Integer = 0,
                                         Optional ByVal parAcpPayNo1 As Integer = 0,
                                         Optional ByVal paracpAssDepCode As String = Nothing,
                                         Optional ByVal paracpAssUserID As String = Nothing,
                                         Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing,
                                         Optional ByVal parOrderTxt As String = Nothing,
                                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                         Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Try
            Dim paraCollection As New ParameterCollection
            Dim parameter As SqlClient.SqlParameter

            ' Each test here mirrors the one in GetSelectSql for the same argument, so a parameter
            ' exists exactly when its placeholder is written into the statement.
            If parAcmYear > 0 Then
                parameter = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
                parameter.Value = parAcmYear
                paraCollection.Add(parameter)
            End If

            If parAcmNo > 0 Then
                parameter = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
                parameter.Value = parAcmNo
                paraCollection.Add(parameter)
            End If

            If parAcpPayYear > 0 Then
                parameter = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
                parameter.Value = parAcpPayYear
                paraCollection.Add(parameter)
            End If

            If parAcpPayNo > 0 Then
                parameter = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
                parameter.Value = parAcpPayNo
                paraCollection.Add(parameter)
            End If

            If parAcpPayNo1 > 0 Then
                parameter = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
                parameter.Value = parAcpPayNo1
                paraCollection.Add(parameter)
            End If

            ' VB compares a string with Nothing as if it were an empty string, so an empty code is
            ' skipped just like Nothing.
            If paracpAssDepCode <> Nothing Then
                parameter = New SqlClient.SqlParameter("@paracpAssDepCode", SqlDbType.VarChar)
                parameter.Value = paracpAssDepCode
                paraCollection.Add(parameter)
            End If

            If paracpAssUserID <> Nothing Then
                parameter = New SqlClient.SqlParameter("@paracpAssUserID", SqlDbType.VarChar)
                parameter.Value = paracpAssUserID
                paraCollection.Add(parameter)
            End If

            Dim strSQL As String
            ' Receives the same arguments that decided which parameters were added, which keeps
            ' the statement and the collection in step.
            strSQL = GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, paracpAssDepCode, paracpAssUserID, parSelectTxt, parWhereTxt, parOrderTxt)

                ' The ByRef command, connection and transaction are forwarded so a caller's open
                ' objects can be reused for this query.
                Dim cm As SqlClient.SqlCommand = DBSQLTool.CreateSqlCommand(strSQL, paraCollection, parSqlCm, parSqlCn, parTrans)
                Return DBSQLTool.GetDBTable(cm)

        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and failure alike. Without a transaction the connection in parSqlCn
            ' is closed here; inside a caller's transaction it stays open so later statements can
            ' join it.
            If parTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Adds one row and returns "Y"; any failure surfaces as an exception rather than as a
    ''' different return value. All eleven parameters are always added because GetInsertSql writes
    ''' every column. An omitted optional value is therefore stored as NULL, except the modify time,
    ''' which falls back to the current time.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer,
                                      ByVal parAcmNo As Integer,
                                      ByVal parAcpPayYear As Integer,
                                      ByVal parAcpPayNo As Integer,
                                      ByVal parAcpPayNo1 As Integer,
                                      ByVal paracpAssDepCode As String,
                                      ByVal paracpAssUserID As String,
                                      Optional ByVal parAcpAssMoney As Double = 0,
                                      Optional ByVal parAcpAssMemo As String = Nothing,
                                      Optional ByVal parAcpAssModifyDTime As String = Nothing,
                                      Optional ByVal parAcpAssModifyUser As String = Nothing,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim fgNewTrans As Boolean
        Dim paraCollection As New ParameterCollection
        Dim parameter As SqlClient.SqlParameter

        ' A key of zero or less is sent as a typed SQL null rather than the number. IIf evaluates
        ' both branches and returns Object, which the parameter accepts either way.
        parameter = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        parameter.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@paracpAssDepCode", SqlDbType.VarChar)
        parameter.Value = IIf(paracpAssDepCode <> Nothing, paracpAssDepCode, DBNull.Value)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@paracpAssUserID", SqlDbType.VarChar)
        parameter.Value = IIf(paracpAssUserID <> Nothing, paracpAssUserID, DBNull.Value)
        paraCollection.Add(parameter)

        ' Zero and negative amounts alike become NULL, so for example -5 or 0 is stored as NULL,
        ' not as a number.
        parameter = New SqlClient.SqlParameter("@parAcpAssMoney", SqlDbType.Money)
        parameter.Value = IIf(parAcpAssMoney > 0, parAcpAssMoney, SqlTypes.SqlMoney.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpAssMemo", SqlDbType.VarChar)
        parameter.Value = IIf(parAcpAssMemo <> Nothing, parAcpAssMemo, DBNull.Value)
        paraCollection.Add(parameter)

        ' When no time string is given, DateTime.Now is passed instead, so the column always
        ' receives a value even though the parameter is declared VarChar.
        parameter = New SqlClient.SqlParameter("@parAcpAssModifyDTime", SqlDbType.VarChar)
        parameter.Value = IIf(parAcpAssModifyDTime <> Nothing, parAcpAssModifyDTime, DateTime.Now)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpAssModifyUser", SqlDbType.VarChar)
        parameter.Value = IIf(parAcpAssModifyUser <> Nothing, parAcpAssModifyUser, DBNull.Value)
        paraCollection.Add(parameter)

            ' CheckConnection prepares parSqlCm with the statement and parameters. Its result
            ' tells whether this call owns the transaction, which decides commit, rollback and
            ' cleanup below.
            fgNewTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paraCollection, GetInsertSql())
            Try
                ' Runs the statement; nothing from this call is kept, so only whether it throws
                ' matters.
                DBSQLTool.GetDBVal(parSqlCm)

                ' A caller-owned transaction is not committed here, so the insert stays pending
                ' until the caller commits it.
                If fgNewTrans Then
                    parSqlTrans.Commit()
                End If

                Return "Y"
            Catch ex As Exception
                ' Only a transaction opened by this call is rolled back. With a caller's
                ' transaction the exception is rethrown, and the caller decides whether to roll
                ' back.
                If fgNewTrans Then
                    parSqlTrans.Rollback()
                    Throw ex
                Else
                    Throw ex
                End If
            Finally
                ' Command and connection are disposed only when created for this call; objects the
                ' caller supplied remain usable afterwards.
                If fgNewTrans Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
    End Function

    ''' <summary>
    ''' Rewrites one row, including its key columns, and returns "Y". The Old arguments locate the
    ''' row and the plain ones give its new values. Any Old argument left at zero or Nothing falls
    ''' back to the matching new value, so omitting all of them updates the row found by its current
    ''' key in place.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer,
                                      ByVal parAcmNo As Integer,
                                      ByVal parAcpPayYear As Integer,
                                      ByVal parAcpPayNo As Integer,
                                      ByVal parAcpPayNo1 As Integer,
                                      ByVal paracpAssDepCode As String,
                                      ByVal paracpAssUserID As String,
                                      Optional ByVal parAcpAssMoney As Double = 0,
                                      Optional ByVal parAcpAssMemo As String = Nothing,
                                      Optional ByVal parAcpAssModifyDTime As String = Nothing,
                                      Optional ByVal parAcpAssModifyUser As String = Nothing,
                                      Optional ByVal parOldAcmYear As Integer = 0,
                                      Optional ByVal parOldAcmNo As Integer = 0,
                                      Optional ByVal parOldAcpPayYear As Integer = 0,
                                      Optional ByVal parOldAcpPayNo As Integer = 0,
                                      Optional ByVal parOldAcpPayNo1 As Integer = 0,
                                      Optional ByVal parOldacpAssDepCode As String = Nothing,
                                      Optional ByVal parOldacpAssUserID As String = Nothing,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim fgNewTrans As Boolean
        Dim paraCollection As New ParameterCollection
        Dim parameter As SqlClient.SqlParameter

        ' Old/new pairs are added together. Example: parAcmNo 15 with parOldAcmNo 12 finds acmNo
        ' 12 and sets it to 15; with parOldAcmNo 0, both parameters carry 15.
        parameter = New SqlClient.SqlParameter("@parOldAcmYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parOldAcmNo", SqlDbType.Int)
        parameter.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        parameter.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)


        parameter = New SqlClient.SqlParameter("@parOldAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = IIf(parOldAcpPayNo1 > 0, parOldAcpPayNo1, IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        ' As with the numeric pairs, a missing old code takes the new code, and only if both are
        ' missing does the parameter become NULL.
        parameter = New SqlClient.SqlParameter("@parOldAcpAssDepCode", SqlDbType.VarChar)
        parameter.Value = IIf(parOldacpAssDepCode <> Nothing, parOldacpAssDepCode, IIf(paracpAssDepCode <> Nothing, paracpAssDepCode, DBNull.Value))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@parAcpAssDepCode", SqlDbType.VarChar)
        parameter.Value = IIf(paracpAssDepCode <> Nothing, paracpAssDepCode, DBNull.Value)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parOldacpAssUserID", SqlDbType.VarChar)
        parameter.Value = IIf(parOldacpAssUserID <> Nothing, parOldacpAssUserID, IIf(paracpAssUserID <> Nothing, paracpAssUserID, DBNull.Value))
        paraCollection.Add(parameter)
        parameter = New SqlClient.SqlParameter("@paracpAssUserID", SqlDbType.VarChar)
        parameter.Value = IIf(paracpAssUserID <> Nothing, paracpAssUserID, DBNull.Value)
        paraCollection.Add(parameter)

        ' GetEditSql sets every column, so optional values left out here overwrite stored data.
        ' Money of zero or less and a missing memo or user become NULL, and a missing time becomes
        ' the current time.
        parameter = New SqlClient.SqlParameter("@parAcpAssMoney", SqlDbType.Money)
        parameter.Value = IIf(parAcpAssMoney > 0, parAcpAssMoney, SqlTypes.SqlMoney.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpAssMemo", SqlDbType.VarChar)
        parameter.Value = IIf(parAcpAssMemo <> Nothing, parAcpAssMemo, DBNull.Value)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpAssModifyDTime", SqlDbType.VarChar)
        parameter.Value = IIf(parAcpAssModifyDTime <> Nothing, parAcpAssModifyDTime, DateTime.Now)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpAssModifyUser", SqlDbType.VarChar)
        parameter.Value = IIf(parAcpAssModifyUser <> Nothing, parAcpAssModifyUser, DBNull.Value)
        paraCollection.Add(parameter)

            ' The same old-or-new choice decides whether GetEditSql adds the department code and
            ' user ID tests. When both old and new are Nothing, the Where clause matches on the
            ' five numeric columns alone and can update every row sharing them.
            fgNewTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paraCollection, GetEditSql(IIf(parOldacpAssDepCode <> Nothing, parOldacpAssDepCode, paracpAssDepCode), IIf(parOldacpAssUserID <> Nothing, parOldacpAssUserID, paracpAssUserID)))
            Try
                DBSQLTool.GetDBVal(parSqlCm)

                If fgNewTrans Then
                    parSqlTrans.Commit()
                End If

                Return "Y"
            Catch ex As Exception
                If fgNewTrans Then
                    parSqlTrans.Rollback()
                    Throw ex
                Else
                    Throw ex
                End If
            Finally
                If fgNewTrans Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
    End Function

    ''' <summary>
    ''' Removes rows by key and returns "Y", following the same transaction ownership rules as
    ''' InsertData. The five numeric keys are always compared. Department code and user ID narrow
    ''' the match only when given, so leaving them as Nothing deletes every row with those five
    ''' values.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer,
                                      ByVal parAcmNo As Integer,
                                      ByVal parAcpPayYear As Integer,
                                      ByVal parAcpPayNo As Integer,
                                      ByVal parAcpPayNo1 As Integer,
                                      ByVal paracpAssDepCode As String,
                                      ByVal paracpAssUserID As String,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim fgNewTrans As Boolean
        Dim paraCollection As New ParameterCollection
        Dim parameter As SqlClient.SqlParameter


        '  Delete by table Key
        parameter = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' A key of zero or less becomes NULL, and an = comparison against NULL is not true under
        ' SQL's default null handling. Such a call deletes nothing rather than ignoring that
        ' column.
        parameter.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        parameter.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
        parameter.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@paracpAssDepCode", SqlDbType.VarChar)
        parameter.Value = IIf(paracpAssDepCode <> Nothing, paracpAssDepCode, DBNull.Value)
        paraCollection.Add(parameter)

        parameter = New SqlClient.SqlParameter("@paracpAssUserID", SqlDbType.VarChar)
        parameter.Value = IIf(paracpAssUserID <> Nothing, paracpAssUserID, DBNull.Value)
        paraCollection.Add(parameter)


            ' The strings passed to GetDeleteSql decide which of the two optional placeholders
            ' appear, matching the parameters filled above.
            fgNewTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paraCollection, GetDeleteSql(paracpAssDepCode, paracpAssUserID))
            Try
                DBSQLTool.GetDBVal(parSqlCm)

                If fgNewTrans Then
                    parSqlTrans.Commit()
                End If

                Return "Y"
            Catch ex As Exception
                If fgNewTrans Then
                    parSqlTrans.Rollback()
                    Throw ex
                Else
                    Throw ex
                End If
            Finally
                If fgNewTrans Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
    End Function


    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0,
                                        Optional ByVal paracmNo As Integer = 0,
                                        Optional ByVal paracpPayYear As Integer = 0,
                                        Optional ByVal paracpPayNo As Integer = 0,
                                        Optional ByVal paracpPayNo1 As Integer = 0,
                                        Optional ByVal paracpAssDepCode As String = Nothing,
                                        Optional ByVal paracpAssUserID As String = Nothing,
                                        Optional ByVal parSelectTxt As String = Nothing,
                                        Optional ByVal parWhereTxt As String = Nothing,
                                        Optional ByVal parOrderTxt As String = Nothing) As String

        Dim SQL As String

        ' A custom select text replaces the whole " Select * " part, so it must contain the Select
        ' keyword and column list itself.
        If parSelectTxt <> Nothing Then
            SQL = parSelectTxt
        Else
            SQL = " Select * "
        End If

        ' Where 1=1 is always true and lets every optional filter below begin with And, whether or
        ' not any earlier filter was added.
        SQL += "  From  ActPayAssDepData" + vbCrLf +
               "       Where 1=1 " + vbCrLf

        If paracmYear > 0 Then
            SQL = SQL + " And acmYear =  @paracmYear" + vbCrLf
        End If

        If paracmNo > 0 Then
            SQL = SQL + " And acmNo =  @paracmNo" + vbCrLf
        End If

        If paracpPayYear > 0 Then
            SQL = SQL + " And acpPayYear =  @paracpPayYear" + vbCrLf
        End If

        If paracpPayNo > 0 Then
            SQL = SQL + " And acpPayNo =  @paracpPayNo" + vbCrLf
        End If

        If paracpPayNo1 > 0 Then
            SQL = SQL + " And acpPayNo1 =  @paracpPayNo1" + vbCrLf
        End If

        If paracpAssDepCode <> Nothing Then
            SQL = SQL + " And acpAssDepCode =  @paracpAssDepCode" + vbCrLf
        End If

        If paracpAssUserID <> Nothing Then
            SQL = SQL + " And acpAssUserID =  @paracpAssUserID" + vbCrLf
        End If

        ' Extra text is appended verbatim with no parameters, so it must start with its own And or
        ' Or to follow the earlier conditions.
        If parWhereTxt <> Nothing Then
            SQL = SQL + parWhereTxt + vbCrLf
        End If

        ' Order By is always written; without a custom order, 1 sorts by the first column of the
        ' select list. A custom order text supplies only the column list, not the Order By
        ' keywords.
        SQL = SQL + "  Order By  "
        If parOrderTxt <> Nothing Then
            SQL = SQL + parOrderTxt
        Else
            SQL = SQL + "  1  "
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Returns a fixed statement that writes all eleven columns. InsertData must add a parameter
    ''' for every placeholder, which is why none of its parameters is conditional.
    ''' </summary>
    Public Shared Function GetInsertSql() As String

        Dim SQL As String

        SQL = " Insert Into ActPayAssDepData ( " + vbCrLf +
              "           acmYear, acmNo, acpPayYear" + vbCrLf +
              "           , acpPayNo, acpPayNo1, acpAssDepCode" + vbCrLf +
              "           , acpAssUserID, acpAssMoney, acpAssMemo" + vbCrLf +
              "           , acpAssModifyDTime, acpAssModifyUser" + vbCrLf +
              "       ) Values (" + vbCrLf +
              "           @paracmYear , @paracmNo , @paracpPayYear" + vbCrLf +
              "       , @paracpPayNo , @parAcpPayNo1 , @paracpAssDepCode" + vbCrLf +
              "       , @paracpAssUserID, @parAcpAssMoney, @parAcpAssMemo" + vbCrLf +
              "       , @parAcpAssModifyDTime, @parAcpAssModifyUser" + vbCrLf +
              "        )"

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the update used by UpdateData. The Set part writes all eleven columns from the
    ''' new-value parameters, and the Where part finds the row by the old-value parameters. The two
    ''' string arguments only decide whether the department code and user ID tests are added.
    ''' </summary>
    Public Shared Function GetEditSql(Optional ByVal parAcpAssDepCode As String = Nothing,
                                      Optional ByVal parAcpAssUserID As String = Nothing) As String

        Dim SQL As String

        SQL = " Update ActPayAssDepData Set " + vbCrLf +
              "               acmYear = @paracmYear, acmNo = @paracmNo " + vbCrLf +
              "               , acpPayYear = @paracpPayYear " + vbCrLf +
              "               , acpPayNo = @paracpPayNo " + vbCrLf +
              "               , acpPayNo1 = @paracpPayNo1  " + vbCrLf +
              "               , acpAssDepCode = @paracpAssDepCode " + vbCrLf +
              "               , acpAssUserID = @paracpAssUserID " + vbCrLf +
              "               , acpAssMoney=@parAcpAssMoney" + vbCrLf +
              "               , acpAssMemo=@parAcpAssMemo" + vbCrLf +
              "               , acpAssModifyDTime=@parAcpAssModifyDTime" + vbCrLf +
              "               , acpAssModifyUser=@parAcpAssModifyUser" + vbCrLf +
              "           Where 1=1 " + vbCrLf +
              "               And acmYear = @parOldacmYear " + vbCrLf +
              "               And acmNo = @parOldacmNo" + vbCrLf +
              "               And acpPayYear = @parOldacpPayYear " + vbCrLf +
              "               And acpPayNo = @parOldacpPayNo" + vbCrLf +
              "               And acpPayNo1 = @parOldacpPayNo1 " + vbCrLf

        ' Tests on these columns are left out when the argument is Nothing or empty, widening the
        ' match to the numeric key alone.
        If parAcpAssDepCode <> Nothing Then
            SQL += "                   And acpAssDepCode = @parOldacpAssDepCode" + vbCrLf
        End If

        If parAcpAssUserID <> Nothing Then
            SQL += "                   And acpAssUserID = @parOldacpAssUserID" + vbCrLf
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Builds the delete used by DeleteData. The five numeric key tests are fixed, and the two
    ''' string tests are added only for non-empty arguments.
    ''' </summary>
    Public Shared Function GetDeleteSql(Optional ByVal parAcpAssDepCode As String = Nothing,
                                        Optional ByVal parAcpAssUserID As String = Nothing) As String

        ' Where 1=1 is always true and keeps each condition written the same way, starting with
        ' And.
        Dim SQL = " Delete From  ActPayAssDepData " + vbCrLf +
                  "               Where 1=1 " + vbCrLf +
                  "                   And acmYear = @paracmYear" + vbCrLf +
                  "                   And acmNo = @paracmNo" + vbCrLf +
                  "                   And acpPayYear = @paracpPayYear" + vbCrLf +
                  "                   And acpPayNo = @paracpPayNo" + vbCrLf +
                  "                   And acpPayNo1 = @paracpPayNo1" + vbCrLf

        ' Omitting a string here means the delete is not limited by that column, so more than one
        ' row may be removed.
        If parAcpAssDepCode <> Nothing Then
            SQL += "                   And acpAssDepCode = @paracpAssDepCode" + vbCrLf
        End If

        If parAcpAssUserID <> Nothing Then
            SQL += "                   And acpAssUserID = @paracpAssUserID" + vbCrLf
        End If

        Return SQL
    End Function

End Class
