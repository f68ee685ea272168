Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Allocates and checks the per-year batch numbers in cashMain1, and writes the pass and unit-pass
''' review fields of one case (csmYear plus csmNo) to cashMain1 and to its cashDtl1 rows.
''' ChkCsmBatchNo calls ChkExistCsmBatchNo in a loop, and for each clash it takes the next number
''' from GetNewCsmBatchNo. It can also write that number back through the caller's connection and
''' transaction. Each Update method builds parameterised UPDATE text whose column list depends on
''' flags, passes the command, transaction and connection to BaseSql.DAT.BaseFun.ChecMSDbCon, runs
''' the command through ToolsFun.MsDbFun.GetDbVal and returns "Y" or "N". When that check returns
''' True, the method commits or rolls back and disposes the objects itself; otherwise the caller
''' keeps them and receives any exception.
''' </summary>
Public Class BaseFun
    ''' <summary>
    ''' parWithYearFlag傳值與回傳的字串組合說明如下=>
    ''' <para>T=>真的字串X.XXX.XXX；F=>假的字串;00X </para>
    ''' </summary>
    Public Shared Function GetNewCsmBatchNo(ByVal parCsmYear As Integer, _
                                            Optional ByVal parWithYearFlag As Boolean = False, _
                                            Optional ByRef Conn As SqlClient.SqlConnection = Nothing, _
                                            Optional ByRef Transaction As SqlClient.SqlTransaction = Nothing, _
                                            Optional ByVal parTableName As String = "cashMain1") As String
        ' The highest batch number for the year is found by casting csmBatchNo to int, so numbers
        ' compare numerically ("010" is above "009"), and the new number is that maximum plus one.
        ' The table name is concatenated into the text and defaults to cashMain1.
        Dim sql As String = "SELECT MAX(CAST(csmBatchNo As int))" & _
        " From " & parTableName & " A WHERE  csmYear=" & parCsmYear
        ' Appending "" turns a missing result into an empty string, which the next test uses to
        ' detect a year that has no batch numbers yet.
        Dim returnStr As String = ToolsFun.MsDbFun.GetDbVal(sql, , Conn, Transaction) & ""
        ' Seeds an empty year. With the year flag, year 113 gives "113000", so the first number
        ' becomes "113001"; without the flag, "000" gives "001".
        If returnStr = "" Then
            If parWithYearFlag Then
                returnStr = parCsmYear & "000"
            Else
                returnStr = "000"
            End If
        End If
        ' Format pads but never truncates: "0#####" forces at least six digits (year 99 seeded as
        ' "99000" becomes "099001"), and "00#" forces at least three (a maximum of 5 gives "006",
        ' a maximum of 1000 gives "1001"). When rows already exist, the stored maximum is used
        ' whatever the flag, so the flag True with a maximum of 5 yields "000006".
        If parWithYearFlag Then
            Return Format(Val(returnStr) + 1, "0#####")
        Else
            Return Format(Val(returnStr) + 1, "00#")
        End If
    End Function

    ''' <summary>
    '''檢查撥款批號是否存在相同者，並自動累加重新編號
    ''' </summary>
    ''' <param name="AutoSaveFlag">是否要自動存入資料庫</param>
    ''' <param name="parWithYearFlag">批號含年度</param>
    ''' <returns>重新編號的次數</returns>
    Public Shared Function ChkCsmBatchNo(ByRef parCsmBatchNo As String, ByVal parCsmYear As Integer, _
                                    Optional ByVal parCsmNo As Integer = 0, _
                                    Optional ByVal AutoSaveFlag As Boolean = True, _
                                    Optional ByVal parWithYearFlag As Boolean = False, _
                                    Optional ByRef parCn As SqlConnection = Nothing, _
                                    Optional ByRef parTrans As SqlTransaction = Nothing) As String

        Dim OldNo As String
        ' Errcnt counts renumberings and is both the loop guard and the result, converted to a
        ' String by the declared return type. 0 means the given number was free, and two clashes
        ' return "2".
        Dim Errcnt As Integer = 0
        ' The loop ends only when ChkExistCsmBatchNo returns Nothing. An empty or Nothing batch
        ' number makes it return "", which counts as a clash here, so such a number is replaced by
        ' a freshly generated one.
        Do While ChkExistCsmBatchNo(parCsmBatchNo, parCsmNo, parCsmYear, parCn, parTrans) IsNot Nothing
            Errcnt += 1
            ' More than 100 clashes in a row raise an exception naming the year, the case number
            ' and the last number tried, so at most 100 new numbers are tried.
            If Errcnt > 100 Then Throw New Exception("無法自動編立" & parCsmYear & "年度(" & parCsmNo & ")撥還編號!!(" & parCsmBatchNo & ")")
            OldNo = parCsmBatchNo
            ' The new number is MAX plus one, read through the same connection and transaction. It
            ' is written back through the ByRef parameter, so the caller sees the final value.
            parCsmBatchNo = GetNewCsmBatchNo(parCsmYear, parWithYearFlag, parCn, parTrans)
            ' With AutoSaveFlag, the case's cashMain1 row gets the new number at once, through the
            ' caller's connection and transaction; without it, only the ByRef value changes.
            If AutoSaveFlag Then
                ToolsFun.MsDbFun.GetDbVal("UPDATE cashMain1 SET csmBatchNo='" & parCsmBatchNo & "'" & _
                " WHERE csmYear=" & parCsmYear & " AND csmNo=" & parCsmNo, , parCn, parTrans)
            End If
        Loop
        Return Errcnt
    End Function
   
    ''' <summary>
    '''檢查撥款批號是否存在
    ''' <para>Not_案號個別檢索</para> 
    ''' </summary>
    ''' <param name="parCsmBatchNo">不帶案號檢查整個cashMain1table若為NothING，代表數檢索</param>
    ''' <param name="Not_CsmNo">但可丟入案號 去除個別案號檢索</param>
    ''' <returns>Nothing=>表示不存在
    ''' <para>
    ''' 撥款在cashMain1
    ''' </para>
    ''' </returns>
    Public Shared Function ChkExistCsmBatchNo(ByVal parCsmBatchNo As String, _
                                   Optional ByVal Not_CsmNo As Integer = 0, _
                                   Optional ByVal parCsmYear As Integer = 0, _
                                   Optional ByRef parCn As SqlConnection = Nothing, _
                                   Optional ByRef parTrans As SqlTransaction = Nothing) As Object

        ' sWhere stays Nothing unless Not_CsmNo is above zero.
        Dim tmpFld As String, sWhere As String
        ' For a String, = Nothing is also true for "", so an empty and a missing batch number both
        ' return "" at once without a query. Callers that test IsNot Nothing treat that result as
        ' an existing number.
        If parCsmBatchNo = Nothing Then Return ""
        ' A year of zero or below is replaced by the value from ToolsFun.WebDateFun.GetWorkCYear
        ' before the lookup.
        If Not parCsmYear > 0 Then
            parCsmYear = ToolsFun.WebDateFun.GetWorkCYear(parCsmYear, 0)
        End If
        ' When a case number is given, an extra condition limits the search to rows whose batch
        ' number equals that case's current one. Year and number are concatenated into the
        ' subquery.
        If Not_CsmNo > 0 Then
            sWhere = " csmBatchNo IN (SELECT csmBatchNo FROM cashMain1 WHERE csmYear=" & parCsmYear & " AND csmNo=" & Not_CsmNo & ")"
        End If
        ' ChkExistNo does the lookup on cashMain1.csmBatchNo within the year, with csmNo,
        ' Not_CsmNo and the extra condition passed along. Per this method's contract, Nothing
        ' means the number is not in use.
        Return (ToolsFun.MsDbFun.ChkExistNo("cashMain1", "csmBatchNo", parCsmBatchNo, _
             "csmYear", parCsmYear, tmpFld, _
             "csmNo", _
           Not_CsmNo, sWhere, parCn, parTrans))

    End Function
    '=========================================================================
    Public Shared Function UpdateAccPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                                     ByVal parCsmPassFlag As String, ByVal parCsmPassDate As String, _
                                     Optional ByVal parCsmPassUser As String = Nothing, _
                                     Optional ByVal parCsmPassMemo As String = Nothing, _
                                     Optional ByVal parCn As SqlConnection = Nothing, _
                                     Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                     Optional ByVal parTrans As SqlTransaction = Nothing, _
                                     Optional ByVal parAutoPass As String = "0",
                                     Optional ByVal parCsmUnitPassFlag As String = "1") As String
        Dim strSql As String

        ' The pass columns are always written, and csmPassDTime always gets the current time
        ' rather than a value from the caller.
        strSql = " Update cashMain1 Set csmPassFlag =@parCsmPassFlag  " & vbCrLf & _
               "               , csmPassDate =@parCsmPassDate , csmPassDTime=@parCsmPassDTime,  csmPassUser=@parCsmPassUser   " & vbCrLf & _
               "               , csmPassMemo =@parCsmPassMemo " & vbCrLf
        ' When parAutoPass is "1", the unit-pass columns are filled too. csmUnitPassFlag reuses
        ' @parCsmPassFlag, so in that case the unit flag equals the pass flag.
        If parAutoPass = "1" Then
            strSql &= "               , csmUnitPassFlag=@parCsmPassFlag " & vbCrLf & _
"               , csmUnitPassDate =@parCsmUnitPassDate , csmUnitPassDTime=@parCsmUnitPassDTime,  csmUnitPassUser=@parCsmUnitPassUser " & vbCrLf & _
"               , csmUnitPassMemo =@parCsmUnitPassMemo " & vbCrLf
        End If
        strSql &= " Where csmYear=@parCsmYear  And csmNo=@parCsmNo "
        ' ChecMSDbCon receives the command, transaction and connection before they are used. Its
        ' True result marks them as owned by this method, which decides the commit, rollback and
        ' disposal below.
        Dim myTransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = parCn

            With .Parameters
                ' The parameters are cleared first, since a command supplied by the caller may
                ' still carry those of an earlier call.
                .Clear()
                .Add(New SqlParameter("@parCsmPassFlag", parCsmPassFlag & ""))
                .Add(New SqlParameter("@parcsmPassDTime", DateTime.Now))
                ' The user becomes NULL only when it is Nothing, whereas the date and memo use <>
                ' Nothing, which also maps "" to NULL.
                .Add(New SqlParameter("@parcsmPassUser", IIf(parCsmPassUser Is Nothing, DBNull.Value, parCsmPassUser)))
                .Add(New SqlParameter("@parcsmPassDate", IIf(parCsmPassDate <> Nothing, parCsmPassDate, DBNull.Value)))
                .Add(New SqlParameter("@parcsmPassMemo", IIf(parCsmPassMemo <> Nothing, parCsmPassMemo, DBNull.Value)))

                ' The unit parameters are added on every call but appear in the SQL only when
                ' parAutoPass is "1". The unit user is the pass user plus "(代)", so "u01" becomes
                ' "u01(代)", and a missing user gives just "(代)".
                .Add(New SqlParameter("@parcsmUnitPassDTime", DateTime.Now))
                .Add(New SqlParameter("@parcsmUnitPassUser", parCsmPassUser & "(代)"))
                .Add(New SqlParameter("@parcsmUnitPassDate", IIf(parCsmPassDate <> Nothing, parCsmPassDate, DBNull.Value)))
                .Add(New SqlParameter("@parcsmUnitPassMemo", IIf(parCsmPassMemo <> Nothing, parCsmPassMemo, DBNull.Value)))

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
            End With

            ' On success, only an owned transaction is committed, and "Y" is returned. Under a
            ' caller's transaction nothing is committed here, so the update stays pending until
            ' the caller commits.
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
                If myTransFlag Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                '例外: 所有 Exception 都會在此被捕捉。
                If myTransFlag Then
                    ' On failure, an owned transaction is rolled back, the message is shown
                    ' through ToolsFun.WebMsgFun and "N" is returned. With a caller's transaction
                    ' the exception is rethrown, so the caller decides whether to roll back.
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                ' Only owned objects are disposed; a caller's command and connection stay open for
                ' later steps in its transaction.
                If myTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
    '=========================================================================
    Public Shared Function UpdateAccUnitPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                                     ByVal parCsmUnitPassFlag As String, ByVal parCsmUnitPassDate As String, _
                                     Optional ByVal parCsmUnitPassUser As String = Nothing, _
                                     Optional ByVal parCsmUnitPassMemo As String = Nothing, _
                                     Optional ByVal parCn As SqlConnection = Nothing, _
                                     Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                     Optional ByVal parTrans As SqlTransaction = Nothing) As String
        Dim strSql As String

        ' Writes only the unit-pass columns of the case's cashMain1 row. Parameter handling,
        ' ownership and the "Y"/"N" result are the same as in UpdateAccPassFlag.
        strSql = " Update cashMain1 Set csmUnitPassFlag =@parCsmUnitPassFlag  " & vbCrLf & _
               "               , csmUnitPassDate =@parCsmUnitPassDate , csmUnitPassDTime=@parCsmUnitPassDTime,  csmUnitPassUser=@parCsmUnitPassUser   " & vbCrLf & _
               "               , csmUnitPassMemo =@parCsmUnitPassMemo " & vbCrLf

        strSql &= " Where csmYear=@parCsmYear  And csmNo=@parCsmNo "
        Dim myTransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                .Clear()
                .Add(New SqlParameter("@parCsmUnitPassFlag", parCsmUnitPassFlag & ""))
                .Add(New SqlParameter("@parcsmUnitPassDTime", DateTime.Now))
                ' The same null rules apply: the user becomes NULL only when it is Nothing, while
                ' the date and memo become NULL when they are Nothing or "".
                .Add(New SqlParameter("@parcsmUnitPassUser", IIf(parCsmUnitPassUser Is Nothing, DBNull.Value, parCsmUnitPassUser)))
                .Add(New SqlParameter("@parcsmUnitPassDate", IIf(parCsmUnitPassDate <> Nothing, parCsmUnitPassDate, DBNull.Value)))
                .Add(New SqlParameter("@parcsmUnitPassMemo", IIf(parCsmUnitPassMemo <> Nothing, parCsmUnitPassMemo, DBNull.Value)))

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
            End With
            ' The commit, rollback and disposal follow the ChecMSDbCon result, as in
            ' UpdateAccPassFlag.
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
                If myTransFlag Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                '例外: 所有 Exception 都會在此被捕捉。
                If myTransFlag Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If myTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
    '=========================================================================
    Public Shared Function UpdateVerifyAccPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                                                  ByVal parcsmPassFlag As String, ByVal parcsmUnitPassFlag As String, _
                                                  ByVal parcsmPassUser As String, ByVal parcsmPassDate As String, _
                                                   Optional ByVal csmPassDTime As String = Nothing, _
                                                  Optional ByVal parcsmPassMemo As String = Nothing, _
                                                  Optional ByVal parcsmUnitPassDate As String = Nothing, _
                                                  Optional ByVal parcsmUnitPassDTime As String = Nothing, _
                                                 Optional ByVal parcsmUnitPassMemo As String = Nothing, _
                                                  Optional ByVal parcsmUnitPassUser As String = Nothing, _
                                                  Optional ByVal parCn As SqlConnection = Nothing, _
                                                  Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                                                Optional ByVal parReject As String = "0") As String
        Dim strSql As String

        ' Here the connection check runs before the SQL is built. mydate holds today's date as
        ' yyyy/MM/dd and is the fallback for any empty pass or unit-pass date.
        Dim myTransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim mydate As String = Format(DateTime.Now, "yyyy/MM/dd")
        strSql = "UPDATE cashMain1 " & vbCrLf & _
                 "   SET csmPassDate = @parcsmPassDate,csmPassDTime = @parcsmPassDTime,csmPassFlag = @parcsmPassFlag " & vbCrLf & _
                 "      ,csmPassMemo = @parcsmPassMemo,csmPassUser = @parcsmPassUser " & vbCrLf
        ' The unit columns are added when the unit flag is "1" or parReject is "1". So a unit flag
        ' of "0" with parReject "1" writes "0" as the unit flag, while with both at "0" the unit
        ' columns keep their stored values.
        If parcsmUnitPassFlag = "1" Or parReject = "1" Then
            strSql &= "      ,csmUnitPassDate = @parcsmUnitPassDate,csmUnitPassDTime = @parcsmUnitPassDTime " & vbCrLf & _
                  "      ,csmUnitPassFlag = @parcsmUnitPassFlag,csmUnitPassMemo = @parcsmUnitPassMemo " & vbCrLf & _
                  "      ,csmUnitPassUser = @parcsmUnitPassUser " & vbCrLf
        End If
        strSql &= " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo " & vbCrLf
        With parSqlCm
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = parCn
            .Parameters.Clear()
            With .Parameters
                ' An empty pass date becomes today rather than NULL, unlike in UpdateAccPassFlag.
                ' Both DTime columns take the current time, whatever csmPassDTime or
                ' parcsmUnitPassDTime hold.
                .Add(New SqlParameter("@parcsmPassDate", IIf(parcsmPassDate <> Nothing, parcsmPassDate, mydate)))
                .Add(New SqlParameter("@parcsmPassDTime", DateTime.Now))
                .Add(New SqlParameter("@parcsmPassFlag", parcsmPassFlag))
                .Add(New SqlParameter("@parcsmPassMemo", IIf(parcsmPassMemo <> Nothing, parcsmPassMemo, DBNull.Value)))
                .Add(New SqlParameter("@parcsmPassUser", IIf(parcsmPassUser <> Nothing, parcsmPassUser, DBNull.Value)))

                ' The unit date falls back in order: the unit date, then the pass date, then
                ' today. With both dates empty, it gets the current day as yyyy/MM/dd.
                .Add(New SqlParameter("@parcsmUnitPassDate", IIf(parcsmUnitPassDate <> Nothing, parcsmUnitPassDate, IIf(parcsmPassDate <> Nothing, parcsmPassDate, mydate))))
                .Add(New SqlParameter("@parcsmUnitPassDTime", DateTime.Now))
                .Add(New SqlParameter("@parcsmUnitPassFlag", parcsmUnitPassFlag))
                .Add(New SqlParameter("@parcsmUnitPassMemo", IIf(parcsmUnitPassMemo <> Nothing, parcsmUnitPassMemo, DBNull.Value)))
                ' When no unit user is given, the unit user becomes the pass user with "(代)"
                ' appended.
                .Add(New SqlParameter("@parcsmUnitPassUser", IIf(parcsmUnitPassUser <> Nothing, parcsmUnitPassUser, parcsmPassUser & "(代)")))

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
            End With

            ' The result and cleanup follow the same rule as the other update methods: an owned
            ' transaction is handled here, and a caller's transaction gets the exception.
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
                If myTransFlag Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                '例外: 所有 Exception 都會在此被捕捉。
                If myTransFlag Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If myTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
    Public Shared Function UpdateVerifyAccPassFlag_Dtl1(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                                            ByVal parcsmPassFlag As String, ByVal parcsmUnitPassFlag As String, _
                                            Optional ByVal parcsmReturnFlag As String = Nothing, _
                                                  Optional ByVal parcsmRejectCause As String = Nothing, _
                                            Optional ByVal parcsmUnitRejectCause As String = Nothing, _
                                                  Optional ByVal parcsmUnitReturnFlag As String = Nothing, _
                                                  Optional ByVal parCn As SqlConnection = Nothing, _
                                                  Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                                                Optional ByVal parReject As String = "0") As String
        Dim strSql As String

        ' Updates every cashDtl1 row of the case with the pass flag, return flag and reject cause.
        ' The unit columns are added only when the unit flag is "1".
        Dim myTransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim mydate As String = Format(DateTime.Now, "yyyy/MM/dd")
        strSql = "UPDATE cashDtl1 " & vbCrLf & _
                 "   SET csmPassFlag = @parcsmPassFlag,csmReturnFlag = @parcsmReturnFlag,csmRejectCause = @parcsmRejectCause " & vbCrLf
        If parcsmUnitPassFlag = "1" Then
            strSql &= "      ,csmUnitRejectCause = @parcsmUnitRejectCause,csmUnitPassFlag = @parcsmUnitPassFlag " & vbCrLf & _
                  "      ,csmUnitReturnFlag = @parcsmUnitReturnFlag " & vbCrLf
        End If
        strSql &= " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo " & vbCrLf
        With parSqlCm
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = parCn
            .Parameters.Clear()
            With .Parameters
                .Add(New SqlParameter("@parcsmPassFlag", parcsmPassFlag))
                .Add(New SqlParameter("@parcsmRejectCause", IIf(parcsmRejectCause <> Nothing, parcsmRejectCause, DBNull.Value)))
                ' An empty return flag takes the pass flag's value, so a pass flag of "1" with no
                ' return flag stores "1" in csmReturnFlag.
                .Add(New SqlParameter("@parcsmReturnFlag", IIf(parcsmReturnFlag <> Nothing, parcsmReturnFlag, parcsmPassFlag)))

                .Add(New SqlParameter("@parcsmUnitPassFlag", parcsmUnitPassFlag))
                ' The unit reject cause falls back to the general reject cause and then to NULL.
                ' The unit return flag defaults to the unit pass flag in the same way.
                .Add(New SqlParameter("@parcsmUnitRejectCause", IIf(parcsmUnitRejectCause <> Nothing, parcsmUnitRejectCause, IIf(parcsmRejectCause <> Nothing, parcsmRejectCause, DBNull.Value))))
                .Add(New SqlParameter("@parcsmUnitReturnFlag", IIf(parcsmUnitReturnFlag <> Nothing, parcsmUnitReturnFlag, parcsmUnitPassFlag)))

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
            End With

            ' On success an owned transaction commits and "Y" is returned. On failure it rolls
            ' back and gives "N", or the exception goes to the caller when the transaction is the
            ' caller's.
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
                If myTransFlag Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                '例外: 所有 Exception 都會在此被捕捉。
                If myTransFlag Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If myTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
    Public Shared Function UpdateVerifyAccUnitPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                                 ByVal parcsmUnitPassFlag As String, ByVal parcsmUnitPassUser As String, _
                                  ByVal parcsmUnitPassDate As String, Optional ByVal parcsmUnitPassDTime As String = Nothing, _
                                 Optional ByVal parcsmUnitPassMemo As String = Nothing, _
                                 Optional ByVal parCn As SqlConnection = Nothing, _
                                 Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                 Optional ByVal parTrans As SqlTransaction = Nothing, _
                               Optional ByVal parReject As String = "0") As String
        Dim strSql As String

        ' Writes only the unit-pass columns of the case's cashMain1 row. An empty unit date
        ' becomes today's yyyy/MM/dd, and the DTime column takes the current time.
        Dim myTransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim mydate As String = Format(DateTime.Now, "yyyy/MM/dd")
        strSql = "UPDATE cashMain1 " & vbCrLf & _
                 "   SET  " & vbCrLf & _
                 "       csmUnitPassDate = @parcsmUnitPassDate,csmUnitPassDTime = @parcsmUnitPassDTime " & vbCrLf & _
                 "      ,csmUnitPassFlag = @parcsmUnitPassFlag,csmUnitPassMemo = @parcsmUnitPassMemo " & vbCrLf & _
                 "      ,csmUnitPassUser = @parcsmUnitPassUser " & vbCrLf

        strSql &= " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo " & vbCrLf
        With parSqlCm
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = parCn
            .Parameters.Clear()
            With .Parameters
                .Add(New SqlParameter("@parcsmUnitPassDate", IIf(parcsmUnitPassDate <> Nothing, parcsmUnitPassDate, mydate)))
                .Add(New SqlParameter("@parcsmUnitPassDTime", DateTime.Now))
                .Add(New SqlParameter("@parcsmUnitPassFlag", parcsmUnitPassFlag))
                .Add(New SqlParameter("@parcsmUnitPassMemo", IIf(parcsmUnitPassMemo <> Nothing, parcsmUnitPassMemo, DBNull.Value)))
                ' The unit user is passed as given, with no "(代)" fallback, unlike
                ' UpdateVerifyAccPassFlag.
                .Add(New SqlParameter("@parcsmUnitPassUser", parcsmUnitPassUser))

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
            End With

            ' The commit, rollback and disposal depend on whether ChecMSDbCon reported ownership,
            ' as in the methods above.
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
                If myTransFlag Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                '例外: 所有 Exception 都會在此被捕捉。
                If myTransFlag Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If myTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
    Public Shared Function UpdateVerifyAccUnitPassFlag_Dtl1(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                               ByVal parcsmUnitPassFlag As String, _
                                      Optional ByVal parcsmUnitRejectCause As String = Nothing, _
                                       Optional ByVal parcsmUnitReturnFlag As String = Nothing, _
                                               Optional ByVal parCn As SqlConnection = Nothing, _
                                               Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                               Optional ByVal parTrans As SqlTransaction = Nothing, _
                                Optional ByVal parReject As String = "0") As String
        Dim strSql As String

        ' Writes the unit flag, unit reject cause and unit return flag to every cashDtl1 row of
        ' the case.
        Dim myTransFlag As Boolean = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim mydate As String = Format(DateTime.Now, "yyyy/MM/dd")
        strSql = "UPDATE cashDtl1 " & vbCrLf & _
                 "   SET " & vbCrLf & _
                 "       csmUnitRejectCause = @parcsmUnitRejectCause,csmUnitPassFlag = @parcsmUnitPassFlag " & vbCrLf & _
                 "      ,csmUnitReturnFlag = @parcsmUnitReturnFlag " & vbCrLf

        strSql &= " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo " & vbCrLf
        With parSqlCm
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = parCn
            .Parameters.Clear()
            With .Parameters

                .Add(New SqlParameter("@parcsmUnitPassFlag", parcsmUnitPassFlag))
                .Add(New SqlParameter("@parcsmUnitRejectCause", IIf(parcsmUnitRejectCause <> Nothing, parcsmUnitRejectCause, DBNull.Value)))
                ' An empty unit return flag takes the unit pass flag. An empty unit reject cause
                ' becomes NULL, since this method has no general cause to fall back on.
                .Add(New SqlParameter("@parcsmUnitReturnFlag", IIf(parcsmUnitReturnFlag <> Nothing, parcsmUnitReturnFlag, parcsmUnitPassFlag)))

                .Add(New SqlParameter("@parCsmYear", parCsmYear))
                .Add(New SqlParameter("@parCsmNo", parCsmNo))
            End With

            ' Ends like the other update methods: with an owned transaction it commits or rolls
            ' back and disposes, otherwise it rethrows to the caller.
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
                If myTransFlag Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                '例外: 所有 Exception 都會在此被捕捉。
                If myTransFlag Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                If myTransFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
End Class
