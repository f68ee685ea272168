' Writes, updates and deletes rows of the actVisa2 table (or another table with the same columns)
' through parameterized SQL Server commands. Every method first calls ChecMSDbCon with the
' caller's command, transaction and connection, and the Boolean it returns decides who finishes
' the work. When it is True, the method commits or rolls back, shows any error message and closes
' and disposes the command and connection itself. When it is False, the caller's transaction is
' left open and exceptions are rethrown. Optional arguments that are zero or empty are stored as
' SQL NULL, so a real zero cannot be written for those columns.
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebMsgFun
Imports DB.BaseSql.DAT.BaseFun
Partial Public Class BaseAct

    ''' <summary>
    ''' Inserts one row and returns "Y" on success, or "N" when a failure is caught in a transaction
    ''' this method owns. Optional numeric arguments default to 0 and string arguments to Nothing,
    ''' and the parameter code below treats both as "no value".
    ''' </summary>
    Shared Function InsertActVisa2Data(ByVal parAcmYear As Integer _
            , ByVal parAcmNo As Integer _
            , ByVal parAcvNo As Integer _
            , ByVal parAcmNo1 As Integer _
            , ByVal parAcvNo1 As Integer _
            , ByVal parAcmNo2 As Integer _
            , ByVal parAcvNo2 As Integer _
            , ByVal parAcvBgtYear As Integer _
            , ByVal parAcvBgtMonth As Integer _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = Nothing _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvBgtSourceCode As String = Nothing _
            , Optional ByVal parAcvAccKind As String = Nothing _
            , Optional ByVal parAcvBizCode As String = Nothing _
            , Optional ByVal parAcvPrePayFlag As String = Nothing _
            , Optional ByVal parAcvMoney As Double = Nothing _
            , Optional ByVal parAcvMemo As String = Nothing _
            , Optional ByVal parAcmNoPrv As Integer = Nothing _
            , Optional ByVal parInspect As String = Nothing _
            , Optional ByVal parAcvAdjustMoney As Double = Nothing _
            , Optional ByVal parAcvPassAdjustMoney As Double = Nothing _
            , Optional ByVal parAcvPassMoney As Double = Nothing _
            , Optional ByVal parAcvVisaMoney As Double = Nothing _
            , Optional ByVal parAcvFinalKind As String = Nothing _
            , Optional ByVal parAcvFinalDate As String = Nothing _
            , Optional ByVal parAcvBgtKindSet As String = Nothing _
            , Optional ByVal parAcvBgtDepCode As String = Nothing _
            , Optional ByVal parAcvCostKind As String = Nothing _
            , Optional ByVal parAcvNextYearFlag As String = Nothing _
            , Optional ByVal parTableName As String = "actVisa2" _
            , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
            , Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
            , Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
            ) As String

        ' True means this call commits, rolls back and closes everything below. False means the
        ' caller's command and transaction are reused and left open for further statements.
        Dim isReSqlTrans = ChecMSDbCon(parSqlCm, parTrans, parCn)

        Dim strSQL As String
        ' The table name is joined into the SQL text rather than passed as a parameter, so any
        ' table given must have every column listed here. Each @par name in the Values list must
        ' match one added to Parameters below, or the command fails.
        strSQL = _
            " Insert Into " & parTableName & " (                        acmYear, acmNo, acvNo, acmNo1, acvNo1 " & vbCrLf _
                & "                       , acmNo2, acvNo2, acvBgtYear, acvBgtMonth  " & vbCrLf _
                & "                       , acvPlanCode, acvOutlayYear, acvOutlayCode  " & vbCrLf _
                & "                       , acvBgtSourceCode, acvAccKind, acvBizCode  " & vbCrLf _
                & "                       , acvPrePayFlag, acvVisaMoney, acvMoney  " & vbCrLf _
                & "                       , acvMemo, acvFinalKind, acvFinalDate  " & vbCrLf _
                & "                       , acvAdjustMoney, inspect, acvPassAdjustMoney  " & vbCrLf _
                & "                       , acmNoPrv, acvPassMoney, acvBgtKindSet " & vbCrLf _
                & "                       , acvBgtDepCode, acvCostKind, acvNextYearFlag " & vbCrLf _
                & "   ) Values (                         @parAcmYear, @parAcmNo, @parAcvNo, @parAcmNo1, @parAcvNo1 " & vbCrLf _
                & "                       , @parAcmNo2, @parAcvNo2, @parAcvBgtYear, @parAcvBgtMonth  " & vbCrLf _
                & "                       , @parAcvPlanCode, @parAcvOutlayYear, @parAcvOutlayCode  " & vbCrLf _
                & "                       , @parAcvBgtSourceCode, @parAcvAccKind, @parAcvBizCode  " & vbCrLf _
                & "                       , @parAcvPrePayFlag, @parAcvVisaMoney, @parAcvMoney  " & vbCrLf _
                & "                       , @parAcvMemo, @parAcvFinalKind, @parAcvFinalDate  " & vbCrLf _
                & "                       , @parAcvAdjustMoney, @parInspect, @parAcvPassAdjustMoney  " & vbCrLf _
                & "                       , @parAcmNoPrv, @parAcvPassMoney, @parAcvBgtKindSet " & vbCrLf _
                & "                       , @parAcvBgtDepCode, @parAcvCostKind, @parAcvNextYearFlag " & vbCrLf _
                & "   ) "
        With parSqlCm
            .CommandText = strSQL

            With .Parameters
                ' The seven numbering keys are sent unchanged, so a 0 here is stored as 0 rather
                ' than as NULL.
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                ' A budget year or month of 0 becomes a typed SqlInt16 null. For example,
                ' parAcvBgtYear = 0 stores NULL, while 113 is stored as 113.
                .Add(New SqlClient.SqlParameter("@parAcvBgtYear", IIf(parAcvBgtYear = 0, SqlTypes.SqlInt16.Null, parAcvBgtYear)))
                .Add(New SqlClient.SqlParameter("@parAcvBgtMonth", IIf(parAcvBgtMonth = 0, SqlTypes.SqlInt16.Null, parAcvBgtMonth)))
                ' Appending "" turns Nothing into "", so both Nothing and an empty string are
                ' stored as DBNull. The same pattern is used for every string column below.
                .Add(New SqlClient.SqlParameter("@parAcvPlanCode", IIf(parAcvPlanCode & "" = "", DBNull.Value, parAcvPlanCode)))
                ' The number is turned into text and read back with Val, so only an exact 0
                ' (including the default) becomes NULL. Negative values are kept.
                .Add(New SqlClient.SqlParameter("@parAcvOutlayYear", IIf(Val(parAcvOutlayYear & "") = 0, DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlClient.SqlParameter("@parAcvOutlayCode", IIf(parAcvOutlayCode & "" = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlClient.SqlParameter("@parAcvBgtSourceCode", IIf(parAcvBgtSourceCode & "" = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlClient.SqlParameter("@parAcvAccKind", IIf(parAcvAccKind & "" = "", DBNull.Value, parAcvAccKind)))
                .Add(New SqlClient.SqlParameter("@parAcvBizCode", IIf(parAcvBizCode & "" = "", DBNull.Value, parAcvBizCode)))
                .Add(New SqlClient.SqlParameter("@parAcvPrePayFlag", IIf(parAcvPrePayFlag & "" = "", DBNull.Value, parAcvPrePayFlag)))
                .Add(New SqlClient.SqlParameter("@parAcvVisaMoney", IIf(Val(parAcvVisaMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvVisaMoney)))
                ' Unlike the other money columns, acvMoney is always sent as given, so the default
                ' 0 is stored as 0, not NULL.
                .Add(New SqlClient.SqlParameter("@parAcvMoney", parAcvMoney))
                .Add(New SqlClient.SqlParameter("@parAcvMemo", IIf(parAcvMemo & "" = "", DBNull.Value, parAcvMemo)))
                .Add(New SqlClient.SqlParameter("@parAcvFinalKind", IIf(parAcvFinalKind & "" = "", DBNull.Value, parAcvFinalKind)))

                ' StrToDate's result is turned into a string, with Nothing becoming "". If a final
                ' kind is given but no usable date comes back, today's date is used in yyyy/MM/dd
                ' form. With no final kind, an empty date stays empty and is stored as NULL.
                Dim vAcvFinalDate As String = StrToDate(parAcvFinalDate, 0) & ""
                If parAcvFinalKind & "" <> "" Then
                    If vAcvFinalDate = "" Then
                        vAcvFinalDate = Format(Date.Now.Date, "yyyy/MM/dd")
                    End If
                End If
                ' The date is sent as text, so the server converts it to the column's type. An
                ' empty value is sent as DBNull instead.
                If vAcvFinalDate & "" <> "" Then
                    .Add(New SqlClient.SqlParameter("@parAcvFinalDate", vAcvFinalDate))
                Else
                    .Add(New SqlClient.SqlParameter("@parAcvFinalDate", DBNull.Value))
                End If

                .Add(New SqlClient.SqlParameter("@parAcvAdjustMoney", IIf(Val(parAcvAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvAdjustMoney)))

                .Add(New SqlClient.SqlParameter("@parInspect", IIf(parInspect & "" = "", DBNull.Value, parInspect)))
                .Add(New SqlClient.SqlParameter("@parAcvPassAdjustMoney", IIf(Val(parAcvPassAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))

                ' A previous number of 0 is stored as a typed SqlInt32 null. EditActVisa2Data
                ' relies on this NULL to find the row again when it is given 0.
                .Add(New SqlClient.SqlParameter("@parAcmNoPrv", IIf(Val(parAcmNoPrv & "") = 0, SqlTypes.SqlInt32.Null, parAcmNoPrv)))
                .Add(New SqlClient.SqlParameter("@parAcvPassMoney", IIf(Val(parAcvPassMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvPassMoney)))

                .Add(New SqlClient.SqlParameter("@parAcvBgtKindSet", IIf(parAcvBgtKindSet & "" = "", DBNull.Value, parAcvBgtKindSet)))
                .Add(New SqlClient.SqlParameter("@parAcvBgtDepCode", IIf(parAcvBgtDepCode & "" = "", DBNull.Value, parAcvBgtDepCode)))
                .Add(New SqlClient.SqlParameter("@parAcvCostKind", IIf(parAcvCostKind & "" = "", DBNull.Value, parAcvCostKind)))
                .Add(New SqlClient.SqlParameter("@parAcvNextYearFlag", IIf(parAcvNextYearFlag & "" = "", DBNull.Value, parAcvNextYearFlag)))
            End With

            Try

                parSqlCm.CommandText = strSQL
                ' The statement is run through GetDbVal on the same command, so it takes part in
                ' whatever transaction that command already carries.
                GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' Clearing after a successful run lets the caller reuse the same command for its
                ' next statement without parameter name clashes.
                parSqlCm.Parameters.Clear()
                ' The commit happens only when this method owns the transaction. Otherwise the
                ' insert stays pending until the caller commits.
                If isReSqlTrans Then
                    parTrans.Commit()
                End If

                InsertActVisa2Data = "Y"
            Catch ex As Exception
                ' When this method owns the transaction, the error is rolled back and shown to the
                ' user, and "N" is returned. Otherwise the exception goes to the caller, which
                ' must roll back its own transaction.
                If isReSqlTrans Then
                    parTrans.Rollback()
                    Show(ex.Message)
                Else
                    Throw ex
                End If
                InsertActVisa2Data = "N"
            Finally
                ' Cleanup runs on both success and failure, but only for resources this call owns.
                ' The caller's command and connection stay open when the flag is False.
                If isReSqlTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function

    ''' <summary>
    ''' Overwrites the non-key columns of one actVisa2 row, found by its seven numbering keys plus
    ''' acmNoPrv. Returns "Y" or "N" under the same ownership rules as InsertActVisa2Data.
    ''' </summary>
    Shared Function EditActVisa2Data(ByVal parAcmYear As Integer _
            , ByVal parAcmNo As Integer _
            , ByVal parAcvNo As Integer _
            , ByVal parAcmNo1 As Integer _
            , ByVal parAcvNo1 As Integer _
            , ByVal parAcmNo2 As Integer _
            , ByVal parAcvNo2 As Integer _
            , ByVal parAcvBgtYear As Integer _
            , ByVal parAcvBgtMonth As Integer _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = Nothing _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvBgtSourceCode As String = Nothing _
            , Optional ByVal parAcvAccKind As String = Nothing _
            , Optional ByVal parAcvBizCode As String = Nothing _
            , Optional ByVal parAcvPrePayFlag As String = Nothing _
            , Optional ByVal parAcvMoney As Double = Nothing _
            , Optional ByVal parAcvMemo As String = Nothing _
            , Optional ByVal parAcmNoPrv As Integer = Nothing _
            , Optional ByVal parInspect As String = Nothing _
            , Optional ByVal parAcvAdjustMoney As Double = Nothing _
            , Optional ByVal parAcvPassAdjustMoney As Double = Nothing _
            , Optional ByVal parAcvPassMoney As Double = Nothing _
            , Optional ByVal parAcvVisaMoney As Double = Nothing _
            , Optional ByVal parAcvFinalKind As String = Nothing _
            , Optional ByVal parAcvFinalDate As String = Nothing _
            , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
            , Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
            , Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
            ) As String

        Dim isReSqlTrans = ChecMSDbCon(parSqlCm, parTrans, parCn)

        Dim strSQL As String
        ' The table name is fixed here. acvBgtKindSet, acvBgtDepCode, acvCostKind and
        ' acvNextYearFlag are not in the SET list, so an update leaves them unchanged. The last
        ' condition matches acmNoPrv when both sides are NULL, because a plain = never matches
        ' NULL.
        strSQL = _
        " Update actVisa2 Set                        acvBgtYear=@paracvBgtYear, acvBgtMonth=@paracvBgtMonth" _
        & "                      , acvPlanCode=@paracvPlanCode, acvOutlayYear= @paracvOutlayYear, acvOutlayCode= @paracvOutlayCode" _
        & "                      , acvBgtSourceCode=@paracvBgtSourceCode, acvAccKind=  @paracvAccKind, acvBizCode=@paracvBizCode" _
        & "                      , acvPrePayFlag=@paracvPrePayFlag, acvMoney= @paracvMoney, acvMemo=@paracvMemo" _
        & "                       , inspect=@parinspect, acvPassAdjustMoney=@paracvPassAdjustMoney" _
        & "                    , acvVisaMoney=@parAcvVisaMoney, acvAdjustMoney =@parAcvAdjustMoney" _
        & "                      , acvPassMoney=@paracvPassMoney" _
        & "                      , acvFinalKind=@parAcvFinalKind, acvFinalDate=@parAcvFinalDate" _
        & "        Where   acmYear=@paracmYear And acmNo= @paracmNo And acvNo=@paracvNo" _
        & "  And acmNo1=@paracmNo1 And acvNo1=@paracvNo1 And acmNo2=@parAcmNo2 And acvNo2=@parAcvNo2" _
        & " and (acmNoPrv= @paracmNoPrv Or (acmNoPrv Is Null And @paracmNoPrv Is Null))"

        With parSqlCm
            .CommandText = strSQL

            With .Parameters
                .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@paracvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@paracvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@paracvNo2", parAcvNo2))

                ' The zero or empty to NULL rules follow the insert, so an update with the
                ' defaults clears those columns to NULL rather than keeping their old values.
                .Add(New SqlClient.SqlParameter("@paracvBgtYear", IIf(parAcvBgtYear = 0, SqlTypes.SqlInt16.Null, parAcvBgtYear)))
                .Add(New SqlClient.SqlParameter("@paracvBgtMonth", IIf(parAcvBgtMonth = 0, SqlTypes.SqlInt16.Null, parAcvBgtMonth)))
                .Add(New SqlClient.SqlParameter("@paracvPlanCode", IIf(parAcvPlanCode & "" = "", DBNull.Value, parAcvPlanCode)))
                .Add(New SqlClient.SqlParameter("@paracvOutlayYear", IIf(Val(parAcvOutlayYear & "") = 0, DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlClient.SqlParameter("@paracvOutlayCode", IIf(parAcvOutlayCode & "" = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlClient.SqlParameter("@paracvBgtSourceCode", IIf(parAcvBgtSourceCode & "" = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlClient.SqlParameter("@paracvAccKind", IIf(parAcvAccKind & "" = "", DBNull.Value, parAcvAccKind)))

                .Add(New SqlClient.SqlParameter("@paracvBizCode", IIf(parAcvBizCode & "" = "", DBNull.Value, parAcvBizCode)))
                .Add(New SqlClient.SqlParameter("@paracvPrePayFlag", IIf(parAcvPrePayFlag & "" = "", DBNull.Value, parAcvPrePayFlag)))
                ' Here a zero acvMoney becomes NULL, whereas the insert stores it as 0.
                .Add(New SqlClient.SqlParameter("@paracvMoney", IIf(Val(parAcvMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvMoney)))

                .Add(New SqlClient.SqlParameter("@parAcvVisaMoney", IIf(Val(parAcvVisaMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvVisaMoney)))
                .Add(New SqlClient.SqlParameter("@paracvMemo", IIf(parAcvMemo & "" = "", DBNull.Value, parAcvMemo)))
                ' This value is used only in the WHERE clause. Passing 0 sends NULL, so only rows
                ' whose acmNoPrv is NULL match. Passing 12 matches only rows whose acmNoPrv is 12.
                .Add(New SqlClient.SqlParameter("@paracmNoPrv", IIf(Val(parAcmNoPrv & "") = 0, SqlTypes.SqlInt32.Null, parAcmNoPrv)))
                .Add(New SqlClient.SqlParameter("@parinspect", IIf(parInspect & "" = "", DBNull.Value, parInspect)))
                .Add(New SqlClient.SqlParameter("@paracvAdjustMoney", IIf(Val(parAcvAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvAdjustMoney)))
                .Add(New SqlClient.SqlParameter("@paracvPassAdjustMoney", IIf(Val(parAcvPassAdjustMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))
                .Add(New SqlClient.SqlParameter("@paracvPassMoney", IIf(Val(parAcvPassMoney & "") = 0, SqlTypes.SqlMoney.Null, parAcvPassMoney)))

                .Add(New SqlClient.SqlParameter("@parAcvFinalKind", IIf(parAcvFinalKind & "" = "", DBNull.Value, parAcvFinalKind)))
                ' The final date is sent as given, with no StrToDate conversion and no default to
                ' today, unlike the insert.
                .Add(New SqlClient.SqlParameter("@parAcvFinalDate", IIf(parAcvFinalDate & "" = "", DBNull.Value, parAcvFinalDate)))

            End With

            Try

                parSqlCm.CommandText = strSQL
                ' Success is reported even when no row matches the keys, because the affected row
                ' count is not checked.
                GetDbVal(parSqlCm, Nothing, Nothing, -1)
                parSqlCm.Parameters.Clear()
                If isReSqlTrans Then
                    parTrans.Commit()
                End If

                EditActVisa2Data = "Y"
            Catch ex As Exception
                ' Same rule as the insert: show the message and roll back only when the
                ' transaction is owned here, otherwise rethrow.
                If isReSqlTrans Then
                    parTrans.Rollback()
                    Show(ex.Message)
                Else
                    Throw ex
                End If
                EditActVisa2Data = "N"
            Finally
                ' Closes the command and connection only when this call opened the transaction.
                If isReSqlTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function

    ''' <summary>
    ''' Deletes actVisa2 rows for a year and a previous number, narrowed by acmNo1 and acmNo2. Any
    ''' optional key greater than 0 narrows the match further, so one call can remove many rows.
    ''' </summary>
    Shared Function DeleteActVisa2Data(ByVal parAcmYear As Integer _
        , ByVal parAcmNoPrv As Integer _
        , ByVal parAcmNo1 As Integer _
        , ByVal parAcmNo2 As Integer _
        , Optional ByVal parAcvNo1 As Integer = Nothing _
        , Optional ByVal parAcvNo2 As Integer = Nothing _
        , Optional ByVal parAcmNo As Integer = Nothing _
        , Optional ByVal parAcvNo As Integer = Nothing _
        , Optional ByVal parTableName As String = "actVisa2" _
        , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
        , Optional ByRef parTrans As System.Data.SqlClient.SqlTransaction = Nothing _
        , Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
        ) As String
        ' The command and transaction are ByRef, so any command or transaction assigned to these
        ' variables during the call is seen by the caller.
        Dim isReSqlTrans = ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' Both the year and the previous number must be positive. Without them, the WHERE clause
        ' would not identify any group of rows.
        If parAcmYear > 0 And parAcmNoPrv > 0 Then
            Dim strSQL As String

            ' IsNull makes rows with no acmNoPrv match on their own acmNo. For example, with
            ' @paracmNoPrv = 5, the row (acmNoPrv 5, acmNo 7) and the row (acmNoPrv NULL, acmNo 5)
            ' are both deleted. A row that keeps its own number in acmNo is removed together with
            ' the rows that point to it.
            strSQL = " Delete From " & parTableName & " Where acmYear = @paracmYear And " _
                & " IsNull(acmNoPrv, acmNo)=@paracmNoPrv " _
                & " And acmNo1=@paracmNo1 And acmNo2=@parAcmNo2 "

            ' Each optional key adds its condition only when it is above 0, so the default 0 means
            ' "any value" for that column.
            If parAcmNo > 0 Then
                strSQL = strSQL & " And acmNo=@paracmNo "
            End If
            If parAcvNo > 0 Then
                strSQL = strSQL & " And acvNo=@parAcvNo "
            End If
            If parAcvNo1 > 0 Then
                strSQL = strSQL & " And acvNo1=@parAcvNo1 "
            End If
            If parAcvNo2 > 0 Then
                strSQL = strSQL & " And acvNo2=@parAcvNo2 "
            End If

            With parSqlCm
                .CommandText = strSQL

                With .Parameters
                    .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                    .Add(New SqlClient.SqlParameter("@paracmNoPrv", parAcmNoPrv))
                    .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                    .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))

                    ' Each parameter is added under the same test as its SQL condition, so the
                    ' text and the parameter list always match.
                    If parAcmNo > 0 Then
                        .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                    End If

                    If parAcvNo > 0 Then
                        .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                    End If
                    If parAcvNo1 > 0 Then
                        .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                    End If
                    If parAcvNo2 > 0 Then
                        .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                    End If

                End With

                Try
                    parSqlCm.CommandText = strSQL
                    ' Unlike insert and edit, this method calls ExecuteNonQuery directly. Its row
                    ' count is ignored.
                    parSqlCm.ExecuteNonQuery()
                    parSqlCm.Parameters.Clear()
                    If isReSqlTrans Then
                        parTrans.Commit()
                    End If

                    ' "Y" is returned even when no rows were deleted.
                    DeleteActVisa2Data = "Y"
                Catch ex As Exception
                    ' When the transaction is owned here, the error is rolled back and shown, and
                    ' "N" is returned. Otherwise the exception passes to the caller.
                    If isReSqlTrans Then
                        parTrans.Rollback()
                        Show(ex.Message)
                    Else
                        Throw ex
                    End If
                    DeleteActVisa2Data = "N"
                Finally
                    ' Releases the command and connection only when this call owns them.
                    If isReSqlTrans Then
                        parSqlCm.Dispose()
                        parCn.Close()
                        parCn.Dispose()
                    End If
                End Try
            End With
        Else
            ' When keys are missing, an owned transaction is rolled back and released before the
            ' error is raised, so no connection is left open.
            If isReSqlTrans Then
                parTrans.Rollback()
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
            ' The exception is thrown whether or not the transaction is owned, so callers always
            ' need to handle it for key-less input.
            Throw New Exception("沒有Key值可以刪除。")
        End If
    End Function



End Class
