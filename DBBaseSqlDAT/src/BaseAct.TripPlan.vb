' Inserts and deletes travel-plan rows in two tables: actPayDtlTrl holds per-item detail, and
' actMainTrl holds the header keyed by acmYear and acmNo. All four methods follow the same order
' of steps. BaseFun.ChecMSDbCon runs first and its Boolean result is kept. The command's parameter
' collection is then cleared and refilled, and the statement runs with ExecuteNonQuery, returning
' "Y". When that flag is True, the method itself commits or rolls back and disposes the command
' and connection. When it is False, nothing is committed or closed here and errors are rethrown,
' so several calls can share one command and transaction. Blank strings are stored as NULL.
Imports System.Data.SqlClient
Imports MyDBTools.WebConfig
Imports ToolsFun


Partial Public Class BaseAct

#Region " 請示作業-公出計畫表單單號Trl "

    ''' <summary> 請示作業-公出計畫表單單號(Trl) -- Insert 
    ''' </summary>
    ''' <param name="parAcdNo"> 項次號</param>
    ''' <param name="parAcvNo">專出單號 </param> 
    ''' <param name="parAcvSubNo">專出項號</param> 
    Public Shared Function InsertActPayDtlTrlData(ByVal parAcmYear As Integer, _
                                                  ByVal parAcmNo As Integer, _
                                                  ByVal parAcmNoPrv As Integer, _
                                                  ByVal parAcpPayYear As Integer, _
                                                  ByVal parAcpPayNo As Integer, _
                                                  ByVal parAcdNo As Integer, _
                                                  ByVal parAcdTrlDate As String, _
                                                  ByVal parAcdTrlPM As String, _
                                                  ByVal parAcdTrlAM As String, _
                                                  ByVal parAcdTrlAddrS As String, _
                                                  ByVal parAcdTrlAddrE As String, _
                                                  Optional ByVal parAcdHolidayFlag As String = Nothing, _
                                                  Optional ByVal parAcdTrlOrgName As String = Nothing, _
                                                  Optional ByVal parAcdMemo As String = Nothing, _
                                                  Optional ByVal parAcdTrlTAir As Double = 0, _
                                                  Optional ByVal parAcdTrlTCar As Double = 0, _
                                                  Optional ByVal parAcdTrlTRail As Double = 0, _
                                                  Optional ByVal parAcdTrlTBoats As Double = 0, _
                                                  Optional ByVal parAcdTrlStay As Double = 0, _
                                                  Optional ByVal parAcdTrlFAgency As Double = 0, _
                                                  Optional ByVal parAcdTrlFInsurance As Double = 0, _
                                                  Optional ByVal parAcdTrlFAssign As Double = 0, _
                                                  Optional ByVal parAcdTrlFEntertain As Double = 0, _
                                                  Optional ByVal parAcdTrlFMisce As Double = 0, _
                                                  Optional ByVal parAcdTrlFmKind As String = "0", _
                                                  Optional ByVal parAcdTrlFmMeal As String = "0", _
                                                  Optional ByVal parAcdTrlFmKm As String = "0", _
                                                  Optional ByVal parAcdTrlPayCnt As String = Nothing, _
                                                  Optional ByVal parAcdMoney As Double = 0, _
                                                  Optional ByVal parAcdTrlSubMemo As String = Nothing, _
                                                  Optional ByVal parAcdTrlCloseFlag As String = Nothing, _
                                                  Optional ByVal parAcdPassMoney As Double = 0, _
                                                  Optional ByVal parAcvNo As Integer = 0, _
                                                  Optional ByVal parAcvSubNo As Integer = 0, _
                                                  Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                                                  Optional ByVal parCn As SqlConnection = Nothing _
                                                  )

        ' Inserts one actPayDtlTrl row, with one column per argument. No return type is declared,
        ' so the result is an Object holding "Y" or "N". "N" is only returned when this method
        ' owns the transaction and the insert fails; otherwise the exception reaches the caller.
        Dim tExecuteSqlCo As Boolean, tSCm As SqlCommand
        Dim tStrSql As String
        '一、資料準備
        tExecuteSqlCo = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' tSCm is read only after the check, so it uses whatever command parSqlCm holds once
        ' ChecMSDbCon has run. A True flag means this method must commit, roll back and dispose
        ' that command, its transaction and its connection.
        tSCm = parSqlCm

        '二、sql

        tStrSql = "Insert Into actPayDtlTrl(" & _
                  "                                    acmYear, acmNo, acmNoPrv, acpPayYear, acpPayNo, acdNo, acdHolidayFlag " & vbCrLf & _
                  "                               ,  acdTrlDate, acdTrlPM, acdTrlAM, acdTrlAddrS, acdTrlAddrE, acdTrlOrgName " & vbCrLf & _
                  "                              ,   acdMemo, acdTrlTAir, acdTrlTCar, acdTrlTRail, acdTrlTBoats, acdTrlStay " & vbCrLf & _
                  "                              ,   acdTrlFAgency, acdTrlFInsurance, acdTrlFAssign, acdTrlFEntertain  " & vbCrLf & _
                  "                              ,   acdTrlFMisce, acdTrlFmKind, acdTrlFmMeal, acdTrlFmKm, acdTrlPayCnt " & vbCrLf & _
                  "                              ,   acdMoney, acdTrlSubMemo, acdTrlCloseFlag, acdPassMoney, acvNo, acvSubNo " & vbCrLf & _
                  "  ) Values (  " & vbCrLf & _
                  "                              @paracmYear, @paracmNo, @paracmNoPrv, @paracpPayYear, @paracpPayNo, @paracdNo, @paracdHolidayFlag  " & vbCrLf & _
                  "                          ,   @paracdTrlDate, @paracdTrlPM, @paracdTrlAM, @paracdTrlAddrS, @paracdTrlAddrE, @paracdTrlOrgName  " & vbCrLf & _
                  "                          ,   @paracdMemo, @paracdTrlTAir, @paracdTrlTCar, @paracdTrlTRail, @paracdTrlTBoats, @paracdTrlStay " & vbCrLf & _
                  "                          ,   @paracdTrlFAgency, @paracdTrlFInsurance, @paracdTrlFAssign, @paracdTrlFEntertain  " & vbCrLf & _
                  "                          ,   @paracdTrlFMisce, @paracdTrlFmKind, @paracdTrlFmMeal, @paracdTrlFmKm, @paracdTrlPayCnt  " & vbCrLf & _
                  "                          ,   @paracdMoney, @paracdTrlSubMemo, @paracdTrlCloseFlag, @paracdPassMoney, @paracvNo, @paracvSubNo " & vbCrLf & _
                  " ) " & vbCrLf


        '三、設定值
        '  Clear 參數
        With tSCm.Parameters
            ' A command reused from an earlier call may still carry parameters; clearing first
            ' keeps the parameter names matched one-to-one with this statement.
            If .Count > 0 Then .Clear()

            .Add(New System.Data.SqlClient.SqlParameter("@paracmYear", parAcmYear))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmNo", parAcmNo))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmNoPrv", parAcmNoPrv))
            .Add(New System.Data.SqlClient.SqlParameter("@paracpPayYear", parAcpPayYear))
            .Add(New System.Data.SqlClient.SqlParameter("@paracpPayNo", parAcpPayNo))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdNo", parAcdNo))
            ' Concatenating "" turns Nothing into an empty string, so Nothing and "" both become
            ' DBNull. For example, parAcdHolidayFlag = Nothing gives NULL, while "Y" is stored as
            ' "Y". The & operator binds tighter than =, so the concatenation is done before the
            ' comparison.
            .Add(New System.Data.SqlClient.SqlParameter("@paracdHolidayFlag", IIf(parAcdHolidayFlag & "" = "", DBNull.Value, parAcdHolidayFlag)))

            ' The date, time and address arguments are required by the signature, but passing ""
            ' for them still stores NULL.
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlDate", IIf(parAcdTrlDate & "" = "", DBNull.Value, parAcdTrlDate)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlPM", IIf(parAcdTrlPM & "" = "", DBNull.Value, parAcdTrlPM)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlAM", IIf(parAcdTrlAM & "" = "", DBNull.Value, parAcdTrlAM)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlAddrS", IIf(parAcdTrlAddrS & "" = "", DBNull.Value, parAcdTrlAddrS)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlAddrE", IIf(parAcdTrlAddrE & "" = "", DBNull.Value, parAcdTrlAddrE)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlOrgName", IIf(parAcdTrlOrgName & "" = "", DBNull.Value, parAcdTrlOrgName)))

            .Add(New System.Data.SqlClient.SqlParameter("@paracdMemo", IIf(parAcdMemo & "" = "", DBNull.Value, parAcdMemo)))
            ' The amount arguments default to 0 and are passed as Doubles with no NULL mapping, so
            ' an omitted amount is stored as 0. SqlParameter infers the SQL type from each value.
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlTAir", parAcdTrlTAir))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlTCar", parAcdTrlTCar))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlTRail", parAcdTrlTRail))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlTBoats", parAcdTrlTBoats))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlStay", parAcdTrlStay))

            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFAgency", parAcdTrlFAgency))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFInsurance", parAcdTrlFInsurance))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFAssign", parAcdTrlFAssign))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFEntertain", parAcdTrlFEntertain))

            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFMisce", parAcdTrlFMisce))
            ' These three strings default to "0" and skip the blank check, so an explicit "" is
            ' stored as an empty string rather than NULL.
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFmKind", parAcdTrlFmKind))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFmMeal", parAcdTrlFmMeal))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlFmKm", parAcdTrlFmKm))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlPayCnt", IIf(parAcdTrlPayCnt & "" = "", DBNull.Value, parAcdTrlPayCnt)))

            .Add(New System.Data.SqlClient.SqlParameter("@paracdMoney", parAcdMoney))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlSubMemo", IIf(parAcdTrlSubMemo & "" = "", DBNull.Value, parAcdTrlSubMemo)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracdTrlCloseFlag", IIf(parAcdTrlCloseFlag & "" = "", DBNull.Value, parAcdTrlCloseFlag)))

            ' A zero passed money stays 0 instead of becoming NULL, so acdPassMoney always gets a
            ' number. This differs from acvNo and acvSubNo just below.
            .Add(New System.Data.SqlClient.SqlParameter("@paracdPassMoney", IIf(parAcdPassMoney = 0, 0, parAcdPassMoney)))

            ' Zero is treated as "no slip". For example, parAcvNo = 0 stores NULL, while 15 stores
            ' 15; the same rule applies to parAcvSubNo.
            .Add(New System.Data.SqlClient.SqlParameter("@paracvNo", IIf(parAcvNo = 0, DBNull.Value, parAcvNo)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracvSubNo", IIf(parAcvSubNo = 0, DBNull.Value, parAcvSubNo)))
        End With

        '四、例行固定結構 (需建立 Try...Catch...Finally)
        Try
            ' CommandText is assigned only after the parameters are built. Clearing the parameters
            ' after execution leaves a shared command empty for the caller's next statement.
            With tSCm
                .CommandText = tStrSql
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            ' The commit only happens when this method owns the transaction; a caller-supplied
            ' transaction stays open for the caller to commit.
            If tExecuteSqlCo Then parTrans.Commit()  '執行 Transaction
            InsertActPayDtlTrlData = "Y"

        Catch Ex As Exception
            ' With an owned transaction, a failure is rolled back, shown to the user through
            ' WebMsgFun.Show and reported as "N". Otherwise it is rethrown, so the "N" assignment
            ' below runs only in the owned branch and the caller must roll back its own
            ' transaction.
            If tExecuteSqlCo Then
                parTrans.Rollback()
                WebMsgFun.Show(Ex.Message)
            Else
                Throw Ex
            End If
            InsertActPayDtlTrlData = "N"
        Finally
            ' Disposal follows the same flag, so a command and connection supplied by the caller
            ' are left open for further calls.
            If tExecuteSqlCo Then
                parSqlCm.Dispose()   '把生成的command與connection釋放掉
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary> 請示作業-公出計畫表單單號 (Trl) -- Delete  
    ''' </summary>
    ''' <remarks> 不單純只是第一支 ActPayDtl，尚要加上 acdNo</remarks>
    Public Shared Function DeleteActPayDtlTrlData(ByVal parAcmYear As Integer, _
                                                    ByVal parAcmNoPrv As Integer, _
                                                    ByVal parAcpPayYear As Integer, _
                                                    ByVal parAcpPayNo As Integer, _
                                                    Optional ByVal parAcmNo As Integer = 0, _
                                                    Optional ByVal parAcdNo As Integer = 0, _
                                                    Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                                    Optional ByRef parTrans As SqlTransaction = Nothing, _
                                                    Optional ByVal parCn As SqlConnection = Nothing _
                                                    )

        ' Deletes actPayDtlTrl rows matching four fixed keys, optionally narrowed by acmNo and
        ' acdNo. It returns "Y"/"N" and handles transactions, errors and cleanup in the same way
        ' as InsertActPayDtlTrlData.
        Dim tExecuteSqlCo As Boolean, tSCm As SqlCommand
        Dim tStrSql As String
        '一、資料準備
        tExecuteSqlCo = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        tSCm = parSqlCm

        '二、sql
        tStrSql = " Delete  From  actPayDtlTrl  Where  acmYear=@paracmYear  And acmNoPrv=@paracmNoPrv And acpPayYear =@paracpPayYear And acpPayNo=@paracpPayNo  "

        ' Each optional key adds a clause only when it is positive, so 0 or a negative value
        ' widens the delete. For example, parAcmNo = 0 and parAcdNo = 3 remove item 3 under every
        ' acmNo for that year, previous number and payment.
        If parAcmNo > 0 Then
            tStrSql &= " And acmNo=@paracmNo "
        End If

        If parAcdNo > 0 Then
            tStrSql &= " And acdNo=@paracdNo "
        End If

        '三、設定值
        '  Clear 參數
        With tSCm.Parameters
            ' The command may carry parameters from an earlier call, so they are removed before
            ' this statement's own are added.
            If .Count > 0 Then .Clear()

            .Add(New System.Data.SqlClient.SqlParameter("@paracmYear", parAcmYear))
            ' These parameters are added under the same conditions as the clauses above, so the
            ' SQL never references a missing parameter. SqlClient matches parameters by name, so
            ' the order they are added in does not matter.
            If parAcmNo > 0 Then
                .Add(New System.Data.SqlClient.SqlParameter("@paracmNo", parAcmNo))
            End If
            .Add(New System.Data.SqlClient.SqlParameter("@paracmNoPrv", parAcmNoPrv))
            .Add(New System.Data.SqlClient.SqlParameter("@paracpPayYear", parAcpPayYear))
            .Add(New System.Data.SqlClient.SqlParameter("@paracpPayNo", parAcpPayNo))
            If parAcdNo > 0 Then
                .Add(New System.Data.SqlClient.SqlParameter("@paracdNo", parAcdNo))
            End If
        End With

        '四、例行固定結構 (需建立 Try...Catch...Finally)
        Try
            With tSCm
                .CommandText = tStrSql
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            ' The delete is committed here only when this method owns the transaction; otherwise
            ' it stays pending in the caller's transaction.
            If tExecuteSqlCo Then parTrans.Commit()  '執行 Transaction
            DeleteActPayDtlTrlData = "Y"

        Catch Ex As Exception
            ' An owned transaction is rolled back and "N" is returned; a caller's transaction gets
            ' the exception instead and is left for the caller to roll back.
            If tExecuteSqlCo Then
                parTrans.Rollback()
                WebMsgFun.Show(Ex.Message)
            Else
                Throw Ex
            End If
            DeleteActPayDtlTrlData = "N"
        Finally
            ' Only resources owned through the flag are released; the caller's command and
            ' connection stay usable.
            If tExecuteSqlCo Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function


#End Region

#Region " 請示作業-公出計畫表單單號(Trl) "

    ''' <summary> 請示作業-公出計畫表單單號(Trl) -- Insert 
    ''' </summary>
    Public Shared Function InsertActMainTrlData(ByVal parAcmYear As Integer, _
                                                  ByVal parAcmNo As Integer, _
                                                  Optional ByVal parAcmTrlAddr As String = Nothing, _
                                                  Optional ByVal parAcmTrlMemo As String = Nothing, _
                                                  Optional ByVal parAcmTrlNextFlag As String = Nothing, _
                                                  Optional ByVal parAcmTrlWordNum As String = Nothing, _
                                                  Optional ByVal parAcmTrlAirFlag As String = Nothing, _
                                                  Optional ByVal parAcmTrlStayFlag As String = Nothing, _
                                                  Optional ByVal parAcmTrlStaySDate As String = Nothing, _
                                                  Optional ByVal parAcmTrlStayEDate As String = Nothing, _
                                                  Optional ByVal parAcmTrlThsrcFlag As String = Nothing, _
                                                  Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                                                  Optional ByVal parCn As SqlConnection = Nothing _
                                                  )

        ' Inserts one actMainTrl header row for acmYear/acmNo. It returns "Y" or "N" with the same
        ' ownership rules as the detail insert, and stores empty strings as NULL.
        Dim tExecuteSqlCo As Boolean, tSCm As SqlCommand
        Dim tStrSql As String
        '一、資料準備
        tExecuteSqlCo = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        tSCm = parSqlCm

        '二、sql

        tStrSql = " Insert Into actMainTrl (" & _
                  "                                               acmYear, acmNo, acmTrlAddr, acmTrlMemo, acmTrlNextFlag, acmTrlWordNum" & _
                  "                                              , acmTrlAirFlag, acmTrlStayFlag, acmTrlStaySDate, acmTrlStayEDate,  acmTrlThsrcFlag" & _
                  "                              ) Values (" & _
                  "                                               @paracmYear, @paracmNo, @paracmTrlAddr, @paracmTrlMemo, @paracmTrlNextFlag, @paracmTrlWordNum" & _
                  "                                           , @paracmTrlAirFlag, @paracmTrlStayFlag, @paracmTrlStaySDate, @paracmTrlStayEDate, @paracmTrlThsrcFlag" & _
                  "                                           )"



        '三、設定值
        '  Clear 參數
        With tSCm.Parameters
            If .Count > 0 Then .Clear()

            .Add(New System.Data.SqlClient.SqlParameter("@paracmYear", parAcmYear))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmNo", parAcmNo))

            ' Each text argument defaults to Nothing; appending "" makes Nothing and "" both store
            ' NULL.
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlAddr", IIf(parAcmTrlAddr & "" = "", DBNull.Value, parAcmTrlAddr)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlMemo", IIf(parAcmTrlMemo & "" = "", DBNull.Value, parAcmTrlMemo)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlNextFlag", IIf(parAcmTrlNextFlag & "" = "", DBNull.Value, parAcmTrlNextFlag)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlWordNum", IIf(parAcmTrlWordNum & "" = "", DBNull.Value, parAcmTrlWordNum)))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlAirFlag", IIf(parAcmTrlAirFlag & "" = "", DBNull.Value, parAcmTrlAirFlag)))

            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlStayFlag", IIf(parAcmTrlStayFlag & "" = "", DBNull.Value, parAcmTrlStayFlag)))

            Dim tStrDate As String
            ' The stay start date goes through WebDateFun.StrToDate before binding. The blank
            ' check is applied to the converted string, so any empty result of the conversion is
            ' stored as NULL.
            tStrDate = WebDateFun.StrToDate(parAcmTrlStaySDate, 0)
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlStaySDate", IIf(tStrDate & "" = "", DBNull.Value, tStrDate)))

            ' The same conversion and empty-to-NULL rule apply to the stay end date, reusing
            ' tStrDate.
            tStrDate = WebDateFun.StrToDate(parAcmTrlStayEDate, 0)
            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlStayEDate", IIf(tStrDate & "" = "", DBNull.Value, tStrDate)))


            .Add(New System.Data.SqlClient.SqlParameter("@paracmTrlThsrcFlag", IIf(parAcmTrlThsrcFlag & "" = "", DBNull.Value, parAcmTrlThsrcFlag)))
        End With

        '四、例行固定結構 (需建立 Try...Catch...Finally)
        Try
            ' The statement runs on the settled command, and its parameters are then cleared so a
            ' shared command starts empty next time.
            With tSCm
                .CommandText = tStrSql
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            ' The insert is committed only for an owned transaction; with a caller's transaction
            ' it stays pending until the caller commits.
            If tExecuteSqlCo Then parTrans.Commit()  '執行 Transaction
            InsertActMainTrlData = "Y"

        Catch Ex As Exception
            ' An owned transaction is rolled back, the message is shown and "N" is returned;
            ' otherwise the exception goes to the caller without a rollback here.
            If tExecuteSqlCo Then
                parTrans.Rollback()
                WebMsgFun.Show(Ex.Message)
            Else
                Throw Ex
            End If
            InsertActMainTrlData = "N"
        Finally
            ' Command and connection are disposed only when the flag says this method owns them.
            If tExecuteSqlCo Then
                parSqlCm.Dispose()   '把生成的command與connection釋放掉
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary> 請示作業-公出計畫表單單號(Trl) -- Delete  
    ''' </summary>
    Public Shared Function DeleteActMainTrlData(ByVal parAcmYear As Integer, _
                                                  ByVal parAcmNo As Integer, _
                                                  Optional ByVal parAcmTrlAddr As String = Nothing, _
                                                  Optional ByVal parAcmTrlMemo As String = Nothing, _
                                                  Optional ByVal parAcmTrlNextFlag As String = Nothing, _
                                                  Optional ByVal parAcmTrlWordNum As String = Nothing, _
                                                  Optional ByVal parAcmTrlAirFlag As String = Nothing, _
                                                  Optional ByVal parAcmTrlStayFlag As String = Nothing, _
                                                  Optional ByVal parAcmTrlStaySDate As String = Nothing, _
                                                  Optional ByVal parAcmTrlStayEDate As String = Nothing, _
                                                  Optional ByVal parAcmTrlThsrcFlag As String = Nothing, _
                                                  Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                                                  Optional ByVal parCn As SqlConnection = Nothing _
                                                  )

        ' Deletes actMainTrl rows, matching on acmYear and acmNo only. It does not touch
        ' actPayDtlTrl, so any detail rows must be removed through DeleteActPayDtlTrlData. It
        ' returns "Y"/"N" under the same transaction rules as the other methods.
        Dim tExecuteSqlCo As Boolean, tSCm As SqlCommand
        Dim tStrSql As String
        '一、資料準備
        tExecuteSqlCo = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        tSCm = parSqlCm

        '二、sql
        tStrSql = " Delete  From  actMainTrl Where  acmYear=@paracmYear  And acmNo=@paracmNo "

        '三、設定值
        '  Clear 參數
        With tSCm.Parameters
            ' Leftover parameters from a reused command are cleared so that only the two key
            ' parameters are bound.
            If .Count > 0 Then .Clear()

            .Add(New System.Data.SqlClient.SqlParameter("@paracmYear", parAcmYear))
            .Add(New System.Data.SqlClient.SqlParameter("@paracmNo", parAcmNo))
        End With

        '四、例行固定結構 (需建立 Try...Catch...Finally)
        Try
            ' The delete is executed and the shared command's parameters are emptied for the
            ' caller's next use.
            With tSCm
                .CommandText = tStrSql
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            ' The delete is committed only when this method opened the transaction.
            If tExecuteSqlCo Then parTrans.Commit()  '執行 Transaction
            DeleteActMainTrlData = "Y"

        Catch Ex As Exception
            ' An owned transaction is rolled back and "N" is returned with the message shown; a
            ' caller's transaction receives the rethrown exception.
            If tExecuteSqlCo Then
                parTrans.Rollback()
                WebMsgFun.Show(Ex.Message)
            Else
                Throw Ex
            End If
            DeleteActMainTrlData = "N"
        Finally
            ' The command and connection are disposed only when they are owned here, matching the
            ' other three methods.
            If tExecuteSqlCo Then
                parSqlCm.Dispose()   '把生成的command與connection釋放掉
                parCn.Close()
                parCn.Dispose()
            End If
        End Try

    End Function

#End Region


End Class
