' Provides data access for the FicSubsidyDataFinal table: fixed SQL text with @par placeholders,
' write wrappers for insert, key-changing update and delete, DataTable readers, next-key lookup,
' and bulk save of edited DataTables. The write methods fill a ParameterCollection through the
' per-column helpers imported from TableDBParameter, hand it with the SQL to CheckConnection, then
' execute the prepared command through GetDBVal. Each write and bulk save accepts an optional
' command, connection and transaction, and the Boolean from CheckConnection decides whether the
' method commits, rolls back and closes by itself or leaves that to the caller. Queries are built
' through GetSelectSql, where a key of 0 or an empty text counts as not supplied, and every
' returned DataTable except GetPrimaryKeyEmptyDT's carries TableName so AutoUpdateDataToDBSrv can
' write it back here.
Imports MyDBTools.DBBaseTool.ParameterCollection
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool
Imports MyAutoUpdateDBData

Imports DB.SelteZa.DAT.DataModule.ficSubsidyDataFinal
Imports DB.SelteZa.DAT.DataModule.ficSubsidyDataFinal.TableDBParameter


Namespace DAL
    ''' <summary>
    ''' All members are Shared and the class holds no fields, so state moves only through arguments;
    ''' the pair prjYear plus prjCaseNo identifies one row in every keyed statement below.
    ''' </summary>
    Public Class FicSubsidyDataFinal

        Public Overloads Shared Function GetDeleteSql() As String
            Dim tmpSql As String

            ' The constant 1=1 lets every key condition be written uniformly as " And ..."; the
            ' semicolons separate the two statements inside the single command text.
            tmpSql = " Update ficSubsidyDataFinal Set " & vbCrLf & _
                    "ModifyDTime = @parModifyDTime" & vbCrLf & _
                    ", ModifyUser = @parModifyUser" & vbCrLf & _
                     " Where 1=1 " & vbCrLf & _
                     " And prjYear = @parprjYear" & vbCrLf & _
                     " And prjCaseNo = @parprjCaseNo" & vbCrLf & _
                     "; " & vbCrLf & _
                     " Delete From  FicSubsidyDataFinal" & vbCrLf & _
                     " Where 1=1 " & vbCrLf & _
                     " And prjYear = @parprjYear" & vbCrLf & _
                     " And prjCaseNo = @parprjCaseNo" & vbCrLf & _
                     "; "
            Return tmpSql

        End Function

        Public Overloads Shared Function GetEditSql() As String
            Dim tmpSql As String

            ' CreateDTime and CreateUser are in the SET list as well, so an edit must pass the
            ' original creation values back or they are replaced.
            tmpSql = " Update FicSubsidyDataFinal Set " & vbCrLf & _
                     "               prjYear = @parprjYear, prjCaseNo = @parprjCaseNo " & vbCrLf & _
                       ", prjCaseNum = @parprjCaseNum, OulName = @parOulName " & vbCrLf & _
                          ", acmMemo = @paracmMemo, PlanName = @parPlanName " & vbCrLf & _
                          ", subsidy_y = @parsubsidy_y, subsidy_n = @parsubsidy_n " & vbCrLf & _
                          ", PayMoney = @parPayMoney, KeepMoney = @parKeepMoney " & vbCrLf & _
                          ", AcpRealPayMoney = @parAcpRealPayMoney, AcpTempPayMoney = @parAcpTempPayMoney " & vbCrLf & _
                         ", ReturnMoney = @parReturnMoney, TotalMoney = @parTotalMoney " & vbCrLf & _
                          ", finish_y = @parfinish_y, finish_n = @parfinish_n " & vbCrLf & _
                          ", bgt_y = @parbgt_y, bgt_n = @parbgt_n " & vbCrLf & _
                         ", unfinishmemo = @parunfinishmemo, markdate = @parmarkdate " & vbCrLf & _
                          ", check_y = @parcheck_y, check_n = @parcheck_n " & vbCrLf & _
                          ", memo1 = @parmemo1, subsidykind = @parsubsidykind " & vbCrLf & _
                          ", CreateDTime = @parCreateDTime, CreateUser = @parCreateUser " & vbCrLf & _
                          ", ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf & _
                          ", PassFlag = @parPassFlag, PassDate = @parPassDate " & vbCrLf & _
                          ", PassDTime = @parPassDTime, attachFilesCode = @parattachFilesCode " & vbCrLf & _
                          ", AutoSaveFlag = @parAutoSaveFlag, PassUser = @parPassUser " & vbCrLf & _
                          ", attachMemo = @parattachMemo, acmWordNum = @paracmWordNum " & vbCrLf & _
                         ", acmWorkUnitNo = @paracmWorkUnitNo, acmWorkUserNo = @paracmWorkUserNo " & vbCrLf & _
                          ", WorkDepName = @parWorkDepName, acvOutlayYear = @paracvOutlayYear " & vbCrLf & _
                          ", acvOutlayCode = @paracvOutlayCode, acvPlanCode = @paracvPlanCode " & vbCrLf & _
                          ", actKeys = @paractKeys, acmWordNumFull = @paracmWordNumFull " & vbCrLf & _
                          ", PayName = @parPayName, acmNo1 = @paracmNo1 " & vbCrLf & _
                          ", acmNo2 = @paracmNo2, acpPayNo = @paracpPayNo " & vbCrLf & _
                          ", acmNo = @paracmNo, acpPayNo1 = @paracpPayNo1, acvAdjustMoney = @paracvAdjustMoney " & vbCrLf & _
                          "    Where 1=1 " & vbCrLf & _
                          "                And prjYear = @parOldprjYear" & vbCrLf & _
                          "                And prjCaseNo = @parOldprjCaseNo" & vbCrLf

            Return tmpSql

        End Function

        Public Overloads Shared Function GetInsertSql() As String
            Dim tmpSql As String

            tmpSql = " Insert Into FicSubsidyDataFinal ( " & vbCrLf & _
                                         "prjYear , prjCaseNo , prjCaseNum" & vbCrLf & _
                                          " , OulName , acmMemo , PlanName" & vbCrLf & _
                                          " , subsidy_y , subsidy_n , PayMoney" & vbCrLf & _
                                          " , KeepMoney , AcpRealPayMoney , AcpTempPayMoney" & vbCrLf & _
                                         " , ReturnMoney , TotalMoney , finish_y" & vbCrLf & _
                                          " , finish_n , bgt_y , bgt_n" & vbCrLf & _
                                          " , unfinishmemo , markdate , check_y" & vbCrLf & _
                                          " , check_n , memo1 , subsidykind" & vbCrLf & _
                                          " , CreateDTime , CreateUser , ModifyDTime" & vbCrLf & _
                                          " , ModifyUser , PassFlag , PassDate" & vbCrLf & _
                                          " , PassDTime , attachFilesCode , AutoSaveFlag" & vbCrLf & _
                                          " , PassUser , attachMemo , acmWordNum" & vbCrLf & _
                                         " , acmWorkUnitNo , acmWorkUserNo , WorkDepName" & vbCrLf & _
                                          " , acvOutlayYear , acvOutlayCode , acvPlanCode" & vbCrLf & _
                                          " , actKeys , acmWordNumFull , PayName" & vbCrLf & _
                                          " , acmNo1 , acmNo2 , acpPayNo" & vbCrLf & _
                                          " , acmNo , acpPayNo1 , acvAdjustMoney" & vbCrLf & _
                                          "                                  ) Values (" & vbCrLf & _
                                          "@parprjYear , @parprjCaseNo , @parprjCaseNum" & vbCrLf & _
                                          " , @parOulName , @paracmMemo , @parPlanName" & vbCrLf & _
                                          " , @parsubsidy_y , @parsubsidy_n , @parPayMoney" & vbCrLf & _
                                          " , @parKeepMoney , @parAcpRealPayMoney , @parAcpTempPayMoney" & vbCrLf & _
                                         " , @parReturnMoney , @parTotalMoney , @parfinish_y" & vbCrLf & _
                                          " , @parfinish_n , @parbgt_y , @parbgt_n" & vbCrLf & _
                                          " , @parunfinishmemo , @parmarkdate , @parcheck_y" & vbCrLf & _
                                          " , @parcheck_n , @parmemo1 , @parsubsidykind" & vbCrLf & _
                                          " , @parCreateDTime , @parCreateUser , @parModifyDTime" & vbCrLf & _
                                          " , @parModifyUser , @parPassFlag , @parPassDate" & vbCrLf & _
                                          " , @parPassDTime , @parattachFilesCode , @parAutoSaveFlag" & vbCrLf & _
                                          " , @parPassUser , @parattachMemo , @paracmWordNum" & vbCrLf & _
                                         " , @paracmWorkUnitNo , @paracmWorkUserNo , @parWorkDepName" & vbCrLf & _
                                          " , @paracvOutlayYear , @paracvOutlayCode , @paracvPlanCode" & vbCrLf & _
                                          " , @paractKeys , @paracmWordNumFull , @parPayName" & vbCrLf & _
                                          " , @paracmNo1 , @paracmNo2 , @paracpPayNo" & vbCrLf & _
                                          " , @paracmNo , @paracpPayNo1 , @paracvAdjustMoney" & vbCrLf & _
                                          "                            )"

            Return tmpSql
        End Function

        ''' <summary>
        ''' Builds the SELECT used by every query in this class. The Integer keys default to
        ''' Nothing, which for Integer is 0, so a filter on prjYear or prjCaseNo is added only for a
        ''' non-zero value and a stored key of 0 cannot be selected this way. Only placeholder text
        ''' goes in; the caller must add parameters for exactly the keys that produced a clause,
        ''' which GetSelectDT and the others do with the same non-zero test.
        ''' </summary>
        Public Overloads Shared Function GetSelectSql( _
                                        Optional parprjYear As Integer = Nothing _
                                        , Optional parprjCaseNo As Integer = Nothing _
                                        , Optional parSelectTxt As String = Nothing _
                                        , Optional parWhereTxt As String = Nothing _
                                        , Optional parOrderTxt As String = Nothing) As String
            Dim tmpSql As String


            ' For strings, comparing with Nothing treats Nothing and "" alike, so an empty
            ' parSelectTxt also falls back to the default column list. A supplied text replaces
            ' the whole clause and must begin with its own Select keyword, as the callers here
            ' pass " Select ...".
            If parSelectTxt <> Nothing Then
                tmpSql = parSelectTxt
            Else
                tmpSql = " Select Top 100 Percent * "
            End If

            ' The 1=1 condition lets the key filters and any caller text all be appended as " And
            ' ...".
            tmpSql = tmpSql & _
                      "  From  FicSubsidyDataFinal" & vbCrLf & _
                      "  Where 1=1 " & vbCrLf

            If parprjYear <> Nothing Then
                tmpSql = tmpSql & _
                         " And prjYear =  @parprjYear"
            End If

            ' No separator follows these clauses, so appended where text must begin with a space,
            ' as " And 1=2 " from GetEmptyDT does.
            If parprjCaseNo <> Nothing Then
                tmpSql = tmpSql & _
                         " And prjCaseNo =  @parprjCaseNo"
            End If

            ' parWhereTxt is concatenated verbatim; any value it refers to must be a placeholder
            ' whose parameter the caller supplies, through parParams in GetSelectDT.
            If parWhereTxt <> Nothing Then
                tmpSql = tmpSql & parWhereTxt
            End If

            tmpSql = tmpSql & _
                            "  Order By  "
            ' Without parOrderTxt the query is ordered by "1", the ordinal of the first selected
            ' column, so the default order follows whatever column the select text lists first.
            If parOrderTxt <> Nothing Then
                tmpSql = tmpSql & parOrderTxt
            Else
                tmpSql = tmpSql & _
                        "  1  "
            End If

            ' Example: GetSelectSql(5, 0) with no texts yields " Select Top 100 Percent *   From
            ' FicSubsidyDataFinal", a line break, "  Where 1=1 ", a line break, then " And prjYear
            ' =  @parprjYear  Order By    1  "; the zero case number adds no clause.
            Return tmpSql

        End Function

        ''' <summary>
        ''' Set as DataTable.TableName on the tables returned here; AutoUpdateDataToDBSrv writes
        ''' each table to the name it carries, so tables from these readers go back to this table.
        ''' </summary>
        Public Overloads Shared ReadOnly Property TableName As String
            Get
                Return "ficSubsidyDataFinal"
            End Get
        End Property

        ''' <summary>
        ''' Updates one row, located by the old key and rewritten with every value, and returns "Y";
        ''' a failure reaches the caller as an exception, never as a different return value. Only
        ''' parPrjYear and parPrjCaseNo are required, and parOldPrjYear with parOldPrjCaseNo are
        ''' needed only when the key itself changes. When CheckConnection reports True the method
        ''' commits, rolls back and closes by itself; otherwise it only executes and the outcome
        ''' belongs to whoever holds parSqlTrans.
        ''' </summary>
        Public Overloads Shared Function UpdateData(ByVal parPrjYear As Integer _
            , ByVal parPrjCaseNo As Integer _
            , Optional ByVal parPrjCaseNum As String = Nothing _
            , Optional ByVal parOulName As String = Nothing _
            , Optional ByVal parAcmMemo As String = Nothing _
            , Optional ByVal parPlanName As String = Nothing _
            , Optional ByVal parSubsidy_y As String = Nothing _
            , Optional ByVal parSubsidy_n As String = Nothing _
            , Optional ByVal parPayMoney As Double = Nothing _
            , Optional ByVal parKeepMoney As Double = Nothing _
            , Optional ByVal parAcpRealPayMoney As Double = Nothing _
            , Optional ByVal parAcpTempPayMoney As Double = Nothing _
            , Optional ByVal parReturnMoney As Double = Nothing _
            , Optional ByVal parTotalMoney As Double = Nothing _
            , Optional ByVal parFinish_y As String = Nothing _
            , Optional ByVal parFinish_n As String = Nothing _
            , Optional ByVal parBgt_y As String = Nothing _
            , Optional ByVal parBgt_n As String = Nothing _
            , Optional ByVal parUnfinishmemo As String = Nothing _
            , Optional ByVal parMarkdate As String = Nothing _
            , Optional ByVal parCheck_y As String = Nothing _
            , Optional ByVal parCheck_n As String = Nothing _
            , Optional ByVal parMemo1 As String = Nothing _
            , Optional ByVal parSubsidykind As String = Nothing _
            , Optional ByVal parCreateDTime As String = Nothing _
            , Optional ByVal parCreateUser As String = Nothing _
            , Optional ByVal parModifyDTime As String = Nothing _
            , Optional ByVal parModifyUser As String = Nothing _
            , Optional ByVal parPassFlag As String = Nothing _
            , Optional ByVal parPassDate As String = Nothing _
            , Optional ByVal parPassDTime As String = Nothing _
            , Optional ByVal parAttachFilesCode As String = Nothing _
            , Optional ByVal parAutoSaveFlag As String = Nothing _
            , Optional ByVal parPassUser As String = Nothing _
            , Optional ByVal parAttachMemo As String = Nothing _
            , Optional ByVal parAcmWordNum As String = Nothing _
            , Optional ByVal parAcmWorkUnitNo As String = Nothing _
            , Optional ByVal parAcmWorkUserNo As String = Nothing _
            , Optional ByVal parWorkDepName As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = Nothing _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parActKeys As String = Nothing _
            , Optional ByVal parAcmWordNumFull As String = Nothing _
            , Optional ByVal parPayName As String = Nothing _
            , Optional ByVal parAcmNo1 As Integer = Nothing _
            , Optional ByVal parAcmNo2 As Integer = Nothing _
            , Optional ByVal parAcpPayNo As Integer = Nothing _
            , Optional ByVal parAcmNo As Integer = Nothing _
            , Optional ByVal parAcpPayNo1 As Integer = Nothing _
            , Optional ByVal parAcvAdjustMoney As Double = Nothing _
            , Optional ByVal parOldPrjYear As Integer = Nothing _
            , Optional ByVal parOldPrjCaseNo As Integer = Nothing _
            , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
            ) As String

            Dim tmpSqlParams As MyDBTools.DBBaseTool.ParameterCollection
            Dim tmpSql As String

            Dim tmpCheckConnectionFlag As Boolean

            ' A fresh collection on each call, so parameters never carry over from an earlier
            ' call.
            tmpSqlParams = New MyDBTools.DBBaseTool.ParameterCollection

            tmpSqlParams.Add(prjYear(parPrjYear))
            ' IIf evaluates both branches and returns Object; here it falls back to the new key
            ' when no old key is given, since 0 stands for omitted. Example: parPrjYear 6 with
            ' parOldPrjYear 5 matches the row with year 5 and moves it to 6, while an omitted
            ' parOldPrjYear matches on 6 and keeps the year.
            tmpSqlParams.Add(OldprjYear(IIf(parOldPrjYear <> Nothing, parOldPrjYear, parPrjYear)))
            tmpSqlParams.Add(prjCaseNo(parPrjCaseNo))
            tmpSqlParams.Add(OldprjCaseNo(IIf(parOldPrjCaseNo <> Nothing, parOldPrjCaseNo, parPrjCaseNo)))
            tmpSqlParams.Add(prjCaseNum(parPrjCaseNum))
            tmpSqlParams.Add(OulName(parOulName))
            tmpSqlParams.Add(acmMemo(parAcmMemo))
            tmpSqlParams.Add(PlanName(parPlanName))
            tmpSqlParams.Add(subsidy_y(parSubsidy_y))
            tmpSqlParams.Add(subsidy_n(parSubsidy_n))
            ' Double and Integer arguments cannot hold Nothing, so an omitted amount reaches its
            ' helper as 0, whereas an omitted string reaches it as Nothing.
            tmpSqlParams.Add(PayMoney(parPayMoney))
            tmpSqlParams.Add(KeepMoney(parKeepMoney))
            tmpSqlParams.Add(AcpRealPayMoney(parAcpRealPayMoney))
            tmpSqlParams.Add(AcpTempPayMoney(parAcpTempPayMoney))
            tmpSqlParams.Add(ReturnMoney(parReturnMoney))
            tmpSqlParams.Add(TotalMoney(parTotalMoney))
            tmpSqlParams.Add(finish_y(parFinish_y))
            tmpSqlParams.Add(finish_n(parFinish_n))
            tmpSqlParams.Add(bgt_y(parBgt_y))
            tmpSqlParams.Add(bgt_n(parBgt_n))
            tmpSqlParams.Add(unfinishmemo(parUnfinishmemo))
            tmpSqlParams.Add(markdate(parMarkdate))
            tmpSqlParams.Add(check_y(parCheck_y))
            tmpSqlParams.Add(check_n(parCheck_n))
            tmpSqlParams.Add(memo1(parMemo1))
            tmpSqlParams.Add(subsidykind(parSubsidykind))
            tmpSqlParams.Add(CreateDTime(parCreateDTime))
            tmpSqlParams.Add(CreateUser(parCreateUser))
            tmpSqlParams.Add(ModifyDTime(parModifyDTime))
            tmpSqlParams.Add(ModifyUser(parModifyUser))
            tmpSqlParams.Add(PassFlag(parPassFlag))
            tmpSqlParams.Add(PassDate(parPassDate))
            tmpSqlParams.Add(PassDTime(parPassDTime))
            tmpSqlParams.Add(attachFilesCode(parAttachFilesCode))
            tmpSqlParams.Add(AutoSaveFlag(parAutoSaveFlag))
            tmpSqlParams.Add(PassUser(parPassUser))
            tmpSqlParams.Add(attachMemo(parAttachMemo))
            tmpSqlParams.Add(acmWordNum(parAcmWordNum))
            tmpSqlParams.Add(acmWorkUnitNo(parAcmWorkUnitNo))
            tmpSqlParams.Add(acmWorkUserNo(parAcmWorkUserNo))
            tmpSqlParams.Add(WorkDepName(parWorkDepName))
            ' Same as the amounts: acvOutlayYear and the acmNo and acpPayNo integers below arrive
            ' as 0 when omitted.
            tmpSqlParams.Add(acvOutlayYear(parAcvOutlayYear))
            tmpSqlParams.Add(acvOutlayCode(parAcvOutlayCode))
            tmpSqlParams.Add(acvPlanCode(parAcvPlanCode))
            tmpSqlParams.Add(actKeys(parActKeys))
            tmpSqlParams.Add(acmWordNumFull(parAcmWordNumFull))
            tmpSqlParams.Add(PayName(parPayName))
            tmpSqlParams.Add(acmNo1(parAcmNo1))
            tmpSqlParams.Add(acmNo2(parAcmNo2))
            tmpSqlParams.Add(acpPayNo(parAcpPayNo))
            tmpSqlParams.Add(acmNo(parAcmNo))
            tmpSqlParams.Add(acpPayNo1(parAcpPayNo1))
            tmpSqlParams.Add(acvAdjustMoney(parAcvAdjustMoney))

            ' The edit statement matches on the two Old placeholders added above, which is why
            ' only UpdateData adds those entries.
            tmpSql = GetEditSql()

            ' CheckConnection receives the connection, transaction, command, parameters and SQL
            ' and returns the flag that governs commit, rollback and cleanup below; parSqlCm is
            ' executed next, relying on this call to have prepared it.
            tmpCheckConnectionFlag = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, tmpSqlParams, tmpSql)

            Try

                ' Any value GetDBVal returns is ignored; success is signalled only by reaching the
                ' assignment of "Y".
                GetDBVal(parSqlCm)

                ' Committing only when the flag is True keeps a caller's transaction open, so
                ' several writes can be committed or rolled back together.
                If tmpCheckConnectionFlag = True Then
                    parSqlTrans.Commit()
                End If

                ' Assigning to the function name sets the return value without leaving; the
                ' Finally block still runs afterwards.
                UpdateData = "Y"
            Catch ex As Exception
                ' Rollback follows the same rule as commit; with a caller's transaction the
                ' exception is rethrown and undoing the work is left to the caller.
                If tmpCheckConnectionFlag = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Cleanup runs on success and on failure, but only for objects governed by the
                ' flag; a caller's command and connection stay open for further statements.
                If tmpCheckConnectionFlag = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If

            End Try

        End Function


        ''' <summary>
        ''' Inserts one row with every column supplied or defaulted and returns "Y". Unlike
        ''' UpdateData it takes no old-key arguments, because the insert statement has no WHERE
        ''' clause; transaction handling follows the same flag rule.
        ''' </summary>
        Public Overloads Shared Function InsertData(ByVal parPrjYear As Integer _
                , ByVal parPrjCaseNo As Integer _
                , Optional ByVal parPrjCaseNum As String = Nothing _
                , Optional ByVal parOulName As String = Nothing _
                , Optional ByVal parAcmMemo As String = Nothing _
                , Optional ByVal parPlanName As String = Nothing _
                , Optional ByVal parSubsidy_y As String = Nothing _
                , Optional ByVal parSubsidy_n As String = Nothing _
                , Optional ByVal parPayMoney As Double = Nothing _
                , Optional ByVal parKeepMoney As Double = Nothing _
                , Optional ByVal parAcpRealPayMoney As Double = Nothing _
                , Optional ByVal parAcpTempPayMoney As Double = Nothing _
                , Optional ByVal parReturnMoney As Double = Nothing _
                , Optional ByVal parTotalMoney As Double = Nothing _
                , Optional ByVal parFinish_y As String = Nothing _
                , Optional ByVal parFinish_n As String = Nothing _
                , Optional ByVal parBgt_y As String = Nothing _
                , Optional ByVal parBgt_n As String = Nothing _
                , Optional ByVal parUnfinishmemo As String = Nothing _
                , Optional ByVal parMarkdate As String = Nothing _
                , Optional ByVal parCheck_y As String = Nothing _
                , Optional ByVal parCheck_n As String = Nothing _
                , Optional ByVal parMemo1 As String = Nothing _
                , Optional ByVal parSubsidykind As String = Nothing _
                , Optional ByVal parCreateDTime As String = Nothing _
                , Optional ByVal parCreateUser As String = Nothing _
                , Optional ByVal parModifyDTime As String = Nothing _
                , Optional ByVal parModifyUser As String = Nothing _
                , Optional ByVal parPassFlag As String = Nothing _
                , Optional ByVal parPassDate As String = Nothing _
                , Optional ByVal parPassDTime As String = Nothing _
                , Optional ByVal parAttachFilesCode As String = Nothing _
                , Optional ByVal parAutoSaveFlag As String = Nothing _
                , Optional ByVal parPassUser As String = Nothing _
                , Optional ByVal parAttachMemo As String = Nothing _
                , Optional ByVal parAcmWordNum As String = Nothing _
                , Optional ByVal parAcmWorkUnitNo As String = Nothing _
                , Optional ByVal parAcmWorkUserNo As String = Nothing _
                , Optional ByVal parWorkDepName As String = Nothing _
                , Optional ByVal parAcvOutlayYear As Integer = Nothing _
                , Optional ByVal parAcvOutlayCode As String = Nothing _
                , Optional ByVal parAcvPlanCode As String = Nothing _
                , Optional ByVal parActKeys As String = Nothing _
                , Optional ByVal parAcmWordNumFull As String = Nothing _
                , Optional ByVal parPayName As String = Nothing _
                , Optional ByVal parAcmNo1 As Integer = Nothing _
                , Optional ByVal parAcmNo2 As Integer = Nothing _
                , Optional ByVal parAcpPayNo As Integer = Nothing _
                , Optional ByVal parAcmNo As Integer = Nothing _
                , Optional ByVal parAcpPayNo1 As Integer = Nothing _
                , Optional ByVal parAcvAdjustMoney As Double = Nothing _
                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                ) As String

            Dim tmpSqlParams As MyDBTools.DBBaseTool.ParameterCollection
            Dim tmpSql As String

            Dim tmpCheckConnectionFlag As Boolean

            tmpSqlParams = New MyDBTools.DBBaseTool.ParameterCollection

            ' The keys are used as given; nothing here checks that they are non-zero or unused.
            tmpSqlParams.Add(prjYear(parPrjYear))
            tmpSqlParams.Add(prjCaseNo(parPrjCaseNo))
            tmpSqlParams.Add(prjCaseNum(parPrjCaseNum))
            tmpSqlParams.Add(OulName(parOulName))
            tmpSqlParams.Add(acmMemo(parAcmMemo))
            tmpSqlParams.Add(PlanName(parPlanName))
            tmpSqlParams.Add(subsidy_y(parSubsidy_y))
            tmpSqlParams.Add(subsidy_n(parSubsidy_n))
            tmpSqlParams.Add(PayMoney(parPayMoney))
            tmpSqlParams.Add(KeepMoney(parKeepMoney))
            tmpSqlParams.Add(AcpRealPayMoney(parAcpRealPayMoney))
            tmpSqlParams.Add(AcpTempPayMoney(parAcpTempPayMoney))
            tmpSqlParams.Add(ReturnMoney(parReturnMoney))
            tmpSqlParams.Add(TotalMoney(parTotalMoney))
            tmpSqlParams.Add(finish_y(parFinish_y))
            tmpSqlParams.Add(finish_n(parFinish_n))
            tmpSqlParams.Add(bgt_y(parBgt_y))
            tmpSqlParams.Add(bgt_n(parBgt_n))
            tmpSqlParams.Add(unfinishmemo(parUnfinishmemo))
            tmpSqlParams.Add(markdate(parMarkdate))
            tmpSqlParams.Add(check_y(parCheck_y))
            tmpSqlParams.Add(check_n(parCheck_n))
            tmpSqlParams.Add(memo1(parMemo1))
            tmpSqlParams.Add(subsidykind(parSubsidykind))
            tmpSqlParams.Add(CreateDTime(parCreateDTime))
            tmpSqlParams.Add(CreateUser(parCreateUser))
            tmpSqlParams.Add(ModifyDTime(parModifyDTime))
            tmpSqlParams.Add(ModifyUser(parModifyUser))
            tmpSqlParams.Add(PassFlag(parPassFlag))
            tmpSqlParams.Add(PassDate(parPassDate))
            tmpSqlParams.Add(PassDTime(parPassDTime))
            tmpSqlParams.Add(attachFilesCode(parAttachFilesCode))
            tmpSqlParams.Add(AutoSaveFlag(parAutoSaveFlag))
            tmpSqlParams.Add(PassUser(parPassUser))
            tmpSqlParams.Add(attachMemo(parAttachMemo))
            tmpSqlParams.Add(acmWordNum(parAcmWordNum))
            tmpSqlParams.Add(acmWorkUnitNo(parAcmWorkUnitNo))
            tmpSqlParams.Add(acmWorkUserNo(parAcmWorkUserNo))
            tmpSqlParams.Add(WorkDepName(parWorkDepName))
            tmpSqlParams.Add(acvOutlayYear(parAcvOutlayYear))
            tmpSqlParams.Add(acvOutlayCode(parAcvOutlayCode))
            tmpSqlParams.Add(acvPlanCode(parAcvPlanCode))
            tmpSqlParams.Add(actKeys(parActKeys))
            tmpSqlParams.Add(acmWordNumFull(parAcmWordNumFull))
            tmpSqlParams.Add(PayName(parPayName))
            tmpSqlParams.Add(acmNo1(parAcmNo1))
            tmpSqlParams.Add(acmNo2(parAcmNo2))
            tmpSqlParams.Add(acpPayNo(parAcpPayNo))
            tmpSqlParams.Add(acmNo(parAcmNo))
            tmpSqlParams.Add(acpPayNo1(parAcpPayNo1))
            tmpSqlParams.Add(acvAdjustMoney(parAcvAdjustMoney))

            tmpSql = GetInsertSql()

            ' Same sequence as UpdateData: SQL text, then CheckConnection, then execution of the
            ' prepared parSqlCm.
            tmpCheckConnectionFlag = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, tmpSqlParams, tmpSql)

            Try

                GetDBVal(parSqlCm)

                If tmpCheckConnectionFlag = True Then
                    parSqlTrans.Commit()
                End If

                ' Returning inside Try still runs the Finally cleanup before the value reaches the
                ' caller.
                Return "Y"

            Catch ex As Exception
                If tmpCheckConnectionFlag = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If tmpCheckConnectionFlag = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If

            End Try
        End Function


        ''' <summary>
        ''' Deletes one row by prjYear and prjCaseNo after stamping it with parModifyDTime and
        ''' parModifyUser in the same batch, and returns "Y" when the batch runs without an
        ''' exception. Commit, rollback and cleanup follow the same flag rule as the other writes.
        ''' </summary>
        Public Overloads Shared Function DeleteData( _
            ByVal parPrjYear As Integer _
            , ByVal parPrjCaseNo As Integer _
            , Optional ByVal parModifyDTime As String = Nothing _
            , Optional ByVal parModifyUser As String = Nothing _
            , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
             )

            Dim tmpSqlParams As MyDBTools.DBBaseTool.ParameterCollection
            Dim tmpSql As String
            Dim tmpCheckConnectionFlag As Boolean

            tmpSqlParams = New MyDBTools.DBBaseTool.ParameterCollection

            tmpSqlParams.Add(prjYear(parPrjYear))
            tmpSqlParams.Add(prjCaseNo(parPrjCaseNo))
            ' These two entries serve the stamping UPDATE at the head of the delete batch; when
            ' omitted they are passed as Nothing.
            tmpSqlParams.Add(ModifyDTime(parModifyDTime))
            tmpSqlParams.Add(ModifyUser(parModifyUser))

            tmpSql = GetDeleteSql()

            tmpCheckConnectionFlag = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, tmpSqlParams, tmpSql)

            Try

                GetDBVal(parSqlCm)

                If tmpCheckConnectionFlag = True Then
                    parSqlTrans.Commit()
                End If
                DeleteData = "Y"
            Catch ex As Exception
                If tmpCheckConnectionFlag = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If tmpCheckConnectionFlag = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If

            End Try

        End Function


        ''' <summary>
        ''' Returns matching rows as a DataTable named TableName. Keys of 0 add no filter, so a call
        ''' with no arguments returns every row, ordered by the first column. parParams lets a
        ''' caller supply values for placeholders in parWhereTxt, and the key parameters are added
        ''' into that same collection.
        ''' </summary>
        Public Overloads Shared Function GetSelectDT( _
                      Optional ByVal parPrjYear As Integer = Nothing _
                      , Optional ByVal parPrjCaseNo As Integer = Nothing _
                      , Optional ByVal parSelectTxt As String = Nothing _
                      , Optional ByVal parWhereTxt As String = Nothing _
                      , Optional ByVal parOrderTxt As String = Nothing _
                      , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                      , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                      , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                      , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                             ) As DataTable

            Dim tmpParams As MyDBTools.DBBaseTool.ParameterCollection
            Dim tmpDT As DataTable


            ' The caller's collection object itself is used, so the key parameters are appended to
            ' it; reusing one collection for a second keyed call would add those entries again.
            tmpParams = parParams

            If tmpParams Is Nothing Then
                tmpParams = New MyDBTools.DBBaseTool.ParameterCollection
            End If

            ' Same non-zero tests as GetSelectSql, keeping each @par placeholder paired with
            ' exactly one parameter.
            If parPrjYear <> Nothing Then
                tmpParams.Add(prjYear(parPrjYear))
            End If
            If parPrjCaseNo <> Nothing Then
                tmpParams.Add(prjCaseNo(parPrjCaseNo))
            End If

            Dim tmpSqlCmd As SqlClient.SqlCommand

            Try
                ' Nothing goes in the command slot, so parSqlCm is not passed on; the connection
                ' and transaction are, letting the read join a caller's transaction.
                tmpSqlCmd = CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, parSelectTxt, parWhereTxt, parOrderTxt), tmpParams, Nothing, parSqlCn, parSqlTrans)
                tmpDT = GetDBTable(tmpSqlCmd)
                ' Naming the result lets AutoUpdateDataToDBSrv find its target when edits are
                ' saved back.
                tmpDT.TableName = TableName
                Return tmpDT
            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Returns a zero-row table with the real columns and types, because " And 1=2 " makes the
        ''' WHERE false for every row; it also carries TableName, so rows added to it can be passed
        ''' to AutoUpdateDataToDBSrv.
        ''' </summary>
        Public Overloads Shared Function GetEmptyDT() As DataTable
            Return GetSelectDT(parWhereTxt:=" And 1=2 ")
        End Function

        ''' <summary>
        ''' Builds a zero-row table without querying, every column created with DataColumnTool's
        ''' string type whatever the database type. The columns follow the order of UpdateData's
        ''' parameters.
        ''' </summary>
        Public Overloads Shared Function GetEmptyDTByStringType() As DataTable
            Dim tmpDT As DataTable

            tmpDT = New DataTable()

            '2012-03-15 Using MyDataTableTool Namespace to create DataColumn Object to refactory

            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("prjYear", DataColumnTool.DataColumnDataType.TypeString))
            ' The Old key columns have no counterpart in the table; they mirror UpdateData's
            ' parOldPrjYear and parOldPrjCaseNo, so a row can carry its original key beside an
            ' edited one.
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldprjYear", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("prjCaseNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldprjCaseNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("prjCaseNum", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OulName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMemo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PlanName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("subsidy_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("subsidy_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PayMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("KeepMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("AcpRealPayMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("AcpTempPayMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ReturnMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("TotalMoney", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("finish_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("finish_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("bgt_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("bgt_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("unfinishmemo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("markdate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("check_y", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("check_n", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("memo1", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("subsidykind", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("CreateDTime", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("CreateUser", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ModifyDTime", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("ModifyUser", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassDate", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassDTime", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attachFilesCode", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("AutoSaveFlag", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PassUser", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attachMemo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWordNum", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUnitNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUserNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("WorkDepName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayYear", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCode", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCode", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("actKeys", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWordNumFull", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("PayName", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo1", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo2", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayNo1", DataColumnTool.DataColumnDataType.TypeString))
            tmpDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvAdjustMoney", DataColumnTool.DataColumnDataType.TypeString))

            ' Named like the query results, so AutoUpdateDataToDBSrv targets this table for it as
            ' well.
            tmpDT.TableName = TableName

            Return tmpDT

        End Function

        ''' <summary>
        ''' Returns only prjYear and prjCaseNo for the matching rows, with the same filters as
        ''' GetSelectDT. Any parSelectTxt passed is ignored in favour of the fixed key columns,
        ''' while parWhereTxt, parOrderTxt and parParams still apply.
        ''' </summary>
        Public Overloads Shared Function GetPrimaryKeyDataDT( _
                              Optional ByVal parPrjYear As Integer = Nothing _
                              , Optional ByVal parPrjCaseNo As Integer = Nothing _
                              , Optional ByVal parSelectTxt As String = Nothing _
                              , Optional ByVal parWhereTxt As String = Nothing _
                              , Optional ByVal parOrderTxt As String = Nothing _
                              , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                              , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                              , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                              , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                              ) As DataTable


            Dim tmpParams As MyDBTools.DBBaseTool.ParameterCollection
            Dim tmpSelectTxt As String
            Dim tmpDT As DataTable
            ' Evaluated before any call that receives parSqlCn, so it reflects what the caller
            ' passed in rather than anything assigned during the query.
            Dim tmpOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing

            tmpParams = parParams

            If tmpParams Is Nothing Then
                tmpParams = New MyDBTools.DBBaseTool.ParameterCollection
            End If

            If parPrjYear <> Nothing Then
                tmpParams.Add(prjYear(parPrjYear))
            End If
            If parPrjCaseNo <> Nothing Then
                tmpParams.Add(prjCaseNo(parPrjCaseNo))
            End If

            ' With no parOrderTxt the default Order By 1 sorts by prjYear, the first column of
            ' this select.
            tmpSelectTxt = " Select prjYear, prjCaseNo"

            Dim tmpSqlCmd As SqlClient.SqlCommand

            Try
                tmpSqlCmd = CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, tmpSelectTxt, parWhereTxt, parOrderTxt), tmpParams, Nothing, parSqlCn, parSqlTrans)
                tmpDT = GetDBTable(tmpSqlCmd)
                tmpDT.TableName = TableName
                Return tmpDT
            Catch ex As Exception
                Throw ex
            Finally
                ' Unlike GetSelectDT, this reader passes parSqlCn to CloseCn on every exit,
                ' unless the caller supplied the connection or the transaction.
                If tmpOwnCn Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                End If
            End Try

        End Function

        ''' <summary>
        ''' Builds, without a query, a zero-row table holding only the two key columns, named from
        ''' TablePKColName and typed Int32; unlike the other empty tables it is given no TableName.
        ''' </summary>
        Public Overloads Shared Function GetPrimaryKeyEmptyDT() As DataTable
            Dim tmpDC As DataColumn
            Dim tmpDT As DataTable

            tmpDT = New DataTable

            tmpDC = New DataColumn
            tmpDC.ColumnName = TablePKColName.prjYear
            ' Int32 is the type behind the Integer key arguments, so values from this table fit
            ' the keyed methods without conversion.
            tmpDC.DataType = System.Type.GetType("System.Int32")
            tmpDT.Columns.Add(tmpDC)

            tmpDC = New DataColumn
            tmpDC.ColumnName = TablePKColName.prjCaseNo
            tmpDC.DataType = System.Type.GetType("System.Int32")
            tmpDT.Columns.Add(tmpDC)

            Return tmpDT
        End Function

        ''' <summary>
        ''' Returns the next key value as text: one more than the current maximum of whichever key
        ''' is omitted, among rows matching the key that is supplied. Example: parPrjYear 5 with
        ''' parPrjCaseNo omitted selects Max(prjCaseNo) among rows with prjYear 5; a maximum of 41
        ''' gives "42", and an empty result gives "1".
        ''' </summary>
        Public Overloads Shared Function GetNewPKCode( _
                                  Optional ByVal parPrjYear As Integer = Nothing _
                                  , Optional ByVal parPrjCaseNo As Integer = Nothing _
                                  , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                  , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                  ) As String

            Dim tmpSqlParams As MyDBTools.DBBaseTool.ParameterCollection
            Dim tmpSelectTxt As String
            Dim tmpGetPK As String

            Dim tmpSqlCm As SqlClient.SqlCommand

            tmpSqlParams = New MyDBTools.DBBaseTool.ParameterCollection


            ' Parameters are added only for supplied keys, matching the placeholders GetSelectSql
            ' emits for them.
            If parPrjYear <> Nothing Then
                tmpSqlParams.Add(prjYear(parPrjYear))
            End If

            If parPrjCaseNo <> Nothing Then
                tmpSqlParams.Add(prjCaseNo(parPrjCaseNo))
            End If


            ' An omitted key becomes an aggregate column instead of a filter.
            If parPrjYear = Nothing Then
                ' tmpSelectTxt starts as Nothing, which compares equal to "" for strings, so a
                ' comma goes in only before a second aggregate: with both keys omitted the text is
                ' "Max(prjYear) As prjYear, Max(prjCaseNo) As prjCaseNo".
                If tmpSelectTxt <> Nothing Then tmpSelectTxt &= ", "
                tmpSelectTxt &= "Max(prjYear) As prjYear"
            End If

            If parPrjCaseNo = Nothing Then
                If tmpSelectTxt <> Nothing Then tmpSelectTxt &= ", "
                tmpSelectTxt &= "Max(prjCaseNo) As prjCaseNo"
            End If

            ' GetSelectSql expects the Select keyword inside the caller's text, so it is prefixed
            ' here.
            tmpSelectTxt = " Select " & tmpSelectTxt

            Try

                ' Unlike GetSelectDT, the caller's command is handed on together with the
                ' connection and transaction; no where or order text is passed, so the default
                ' Order By 1 is appended.
                tmpSqlCm = CreateSqlCommand( _
                                GetSelectSql(parPrjYear, parPrjCaseNo, tmpSelectTxt), tmpSqlParams, parSqlCm, parSqlCn, parSqlTrans)
                ' Appending "" turns a Nothing result into an empty string, which the next check
                ' treats as having no existing key.
                tmpGetPK = GetDBVal(tmpSqlCm) & ""

                ' An empty result starts the sequence at "1".
                If tmpGetPK = "" Then
                    tmpGetPK = "1"
                Else
                    If IsNumeric(tmpGetPK) Then
                        ' CDbl parses the text, 1 is added, and the Double converts back to String
                        ' on assignment: "41" becomes "42".
                        tmpGetPK = CDbl(tmpGetPK) + 1
                    Else
                        tmpGetPK = CDbl(tmpGetPK) + 1
                    End If
                End If

                Return tmpGetPK
            Catch ex As Exception
                Throw ex

            End Try

        End Function

        ''' <summary>
        ''' Returns two columns per row, a combined key text and prjCaseNum, filtered, ordered and
        ''' named exactly as GetSelectDT would do it. Any parSelectTxt passed in is ignored.
        ''' </summary>
        Public Overloads Shared Function GetSelectDTForDDL( _
                                Optional ByVal parPrjYear As Integer = Nothing _
                                , Optional ByVal parPrjCaseNo As Integer = Nothing _
                                , Optional ByVal parSelectTxt As String = Nothing _
                                , Optional ByVal parWhereTxt As String = Nothing _
                                , Optional ByVal parOrderTxt As String = Nothing _
                                , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              ) As DataTable

            ' LTrim on the integer keys yields text that + can join; year 5 and case 12 give
            ' "5:12". The combined column has no alias.
            Dim tmpSelect As String = " Select LTrim(prjYear) + ':' + LTrim(prjCaseNo), prjCaseNum"


            Try

                ' parSqlCm is passed along, but GetSelectDT does not forward it to
                ' CreateSqlCommand.
                Return GetSelectDT(parPrjYear, parPrjCaseNo, tmpSelect, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Writes a DataTable's rows to the table named by its TableName, through SqlDmlPreparation
        ''' with the DML type given. A Nothing table returns at once without touching any
        ''' connection, and parSqlCm is accepted but unused by this overload. When CheckConnection
        ''' reports True this method commits, rolls back, closes and disposes by itself.
        ''' </summary>
        Public Overloads Shared Sub AutoUpdateDataToDBSrv( _
            ByRef parDT As DataTable, _
            ByVal parSqlDMLType As EnumClass.SqlDMLType, _
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)

            Dim tmpOpenCn As Boolean
            Dim tmpSqlDmlPreparation As SqlDmlPreparation

            If parDT Is Nothing Then
                Exit Sub
            End If

            ' Only the connection and transaction are prepared; no command or SQL text is passed,
            ' because SqlDmlPreparation is given the data itself.
            tmpOpenCn = CheckConnection(parSqlCn, parSqlTrans)

            Try

                tmpSqlDmlPreparation = New SqlDmlPreparation

                With tmpSqlDmlPreparation
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    ' The target comes from the table's own name, so a table renamed or built
                    ' without TableName will not be written here; the readers in this class set it
                    ' to TableName.
                    .TableName = parDT.TableName

                    ' This is SqlDmlPreparation's UpdateData, not this class's UpdateData.
                    .UpdateData()

                End With

                ' Commit only when this call's flag is True, so a caller's transaction stays open
                ' for further work.
                If tmpOpenCn = True Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception

                If tmpOpenCn = True Then
                    parSqlTrans.Rollback()
                End If

                Throw ex
            Finally
                ' Cleanup closes through CloseCn and disposes the transaction, both only when the
                ' flag is True, on success and on failure alike.
                If tmpOpenCn = True Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Saves every table in a DataSet with one DML type, each written to the table its own
        ''' TableName names, so one DataSet may carry tables for several targets.
        ''' </summary>
        Public Overloads Shared Sub AutoUpdateDataToDBSrv( _
          ByRef parDS As DataSet _
          , ByVal parSqlDMLType As EnumClass.SqlDMLType _
          , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
          , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
          , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)

            Dim tmpOpenCn As Boolean
            Dim tmpDT As DataTable

            tmpOpenCn = CheckConnection(parSqlCn, parSqlTrans)

            Try

                ' Each table is given the connection and transaction this call holds, so all of
                ' them are written through one transaction; an exception in one table leaves the
                ' loop before later tables are written.
                For Each tmpDT In parDS.Tables
                    AutoUpdateDataToDBSrv(tmpDT, parSqlDMLType, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
                Next

                ' One commit after the loop covers every table when the flag is True.
                If tmpOpenCn = True Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception

                If tmpOpenCn = True Then
                    parSqlTrans.Rollback()
                End If

                Throw ex
            Finally
                ' Same cleanup as the single-table overload, done once after all tables.
                If tmpOpenCn = True Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try

        End Sub

    End Class
End Namespace
