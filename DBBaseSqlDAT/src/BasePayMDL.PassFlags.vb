' Writes approval flags, approval dates, approver names and approved amounts onto payment-voucher
' rows. It also recomputes the settlement state and product-visa kind for document groups sharing
' a word number. The three functions build one SQL batch, pass the caller's command, transaction
' and connection to BaseFun.ChecMSDbCon, bind parameters, run the batch through MsDbFun.GetDbVal
' and answer "Y" on success. When ChecMSDbCon returns True, the function itself commits or rolls
' back, then disposes the command and closes the connection; otherwise errors propagate and the
' caller keeps control. The two subs at the end either reuse the caller's command or run on the
' given connection, and let every error reach the caller.
Imports System.Data.SqlClient
Imports ToolsFun
Imports MyDBTools
Partial Public Class BasePayMDL
#Region "Update 傳票付款記錄 之 會計主管 odPassFlag "
    ''' <summary>
    ''' Update 傳票付款記錄 之 會計主管 odPassFlag
    ''' </summary>
    ''' <param name="parTableName">表格名稱</param>
    ''' <param name="parAcmYear">帳務年度</param>
    ''' <param name="parAcmNo">帳務編號</param>
    ''' <param name="parAcpPayYear">傳票年度</param>
    ''' <param name="parAcpPayNo">付款傳票號碼</param>
    ''' <param name="parAcpPassFlag">簽核記號</param>
    ''' <param name="parAcpPassDate">簽核日期</param>
    ''' <param name="parAcpPassMoney">簽核金額</param>
    ''' <param name="parAcpPassUser">簽核者</param>
    ''' <param name="parAcpPassMemo">備註</param>
    ''' <param name="parCn">資料庫聯結</param>
    ''' <param name="parSqlCm">sql命令</param>
    ''' <param name="parTrans">交易</param>
    Public Shared Function UpdateAccPassFlag(
        ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
        ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPassFlag As String,
        Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassMoney As Double = -1,
        Optional ByVal parAcpPassBat As Integer = 0, Optional ByVal parAcpPassMemo As String = Nothing,
        Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcpPayNo1 As Integer = 0,
        Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parAcpPassDTime As String = Nothing) As String
        ' The first statement sets the pass columns and the modify stamp on rows of parTableName
        ' matched by year, acmNo, pay year and pay number. acpModifyDTime reuses the pass-time
        ' parameter, so both columns get the same value. A second statement in the same batch then
        ' targets the matching visa table.
        Dim mySql As String
        Dim mySubSql As String
        ' Because & binds tighter than =, the test reads (parAcpPassFlag & "") = "1". Nothing or
        ' any value other than "1" writes '0', so only '0' or '1' can reach the column.
        mySql = " Update " & parTableName & " Set acpPassFlag ='" & IIf(parAcpPassFlag & "" = "1", "1", "0") & "'  "
        mySql &= " , acpPassDate =@parAcpPassDate, acpPassDTime=@parAcpPassDTime,  acpPassUser=@parAcpPassUser " & vbCrLf
        mySql &= " , acpPassMoney=@parAcpPassMoney, acpPassBat=@parAcpPassBat, acpPassMemo =@parAcpPassMemo " & vbCrLf
        mySql &= " , acpModifyUser=@parAcpModifyUser, acpModifyDTime=@parAcpPassDTime " & vbCrLf

        mySql &= " Where acmYear=@parAcmYear  And acmNo=@parAcmNo And  acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo "
        ' parAcmNo1 defaults to -1, which leaves the acmNo1 filter out, while 0 and above are
        ' filtered on. parAcpPayNo1 uses 0 as its "no filter" value instead, so a serial number of
        ' 0 cannot be targeted here.
        If parAcmNo1 > -1 Then
            mySql &= "  And acmNo1=@parAcmNo1  " & vbCrLf
        End If
        If parAcpPayNo1 > 0 Then
            mySql &= " And acpPayNo1=@parAcpPayNo1 " & vbCrLf
        End If
        ' Only the name actPay1, with case and surrounding spaces ignored, pairs with actPayVisa1;
        ' any other table name, actPay included, pairs with actPayVisa.
        If LCase(Trim(parTableName)) = LCase("actPay1") Then
            mySql &= "; Update actPayVisa1 Set acmYear=acmYear   "
        Else
            mySql &= "; Update actPayVisa Set acmYear=acmYear   "
        End If
        ' The visa statement assigns acmYear to itself, so no column value changes. Its rows are
        ' found through IsNull(acmNoPrv, acmNo), so a visa row carrying acmNoPrv is matched by
        ' that number rather than its own acmNo. The same optional acmNo1 and acpPayNo1 filters
        ' are repeated so both statements cover the same key range.
        mySql &= " Where acmYear=@parAcmYear  And IsNull(acmNoPrv, acmNo)=@parAcmNo And  acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo "
        If parAcmNo1 > -1 Then
            mySql &= "  And acmNo1=@parAcmNo1  " & vbCrLf
        End If
        If parAcpPayNo1 > 0 Then
            mySql &= " And acpPayNo1=@parAcpPayNo1 " & vbCrLf
        End If
        Dim myTrans As Boolean
        ' The Boolean result decides below whether this function commits, rolls back and disposes
        ' the command and connection; False leaves all of that to the caller.
        myTrans = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = mySql
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                ' A caller's command may still carry parameters from an earlier statement;
                ' clearing them keeps stale values from being sent with this batch.
                .Clear()
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                ' In VB an empty string compares equal to Nothing, so both "" and Nothing fall
                ' back to the current local time from Now.
                If parAcpPassDTime <> Nothing Then
                    .Add(New SqlParameter("@parAcpPassDTime", parAcpPassDTime))
                Else
                    .Add(New SqlParameter("@parAcpPassDTime", Now))
                End If
                .Add(New SqlParameter("@parAcpPassUser", IIf(parAcpPassUser <> Nothing, parAcpPassUser, DBNull.Value)))
                ' If short-circuits, unlike IIf, so Replace is never called on a missing user. The
                ' modify user is the pass user with every "-(代)" marker removed, e.g. "A-(代)"
                ' becomes "A". An empty or missing user stores DBNull in both user columns.
                .Add(New SqlParameter("@parAcpModifyUser", If(parAcpPassUser <> Nothing, CObj(parAcpPassUser.Replace("-(代)", "")), DBNull.Value)))
                ' When StrToDate yields nothing, the next line turns it into "", which again
                ' compares equal to Nothing, so acpPassDate is written as DBNull.
                Dim myAcpPassDate = WebDateFun.StrToDate(parAcpPassDate, 0)
                If myAcpPassDate = Nothing Then myAcpPassDate = ""
                .Add(New SqlParameter("@parAcpPassDate", IIf(myAcpPassDate <> Nothing, myAcpPassDate, DBNull.Value)))
                ' -1 is the "no amount" marker and is sent as a SQL money null. 0, and any other
                ' value including negatives below -1, is stored as given.
                .Add(New SqlParameter("@parAcpPassMoney", IIf(parAcpPassMoney = -1, SqlTypes.SqlMoney.Null, parAcpPassMoney)))
                .Add(New SqlParameter("@parAcpPassBat", parAcpPassBat))
                .Add(New SqlParameter("@parAcpPassMemo", IIf(parAcpPassMemo <> Nothing, parAcpPassMemo, DBNull.Value)))
                ' Bound only under the same condition that added the acpPayNo1 filters, so
                ' placeholder and parameter always appear together.
                If parAcpPayNo1 > 0 Then                         '流水號
                    .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                End If
            End With
        End With
        Try
            ' The returned value is ignored; the call only executes the batch.
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            ' Commit only when this function owns the transaction; otherwise the caller commits
            ' its whole unit of work.
            If myTrans Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back, the message is shown through WebMsgFun.Show,
            ' and "N" is returned. Without ownership the exception is rethrown, so the caller can
            ' roll back its own transaction.
            If myTrans Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            ' Disposal is tied to ownership, so a caller-supplied command and connection stay open
            ' for the caller's next statement.
            If myTrans Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "Update 傳票付款記錄 之 出納 odPassFlag ,odPassMoney, acpPassKind"
    ''' <summary>
    ''' Writes only acvPassMoney, on rows matched by the ten-column key (three levels of
    ''' acmNo/acvNo, pay year, pay number and sub number). parAcpPassFlag chooses between an amount
    ''' and null but is not stored. No return type is declared, so "Y" and "N" come back as Object.
    ''' </summary>
    Public Shared Function UpdatePassMoney(ByVal parTableName As String, ByVal parAcpPassFlag As String,
        ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
        ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
        ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
        Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0,
        Optional ByVal parAcvPassMoney As Double = -1,
        Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim mySql As String
        mySql = " Update " & parTableName & vbCrLf
        mySql &= " Set acvPassMoney = @parAcvPassMoney "
        mySql &= " Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo   " & vbCrLf
        mySql &= "              And acmNo1=@parAcmNo1 And acvNo1=@parAcvNo1   " & vbCrLf
        mySql &= "              And acmNo2=@parAcmNo2 And acvNo2=@parAcvNo2 " & vbCrLf
        mySql &= "              And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo And acvSubNo=@parAcvSubNo " & vbCrLf
        ' With a serial pay number above 0, the pair acpPayNo1/acvSubNo1 is added to the filter
        ' and both parameters are bound further down; 0 omits both.
        If parAcpPayNo1 > 0 Then
            mySql &= " And acpPayNo1=@parAcpPayNo1 And acvSubNo1=@parAcvSubNo1 " & vbCrLf
        End If

        Dim myTrans As Boolean
        myTrans = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = mySql
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                .Clear()
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@parAcvSubNo", parAcvSubNo))
                ' Example: flag "1" with 500 stores 500, and flag "1" with the default -1 stores
                ' null. Flag "0" or Nothing with 500 still stores null, clearing any earlier
                ' amount. Flag "1" with 0 stores 0.
                If (parAcpPassFlag & "") = "1" Then
                    If parAcvPassMoney > -1 Then
                        .Add(New SqlParameter("@parAcvPassMoney", parAcvPassMoney))
                    Else
                        .Add(New SqlParameter("@parAcvPassMoney", SqlTypes.SqlMoney.Null))
                    End If
                Else
                    .Add(New SqlParameter("@parAcvPassMoney", SqlTypes.SqlMoney.Null))
                End If
                If parAcpPayNo1 > 0 Then
                    .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                End If
            End With

        End With
        Try
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            If myTrans Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If myTrans Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If myTrans Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets the unit-level pass flag, written inline with quotes doubled. "1" fills the date, time
    ''' and user columns, plus the amount and memo when given. Any other value nulls date, time,
    ''' user and memo but leaves the amount as stored. The modify user and time are set in both
    ''' cases.
    ''' </summary>
    Public Shared Function UpdateAcpUnitPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                            ByVal parAcpUnitPassFlag As String, ByVal parAcpUnitPassDate As String,
                                             Optional ByVal parAcpUnitPassUser As String = Nothing, Optional ByVal parAcpUnitPassMoney As Double = -1,
                                             Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1,
                                             Optional ByVal parAcpPayYear As Integer = Nothing, Optional ByVal parAcpPayNo As Integer = Nothing,
                                             Optional ByVal parAcpPayNo1 As Integer = -1,
                                             Optional ByVal parAcpUnitPassMemo As String = Nothing,
                                             Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As String
        Dim mySql, mySubSql As String
        mySql = " Update " & parTableName & "  Set acpUnitPassFlag ='" & Replace(parAcpUnitPassFlag, "'", "''") & "'  "
        If parAcpUnitPassFlag = "1" Then
            mySql &= " , acpUnitPassDate =@parAcpUnitPassDate , acpUnitPassDTime=@parAcpUnitPassDTime,  acpUnitPassUser=@parAcpUnitPassUser  "
            ' The amount is written only when above 0, so 0 or the default -1 keeps the stored
            ' amount. The memo is written only when non-empty.
            If parAcpUnitPassMoney > 0 Then            '金額
                mySql &= ",  acpUnitPassMoney=@parAcpUnitPassMoney " & vbCrLf
            End If
            If parAcpUnitPassMemo <> Nothing Then      '備註
                mySql &= ", acpUnitPassMemo =@parAcpUnitPassMemo " & vbCrLf
            End If
        Else
            mySql &= ", acpUnitPassDate = Null , acpUnitPassDTime= Null,  acpUnitPassUser=Null, acpUnitPassMemo=Null  "
        End If
        ' This clause uses the time and user parameters in every case, which is why those two are
        ' bound regardless of the flag.
        mySql &= " , acpModifyUser=@parAcpUnitPassUser, acpModifyDTime=@parAcpUnitPassDTime " & vbCrLf


        ' parAcpPayYear and parAcpPayNo default to Nothing, which is 0 for Integer, so omitting
        ' them filters on pay year 0 and pay number 0.
        mySql &= " Where acmYear=@parAcmYear  And acmNo=@parAcmNo And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo  "

        If parAcmNo1 > -1 Then
            mySql &= " And acmNo1=@parAcmNo1 "
        End If
        ' Here -1 means no serial filter and 0 is a real filter value, unlike the other two
        ' functions, where 0 means no filter.
        If parAcpPayNo1 > -1 Then
            mySql &= " And acpPayNo1=@parAcpPayNo1 "
        End If

        Dim myTrans As Boolean
        myTrans = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        With parSqlCm
            .CommandText = mySql
            .CommandType = CommandType.Text
            .Connection = parCn
            With .Parameters
                .Clear()
                If parAcpUnitPassFlag = "1" Then
                    ' When the flag is "1", parAcpUnitPassDate must not be Nothing because its
                    ' Length is read. Non-empty text goes through StrToDate and then Date.Parse,
                    ' so the converted text must parse in the current culture.
                    parSqlCm.Parameters.Add(New SqlParameter("@parAcpUnitPassDate", IIf(parAcpUnitPassDate.Length > 0, Date.Parse(WebDateFun.StrToDate(parAcpUnitPassDate, 0)), DBNull.Value)))
                    If parAcpUnitPassMoney > 0 Then            '金額
                        .Add(New SqlParameter("@parAcpUnitPassMoney", IIf(parAcpUnitPassMoney = -1, SqlTypes.SqlMoney.Null, parAcpUnitPassMoney)))
                    End If
                End If
                ' The parameter is typed DateTime but given the current local time as formatted
                ' text with whole seconds; ADO.NET converts it. The same value stamps both the
                ' unit pass time and the modify time.
                Dim myParameter As New SqlParameter()
                myParameter.ParameterName = "@parAcpUnitPassDTime"
                myParameter.SqlDbType = SqlDbType.DateTime
                myParameter.Value = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")

                parSqlCm.Parameters.Add(myParameter)
                ' Nothing and "" both compare equal to "" in VB, so a missing user stores NULL in
                ' the pass-user and modify-user columns.
                .Add(New SqlParameter("@parAcpUnitPassUser", IIf(parAcpUnitPassUser = "", DBNull.Value, parAcpUnitPassUser)))
                If parAcpUnitPassMemo <> Nothing Then
                    .Add(New SqlParameter("@parAcpUnitPassMemo", parAcpUnitPassMemo))
                End If
                ' The four key parameters are bound in every case because the WHERE clause always
                ' uses them.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                If parAcmNo1 > -1 Then
                    .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                End If
                If parAcmNo2 > -1 Then
                    .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                End If
                If parAcpPayNo1 > -1 Then                         '流水號
                    .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                End If
            End With
        End With
        Try
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            If myTrans Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If myTrans Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If myTrans Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function
#End Region
#Region "產出報表更新作業"
#Region "文書收發"

    ''' <summary>
    ''' Decides whether every visa line of a document group is fully paid. It marks the group's
    ''' actMain rows settled (acmFinalKind "1" with a final date) or open ("0", date null). The
    ''' group is every actMain row of parAcmYear whose top word number, else source word number,
    ''' else own word number equals parAcmWordNum.
    ''' </summary>
    Public Shared Sub UpdateMyFinalFlag(
        ByVal parAcmYear As Integer,
        ByVal parAcmWordNum As String,
        ByVal parPassFlag As String,
        ByVal parPassDate As String,
        Optional ByVal parCntPassFlag As String = Nothing,
        Optional ByVal parFinalStage As String = "12",
        Optional ByVal parSqlCm As SqlCommand = Nothing,
       Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

#Region "確認已沖銷"
        Dim mySql As String
        ' Stage "12" subtracts paid amounts from both pay tables, while any other stage subtracts
        ' actPay paid amounts and prepay amounts. Example: acvMoney 1000, TotalRealPay 600,
        ' TotalRealPay1 400 and TotalTempPay 300 leave 0 under "12" but 100 otherwise.
        Select Case parFinalStage
            Case "12"
                '2021/10/01 應付帳款-銀行連線消除暫付款沖抵金額
                mySql = " Select Sum(IsNull( acvMoney,0) - IsNull(TotalRealPay,0) - IsNull(TotalRealPay1,0)) As VisaLeft From ( " & vbCrLf
            Case Else
                mySql = " Select Sum(IsNull( acvMoney,0) - IsNull(TotalRealPay,0) - IsNull(TotalTempPay,0)) As VisaLeft From ( " & vbCrLf
        End Select
        ' For each actVisa row, the amount and key come from the deepest level present: actVisa2
        ' if joined, else actVisa1, else actVisa. Missing level-1 and level-2 numbers are matched
        ' as 0.
        mySql &= " Select IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As acvMoney " & vbCrLf
        ' TotalRealPay sums actPayVisa amounts plus adjustments for that key, counting only
        ' non-prepay rows (acvPrePayFlag null or '0'). A row carrying acmNoPrv joins actPay
        ' through that number instead of its own acmNo.
        mySql &= "               , (Select Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0) ) From actPayVisa PVD  " & vbCrLf
        mySql &= "                       Join actPay PD On PD.acmYear =PVD.acmYear And PD.acmNo=IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        mySql &= "                               And PD.acpPayYear=PVD.acpPayYear  And PD.acpPayNo = PVD.acpPayNo " & vbCrLf
        mySql &= "                   Where PVD.acmYear= IsNull(V2.acmYear, IsNull(V1.acmYear, V.acmYear)) And PVD.acmNo=IsNull(V2.acmNo, IsNull(V1.acmNo, V.acmNo)) " & vbCrLf
        mySql &= "                       And PVD.acvNo= IsNull(V2.acvNo, IsNull(V1.acvNo, V.acvNo)) " & vbCrLf
        mySql &= "                       And PVD.acmNo1=IsNull(V2.acmNo1, IsNull(V1.acmNo1, 0)) " & vbCrLf
        mySql &= "                       And PVD.acvNo1= IsNull(V2.acvNo1, IsNull(V1.acvNo1, 0)) " & vbCrLf
        mySql &= "                       And PVD.acmNo2=IsNull(V2.acmNo2, 0)  " & vbCrLf
        mySql &= "                       And PVD.acvNo2=IsNull(V2.acvNo2, 0)  " & vbCrLf
        mySql &= "                       And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf
        ' When parCntPassFlag is given, only pay records whose acpPassFlag (null read as '0')
        ' equals it are counted. The same filter is repeated in all three sums, with its quotes
        ' doubled.
        If parCntPassFlag <> Nothing Then
            mySql &= "                       And IsNull(PD.acpPassFlag,'0')='" & Replace(parCntPassFlag, "'", "''") & "'" & vbCrLf
        End If
        mySql &= "                   ) As TotalRealPay " & vbCrLf
        ' TotalTempPay sums only prepay rows (acvPrePayFlag '1'), and without adjustments.
        mySql &= "               , (Select Sum(IsNull(acvMoney,0)) From actPayVisa PVD  " & vbCrLf
        mySql &= "                       Join actPay PD On PD.acmYear =PVD.acmYear And PD.acmNo=IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        mySql &= "                               And PD.acpPayYear=PVD.acpPayYear  And PD.acpPayNo = PVD.acpPayNo " & vbCrLf
        mySql &= "                   Where PVD.acmYear= IsNull(V2.acmYear, IsNull(V1.acmYear, V.acmYear)) And PVD.acmNo=IsNull(V2.acmNo, IsNull(V1.acmNo, V.acmNo)) " & vbCrLf
        mySql &= "                       And PVD.acvNo= IsNull(V2.acvNo, IsNull(V1.acvNo, V.acvNo)) " & vbCrLf
        mySql &= "                       And PVD.acmNo1=IsNull(V2.acmNo1, IsNull(V1.acmNo1, 0)) " & vbCrLf
        mySql &= "                       And PVD.acvNo1= IsNull(V2.acvNo1, IsNull(V1.acvNo1, 0)) " & vbCrLf
        mySql &= "                       And PVD.acmNo2=IsNull(V2.acmNo2, 0)  " & vbCrLf
        mySql &= "                       And PVD.acvNo2=IsNull(V2.acvNo2, 0)  " & vbCrLf
        mySql &= "                       And IsNull(PVD.acvPrePayFlag,'0')='1'  " & vbCrLf
        If parCntPassFlag <> Nothing Then
            mySql &= "                       And IsNull(PD.acpPassFlag,'0')='" & Replace(parCntPassFlag, "'", "''") & "'" & vbCrLf
        End If
        mySql &= "                   ) As TotalTempPay " & vbCrLf
        ' TotalRealPay1 mirrors TotalRealPay on actPayVisa1/actPay1. Its pay join also matches
        ' acpPayNo1 and uses acpPayNoPrv when present.
        mySql &= "               , (Select Sum(IsNull(acvMoney,0)+ IsNull(acvAdjustMoney,0) ) From actPayVisa1 PVD1  " & vbCrLf
        mySql &= "                        Join actPay1 PD1 On PD1.acmYear =PVD1.acmYear And PD1.acmNo=IsNull(PVD1.acmNoPrv, PVD1.acmNo)  " & vbCrLf
        mySql &= "                                        And PD1.acpPayYear=PVD1.acpPayYear  And PD1.acpPayNo =IsNull( PVD1.acpPayNoPrv, PVD1.acpPayNo) " & vbCrLf
        mySql &= "                                        And PD1.acpPayNo1=PVD1.acpPayNo1  " & vbCrLf
        mySql &= "                       Where   PVD1.acmYear = IsNull(V2.acmYear, IsNull(V1.acmYear, V.acmYear)) And PVD1.acmNo=IsNull(V2.acmNo, IsNull(V1.acmNo, V.acmNo)) " & vbCrLf
        mySql &= "                           And PVD1.acvNo   = IsNull(V2.acvNo, IsNull(V1.acvNo, V.acvNo)) " & vbCrLf
        mySql &= "                           And PVD1.acmNo1  = IsNull(V2.acmNo1, IsNull(V1.acmNo1, 0)) " & vbCrLf
        mySql &= "                           And PVD1.acvNo1  = IsNull(V2.acvNo1, IsNull(V1.acvNo1, 0)) " & vbCrLf
        mySql &= "                           And PVD1.acmNo2  = IsNull(V2.acmNo2, 0)  " & vbCrLf
        mySql &= "                           And PVD1.acvNo2  = IsNull(V2.acvNo2, 0)  " & vbCrLf
        mySql &= "                           And IsNull(PVD1.acvPrePayFlag,'0')='0' " & vbCrLf
        If parCntPassFlag <> Nothing Then
            mySql &= "                           And IsNull(PD1.acpPassFlag,'0')='" & Replace(parCntPassFlag, "'", "''") & "'" & vbCrLf
        End If
        mySql &= "                   ) As TotalRealPay1 " & vbCrLf
        ' The year is inlined twice, so both actVisa and actMain are restricted to parAcmYear
        ' before the word-number match.
        mySql &= "       From actVisa V Join ActMain M On V.acmYear=" & parAcmYear & " And M.acmYear =" & parAcmYear & " And M.acmYear=V.acmYear And V.acmNo=M.acmNo And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)=@parAcmWordNum " & vbCrLf
        mySql &= "           Left Join actVisa1 V1 On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " & vbCrLf
        mySql &= "           Left Join actVisa2 V2 On V2.acmYear=IsNull(V1.acmYear, V.acmYear) And V2.acmNo=IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbCrLf
        mySql &= "                                   And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf
        mySql &= " ) DS "
        Dim mySumVal As Double
        ' With a caller command the query runs on it; otherwise it runs on parCn through the
        ' SQL-text overload. Either way the result passes through Val, so an empty result counts
        ' as 0 and marks the group settled.
        If parSqlCm IsNot Nothing Then
            parSqlCm.CommandText = mySql
            parSqlCm.Parameters.Clear()
            parSqlCm.Parameters.AddWithValue("@parAcmWordNum", parAcmWordNum)
            mySumVal = Val(MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1) & "")
        Else
            mySumVal = Val(MsDbFun.GetDbVal(mySql, {New SqlParameter("@parAcmWordNum", parAcmWordNum)}, parCn, Nothing, -1) & "")
        End If
        '未留存金額
        Dim myPassFlag As String
        Dim myPassDate As String
        ' Any positive remainder keeps the group open. Zero, or a negative remainder where more
        ' was paid than vouched, marks it settled.
        If mySumVal > 0 Then
            '尚有未沖銷，則不能設定為結清
            myPassFlag = "0"
        Else
            '已沖抵，則設定為結清
            myPassFlag = "1"
        End If
        '與來文日相比，是否有超過
        myPassDate = WebDateFun.StrToDate(parPassDate, 0) & ""
        ' The part before the first slash is read as the year; minus 1911 it is compared with
        ' parAcmYear, and the date is clamped into that year. With parAcmYear 110, 2022/05/10
        ' gives 111 and becomes 2021/12/31; 2020/03/01 gives 109 and becomes 2021/01/01; a 2021
        ' date is kept.
        If myPassDate <> "" Then
            Dim myPassYear As Integer = CInt(CDbl(myPassDate.Split("/"c)(0)) - 1911)
            If myPassYear > parAcmYear Then
                myPassDate = (parAcmYear + 1911) & "/12/31"
            ElseIf myPassYear < parAcmYear Then
                myPassDate = (parAcmYear + 1911) & "/01/01"
            End If
        Else
            ' A pass date that does not convert is replaced by today's date.
            myPassDate = Date.Today.Date
        End If

        ' The final date is written only when the group is settled; an open group gets Null. Every
        ' actMain row of the year sharing the group word number is updated.
        mySql = " Update actMain Set acmFinalKind='" & myPassFlag & "' , acmFinalDate=" & IIf(myPassFlag = "1", "'" & myPassDate & "'", "Null") & vbCrLf
        mySql &= "               Where acmYear=" & parAcmYear & vbCrLf
        mySql &= "                   And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) = '" & Replace(parAcmWordNum, "'", "''") & "'"

        ' Nothing is committed or rolled back here; the caller's transaction, if any, decides the
        ' outcome.
        Try
            If parSqlCm IsNot Nothing Then
                parSqlCm.CommandText = mySql
                MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            Else
                MsDbFun.GetDbVal(mySql, Nothing, parCn, parSqlTrans, -1)
            End If
        Catch ex As Exception
            Throw ex
        End Try
#End Region
    End Sub

#End Region
#Region "對應應付/暫付廠商-分案傳票-差旅票"
    ''' <summary>
    ''' Sets AcpProdVisaKind and the modify stamp on actPay rows with the given pay number whose
    ''' acmNo belongs to the word-number group of parAcmYear. With parActMainFlag "1", the same kind
    ''' is also written to those actMain rows in the same batch. Text values are inlined with quotes
    ''' doubled, and the modify time comes from the server's getdate().
    ''' </summary>
    Public Shared Sub UpdateAcpProdVisaKind(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String,
        ByVal parAcpPayNo As Integer, ByVal parAcpProdVisaKind As String, ByVal parModifyUserName As String,
        Optional ByVal parActMainFlag As String = "0",
        Optional ByVal parSqlCm As SqlCommand = Nothing,
        Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim mySql As String
        mySql = " Update actPay Set AcpProdVisaKind='" & Replace(parAcpProdVisaKind, "'", "''") & "', " & _
                "acpModifyUser='" & Replace(parModifyUserName, "'", "''") & "', acpModifyDTime=getdate() " & vbCrLf
        mySql &= "         Where acmYear=" & parAcmYear & " And acpPayNo=" & parAcpPayNo & vbCrLf
        mySql &= "               And acmNo In( Select acmNo From actMain M Where M.acmYear=" & parAcmYear & "  And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "' ) " & vbCrLf
        If parActMainFlag = "1" Then
            mySql &= ";" & vbCrLf
            mySql &= " Update actMain Set AcmProdVisaKind='" & Replace(parAcpProdVisaKind, "'", "''") & "', " & _
                "acmModifyUser='" & Replace(parModifyUserName, "'", "''") & "', acmModifyDTime=getdate() " & vbCrLf
            mySql &= "         Where acmYear=" & parAcmYear & vbCrLf
            mySql &= "               And acmNo In( Select acmNo From actMain M Where M.acmYear=" & parAcmYear & "  And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "' ) " & vbCrLf
        End If
        ' The batch has no placeholders, so parameters left on a caller's command are cleared
        ' before it runs.
        If parSqlCm IsNot Nothing Then
            parSqlCm.CommandText = mySql
            parSqlCm.Parameters.Clear()
        End If
        ' Errors are rethrown unchanged, so the caller decides whether to roll back.
        Try
            If parSqlCm IsNot Nothing Then
                parSqlCm.CommandText = mySql
                MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            Else
                MsDbFun.GetDbVal(mySql, Nothing, parCn, parSqlTrans, -1)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region
#End Region
End Class
