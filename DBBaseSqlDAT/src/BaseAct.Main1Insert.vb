' Inserts one row into actMain1 from a long list of arguments. Blank strings and some zero numbers
' become database NULLs, and several dates and times are filled from the clock. The method builds
' the INSERT text, binds every placeholder on the caller's SqlCommand, runs it through GetDBExec
' and then clears the parameters. The result of BaseFun.ChecMSDbCon decides who finishes the work:
' when True, this method commits or rolls back and disposes the command and connection; when
' False, it leaves them alone and rethrows errors. Success returns "Y", and "N" comes back only
' after a rollback that this method performed.
Imports MyDBTools.DBSQLTool
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDateFun

Partial Public Class BaseAct

#Region "  InsertActMain1Data(新增actMain1主檔)  "
    ''' <summary>
    ''' 新增actMain1主檔
    ''' </summary>
    Public Shared Function InsertActMain1Data(ByVal parAcmYear As Integer _
                                               , ByVal parAcmNo As Integer _
                                               , ByVal parAcmNo1 As Integer _
                                               , ByVal parAcmMonth As Integer _
                                               , ByVal parAcmDay As Integer _
                                               , ByVal parAcmDate As String _
                                               , Optional ByVal parAcmKidNum As String = Nothing _
                                               , Optional ByVal parAcmBgtUnitNo As String = Nothing _
                                               , Optional ByVal parAcmBgtUnitSubNo As String = Nothing _
                                               , Optional ByVal parAcmMarkDate As String = Nothing _
                                               , Optional ByVal parAcmTeaCode As String = Nothing _
                                               , Optional ByVal parAcmMarkUnitNo As String = Nothing _
                                               , Optional ByVal parAcmMarkUnitSubNo As String = Nothing _
                                               , Optional ByVal parAcmMarkUserNo As String = Nothing _
                                               , Optional ByVal parAcmWorkUnitNo As String = Nothing _
                                               , Optional ByVal parAcmWorkUnitSubNo As String = Nothing _
                                               , Optional ByVal parAcmWorkUserNo As String = Nothing _
                                               , Optional ByVal parAcmWorkRankNo As String = Nothing _
                                               , Optional ByVal parAcmWorkLevelNo As String = Nothing _
                                               , Optional ByVal parAcmWorkLevelName As String = Nothing _
                                               , Optional ByVal parAcmWorkRankKind As String = Nothing _
                                               , Optional ByVal parAcmWorkLevelKind As String = Nothing _
                                               , Optional ByVal parAcmWorkMapNo As String = Nothing _
                                               , Optional ByVal parAcmMoney As Double = 0 _
                                               , Optional ByVal parAcmMemo As String = Nothing _
                                               , Optional ByVal parAcmBillCnt As Integer = 0 _
                                               , Optional ByVal parAcmRepayKind As String = Nothing _
                                               , Optional ByVal parAcmProdLevelKind As String = Nothing _
                                               , Optional ByVal parAcmProdVisaKind As String = Nothing _
                                               , Optional ByVal parAcmProdKind As String = Nothing _
                                               , Optional ByVal parAcmPayName As String = Nothing _
                                               , Optional ByVal parAcmPayReMoney As Double = 0 _
                                               , Optional ByVal parAcmPayReMemo As String = Nothing _
                                               , Optional ByVal parAcmCreateDTime As String = Nothing _
                                               , Optional ByVal parAcmCreateUser As String = Nothing _
                                               , Optional ByVal parAcmModifyDTime As String = Nothing _
                                               , Optional ByVal parAcmModifyUser As String = Nothing _
                                               , Optional ByVal parAcmPassFlag As String = Nothing _
                                               , Optional ByVal parAcmPassDate As String = Nothing _
                                               , Optional ByVal parAcmPassDTime As String = Nothing _
                                               , Optional ByVal parAcmPassUser As String = Nothing _
                                               , Optional ByVal parAcmFinalKind As String = Nothing _
                                               , Optional ByVal parAcmFinalDate As String = Nothing _
                                               , Optional ByVal parInspect As String = Nothing _
                                               , Optional ByVal parAcmSubsidyCode As String = Nothing _
                                               , Optional ByVal parAcmPassMoney As Double = 0 _
                                               , Optional ByVal parAcmPassMemo As String = Nothing _
                                               , Optional ByVal parAcmEmpNo As String = Nothing _
                                               , Optional ByVal parAcmSubMemo As String = Nothing _
                                               , Optional ByVal parAcmRequireDepCode As String = Nothing _
                                               , Optional ByVal parAcmRequireUserName As String = Nothing _
                                               , Optional ByVal parAcmPayHour As Integer = 0 _
                                               , Optional ByVal parAcmReturnDate As String = Nothing _
                                               , Optional ByVal parAcmPrePayDate As String = Nothing _
                                               , Optional ByVal parAcmEtcPayMent As String = Nothing _
                                               , Optional ByVal parAcmAutoPrePayFlag As String = Nothing _
                                               , Optional ByVal parAcmAutoBidFlag As String = Nothing _
                                               , Optional ByVal parAcmReadyFlag As String = Nothing _
                                               , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                               , Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
                                               , Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
                                               , Optional ByVal parAcmCateGrpFlag As String = Nothing _
                                               , Optional ByVal parAcmProdDepCode As String = Nothing _
                                               , Optional ByVal parAcmVisaKindCode As String = Nothing _
                                               , Optional ByVal parAcmProdMethodCode As String = Nothing _
                                               , Optional ByVal parAcmBaseItemsKindCode As String = Nothing _
                                               , Optional ByVal parAcmRequireDate As String = Nothing _
                                               , Optional ByVal parAcmExt As String = Nothing _
                                               , Optional ByVal parAcmFimPK As String = Nothing _
                                               , Optional ByVal parAcmFormName As String = Nothing _
                                               , Optional ByVal parAcmAddInMisFlag As String = Nothing _
                                               , Optional ByVal parBPMAccount As String = Nothing _
                                               , Optional ByVal parBPMDisplayName As String = Nothing _
                                               ) As String

        ' bolTrans is read in three places: after execution (commit), in Catch (roll back and
        ' show, or rethrow) and in Finally (dispose the command, close the connection). Nothing
        ' else in the method depends on it, so any change to how it is set changes the ownership
        ' of the transaction and connection.
        Dim bolTrans = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim strSql As String = ""
        ' cmd and parSqlCm refer to the same command object. Parameters added through cmd are
        ' therefore the ones executed when parSqlCm is handed to GetDBExec.
        Dim cmd As SqlClient.SqlCommand = parSqlCm


        ' VALUES maps to the column list by position, not by name. When adding or removing a
        ' column, change both lists at the same spot and add a matching Parameters.Add below. A
        ' placeholder without a bound parameter, or a list-length mismatch, fails at execution.
        ' acmUserModifyDTime has no method argument; it is bound from the clock.
        strSql = " Insert Into actMain1 ( " & vbNewLine _
                                  & "                                  acmYear , acmNo ,  AcmNo1 " & vbNewLine _
                                  & "                               , acmMonth , acmDay " & vbNewLine _
                                  & "                               , acmBgtUnitNo , acmBgtUnitSubNo" & vbNewLine _
                                  & "                              ,  acmMarkDate , acmTeaCode " & vbNewLine _
                                  & "                               , acmMarkUnitNo , acmMarkUnitSubNo , acmMarkUserNo " & vbNewLine _
                                  & "                              , acmWorkUnitNo , acmWorkUnitSubNo , acmWorkUserNo " & vbNewLine _
                                  & "                              , acmWorkRankNo , acmWorkLevelNo , acmWorkLevelName " & vbNewLine _
                                  & "                              , acmWorkRankKind , acmWorkLevelKind , acmWorkMapNo " & vbNewLine _
                                  & "                              , acmMoney , acmMemo, acmSubMemo  " & vbNewLine _
                                  & "                              , acmBillCnt , acmRepayKind  " & vbNewLine _
                                  & "                              , acmProdLevelKind , acmProdVisaKind , acmProdKind " & vbNewLine _
                                  & "                              , acmPayName , acmPayReMoney , acmPayReMemo " & vbNewLine _
                                  & "                              , acmCreateDTime , acmCreateUser , acmModifyDTime " & vbNewLine _
                                  & "                              , acmModifyUser , acmPassFlag , acmPassDate " & vbNewLine _
                                  & "                              , acmPassDTime , acmPassUser , acmFinalKind " & vbNewLine _
                                  & "                              , acmFinalDate , inspect , acmSubsidyCode " & vbNewLine _
                                  & "                              , acmKidNum, acmPassMoney, acmPassMemo   " & vbNewLine _
                                  & "                              , acmEmpNo, acmDate , acmUserModifyDTime " & vbNewLine _
                                  & "                              , acmRequireDepCode, acmRequireUserName " & vbNewLine _
                                  & "                              , acmPayHour, acmReturnDate, acmPrePayDate " & vbNewLine _
                                  & "                               , acmEtcPayMent, acmAutoPrePayFlag " & vbNewLine _
                                  & "                               , acmAutoBidFlag, acmReadyFlag, acmCateGrpFlag " & vbNewLine _
                                  & "                               , acmProdDepCode, acmVisaKindCode, acmProdMethodCode " & vbNewLine _
                                  & "                               , acmBaseItemsKindCode, acmRequireDate, acmExt, acmFimPK, acmFormName, acmAddInMisFlag, BPMAccount, BPMDisplayName " & vbNewLine _
                                  & "                ) Values (" & vbNewLine _
                                  & "                              @paracmYear , @paracmNo , @parAcmNo1 " & vbNewLine _
                                  & "                              , @paracmMonth , @paracmDay" & vbNewLine _
                                  & "                              , @paracmBgtUnitNo , @paracmBgtUnitSubNo" & vbNewLine _
                                  & "                              , @paracmMarkDate , @paracmTeaCode " & vbNewLine _
                                  & "                              , @paracmMarkUnitNo , @paracmMarkUnitSubNo , @paracmMarkUserNo " & vbNewLine _
                                  & "                              , @paracmWorkUnitNo , @paracmWorkUnitSubNo , @paracmWorkUserNo " & vbNewLine _
                                  & "                              , @paracmWorkRankNo , @paracmWorkLevelNo , @paracmWorkLevelName " & vbNewLine _
                                  & "                              , @paracmWorkRankKind , @paracmWorkLevelKind , @paracmWorkMapNo " & vbNewLine _
                                  & "                              , @paracmMoney , @paracmMemo , @parAcmSubMemo  " & vbNewLine _
                                  & "                              , @paracmBillCnt , @paracmRepayKind  " & vbNewLine _
                                  & "                              , @paracmProdLevelKind , @paracmProdVisaKind , @paracmProdKind " & vbNewLine _
                                  & "                              , @paracmPayName , @paracmPayReMoney , @paracmPayReMemo " & vbNewLine _
                                  & "                              , @paracmCreateDTime , @paracmCreateUser , @paracmModifyDTime " & vbNewLine _
                                  & "                              , @paracmModifyUser , @paracmPassFlag , @paracmPassDate " & vbNewLine _
                                  & "                              , @paracmPassDTime , @paracmPassUser , @paracmFinalKind " & vbNewLine _
                                  & "                              , @paracmFinalDate , @parinspect , @paracmSubsidyCode " & vbNewLine _
                                  & "                              , @parAcmKidNum, @parAcmPassMoney, @parAcmPassMemo   " & vbNewLine _
                                  & "                              , @parAcmEmpNo, @parAcmDate, @parAcmUserModifyDTime" & vbNewLine _
                                  & "                              , @parAcmRequireDepCode, @parAcmRequireUserName " & vbNewLine _
                                  & "                              , @parAcmPayHour, @parAcmReturnDate, @parAcmPrePayDate " & vbNewLine _
                                  & "                               , @parAcmEtcPayMent, @parAcmAutoPrePayFlag " & vbNewLine _
                                  & "                               , @parAcmAutoBidFlag, @parAcmReadyFlag, @parAcmCateGrpFlag  " & vbNewLine _
                                  & "                               , @parAcmProdDepCode, @parAcmVisaKindCode, @parAcmProdMethodCode" & vbNewLine _
                                  & "                               , @parAcmBaseItemsKindCode, @parAcmRequireDate, @parAcmExt, @parAcmFimPK , @parAcmFormName, @parAcmAddInMisFlag, @parBPMAccount, @parBPMDisplayName " & vbNewLine _
                                  & "                            )"

        ' Every failure lands in the same Catch, whether it comes from binding a parameter (for
        ' example a date conversion) or from executing the statement.
        Try

            ' The With block only adds parameters. Their order here does not have to follow the
            ' column order, because each one is matched to the SQL text by its placeholder name.
            With cmd

                ' The key and period integers are bound directly and are never turned into NULL,
                ' so a 0 passed here is stored as 0.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmMonth", parAcmMonth))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmDay", parAcmDay))

                ' Nothing & "" gives "", so Nothing and "" both make the inner IIf return "", and
                ' the outer IIf then binds DBNull. Any other text is bound unchanged. There is no
                ' Trim in this form, so "A01" is stored as "A01", Nothing as NULL, and "  " (two
                ' spaces) is stored as two spaces.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmBgtUnitNo", IIf(IIf(parAcmBgtUnitNo & "" = "", "", parAcmBgtUnitNo) = "", DBNull.Value, parAcmBgtUnitNo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmBgtUnitSubNo", IIf(IIf(parAcmBgtUnitSubNo & "" = "", "", parAcmBgtUnitSubNo) = "", DBNull.Value, parAcmBgtUnitSubNo)))


                ' Only the text returned by StrToDate is bound, not the raw argument. An empty or
                ' Nothing result becomes NULL rather than a default date.
                Dim RtnStr As String = StrToDate(parAcmMarkDate, 0)
                .Parameters.Add(New SqlClient.SqlParameter("@paracmMarkDate", IIf(IIf(RtnStr & "" = "", "", RtnStr) = "", DBNull.Value, RtnStr)))


                .Parameters.Add(New SqlClient.SqlParameter("@paracmTeaCode", IIf(IIf(parAcmTeaCode & "" = "", "", parAcmTeaCode) = "", DBNull.Value, parAcmTeaCode)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmMarkUnitNo", IIf(IIf(parAcmMarkUnitNo & "" = "", "", parAcmMarkUnitNo) = "", DBNull.Value, parAcmMarkUnitNo)))

                .Parameters.Add(New SqlClient.SqlParameter("@paracmMarkUnitSubNo", IIf(IIf(parAcmMarkUnitSubNo & "" = "", "", parAcmMarkUnitSubNo) = "", DBNull.Value, parAcmMarkUnitSubNo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmMarkUserNo", IIf(IIf(parAcmMarkUserNo & "" = "", "", parAcmMarkUserNo) = "", DBNull.Value, parAcmMarkUserNo)))


                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkUnitNo", IIf(IIf(parAcmWorkUnitNo & "" = "", "", parAcmWorkUnitNo) = "", DBNull.Value, parAcmWorkUnitNo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkUnitSubNo", IIf(IIf(parAcmWorkUnitSubNo & "" = "", "", parAcmWorkUnitSubNo) = "", DBNull.Value, parAcmWorkUnitSubNo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkUserNo", IIf(IIf(parAcmWorkUserNo & "" = "", "", parAcmWorkUserNo) = "", DBNull.Value, parAcmWorkUserNo)))

                ' This form trims before the empty test, so whitespace-only input counts as blank.
                ' "  " trims to "", the inner IIf yields "" and NULL is bound. " R1 " is not
                ' blank, so the original untrimmed " R1 " is what gets stored.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkRankNo", IIf(IIf(Trim(parAcmWorkRankNo & "") = "", "", parAcmWorkRankNo) = "", DBNull.Value, parAcmWorkRankNo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkLevelNo", IIf(IIf(Trim(parAcmWorkLevelNo & "") = "", "", parAcmWorkLevelNo) = "", DBNull.Value, parAcmWorkLevelNo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkLevelName", IIf(IIf(Trim(parAcmWorkLevelName & "") = "", "", parAcmWorkLevelName) = "", DBNull.Value, parAcmWorkLevelName)))

                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkRankKind", IIf(IIf(Trim(parAcmWorkRankKind & "") = "", "", parAcmWorkRankKind) = "", DBNull.Value, parAcmWorkRankKind)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkLevelKind", IIf(IIf(Trim(parAcmWorkLevelKind & "") = "", "", parAcmWorkLevelKind) = "", DBNull.Value, parAcmWorkLevelKind)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmWorkMapNo", IIf(IIf(Trim(parAcmWorkMapNo & "") = "", "", parAcmWorkMapNo) = "", DBNull.Value, parAcmWorkMapNo)))


                ' The money amount is bound as given with no zero check. A default of 0 is stored
                ' as 0, not NULL.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmMoney", parAcmMoney))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmMemo", IIf(IIf(Trim(parAcmMemo & "") = "", "", parAcmMemo) = "", DBNull.Value, parAcmMemo)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmSubMemo", IIf(IIf(Trim(parAcmSubMemo & "") = "", "", parAcmSubMemo) = "", DBNull.Value, parAcmSubMemo)))
                ' The bill count's default is 0, and 0 is bound as a typed SqlInt32 NULL. Leaving
                ' the argument out and passing 0 both store NULL; 3 is stored as 3.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmBillCnt", IIf(parAcmBillCnt = 0, SqlTypes.SqlInt32.Null, parAcmBillCnt)))

                .Parameters.Add(New SqlClient.SqlParameter("@paracmRepayKind", IIf(IIf(Trim(parAcmRepayKind & "") = "", "", parAcmRepayKind) = "", DBNull.Value, parAcmRepayKind)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmProdLevelKind", IIf(IIf(Trim(parAcmProdLevelKind & "") = "", "", parAcmProdLevelKind) = "", DBNull.Value, parAcmProdLevelKind)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmProdVisaKind", IIf(IIf(Trim(parAcmProdVisaKind & "") = "", "", parAcmProdVisaKind) = "", DBNull.Value, parAcmProdVisaKind)))

                .Parameters.Add(New SqlClient.SqlParameter("@paracmProdKind", IIf(IIf(Trim(parAcmProdKind & "") = "", "", parAcmProdKind) = "", DBNull.Value, parAcmProdKind)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmPayName", IIf(IIf(Trim(parAcmPayName & "") = "", "", parAcmPayName) = "", DBNull.Value, parAcmPayName)))
                ' The same zero rule applies here with a SqlMoney NULL. An amount of 0 cannot be
                ' stored in this column through this method.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmPayReMoney", IIf(parAcmPayReMoney = 0, SqlTypes.SqlMoney.Null, parAcmPayReMoney)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmPayReMemo", IIf(IIf(Trim(parAcmPayReMemo & "") = "", "", parAcmPayReMemo) = "", DBNull.Value, parAcmPayReMemo)))

                ' All four audit columns here depend only on parAcmCreateUser. If it is Nothing,
                ' empty or spaces, all four are NULL. Otherwise both time columns get
                ' DateTime.Now, and both the create and modify user columns get that same user.
                ' For example, user "u1" stores "u1" twice, each with the current time.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmCreateDTime", IIf(IIf(Trim(parAcmCreateUser & "") = "", "", parAcmCreateUser) = "", DBNull.Value, System.DateTime.Now)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmCreateUser", IIf(IIf(Trim(parAcmCreateUser & "") = "", "", parAcmCreateUser) = "", DBNull.Value, parAcmCreateUser)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmModifyDTime", IIf(IIf(Trim(parAcmCreateUser & "") = "", "", parAcmCreateUser) = "", DBNull.Value, System.DateTime.Now)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmModifyUser", IIf(IIf(Trim(parAcmCreateUser & "") = "", "", parAcmCreateUser) = "", DBNull.Value, parAcmCreateUser)))
                .Parameters.Add(New SqlClient.SqlParameter("@parinspect", IIf(IIf(Trim(parInspect & "") = "", "", parInspect) = "", DBNull.Value, parInspect)))

                .Parameters.Add(New SqlClient.SqlParameter("@parAcmSubsidyCode", IIf(IIf(Trim(parAcmSubsidyCode & "") = "", "", parAcmSubsidyCode) = "", DBNull.Value, parAcmSubsidyCode)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmKidNum", IIf(IIf(Trim(parAcmKidNum & "") = "", "", parAcmKidNum) = "", DBNull.Value, parAcmKidNum)))
                .Parameters.Add(New SqlClient.SqlParameter("@paracmFinalKind", IIf(IIf(Trim(parAcmFinalKind & "") = "", "", parAcmFinalKind) = "", DBNull.Value, parAcmFinalKind)))
                ' Unlike the mark date, the final date is not passed through StrToDate. Its text
                ' is bound as given, and only a blank value becomes NULL.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmFinalDate", IIf(IIf(Trim(parAcmFinalDate & "") = "", "", parAcmFinalDate) = "", DBNull.Value, parAcmFinalDate)))

                .Parameters.Add(New SqlClient.SqlParameter("@parAcmEmpNo", IIf(IIf(Trim(parAcmEmpNo & "") = "", "", parAcmEmpNo) = "", DBNull.Value, parAcmEmpNo)))
                ' acmDate is a required argument, yet blank text still becomes NULL here.
                ' Non-blank text is bound unchanged, without StrToDate.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmDate", IIf(IIf(Trim(parAcmDate & "") = "", "", parAcmDate) = "", DBNull.Value, parAcmDate)))

                ' The test needs the exact text "1", with no trimming. Nothing, "0" and " 1" all
                ' go to the Else branch. In that branch the flag is stored as given, and the pass
                ' date, time and user are NULL.
                If parAcmPassFlag & "" = "1" Then

                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassFlag", parAcmPassFlag))

                    RtnStr = StrToDate(parAcmPassDate, 0)
                    ' When the converted pass date is blank, the pass date defaults to today as
                    ' text rather than NULL. The format is a four-digit year, two-digit month and
                    ' two-digit day. In a .NET custom format string, "/" is replaced by the
                    ' current culture's date separator.
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassDate", IIf(IIf(RtnStr & "" = "", "", RtnStr) = "", Format(Date.Today.Date, "yyyy/MM/dd"), RtnStr)))
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassDTime", Date.Now))
                    ' Inside this branch the flag is always "1", so the condition always holds; a
                    ' pass user that is not given is stored as NULL.
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassUser", IIf(Trim(parAcmPassFlag & "") = "1", IIf(parAcmPassUser Is Nothing, DBNull.Value, parAcmPassUser), DBNull.Value)))

                Else
                    ' The flag itself is passed as given, Nothing as NULL. The date, time and user are
                    ' forced to NULL regardless of what the caller supplied for them.
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassFlag", IIf(parAcmPassFlag Is Nothing, DBNull.Value, parAcmPassFlag)))
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassDate", DBNull.Value))
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassDTime", DBNull.Value))
                    .Parameters.Add(New SqlClient.SqlParameter("@paracmPassUser", DBNull.Value))
                End If

                ' The pass money and memo are bound whatever the pass flag is. Money that
                ' evaluates to 0 through Val becomes a SqlMoney NULL; for example 0 stores NULL
                ' and 1500 stores 1500.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmPassMoney", IIf(Val(parAcmPassMoney & "") = 0, SqlTypes.SqlMoney.Null, Val(parAcmPassMoney))))

                ' A memo that is not given, empty or only spaces is stored as NULL.
                .Parameters.Add(New SqlClient.SqlParameter("@paracmPassMemo", IIf(Trim(parAcmPassMemo & "") = "", DBNull.Value, parAcmPassMemo)))

                ' This column always gets the current time on insert. No argument can set it.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmUserModifyDTime", Date.Now))

                ' Same blank rule as the pass memo.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmRequireDepCode", IIf(Trim(parAcmRequireDepCode & "") = "", DBNull.Value, parAcmRequireDepCode)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmRequireUserName", IIf(Trim(parAcmRequireUserName & "") = "", DBNull.Value, parAcmRequireUserName)))

                ' Only a positive hour count is stored; 0 and negatives become NULL. With 8 the
                ' value 8 is bound, and with -3 or the default 0 the column is NULL.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmPayHour", IIf(Val(parAcmPayHour & "") > 0, parAcmPayHour, DBNull.Value)))

                Dim RtnRetrunDate As String = StrToDate(parAcmReturnDate, 0)
                ' When StrToDate returns blank, the return date falls back to today's formatted
                ' date rather than NULL. The mark date and require date become NULL in the same
                ' case.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmReturnDate", IIf(IIf(RtnRetrunDate & "" = "", "", RtnRetrunDate) = "", Format(Date.Today.Date, "yyyy/MM/dd"), RtnRetrunDate)))

                Dim RtnParAcmPrePayDate As String = StrToDate(parAcmPrePayDate, 0)
                ' The prepay date follows the same today fallback as the return date.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmPrePayDate", IIf(IIf(RtnParAcmPrePayDate & "" = "", "", RtnParAcmPrePayDate) = "", Format(Date.Today.Date, "yyyy/MM/dd"), RtnParAcmPrePayDate)))


                ' In Visual Basic, comparing a String with Nothing treats Nothing as "". So both
                ' Nothing and "" fail the <> test and bind NULL. There is no Trim, so a single
                ' space passes and is stored as a space.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmEtcPayMent", IIf(parAcmEtcPayMent <> Nothing, parAcmEtcPayMent, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmAutoPrePayFlag", IIf(parAcmAutoPrePayFlag <> Nothing, parAcmAutoPrePayFlag, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmAutoBidFlag", IIf(parAcmAutoBidFlag <> Nothing, parAcmAutoBidFlag, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmReadyFlag", IIf(parAcmReadyFlag <> Nothing, parAcmReadyFlag, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmCateGrpFlag", IIf(parAcmCateGrpFlag <> Nothing, parAcmCateGrpFlag, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmProdDepCode", IIf(parAcmProdDepCode <> Nothing, parAcmProdDepCode, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmVisaKindCode", IIf(parAcmVisaKindCode <> Nothing, parAcmVisaKindCode, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmProdMethodCode", IIf(parAcmProdMethodCode <> Nothing, parAcmProdMethodCode, DBNull.Value)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmBaseItemsKindCode", IIf(parAcmBaseItemsKindCode <> Nothing, parAcmBaseItemsKindCode, DBNull.Value)))

                Dim RtnParAcmRequireDate As String = StrToDate(parAcmRequireDate, 0)
                ' The require date goes through StrToDate like the mark date, and a blank result
                ' becomes NULL, not today.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmRequireDate", IIf(IIf(RtnParAcmRequireDate & "" = "", "", RtnParAcmRequireDate) = "", DBNull.Value, RtnParAcmRequireDate)))

                ' These two use the trimming blank test, so whitespace-only text becomes NULL.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmExt", IIf(IIf(Trim(parAcmExt & "") = "", "", parAcmExt) = "", DBNull.Value, parAcmExt)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmFimPK", IIf(IIf(Trim(parAcmFimPK & "") = "", "", parAcmFimPK) = "", DBNull.Value, parAcmFimPK)))
                ' From here to the end of the block the non-trimming test is used. Only Nothing
                ' and "" become NULL; spaces are stored as given.
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmFormName", IIf(IIf(parAcmFormName & "" = "", "", parAcmFormName) = "", DBNull.Value, parAcmFormName)))
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmAddInMisFlag", IIf(IIf(parAcmAddInMisFlag & "" = "", "", parAcmAddInMisFlag) = "", DBNull.Value, parAcmAddInMisFlag)))

                .Parameters.Add(New SqlClient.SqlParameter("@parBPMAccount", IIf(IIf(parBPMAccount & "" = "", "", parBPMAccount) = "", DBNull.Value, parBPMAccount)))
                .Parameters.Add(New SqlClient.SqlParameter("@parBPMDisplayName", IIf(IIf(parBPMDisplayName & "" = "", "", parBPMDisplayName) = "", DBNull.Value, parBPMDisplayName)))

            End With
            ' The command text is set after all parameters are bound and just before execution.
            ' The whole statement and its parameters travel together on the same object.
            cmd.CommandText = strSql
            ' GetDBExec receives parSqlCm, which is the same object as cmd. It therefore carries
            ' the INSERT text and every parameter bound above.
            Call GetDBExec(parSqlCm)

            ' The parameters are cleared after a successful run, so the same command object holds
            ' no parameter collection from this insert. A later statement can then add parameters
            ' with the same names.
            cmd.Parameters.Clear()

            ' The commit happens only when this method controls the transaction. Otherwise the
            ' caller decides when to commit, and "Y" means only that the insert ran.
            If bolTrans = True Then parTrans.Commit()
            Return "Y"

        Catch ex As Exception

            ' When this method controls the transaction, it rolls back, shows the message through
            ' Show, and then falls through to return "N". No exception reaches the caller in this
            ' case.
            If bolTrans = True Then

                parTrans.Rollback()
                Show(ex.Message)
            Else
                ' When the transaction belongs to the caller, the error is rethrown without a
                ' rollback. The caller must decide, so "N" is never returned on this path.
                Throw ex
            End If

            ' This line is reached only after the rollback branch, because the other branch has
            ' already rethrown.
            Return "N"

        Finally

            ' Finally runs after the commit and "Y", after the rollback and "N", and also when an
            ' exception is rethrown. The command and connection are disposed only when bolTrans is
            ' True, so they are left open for callers that supplied their own transaction.
            If bolTrans = True Then

                parSqlCm.Dispose()

                parCn.Close()
                parCn.Dispose()

            End If

        End Try

    End Function
#End Region

End Class
