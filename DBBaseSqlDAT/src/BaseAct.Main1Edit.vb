' Overwrites one actMain1 row, keyed by year, number and sub-number, with the values passed in,
' and returns "Y" on success or "N" on a handled failure. The UPDATE text is built in three
' pieces: a fixed column list, an optional block of pass (approval) columns, and the key filter.
' Each parameter is then bound, with empty input usually turned into a database NULL. The caller
' supplies a command, transaction and connection. BaseFun.ChecMSDbCon decides whether this method
' commits or rolls back and closes them itself, or leaves them to the caller.
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.WebDateFun

Partial Public Class BaseAct

    ''' <summary>
    ''' Every column in the SET list is written on each call, so an optional argument left out does
    ''' not keep the stored value. It clears the column to NULL, or writes today's date for the
    ''' return and prepay dates. Callers editing one field must therefore pass every other current
    ''' value back in. acmYear, acmNo and acmNo1 only locate the row and are never changed.
    ''' </summary>
    Public Shared Function EditActMain1Data(ByVal parAcmYear As Integer,
                                        ByVal parAcmNo As Integer,
                                        ByVal parAcmNo1 As Integer,
                                        ByVal parAcmMonth As Integer,
                                        ByVal parAcmDay As Integer,
                                        ByVal parAcmDate As String,
                                        Optional ByVal parAcmBgtUnitNo As String = Nothing,
                                        Optional ByVal parAcmBgtUnitSubNo As String = Nothing,
                                        Optional ByVal parAcmMarkDate As String = Nothing,
                                        Optional ByVal parAcmTeaCode As String = Nothing,
                                        Optional ByVal parAcmMarkUnitNo As String = Nothing,
                                        Optional ByVal parAcmMarkUnitSubNo As String = Nothing,
                                        Optional ByVal parAcmMarkUserNo As String = Nothing,
                                        Optional ByVal parAcmWorkUnitNo As String = Nothing,
                                        Optional ByVal parAcmWorkUnitSubNo As String = Nothing,
                                        Optional ByVal parAcmWorkUserNo As String = Nothing,
                                        Optional ByVal parAcmWorkRankNo As String = Nothing,
                                        Optional ByVal parAcmWorkLevelNo As String = Nothing,
                                        Optional ByVal parAcmWorkLevelName As String = Nothing,
                                        Optional ByVal parAcmWorkRankKind As String = Nothing,
                                        Optional ByVal parAcmWorkLevelKind As String = Nothing,
                                        Optional ByVal parAcmWorkMapNo As String = Nothing,
                                        Optional ByVal parAcmMoney As Double = 0,
                                        Optional ByVal parAcmMemo As String = Nothing,
                                        Optional ByVal parAcmBillCnt As Integer = 0,
                                        Optional ByVal parAcmRepayKind As String = Nothing,
                                        Optional ByVal parAcmProdLevelKind As String = Nothing,
                                        Optional ByVal parAcmProdVisaKind As String = Nothing,
                                        Optional ByVal parAcmProdKind As String = Nothing,
                                        Optional ByVal parAcmPayName As String = Nothing,
                                        Optional ByVal parAcmPayReMoney As Double = 0,
                                        Optional ByVal parAcmPayReMemo As String = Nothing,
                                        Optional ByVal parAcmCreateDTime As String = Nothing,
                                        Optional ByVal parAcmCreateUser As String = Nothing,
                                        Optional ByVal parAcmModifyDTime As String = Nothing,
                                        Optional ByVal parAcmModifyUser As String = Nothing,
                                        Optional ByVal parAcmPassFlag As String = Nothing,
                                        Optional ByVal parAcmPassDate As String = Nothing,
                                        Optional ByVal parAcmPassDTime As String = Nothing,
                                        Optional ByVal parAcmPassUser As String = Nothing,
                                        Optional ByVal parAcmFinalKind As String = Nothing,
                                        Optional ByVal parAcmFinalDate As String = Nothing,
                                        Optional ByVal parInspect As String = Nothing,
                                        Optional ByVal parAcmSubsidyCode As String = Nothing,
                                        Optional ByVal parAcmPassMoney As Double = 0,
                                        Optional ByVal parAcmPassMemo As String = Nothing,
                                        Optional ByVal parAcmEmpNo As String = Nothing,
                                        Optional ByVal parAcmSubMemo As String = Nothing,
                                        Optional ByVal parAcmRequireDepCode As String = Nothing,
                                        Optional ByVal parAcmRequireUserName As String = Nothing,
                                        Optional ByVal parAcmPayHour As Integer = 0,
                                        Optional ByVal parAcmReturnDate As String = Nothing,
                                        Optional ByVal parAcmPrePayDate As String = Nothing,
                                        Optional ByVal parAcmEtcPayMent As String = Nothing,
                                        Optional ByVal parAcmAutoPrePayFlag As String = Nothing,
                                        Optional ByVal parAcmAutoBidFlag As String = Nothing,
                                        Optional ByVal parAcmReadyFlag As String = Nothing,
                                        Optional ByVal parSqlCm As SqlCommand = Nothing,
                                        Optional ByVal parTrans As SqlTransaction = Nothing,
                                        Optional ByVal parCn As SqlConnection = Nothing,
                                        Optional ByVal parAcmCateGrpFlag As String = Nothing,
                                        Optional ByVal parAcmProdDepCode As String = Nothing,
                                        Optional ByVal parAcmVisaKindCode As String = Nothing,
                                        Optional ByVal parAcmProdMethodCode As String = Nothing,
                                        Optional ByVal parAcmBaseItemsKindCode As String = Nothing,
                                        Optional ByVal parAcmRequireDate As String = Nothing,
                                        Optional ByVal parAcmExt As String = Nothing,
                                        Optional ByVal parAcmFimPK As String = Nothing,
                                        Optional ByVal parAcmFormName As String = Nothing,
                                        Optional ByVal parAcmAddInMisFlag As String = Nothing,
                                        Optional ByVal parBPMAccount As String = Nothing,
                                        Optional ByVal parBPMDisplayName As String = Nothing) As String
        '更新活動發文資料
        '更新文號1查詢資料
        Dim vRet As String
        Dim vAut As Boolean
        ' When this returns True, the method treats the transaction and connection as its own. It
        ' commits or rolls back parTrans and disposes parSqlCm and parCn at the end. When False,
        ' the caller keeps them open and decides the outcome.
        vAut = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        '檢查連線主機


        Dim vSql As String
        ' Placeholder names in this text differ in letter case from the names bound below, for
        ' example @parAcmSubMemo against @paracmSubMemo and @paracmSubsidyCode against
        ' @parAcmSubsidyCode. Binding therefore relies on parameter names matching without regard
        ' to case.
        vSql = " Update actMain1 Set 
                                      
                   acmMonth = @paracmMonth 
                   , acmDay = @paracmDay , acmBgtUnitNo = @paracmBgtUnitNo 
                   , acmBgtUnitSubNo = @paracmBgtUnitSubNo  
                   , acmMarkDate = @paracmMarkDate , acmTeaCode = @paracmTeaCode 
                   , acmMarkUnitNo = @paracmMarkUnitNo , acmMarkUnitSubNo = @paracmMarkUnitSubNo 
                   , acmMarkUserNo = @paracmMarkUserNo , acmWorkUnitNo = @paracmWorkUnitNo 
                   , acmWorkUnitSubNo = @paracmWorkUnitSubNo , acmWorkUserNo = @paracmWorkUserNo 
                   , acmWorkRankNo = @paracmWorkRankNo , acmWorkLevelNo = @paracmWorkLevelNo 
                   , acmWorkLevelName = @paracmWorkLevelName , acmWorkRankKind = @paracmWorkRankKind 
                   , acmWorkLevelKind = @paracmWorkLevelKind , acmWorkMapNo = @paracmWorkMapNo 
                   , acmMoney = @paracmMoney , acmMemo = @paracmMemo, acmSubMemo=@parAcmSubMemo  
                   , acmBillCnt = @paracmBillCnt 
                   , acmRepayKind = @paracmRepayKind   
                   , acmProdLevelKind = @paracmProdLevelKind , acmProdVisaKind = @paracmProdVisaKind 
                   , acmProdKind = @paracmProdKind , acmPayName = @paracmPayName 
                   , acmPayReMoney = @paracmPayReMoney , acmPayReMemo = @paracmPayReMemo 
                   , acmModifyDTime = @paracmModifyDTime , acmModifyUser = @paracmModifyUser 
                   , acmFinalKind = @paracmFinalKind , acmFinalDate = @paracmFinalDate 
                   , inspect = @parinspect , acmSubsidyCode = @paracmSubsidyCode 
                   , acmEmpNo=@parAcmEmpNo, acmDate=@parAcmDate  
                   , acmRequireDepCode=@parAcmRequireDepCode, acmRequireUserName=@parAcmRequireUserName 
                   , acmPayHour=@parAcmPayHour, acmReturnDate=@parAcmReturnDate, acmPrePayDate =@parAcmPrePayDate
"
        ' The acmUserModifyDTime CASE only moves that timestamp when the row's creator equals the
        ' bound modify user. That user comes from parAcmCreateUser. Edits by anyone else leave the
        ' column at its old value while acmModifyDTime still changes.
        vSql = vSql & "                   , acmEtcPayMent= @parAcmEtcPayMent,  acmAutoPrePayFlag = @parAcmAutoPrePayFlag 
                   , acmReadyFlag =@parAcmReadyFlag  
                   , acmUserModifyDTime= (Case When acmCreateUser=@parAcmModifyUser Then @parAcmUserModifyDTime Else acmUserModifyDTime End) 
                   , acmAutoBidFlag=@parAcmAutoBidFlag, acmCateGrpFlag=@parAcmCateGrpFlag 
                   , acmProdDepCode=@parAcmProdDepCode, acmVisaKindCode=@parAcmVisaKindCode 
                   , acmProdMethodCode=@parAcmProdMethodCode, acmBaseItemsKindCode=@parAcmBaseItemsKindCode 
                   , acmRequireDate=@parAcmRequireDate, acmExt=@parAcmExt, acmFimPK=@parAcmFimPK, acmFormName=@parAcmFormName, acmAddInMisFlag=@parAcmAddInMisFlag, BPMAccount=@parBPMAccount, BPMDisplayName=@parBPMDisplayName 
"

        ' With VB string comparison, Nothing equals "", so an empty flag skips this block. Both
        ' Nothing and "" leave the six pass columns untouched rather than nulling them. The
        ' parameters for this block are added under the same test below, so the SQL text and the
        ' parameter list stay in step.
        If parAcmPassFlag <> Nothing Then
            vSql = vSql & "                                      , acmPassFlag = @paracmPassFlag , acmPassDate = @paracmPassDate 
                                      , acmPassDTime = @paracmPassDTime , acmPassUser = @paracmPassUser 
                                      , acmPassMoney=@parAcmPassMoney , acmPassMemo=@parAcmPassMemo 
"
        End If
        ' The "1=1" seed lets each key condition start with And. Without all three key columns the
        ' statement could touch more than one row.
        vSql = vSql & "                  Where 1=1 
                                      And acmYear = @paracmYear And acmNo = @paracmNo And acmNo1=@paracmNo1  
"
        ' Parameters are appended to the caller's command. The command must arrive with an empty
        ' Parameters collection, otherwise adding the same names again would clash with leftovers.
        With parSqlCm
            With .Parameters
                '更新資料
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracmMonth", parAcmMonth))
                .Add(New SqlParameter("@paracmDay", parAcmDay))
                ' These first string fields are tested without Trim, so an all-space value is
                ' stored as spaces. From acmWorkRankNo onward Trim is applied, so whitespace-only
                ' becomes NULL. Non-blank values are stored untrimmed in both cases.
                .Add(New SqlParameter("@paracmBgtUnitNo", IIf((parAcmBgtUnitNo & "") = "", DBNull.Value, parAcmBgtUnitNo)))
                .Add(New SqlParameter("@paracmBgtUnitSubNo", IIf((parAcmBgtUnitSubNo & "") = "", DBNull.Value, parAcmBgtUnitSubNo)))
                Dim vStr As String
                ' Date text goes through StrToDate before binding. If it yields an empty string
                ' the column becomes NULL rather than a default date.
                vStr = StrToDate(parAcmMarkDate, 0)
                .Add(New SqlParameter("@paracmMarkDate", IIf(vStr & "" = "", DBNull.Value, vStr)))
                .Add(New SqlParameter("@paracmTeaCode", IIf((parAcmTeaCode & "") = "", DBNull.Value, parAcmTeaCode)))
                .Add(New SqlParameter("@paracmMarkUnitNo", IIf((parAcmMarkUnitNo & "") = "", DBNull.Value, parAcmMarkUnitNo)))
                .Add(New SqlParameter("@paracmMarkUnitSubNo", IIf((parAcmMarkUnitSubNo & "") = "", DBNull.Value, parAcmMarkUnitSubNo)))
                .Add(New SqlParameter("@paracmMarkUserNo", IIf((parAcmMarkUserNo & "") = "", DBNull.Value, parAcmMarkUserNo)))
                .Add(New SqlParameter("@paracmWorkUnitNo", IIf((parAcmWorkUnitNo & "") = "", DBNull.Value, parAcmWorkUnitNo)))
                .Add(New SqlParameter("@paracmWorkUnitSubNo", IIf((parAcmWorkUnitSubNo & "") = "", DBNull.Value, parAcmWorkUnitSubNo)))
                .Add(New SqlParameter("@paracmWorkUserNo", IIf((parAcmWorkUserNo & "") = "", DBNull.Value, parAcmWorkUserNo)))
                .Add(New SqlParameter("@paracmWorkRankNo", IIf(Trim(parAcmWorkRankNo & "") = "", DBNull.Value, parAcmWorkRankNo)))
                .Add(New SqlParameter("@paracmWorkLevelNo", IIf(Trim(parAcmWorkLevelNo & "") = "", DBNull.Value, parAcmWorkLevelNo)))
                .Add(New SqlParameter("@paracmWorkLevelName", IIf(Trim(parAcmWorkLevelName & "") = "", DBNull.Value, parAcmWorkLevelName)))
                .Add(New SqlParameter("@paracmWorkRankKind", IIf(Trim(parAcmWorkRankKind & "") = "", DBNull.Value, parAcmWorkRankKind)))
                .Add(New SqlParameter("@paracmWorkLevelKind", IIf(Trim(parAcmWorkLevelKind & "") = "", DBNull.Value, parAcmWorkLevelKind)))
                .Add(New SqlParameter("@paracmWorkMapNo", IIf(Trim(parAcmWorkMapNo & "") = "", DBNull.Value, parAcmWorkMapNo)))
                ' Zero is treated as "no amount". For example, parAcmMoney = 0 stores NULL, so
                ' this method cannot record a true zero amount. The same rule applies to
                ' acmPayReMoney and acmPassMoney.
                .Add(New SqlParameter("@paracmMoney", IIf(parAcmMoney = 0, SqlTypes.SqlMoney.Null, parAcmMoney)))
                .Add(New SqlParameter("@paracmMemo", IIf(Trim(parAcmMemo & "") = "", DBNull.Value, parAcmMemo)))
                .Add(New SqlParameter("@paracmSubMemo", IIf(Trim(parAcmSubMemo & "") = "", DBNull.Value, parAcmSubMemo)))
                ' A bill count of 0, including the default when the argument is omitted, is stored
                ' as NULL rather than 0.
                .Add(New SqlParameter("@paracmBillCnt", IIf(parAcmBillCnt = 0, SqlTypes.SqlInt32.Null, parAcmBillCnt)))
                .Add(New SqlParameter("@paracmRepayKind", IIf(Trim(parAcmRepayKind & "") = "", DBNull.Value, parAcmRepayKind)))
                .Add(New SqlParameter("@paracmProdLevelKind", IIf(Trim(parAcmProdLevelKind & "") = "", DBNull.Value, parAcmProdLevelKind)))
                .Add(New SqlParameter("@paracmProdVisaKind", IIf(Trim(parAcmProdVisaKind & "") = "", DBNull.Value, parAcmProdVisaKind)))
                .Add(New SqlParameter("@paracmProdKind", IIf(Trim(parAcmProdKind & "") = "", DBNull.Value, parAcmProdKind)))
                .Add(New SqlParameter("@paracmPayName", IIf(Trim(parAcmPayName & "") = "", DBNull.Value, parAcmPayName)))
                .Add(New SqlParameter("@paracmPayReMoney", IIf(parAcmPayReMoney = 0, SqlTypes.SqlMoney.Null, parAcmPayReMoney)))
                .Add(New SqlParameter("@paracmPayReMemo", IIf(Trim(parAcmPayReMemo & "") = "", DBNull.Value, parAcmPayReMemo)))
                ' The modify time is always the server process's current time. Any
                ' parAcmModifyDTime passed in does not reach the database.
                .Add(New SqlParameter("@paracmModifyDTime", Date.Now))
                ' The modifying user is taken from parAcmCreateUser, not parAcmModifyUser. Callers
                ' must put the editing user's identity in parAcmCreateUser. This value also drives
                ' the acmUserModifyDTime CASE.
                .Add(New SqlParameter("@paracmModifyUser", IIf(Trim(parAcmCreateUser & "") = "", DBNull.Value, parAcmCreateUser)))
                .Add(New SqlParameter("@parAcmEmpNo", IIf(Trim(parAcmEmpNo & "") = "", DBNull.Value, parAcmEmpNo)))
                ' acmDate is bound as the raw text after a blank check, unlike the dates converted
                ' through StrToDate.
                .Add(New SqlParameter("@parAcmDate", IIf(Trim(parAcmDate & "") = "", DBNull.Value, parAcmDate)))

                ' Same test as the SQL block above. The placeholders and these six parameters must
                ' be kept together or the command will reference undefined or extra parameters.
                If parAcmPassFlag <> Nothing Then
                    .Add(New SqlParameter("@paracmPassFlag", IIf(Trim(parAcmPassFlag & "") = "", DBNull.Value, parAcmPassFlag)))
                    vStr = StrToDate(parAcmPassDate, 0)
                    ' Only a flag of exactly "1" after trimming stamps approval data. The given
                    ' pass date is used, or today as "yyyy/MM/dd" when conversion yields empty
                    ' text. Any other non-empty flag, such as "0", clears pass date, time and user
                    ' to NULL.
                    .Add(New SqlParameter("@paracmPassDate", IIf(Trim(parAcmPassFlag & "") = "1", IIf(vStr & "" = "", Format(DateTime.Today, "yyyy/MM/dd"), vStr), DBNull.Value)))
                    .Add(New SqlParameter("@paracmPassDTime", IIf(Trim(parAcmPassFlag & "") = "1", Date.Now, DBNull.Value)))
                    ' parAcmPassUser & "" turns Nothing into an empty string. A "1" flag with no
                    ' user therefore stores "" rather than NULL.
                    .Add(New SqlParameter("@paracmPassUser", IIf(Trim(parAcmPassFlag & "") = "1", parAcmPassUser & "", DBNull.Value)))
                    ' Val on the concatenated text re-reads the Double. A pass money of 0 becomes
                    ' NULL, and any other value is stored as its numeric value.
                    .Add(New SqlParameter("@paracmPassMoney", IIf(Val(parAcmPassMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcmPassMoney))))
                    .Add(New SqlParameter("@paracmPassMemo", IIf(Trim(parAcmPassMemo & "") = "", DBNull.Value, parAcmPassMemo)))
                End If
                .Add(New SqlParameter("@paracmFinalKind", IIf(Trim(parAcmFinalKind & "") = "", DBNull.Value, parAcmFinalKind)))
                .Add(New SqlParameter("@paracmFinalDate", IIf(Trim(parAcmFinalDate & "") = "", DBNull.Value, parAcmFinalDate)))
                .Add(New SqlParameter("@parinspect", IIf(Trim(parInspect & "") = "", DBNull.Value, parInspect)))
                .Add(New SqlParameter("@parAcmSubsidyCode", IIf(Trim(parAcmSubsidyCode & "") = "", DBNull.Value, parAcmSubsidyCode)))
                ' Supplies the new value for the acmUserModifyDTime CASE. It is bound on every
                ' call but only takes effect when the creator matches.
                .Add(New SqlParameter("@parAcmUserModifyDTime", Date.Now))
                .Add(New SqlParameter("@parAcmRequireDepCode", IIf(Trim(parAcmRequireDepCode & "") = "", DBNull.Value, parAcmRequireDepCode)))
                .Add(New SqlParameter("@parAcmRequireUserName", IIf(Trim(parAcmRequireUserName & "") = "", DBNull.Value, parAcmRequireUserName)))
                ' Hours must be positive to be stored. 0 or a negative count both become NULL.
                .Add(New SqlParameter("@parAcmPayHour", IIf(Val(parAcmPayHour & "") > 0, parAcmPayHour, DBNull.Value)))
                vStr = StrToDate(parAcmReturnDate, 0)
                ' Unlike the other dates, an empty return date falls back to today's date instead
                ' of NULL. For example, omitting parAcmReturnDate on an edit made today writes
                ' today's date into acmReturnDate. The prepay date below follows the same rule.
                .Add(New SqlParameter("@parAcmReturnDate", IIf(vStr & "" = "", Format(DateTime.Today.Date, "yyyy/MM/dd"), vStr)))
                vStr = StrToDate(parAcmPrePayDate, 0)
                .Add(New SqlParameter("@parAcmPrePayDate", IIf(vStr & "" = "", Format(DateTime.Today.Date, "yyyy/MM/dd"), vStr)))
                ' These flags and codes use the Nothing comparison without Trim. Nothing and ""
                ' both map to NULL, but a space-only string is stored as given.
                .Add(New SqlParameter("@parAcmEtcPayMent", IIf(parAcmEtcPayMent <> Nothing, parAcmEtcPayMent, DBNull.Value)))
                .Add(New SqlParameter("@parAcmAutoPrePayFlag", IIf(parAcmAutoPrePayFlag <> Nothing, parAcmAutoPrePayFlag, DBNull.Value)))
                .Add(New SqlParameter("@parAcmAutoBidFlag", IIf(parAcmAutoBidFlag <> Nothing, parAcmAutoBidFlag, DBNull.Value)))
                .Add(New SqlParameter("@parAcmReadyFlag", IIf(parAcmReadyFlag <> Nothing, parAcmReadyFlag, DBNull.Value)))
                .Add(New SqlParameter("@parAcmCateGrpFlag", IIf(parAcmCateGrpFlag <> Nothing, parAcmCateGrpFlag, DBNull.Value)))
                .Add(New SqlParameter("@parAcmProdDepCode", IIf(parAcmProdDepCode <> Nothing, parAcmProdDepCode, DBNull.Value)))
                .Add(New SqlParameter("@parAcmVisaKindCode", IIf(parAcmVisaKindCode <> Nothing, parAcmVisaKindCode, DBNull.Value)))
                .Add(New SqlParameter("@parAcmProdMethodCode", IIf(parAcmProdMethodCode <> Nothing, parAcmProdMethodCode, DBNull.Value)))
                .Add(New SqlParameter("@parAcmBaseItemsKindCode", IIf(parAcmBaseItemsKindCode <> Nothing, parAcmBaseItemsKindCode, DBNull.Value)))
                ' The require date is converted like the mark date, and empty results become NULL
                ' rather than today.
                vStr = ToolsFun.WebDateFun.StrToDate(parAcmRequireDate, 0)
                .Add(New SqlParameter("@parAcmRequireDate", IIf(vStr & "" = "", DBNull.Value, vStr)))
                .Add(New SqlParameter("@parAcmExt", IIf(Trim(parAcmExt & "") = "", DBNull.Value, parAcmExt)))


                .Add(New SqlParameter("@parAcmFimPK", IIf(Trim(parAcmFimPK & "") = "", DBNull.Value, parAcmFimPK)))
                .Add(New SqlParameter("@parAcmFormName", IIf(Trim(parAcmFormName & "") = "", DBNull.Value, parAcmFormName)))
                .Add(New SqlParameter("@parAcmAddInMisFlag", IIf(Trim(parAcmAddInMisFlag & "") = "", DBNull.Value, parAcmAddInMisFlag)))

                .Add(New SqlParameter("@parBPMAccount", IIf(Trim(parBPMAccount & "") = "", DBNull.Value, parBPMAccount)))
                .Add(New SqlParameter("@parBPMDisplayName", IIf(Trim(parBPMDisplayName & "") = "", DBNull.Value, parBPMDisplayName)))


            End With
        End With

        ' Execution, commit and cleanup are grouped so that an owned transaction is always either
        ' committed or rolled back before its connection is closed.
        Try
            parSqlCm.CommandText = vSql
            ' The command runs on whatever connection and transaction parSqlCm already carries.
            ' This method does not attach parTrans to it.
            MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            ' Clearing on success lets a caller-owned command be reused for the next statement in
            ' the same transaction. If execution throws, this line is skipped and the parameters
            ' remain on the command.
            parSqlCm.Parameters.Clear()
            ' The commit happens only in the owned case. A caller-owned transaction stays open for
            ' the caller to commit together with its other work.
            If vAut Then parTrans.Commit()

            vRet = "Y"
        Catch ex As Exception
            ' In the owned case the error is absorbed: the transaction is rolled back, the message
            ' is shown through WebMsgFun.Show and the caller sees "N". A caller-owned failure is
            ' rethrown, so the caller can roll back its whole transaction. "N" is then never
            ' returned.
            If vAut Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If

            ' Reached only after the owned-case rollback, because the other branch rethrows first.
            vRet = "N"
        Finally
            '確認交易有設定要關閉聯結
            If vAut Then
                ' Disposal runs in Finally for both success and failure, but only when this method
                ' owns the objects. A caller-owned command and connection are left open for
                ' further use.
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        ' The result is "Y" when the UPDATE ran and, in the owned case, committed. It is "N" after
        ' a handled rollback. Callers that supply their own transaction get "Y" or an exception.
        Return vRet
    End Function

End Class
