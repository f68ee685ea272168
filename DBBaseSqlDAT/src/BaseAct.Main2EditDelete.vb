' Deletes and updates rows of the actMain2 table, each row chosen by acmYear together with acmNo,
' acmNo1 and acmNo2. Both functions first pass the command, transaction and connection to
' BaseFun.ChecMSDbCon, and its Boolean result decides who finishes the work. When it is True, the
' function commits or rolls back itself, then disposes the command and closes the connection. When
' it is False, it leaves all three to the caller and rethrows any error. Each function fills SQL
' and parameters on that command, runs it and clears the parameters; it returns "Y" on success and
' "N" only on the self-managed error path.
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient

Partial Public Class BaseAct

    ''' <summary>
    ''' 刪除項目別
    ''' </summary>
    Public Shared Function DeleteActMain2Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
                               Optional ByVal parUserName As String = Nothing, Optional ByVal parAcvNo As Integer = 0, _
                              Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal parCn As System.Data.SqlClient.SqlConnection = Nothing) As String


        Dim ColJoinType As Boolean
        ' True means this call owns the transaction and connection, so it must commit or roll back
        ' and then release them; False means the caller's transaction is in use, so nothing here
        ' may commit, roll back or close.
        ColJoinType = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)


        With parSqlCm

            ' The row is first stamped with the modify time and user and then removed by a second
            ' statement in the same command text, so both run in one ExecuteNonQuery round trip,
            ' inside the same transaction, with one shared parameter set.
            .CommandText = " Update actMain2 set acmModifyDTime=@paracmModifyDTime, acmModifyUser=@paracmModifyUser " _
                           & " Where acmYear = @paracmYear and acmNo=@paracmNo " _
                           & " And acmNo1=@paracmNo1 And acmNo2=@parAcmNo2 "

            .CommandText &= "; "

            .CommandText &= "Delete From actMain2 " _
                            & " Where acmYear = @paracmYear and acmNo  =@paracmNo " _
                            & "And acmNo1=@paracmNo1 And acmNo2=@parAcmNo2  "

            With .Parameters
                ' Each parameter is added once and is read by both statements of the batch; both
                ' WHERE clauses must stay identical so the stamped row is the deleted row.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))

                .Add(New SqlParameter("@paracmModifyDTime", Date.Now))

                ' Concatenating with "" turns Nothing into "", so both a missing and an empty user
                ' name store NULL in acmModifyUser.
                .Add(New SqlParameter("@paracmModifyUser", _
                                      IIf(parUserName & "" = "", _
                                          DBNull.Value, _
                                          parUserName)))

            End With


            '執行
            Try
                parSqlCm.ExecuteNonQuery()

                ' The parameters are cleared so a caller-supplied command can be reused for the
                ' next statement in the same transaction without clashing names.
                parSqlCm.Parameters.Clear()
                If ColJoinType = True Then parTrans.Commit()  '確定交易更新
                DeleteActMain2Data = "Y"

            Catch ex As Exception

                ' Only in owned mode is the error swallowed: the transaction is rolled back, the
                ' message is passed to ToolsFun.WebMsgFun.Show and "N" is returned; in joined mode
                ' the exception propagates and the caller decides on rollback.
                If ColJoinType = True Then
                    parTrans.Rollback()
                    Call ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If

                DeleteActMain2Data = "N"


            Finally

                ' Runs on success and failure alike, but only releases resources this call owns,
                ' so a caller's shared command and connection stay open for further work.
                If ColJoinType = True Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If

            End Try


        End With


    End Function

    ''' <summary>
    ''' 更新項目別資料
    ''' </summary>
    '''
    ''' <param name="parAcmYear">檔案年度</param>
    ''' <param name="parAcmNo">項目別</param>
    ''' <param name="parAcmNo1">項目別-項</param>
    ''' <param name="parAcmNo2">項目別-目</param>
    ''' <param name="parAcmMonth">月份</param>
    ''' <param name="parAcmDay">日期</param>
    ''' <param name="parAcmMarkDate">核定日期</param>
    ''' <param name="parAcmTeaCode">計畫主持人代碼,可能有多個代碼,字串串連</param>
    ''' <param name="parAcmMarkUnitNo">補助對象機關學校代碼</param>
    ''' <param name="parAcmMarkUnitSubNo">補助對象機關學校科系代碼</param>
    ''' <param name="parAcmMarkUserNo">補助對象人員代碼</param>
    ''' <param name="parAcmMoney">核定補助金額</param>
    ''' <param name="parAcmMemo">說明</param>
    ''' <param name="parAcmCreateDTime">建檔時間</param>
    ''' <param name="parAcmCreateUser">建檔人員</param>
    ''' <param name="parAcmModifyDTime">修改時間</param>
    ''' <param name="parAcmModifyUser">修改人員</param>
    ''' <param name="parAcmPassFlag">傳送總預算資料註記:0:未傳送,1:已傳送</param>
    ''' <param name="parAcmPassDate">傳送總預算資料日期</param>
    ''' <param name="parAcmPassDTime">傳送總預算資料時間</param>
    ''' <param name="parAcmPassUser">傳送總預算資料人員</param>
    ''' <param name="parAcmProdCaseNum">計畫受理編號</param>
    ''' <param name="parAcmProdCaseName">計畫名稱</param>
    ''' <param name="parAcmProdCaseDate">計畫提案日期</param>
    ''' <param name="parAcmProdCaseVDate">計畫審查日期</param>
    ''' <param name="paracmProdCaseSDate">計畫起日期</param>
    ''' <param name="paracmProdCaseEDate">計畫迄日期</param>
    ''' <param name="parAcmProdCaseKind">是否為本期計畫0:不是,1:是</param>
    ''' <param name="parAcmPayName">來自教育部字號或委員會名稱</param>
    Public Shared Function EditActMain2Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
                                      ByVal parAcmMonth As Integer, ByVal parAcmDay As Integer, _
                                      ByVal parAcmDate As String, _
                                      Optional ByVal parAcmMarkDate As String = Nothing, _
                                      Optional ByVal parAcmTeaCode As String = Nothing, _
                             Optional ByVal parAcmMarkUnitNo As String = Nothing, Optional ByVal parAcmMarkUnitSubNo As String = Nothing, _
                             Optional ByVal parAcmMarkUserNo As String = Nothing, Optional ByVal parAcmMoney As Double = 0, _
                             Optional ByVal parAcmMemo As String = Nothing, _
                             Optional ByVal parAcmCreateDTime As String = Nothing, Optional ByVal parAcmCreateUser As String = Nothing, _
                             Optional ByVal parAcmModifyDTime As String = Nothing, Optional ByVal parAcmModifyUser As String = Nothing, _
                             Optional ByVal parAcmPassFlag As String = Nothing, Optional ByVal parAcmPassDate As String = Nothing, _
                             Optional ByVal parAcmPassDTime As String = Nothing, Optional ByVal parAcmPassUser As String = Nothing, _
                             Optional ByVal parAcmProdCaseNum As String = Nothing, Optional ByVal parAcmProdCaseName As String = Nothing, _
                             Optional ByVal parAcmProdCaseDate As String = Nothing, Optional ByVal parAcmProdCaseVDate As String = Nothing, _
                             Optional ByVal paracmProdCaseSDate As String = Nothing, Optional ByVal paracmProdCaseEDate As String = Nothing, _
                             Optional ByVal parAcmProdCaseKind As String = Nothing, Optional ByVal parAcmPayName As String = Nothing, _
                             Optional ByVal parAcmSubsidyCode As String = Nothing, _
                              Optional ByVal parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
                              Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                              Optional ByVal parCn As System.Data.SqlClient.SqlConnection = Nothing, _
                              Optional parAcmProdNumBidNo As Integer = Nothing, Optional ByVal parAcmSubMemo As String = Nothing _
                             ) As String

        ' Same ownership rule as in the delete: True means commit, rollback and cleanup happen
        ' here, False means the caller's transaction governs.
        Dim ColJoinType As Boolean
        ColJoinType = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Dim strSql As String



        '此為更新sql
        strSql = " Update actMain2 Set " & vbNewLine
        ' Every listed column is overwritten on each call, so an optional argument that is left
        ' out writes NULL (or "0" for acmProdCaseKind) over whatever was stored; callers must pass
        ' the full current record, not just changed fields.
        strSql &= " acmMonth=@paracmMonth, acmDay=@paracmDay, acmMarkDate=@paracmMarkDate " _
                         & ", acmTeaCode=@paracmTeaCode, acmMarkUnitNo= @paracmMarkUnitNo " _
                         & ", acmMarkUnitSubNo=@paracmMarkUnitSubNo, acmMarkUserNo=@paracmMarkUserNo, acmMoney=@paracmMoney, acmMemo=@paracmMemo " _
                         & ", acmCreateDTime= @paracmCreateDTime, acmCreateUser=@paracmCreateUser " _
                         & ", acmModifyDTime=@paracmModifyDTime, acmModifyUser=@paracmModifyUser " _
                         & ", acmProdCaseKind=@paracmProdCaseKind  " _
                         & ", acmProdCaseNum=@paracmProdCaseNum, acmProdCaseName=@paracmProdCaseName " _
                         & ", acmProdCaseDate=@paracmProdCaseDate, acmProdCaseVDate=@paracmProdCaseVDate " _
                         & ", acmProdCaseSDate=@paracmProdCaseSDate " _
                         & ", acmProdCaseEDate= @paracmProdCaseEDate " _
                         & ", acmPayName= @paracmPayName " _
                         & ", acmSubsidyCode=@parAcmSubsidyCode, acmDate=@parAcmDate  " + vbNewLine _
                         & ", acmProdNumBidNo=@parAcmProdNumBidNo " + vbNewLine _
                         & ", acmSubMemo=@parAcmSubMemo " + vbNewLine


        '是否有塞介面傳送註記欄位
        If parAcmPassFlag <> Nothing Then
            ' Reached when parAcmPassFlag is non-empty, since VB compares Nothing to a string as
            ' "". For example, flag "0" still adds these columns, and acmPassDate, acmPassDTime
            ' and acmPassUser then become NULL because their values are only kept for "1".
            strSql &= "                                      , acmPassFlag = @paracmPassFlag , acmPassDate = @paracmPassDate " + vbNewLine _
                          & "                                      , acmPassDTime = @paracmPassDTime , acmPassUser = @paracmPassUser " + vbNewLine
        End If

        ' The constant true condition lets every key test be appended uniformly with And.
        strSql &= "                  Where 1=1 " + vbNewLine _
                      & "                                      And acmYear = @paracmYear" _
                      & " And acmNo = @paracmNo And acmNo1=@paracmNo1 And acmNo2=@parAcmNo2  " + vbNewLine


        With parSqlCm


            ' All parameters, including the pass ones, are added whether or not the text
            ' references them; the key parameters must match the WHERE clause names.
            .Parameters.Add(New SqlParameter("@paracmYear", parAcmYear))

            .Parameters.Add(New SqlParameter("@paracmNo", parAcmNo))
            .Parameters.Add(New SqlParameter("@paracmNo1", parAcmNo1))
            .Parameters.Add(New SqlParameter("@paracmNo2", parAcmNo2))

            .Parameters.Add(New SqlParameter("@paracmMonth", parAcmMonth))
            .Parameters.Add(New SqlParameter("@paracmDay", parAcmDay))


            ' The mark date goes through ToolsFun.WebDateFun.StrToDate, and an empty result is
            ' stored as NULL rather than as an empty string.
            Dim strAcmMarkDate As String = ToolsFun.WebDateFun.StrToDate(parAcmMarkDate, 0)

            .Parameters.Add(New SqlParameter("@paracmMarkDate", _
                                             IIf(strAcmMarkDate & "" = "", _
                                                 DBNull.Value, _
                                                 strAcmMarkDate)))


            .Parameters.Add(New SqlParameter("@paracmTeaCode", _
                    IIf(parAcmTeaCode & "" = "", _
                        DBNull.Value, _
                        parAcmTeaCode)))

            .Parameters.Add(New SqlParameter("@paracmMarkUnitNo", _
                          IIf(parAcmMarkUnitNo & "" = "", _
                              DBNull.Value, _
                              parAcmMarkUnitNo)))

            .Parameters.Add(New SqlParameter("@paracmMarkUnitSubNo", _
                             IIf(parAcmMarkUnitSubNo & "" = "", _
                                 DBNull.Value, _
                                 parAcmMarkUnitSubNo)))

            .Parameters.Add(New SqlParameter("@paracmMarkUserNo", _
                            IIf(parAcmMarkUserNo & "" = "", _
                                DBNull.Value, _
                                parAcmMarkUserNo)))

            ' Zero is treated as "no amount", so a real amount of 0 cannot be saved; it becomes a
            ' SQL money NULL.
            .Parameters.Add(New SqlParameter("@paracmMoney", _
                                             IIf(parAcmMoney = 0, _
                                                 SqlTypes.SqlMoney.Null, _
                                                 parAcmMoney)))

            .Parameters.Add(New SqlParameter("@paracmMemo", _
                          IIf(Trim(parAcmMemo & "") = "", _
                              DBNull.Value, _
                              parAcmMemo)))

            ' All four create/modify columns are driven by parAcmCreateUser alone: when it is
            ' blank after trimming all four become NULL, otherwise both times are set to now and
            ' both user columns to parAcmCreateUser.
            .Parameters.Add(New SqlParameter("@paracmCreateDTime", _
                        IIf(Trim(parAcmCreateUser & "") = "", _
                            DBNull.Value, _
                            Date.Now)))

            .Parameters.Add(New SqlParameter("@paracmCreateUser", _
                             IIf(Trim(parAcmCreateUser & "") = "", _
                                 DBNull.Value, _
                                 parAcmCreateUser)))

            .Parameters.Add(New SqlParameter("@paracmModifyDTime", _
                                        IIf(Trim(parAcmCreateUser & "") = "", _
                                            DBNull.Value, _
                                            Date.Now)))

            .Parameters.Add(New SqlParameter("@paracmModifyUser", _
                                    IIf(Trim(parAcmCreateUser & "") = "", _
                                        DBNull.Value, _
                                        parAcmCreateUser)))

            '傳送註記 0:未傳送,1:已傳送
            .Parameters.Add(New SqlParameter("@paracmPassFlag", _
                                          IIf(Trim(parAcmPassFlag & "") = "", _
                                              DBNull.Value, _
                                              parAcmPassFlag)))

            ' Only flag "1" keeps pass data. With flag "1" and no date, today's date is stored in
            ' yyyy/MM/dd form; with any other flag the date is NULL even if one was passed.
            .Parameters.Add(New SqlParameter("@paracmPassDate", _
                           IIf(Trim(parAcmPassFlag & "") = "1", _
                               IIf(parAcmPassDate & "" = "", _
                                   Format(Date.Today, "yyyy/MM/dd"), _
                                   parAcmPassDate), _
                               DBNull.Value)))

            ' A pass time that is not given is stored as the current date and time.
            .Parameters.Add(New SqlParameter("@paracmPassDTime", _
                                   IIf(Trim(parAcmPassFlag & "") = "1", _
                                       IIf(parAcmPassDTime & "" = "", _
                                           Date.Now, _
                                           parAcmPassDTime), _
                                       DBNull.Value)))

            ' With flag "1" a blank user becomes NULL rather than a default, unlike the date and
            ' time, which fall back to today and now.
            .Parameters.Add(New SqlParameter("@paracmPassUser", _
                                   IIf(Trim(parAcmPassFlag & "") = "1", _
                                       IIf(parAcmPassUser & "" = "", _
                                           DBNull.Value, _
                                           parAcmPassUser), _
                                       DBNull.Value)))

            .Parameters.Add(New SqlParameter("@paracmProdCaseNum", _
                    IIf(parAcmProdCaseNum & "" = "", _
                        DBNull.Value, _
                        parAcmProdCaseNum)))

            ' Unlike its neighbours this test does not trim, so a name made only of spaces is
            ' stored as spaces, while Nothing and "" both become NULL.
            .Parameters.Add(New SqlParameter("@paracmProdCaseName", _
                    IIf(parAcmProdCaseName = "", _
                        DBNull.Value, _
                        parAcmProdCaseName)))

            ' strAcmMarkDate is reused as a scratch value for each of the four project dates, so
            ' it is reset to "" whenever the input is blank; StrToDate is called only for
            ' non-blank input.
            If Trim(parAcmProdCaseDate & "") <> "" Then
                strAcmMarkDate = ToolsFun.WebDateFun.StrToDate(parAcmProdCaseDate & "", 0)
            Else
                strAcmMarkDate = ""
            End If

            .Parameters.Add(New SqlParameter("@paracmProdCaseDate", _
                     IIf(strAcmMarkDate & "" = "", _
                         DBNull.Value, _
                         strAcmMarkDate)))

            If Trim(parAcmProdCaseVDate & "") <> "" Then
                strAcmMarkDate = ToolsFun.WebDateFun.StrToDate(parAcmProdCaseVDate & "", 0)
            Else
                strAcmMarkDate = ""
            End If


            .Parameters.Add(New SqlParameter("@paracmProdCaseVDate", _
                                       IIf(strAcmMarkDate & "" = "", _
                                           DBNull.Value, _
                                           strAcmMarkDate)))

            If Trim(paracmProdCaseSDate & "") <> "" Then
                strAcmMarkDate = ToolsFun.WebDateFun.StrToDate(paracmProdCaseSDate & "", 0)
            Else
                strAcmMarkDate = ""
            End If

            .Parameters.Add(New SqlParameter("@paracmProdCaseSDate", _
                              IIf(strAcmMarkDate & "" = "", _
                                  DBNull.Value, _
                                  strAcmMarkDate)))

            If Trim(paracmProdCaseEDate & "") <> "" Then
                strAcmMarkDate = ToolsFun.WebDateFun.StrToDate(paracmProdCaseEDate & "", 0)
            Else
                strAcmMarkDate = ""
            End If

            .Parameters.Add(New SqlParameter("@paracmProdCaseEDate", _
                                  IIf(strAcmMarkDate & "" = "", _
                                      DBNull.Value, _
                                      strAcmMarkDate)))

            ' Only the exact string "1" is kept; Nothing, "0", "2" or " 1" all store "0", so the
            ' column is always written as one of two values.
            .Parameters.Add(New SqlParameter("@paracmProdCaseKind", _
                                 IIf(parAcmProdCaseKind & "" = "1", _
                                     "1", _
                                     "0")))

            .Parameters.Add(New SqlParameter("@paracmPayName", _
                                             IIf(Trim(parAcmPayName & "") = "", _
                                                 DBNull.Value, _
                                                 parAcmPayName)))



            .Parameters.Add(New SqlParameter("@parAcmSubsidyCode", _
                                              IIf(Trim(parAcmSubsidyCode & "") = "", _
                                                  DBNull.Value, _
                                                  parAcmSubsidyCode)))

            .Parameters.Add(New SqlParameter("@parAcmDate", _
                                              IIf(Trim(parAcmDate & "") = "", _
                                                  DBNull.Value, _
                                                  parAcmDate)))

            ' The Integer parameter defaults to 0 when omitted, and 0 is stored as NULL, so a bid
            ' number of 0 cannot be saved.
            .Parameters.Add(New SqlParameter("@parAcmProdNumBidNo", _
                                            IIf(parAcmProdNumBidNo <> 0, _
                                                parAcmProdNumBidNo, _
                                                SqlTypes.SqlChars.Null)))

            .Parameters.Add(New SqlParameter("@parAcmSubMemo", _
                                          IIf(parAcmSubMemo & "" <> "", _
                                              parAcmSubMemo, _
                                              SqlTypes.SqlChars.Null)))

        End With


        '執行更新
        Try

            ' The text is assigned only after all parameters are added and is executed through
            ' ToolsFun.MsDbFun.GetDbVal inside the Try, so a failure there follows the same commit
            ' or rollback rules as the delete.
            parSqlCm.CommandText = strSql
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)

            ' Clearing keeps a shared command free of this call's parameters for the caller's next
            ' statement.
            parSqlCm.Parameters.Clear()
            If ColJoinType = True Then parTrans.Commit()
            EditActMain2Data = "Y"

        Catch ex As Exception

            ' In owned mode the error is shown and "N" returned after rollback; in joined mode the
            ' exception is rethrown and nothing is rolled back here.
            If ColJoinType = True Then
                parTrans.Rollback()
                Call ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If

            EditActMain2Data = "N"

        Finally
            ' Cleanup runs only when this call created or owns the command and connection, leaving
            ' a caller's open transaction untouched.
            If ColJoinType = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try

    End Function


End Class
