' Writes and removes rows of the actPayDtlExtra table, the per-detail extension data of a pay
' record keyed by acmYear, acmNo, acpPayYear, acpPayNo and acdNo. Both functions follow the same
' pattern. ChecMSDbCon decides, from the supplied command, transaction and connection, whether the
' call runs as its own single transaction. The SQL is then built with named parameters on parSqlCm
' and executed. In single-transaction mode the function commits or rolls back itself, shows any
' error and closes the connection. Otherwise the caller keeps ownership, errors are rethrown and
' the caller is left to commit.
Imports System.Data.SqlClient
Imports DB.BaseSql.DAT.BaseFun
Imports ToolsFun.WebDateFun
Imports ToolsFun

Partial Public Class BaseAct
    ''' <summary>
    ''' 加入工作項目請款明細延伸資料
    ''' </summary>
    ''' <returns>加入成功-Y;加入失敗-N</returns>
    Public Shared Function InsertActPayDtlExtraData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcdNo As Integer, Optional ByVal parAcdExtUserUnitNo As String = Nothing, Optional ByVal parAcdExtUserProNo As String = Nothing, Optional ByVal parActExtUserNo As String = Nothing, Optional ByVal parAcdExtSDate As String = Nothing, Optional ByVal parAcdExtEDate As String = Nothing, Optional ByVal parAcdExtHD1 As Double = 0, Optional ByVal parAcdExtHD2 As Double = 0, Optional ByVal parAcdExtHD3 As Double = 0, Optional ByVal parAcdExtHD4 As Double = 0, Optional ByVal parAcdExtHD5 As Double = 0, Optional ByVal parAcdExtHD6 As Double = 0, Optional ByVal parAcdExtHD7 As Double = 0, Optional ByVal parAcdExtHD8 As Double = 0, Optional ByVal parAcdExtHD9 As Double = 0, Optional ByVal parAcdExtHD10 As Double = 0, Optional ByVal parAcdExtHD11 As Double = 0, Optional ByVal parAcdExtHD12 As Double = 0, Optional ByVal parAcdExtHD13 As Double = 0, Optional ByVal parAcdExtHD14 As Double = 0, Optional ByVal parAcdExtHD15 As Double = 0, Optional ByVal parAcdExtHD16 As Double = 0, Optional ByVal parAcdExtHD17 As Double = 0, Optional ByVal parAcdExtHD18 As Double = 0, Optional ByVal parAcdExtHD19 As Double = 0, Optional ByVal parAcdExtHD20 As Double = 0, Optional ByVal parAcdExtHD21 As Double = 0, Optional ByVal parAcdExtHD22 As Double = 0, Optional ByVal parAcdExtHD23 As Double = 0, Optional ByVal parAcdExtHD24 As Double = 0, Optional ByVal parAcdExtHD25 As Double = 0, Optional ByVal parAcdExtHD26 As Double = 0, Optional ByVal parAcdExtHD27 As Double = 0, Optional ByVal parAcdExtHD28 As Double = 0, Optional ByVal parAcdExtHD29 As Double = 0, Optional ByVal parAcdExtHD30 As Double = 0, Optional ByVal parAcdExtHD31 As Double = 0, Optional ByVal parAcdExtHour As Double = 0, Optional ByVal parAcdExtPrice As Double = 0, Optional ByVal parAcdExtPKind As String = Nothing, Optional ByVal parAcdMoney As Double = 0, Optional ByVal parAcdPassMoney As Double = 0, Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String
        ' Result flag for the caller; it becomes "Y" only when both the insert and, in
        ' single-transaction mode, the commit finish without an exception.
        Dim stRetrunValue As String
        ' Everything below branches on this flag. True means this function owns parTrans and parCn
        ' and must commit, roll back and close them. False means they belong to the caller, and
        ' this call only adds one statement to the caller's work.
        Dim blnSigleTrans As Boolean = ChecMSDbCon(parSqlCm, parTrans, parCn) '檢測是不是單一交易
        ' The column list and the VALUES list are positional, and 48 columns are written. A new
        ' column must go at the same place in both lists and get a matching parameter below.
        Dim strSQL As String = " Insert Into actPayDtlExtra ( 
                                              acmYear , acmNo , acpPayYear , acpPayNo , acdNo , acdExtUserUnitNo 
                                           , acdExtUserProNo , actExtUserNo , acdExtSDate, acdExtEDate , acdExtHD1 , acdExtHD2 
                                           , acdExtHD3 , acdExtHD4 , acdExtHD5, acdExtHD6 , acdExtHD7 , acdExtHD8 
 , acdExtHD9 , acdExtHD10 , acdExtHD11 
 , acdExtHD12 , acdExtHD13 , acdExtHD14 
 , acdExtHD15 , acdExtHD16 , acdExtHD17 
 , acdExtHD18 , acdExtHD19 , acdExtHD20 
 , acdExtHD21 , acdExtHD22 , acdExtHD23 
 , acdExtHD24 , acdExtHD25 , acdExtHD26 
 , acdExtHD27 , acdExtHD28 , acdExtHD29 
 , acdExtHD30 , acdExtHD31 , acdExtHour 
 , acdExtPrice , acdExtPKind , acdMoney 
 , acdPassMoney , acvNo , acvSubNo 
                           ) Values (
   @paracmYear , @paracmNo , @paracpPayYear 
 , @paracpPayNo , @paracdNo , @paracdExtUserUnitNo 
 , @paracdExtUserProNo , @paractExtUserNo , @paracdExtSDate 
 , @paracdExtEDate , @paracdExtHD1 , @paracdExtHD2 
 , @paracdExtHD3 , @paracdExtHD4 , @paracdExtHD5 
 , @paracdExtHD6 , @paracdExtHD7 , @paracdExtHD8 
 , @paracdExtHD9 , @paracdExtHD10 , @paracdExtHD11 
 , @paracdExtHD12 , @paracdExtHD13 , @paracdExtHD14 
 , @paracdExtHD15 , @paracdExtHD16 , @paracdExtHD17 
 , @paracdExtHD18 , @paracdExtHD19 , @paracdExtHD20 
 , @paracdExtHD21 , @paracdExtHD22 , @paracdExtHD23 
 , @paracdExtHD24 , @paracdExtHD25 , @paracdExtHD26 
 , @paracdExtHD27 , @paracdExtHD28 , @paracdExtHD29 
 , @paracdExtHD30 , @paracdExtHD31 , @paracdExtHour 
 , @paracdExtPrice , @paracdExtPKind , @paracdMoney 
 , @paracdPassMoney , @paracvNo , @paracvSubNo 
                            )"
        '赋值
        With parSqlCm
            .CommandText = strSQL
            With .Parameters
                ' The five key values are sent exactly as given, including zero, so the key
                ' columns are never written as NULL.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracdNo", parAcdNo))
                ' In VB a Nothing string compares equal to "", so both an omitted argument and an
                ' empty string are stored as DBNull. IIf evaluates both branches, which has no
                ' side effects here.
                .Add(New SqlParameter("@paracdExtUserUnitNo", IIf(parAcdExtUserUnitNo = "", DBNull.Value, parAcdExtUserUnitNo)))
                .Add(New SqlParameter("@paracdExtUserProNo", IIf(parAcdExtUserProNo = "", DBNull.Value, parAcdExtUserProNo)))
                .Add(New SqlParameter("@paractExtUserNo", IIf(parActExtUserNo = "", DBNull.Value, parActExtUserNo)))
                ' StrToDate from ToolsFun.WebDateFun turns the text date into the string sent to
                ' SQL. Whenever it yields an empty string, the column is written as NULL; strDate
                ' is reused for the end date.
                Dim strDate As String = StrToDate(parAcdExtSDate, 0)
                .Add(New SqlParameter("@paracdExtSDate", IIf(strDate = "", DBNull.Value, strDate)))
                strDate = StrToDate(parAcdExtEDate, 0)
                .Add(New SqlParameter("@paracdExtEDate", IIf(strDate = "", DBNull.Value, strDate)))
                ' Each daily value HD1 to HD31 maps zero to SqlDouble.Null, so a day with no hours
                ' is stored as NULL rather than 0. For example, parAcdExtHD3 = 0 writes NULL while
                ' 7.5 writes 7.5. Because the optional default is 0, any day not passed is NULL
                ' too.
                .Add(New SqlParameter("@paracdExtHD1", IIf(Val(parAcdExtHD1) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD1))))
                .Add(New SqlParameter("@paracdExtHD2", IIf(Val(parAcdExtHD2) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD2))))
                .Add(New SqlParameter("@paracdExtHD3", IIf(Val(parAcdExtHD3) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD3))))
                .Add(New SqlParameter("@paracdExtHD4", IIf(Val(parAcdExtHD4) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD4))))
                .Add(New SqlParameter("@paracdExtHD5", IIf(Val(parAcdExtHD5) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD5))))
                .Add(New SqlParameter("@paracdExtHD6", IIf(Val(parAcdExtHD6) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD6))))
                .Add(New SqlParameter("@paracdExtHD7", IIf(Val(parAcdExtHD7) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD7))))
                .Add(New SqlParameter("@paracdExtHD8", IIf(Val(parAcdExtHD8) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD8))))
                .Add(New SqlParameter("@paracdExtHD9", IIf(Val(parAcdExtHD9) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD9))))
                .Add(New SqlParameter("@paracdExtHD10", IIf(Val(parAcdExtHD10) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD10))))
                .Add(New SqlParameter("@paracdExtHD11", IIf(Val(parAcdExtHD11) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD11))))
                .Add(New SqlParameter("@paracdExtHD12", IIf(Val(parAcdExtHD12) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD12))))
                .Add(New SqlParameter("@paracdExtHD13", IIf(Val(parAcdExtHD13) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD13))))
                .Add(New SqlParameter("@paracdExtHD14", IIf(Val(parAcdExtHD14) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD14))))
                .Add(New SqlParameter("@paracdExtHD15", IIf(Val(parAcdExtHD15) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD15))))
                .Add(New SqlParameter("@paracdExtHD16", IIf(Val(parAcdExtHD16) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD16))))
                .Add(New SqlParameter("@paracdExtHD17", IIf(Val(parAcdExtHD17) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD17))))
                .Add(New SqlParameter("@paracdExtHD18", IIf(Val(parAcdExtHD18) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD18))))
                .Add(New SqlParameter("@paracdExtHD19", IIf(Val(parAcdExtHD19) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD19))))
                .Add(New SqlParameter("@paracdExtHD20", IIf(Val(parAcdExtHD20) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD20))))
                .Add(New SqlParameter("@paracdExtHD21", IIf(Val(parAcdExtHD21) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD21))))
                .Add(New SqlParameter("@paracdExtHD22", IIf(Val(parAcdExtHD22) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD22))))
                .Add(New SqlParameter("@paracdExtHD23", IIf(Val(parAcdExtHD23) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD23))))
                .Add(New SqlParameter("@paracdExtHD24", IIf(Val(parAcdExtHD24) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD24))))
                .Add(New SqlParameter("@paracdExtHD25", IIf(Val(parAcdExtHD25) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD25))))
                .Add(New SqlParameter("@paracdExtHD26", IIf(Val(parAcdExtHD26) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD26))))
                .Add(New SqlParameter("@paracdExtHD27", IIf(Val(parAcdExtHD27) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD27))))
                .Add(New SqlParameter("@paracdExtHD28", IIf(Val(parAcdExtHD28) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD28))))
                .Add(New SqlParameter("@paracdExtHD29", IIf(Val(parAcdExtHD29) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD29))))
                .Add(New SqlParameter("@paracdExtHD30", IIf(Val(parAcdExtHD30) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD30))))
                .Add(New SqlParameter("@paracdExtHD31", IIf(Val(parAcdExtHD31) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHD31))))
                ' Total hours and price follow the same zero-to-NULL rule as the daily values.
                .Add(New SqlParameter("@paracdExtHour", IIf(Val(parAcdExtHour) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtHour))))
                .Add(New SqlParameter("@paracdExtPrice", IIf(Val(parAcdExtPrice) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdExtPrice))))
                ' The price kind uses the same Nothing-or-empty to DBNull rule as the user fields
                ' above.
                .Add(New SqlParameter("@paracdExtPKind", IIf(parAcdExtPKind = "", DBNull.Value, parAcdExtPKind)))
                ' A zero amount or zero approved amount is likewise stored as NULL, so the table
                ' holds NULL, not 0, for either one when it is zero.
                .Add(New SqlParameter("@paracdMoney", IIf(Val(parAcdMoney) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdMoney))))
                .Add(New SqlParameter("@paracdPassMoney", IIf(Val(parAcdPassMoney) = 0, System.Data.SqlTypes.SqlDouble.Null, Val(parAcdPassMoney))))
                ' Unlike the other numeric fields, acvNo and acvSubNo are never turned into NULL:
                ' their default of 0 is written as 0.
                .Add(New SqlParameter("@paracvNo", Val(parAcvNo)))
                .Add(New SqlParameter("@paracvSubNo", Val(parAcvSubNo)))
            End With
        End With
        ' Execution, commit and cleanup share one Try, so a failing insert in single-transaction
        ' mode still rolls back and releases the connection.
        Try
            parSqlCm.CommandText = strSQL
            ' ExecuteNonQuery runs on whatever connection and transaction parSqlCm already
            ' carries; this function does not assign either one to the command itself.
            parSqlCm.ExecuteNonQuery()
            ' Clearing the parameters lets a caller reuse the same command for its next statement
            ' in the transaction; otherwise leftover parameters would travel with that statement.
            parSqlCm.Parameters.Clear()
            ' Commit happens only when this call owns the transaction. In shared mode the empty
            ' Else leaves the commit to the caller, so several inserts and deletes succeed or fail
            ' together.
            If blnSigleTrans = True Then
                parTrans.Commit()
            Else
            End If
            stRetrunValue = "Y"

        Catch ex As Exception
            ' Own transaction: roll back, show the message through WebMsgFun.Show, and fall
            ' through to return "N" instead of throwing.
            If blnSigleTrans = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                ' Shared transaction: the exception goes up so the caller can roll back its whole
                ' batch, and the "N" assignment below is not reached.
                Throw ex
            End If
            stRetrunValue = "N"
        Finally
            ' Only a self-owned command and connection are disposed and closed here. In shared
            ' mode they stay open for the caller's next statement.
            If blnSigleTrans = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        ' In shared mode the only value returned is "Y", since failures leave as exceptions. "N"
        ' comes only from a self-owned call that failed.
        Return stRetrunValue
    End Function

    ''' <summary>
    ''' 刪除請款項目明細延伸資料
    ''' </summary>
    ''' <param name="parAcmYear">請款項目年度</param>
    ''' <param name="parAcmNo">請款項目編號</param>
    ''' <param name="parAcpPayNo">請款紀錄編號</param>
    ''' <param name="parAcdNo">明細編號</param>
    ''' <returns>刪除成功-Y;刪除失敗-N</returns>
    Public Shared Function DeleteActPayDtlExtraData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, Optional ByVal parAcdNo As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As System.Data.SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As String
        ' Same "Y"/"N" convention as the insert: "N" is returned only after a rolled-back
        ' single-transaction call.
        Dim stRetrunValue As String
        ' Decides ownership exactly as in InsertActPayDtlExtraData. True means commit, rollback
        ' and connection cleanup all happen inside this function.
        Dim blnSigleTrans As Boolean = ChecMSDbCon(parSqlCm, parTrans, parCn) '检测是不是单一事务

        ' Where 1=1 lets optional conditions be appended with a leading And. The four pay-record
        ' keys are always part of the filter.
        Dim strSQL As String = " Delete From  actPayDtlExtra  
                                  Where 1=1 
                                                  And acmYear = @paracmYear And acmNo = @paracmNo 
                                                  And acpPayYear = @paracpPayYear And acpPayNo = @paracpPayNo 
"
        ' parAcdNo sets the scope of the delete. A positive value deletes one detail's extension
        ' data. The default 0, or any negative value, deletes every extension row of the pay
        ' record. For example, acmYear 113, acmNo 5, acpPayYear 113, acpPayNo 2 with parAcdNo 0
        ' clears all its details.
        If parAcdNo > 0 Then
            strSQL += "  And acdNo = @paracdNo 
"
        End If
        '赋值
        With parSqlCm
            .CommandText = strSQL
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                ' This test must match the one that appended the clause. The clause without its
                ' parameter would fail with an undeclared @paracdNo.
                If parAcdNo > 0 Then
                    .Add(New SqlParameter("@paracdNo", parAcdNo))
                End If
            End With
        End With

        ' Execution, commit and cleanup mirror the insert, so ownership rules are identical.
        Try
            parSqlCm.CommandText = strSQL
            ' Deleting zero rows is not an error. The affected-row count is ignored, so "Y" is
            ' returned even when nothing matched.
            parSqlCm.ExecuteNonQuery()
            ' Clearing lets a shared command be reused by the caller's next statement without
            ' these parameters.
            parSqlCm.Parameters.Clear()
            If blnSigleTrans = True Then
                parTrans.Commit()
            Else
            End If
            stRetrunValue = "Y"

        Catch ex As Exception
            ' On failure, a self-owned call rolls back, shows the message and returns "N". A
            ' shared call rethrows below so the caller's whole transaction can be rolled back.
            If blnSigleTrans = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            stRetrunValue = "N"
        Finally
            ' Only a self-owned command and connection are released; a caller-owned connection
            ' stays open.
            If blnSigleTrans = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        Return stRetrunValue
    End Function


End Class
