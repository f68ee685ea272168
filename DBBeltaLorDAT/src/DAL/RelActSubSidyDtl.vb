Imports System.Data.SqlClient

Imports MyDBTools

Namespace DAL
    Public Class RelActSubSidyDtl

        Public Shared Function GetDeleteSql() As String
            Dim rtnVal As String
            ' "Where 1=1" lets every real condition begin with "And", so conditions can be added
            ' or removed without touching the first one.
            rtnVal = _
                " Update RelActSubSidyDtl Set " & vbCrLf & _
                "ModifyDTime = @parModifyDTime" & vbCrLf & _
                ", ModifyUser = @parModifyUser" & vbCrLf & _
                " Where 1=1 " & vbCrLf & _
                " And ActKeys = @parActKeys" & vbCrLf & _
                " And PrjCaseKeys = @parPrjCaseKeys" & vbCrLf & _
                "; " & vbCrLf & _
                " Delete From  RelActSubSidyDtl" & vbCrLf & _
                " Where 1=1 " & vbCrLf & _
                " And ActKeys = @parActKeys" & vbCrLf & _
                " And PrjCaseKeys = @parPrjCaseKeys" & vbCrLf & _
                "; "

            Return rtnVal
        End Function

        Public Shared Function GetEditSql() As String
            Dim rtnVal As String

            rtnVal = _
                " Update RelActSubSidyDtl Set " & vbCrLf & _
                "       ActKeys = @parActKeys, PrjCaseKeys = @parPrjCaseKeys " & vbCrLf & _
                "       , CreateDTime = @parCreateDTime, CreateUser = @parCreateUser " & vbCrLf & _
                "       , ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf & _
                "       , PassFlag = @parPassFlag, PassDate = @parPassDate " & vbCrLf & _
                "       , PassDTime = @parPassDTime, attachFilesCode = @parattachFilesCode, AutoSaveFlag = @parAutoSaveFlag " & vbCrLf & _
                "           Where 1=1 " & vbCrLf & _
                "                And ActKeys = @parOldActKeys And PrjCaseKeys = @parOldPrjCaseKeys" & vbCrLf

            Return rtnVal
        End Function

        ''' <summary>
        ''' The column list and the Values list are matched by position. A new column needs an entry
        ''' in both lists and a matching parameter in InsertData, or the insert fails or fills the
        ''' wrong column.
        ''' </summary>
        Public Shared Function GetInsertSql() As String
            Dim rtnVal As String

            rtnVal = _
            " Insert Into RelActSubSidyDtl ( " & vbCrLf & _
            "ActKeys , PrjCaseKeys , CreateDTime" & vbCrLf & _
            " , CreateUser , ModifyDTime , ModifyUser" & vbCrLf & _
            " , PassFlag , PassDate , PassDTime" & vbCrLf & _
            " , attachFilesCode , AutoSaveFlag                       " & vbCrLf & _
            "                                  ) Values (" & vbCrLf & _
            "@parActKeys , @parPrjCaseKeys , @parCreateDTime" & vbCrLf & _
            " , @parCreateUser , @parModifyDTime , @parModifyUser" & vbCrLf & _
            " , @parPassFlag , @parPassDate , @parPassDTime" & vbCrLf & _
            " , @parattachFilesCode , @parAutoSaveFlag                       " & vbCrLf & _
            "                            )"
            Return rtnVal
        End Function

        Public Shared Function GetSelectSql(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

            Dim strSQL As New System.Text.StringBuilder
            With strSQL
                ' A caller-supplied select list replaces the whole default list, so its columns
                ' must resolve against alias S or the joined alias SD.
                If parSelectTxt <> Nothing Then
                    .Append(parSelectTxt & vbCrLf)
                Else
                    .Append(" Select " & vbCrLf)
                    .Append("       S.ActKeys, S.PrjCaseKeys, S.CreateDTime, S.CreateUser " & vbCrLf)
                    .Append("       , S.ModifyDTime, S.ModifyUser, S.PassFlag, S.PassDate, S.PassUser, S.PassDTime " & vbCrLf)
                    .Append("       , S.attachFilesCode, S.AutoSaveFlag" & vbCrLf)

                    .Append("       , SD.prjYear, SD.prjCaseNo, SD.prjCaseNum, SD.OulName, SD.acmMemo, SD.PlanName" & vbCrLf)
                    .Append("       , SD.subsidy_y, SD.subsidy_n, SD.PayMoney, SD.KeepMoney, SD.TotalMoney" & vbCrLf)
                    .Append("       , SD.finish_y, SD.finish_n, SD.bgt_y, SD.bgt_n, SD.unfinishmemo, SD.ReturnMoney" & vbCrLf)
                    .Append("       , SD.markdate, SD.check_y, SD.check_n, SD.memo1, SD.subsidykind" & vbCrLf)

                End If
                .Append("   From RelActSubSidyDtl S " & vbCrLf)

                ' LTrim turns prjYear and prjCaseNo into text without leading spaces before
                ' joining them with a colon. For example, prjYear 12 and prjCaseNo 7 match a
                ' PrjCaseKeys of "12:7". Being a Left Join, RelActSubSidyDtl rows with no match
                ' are still returned, with every SD column null.
                .Append("       Left Join ficSubsidyData SD On  LTrim(SD.prjYear) +':'+ LTrim(SD.prjCaseNo)= S.PrjCaseKeys " & vbCrLf)

                .Append("   Where 1=1 " & vbCrLf)
                If parActKeys <> Nothing Then
                    .Append(" And S.ActKeys =  @parActKeys" & vbCrLf)
                End If
                If parPrjCaseKeys <> Nothing Then
                    .Append(" And S.PrjCaseKeys =  @parPrjCaseKeys" & vbCrLf)
                End If
                ' Extra conditions are appended verbatim after the key filters. They must begin
                ' with "And" or "Or", and any @ names they use must be bound by the caller.
                If parWhereTxt <> Nothing Then
                    .Append(parWhereTxt & vbCrLf)
                End If
                ' "Order By" is always written, so an order text is required whenever one is
                ' passed. Without one, "1" sorts by the first column of the select list.
                .Append("  Order By  " & vbCrLf)
                If parOrderTxt <> Nothing Then
                    .Append(parOrderTxt & vbCrLf)
                Else
                    .Append("  1  " & vbCrLf)
                End If

            End With
            Return strSQL.ToString
        End Function
        ''' <summary>
        ''' The name is stamped on every DataTable returned here. AutoUpdateDataToDBSrv takes its
        ''' target table from parDT.TableName, so tables read through this class can be written back
        ''' without renaming.
        ''' </summary>
        Public Shared ReadOnly Property TableName() As String
            Get
                Return "RelActSubSidyDtl"
            End Get
        End Property

        ''' <summary>
        ''' Runs GetEditSql and returns "Y" on success; any failure is rethrown. CheckConnection
        ''' takes the command, transaction and connection ByRef and returns a flag. When the flag is
        ''' True, this method commits or rolls back and then disposes the command and connection.
        ''' When it is False, the caller's transaction is left open for the caller to settle.
        ''' GetDBVal only executes the update here, and its return value is ignored.
        ''' </summary>
        Public Shared Function UpdateData(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByVal parCreateDTime As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parPassDate As String = Nothing, Optional ByVal parPassDTime As String = Nothing, Optional ByVal parAttachFilesCode As String = Nothing, Optional ByVal parAutoSaveFlag As String = Nothing, Optional ByVal parOldActKeys As String = Nothing, Optional ByVal parOldPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
            Dim ParObj As New DBBaseTool.ParameterCollection
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            ' When no old key is given (Nothing or ""), the new key doubles as the old one, so the
            ' WHERE clause matches the row being updated in place. IIf evaluates both arms, which
            ' costs nothing here because both are plain strings.
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.OldActKeys(IIf(parOldActKeys <> Nothing, parOldActKeys, parActKeys)))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.OldPrjCaseKeys(IIf(parOldPrjCaseKeys <> Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.CreateDTime(parCreateDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.CreateUser(parCreateUser))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyDTime(parModifyDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyUser(parModifyUser))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassFlag(parPassFlag))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassDate(parPassDate))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassDTime(parPassDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.attachFilesCode(parAttachFilesCode))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.AutoSaveFlag(parAutoSaveFlag))

            ' GetEditSql is evaluated here, and its placeholders are bound from ParObj. Every @par
            ' name in that SQL must have been added above.
            Dim BeDisposedOfSqlCmAndSqlCn As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParObj, GetEditSql)
            Try
                DBSQLTool.GetDBVal(parSqlCm)
                ' Commits only a transaction this call opened. An outer transaction stays pending
                ' so several writes can succeed or fail together.
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' Cleanup runs only for resources this call opened. A connection the caller passed
                ' in stays open for the caller's next command.
                If BeDisposedOfSqlCmAndSqlCn = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Uses the same connection, commit and cleanup pattern as UpdateData. No old-key
        ''' parameters are added, because the insert has no WHERE clause. Both key arguments are
        ''' required, since they form the new row's identity.
        ''' </summary>
        Public Shared Function InsertData(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByVal parCreateDTime As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parPassDate As String = Nothing, Optional ByVal parPassDTime As String = Nothing, Optional ByVal parAttachFilesCode As String = Nothing, Optional ByVal parAutoSaveFlag As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
            Dim ParObj As New DBBaseTool.ParameterCollection
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.CreateDTime(parCreateDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.CreateUser(parCreateUser))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyDTime(parModifyDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyUser(parModifyUser))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassFlag(parPassFlag))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassDate(parPassDate))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassDTime(parPassDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.attachFilesCode(parAttachFilesCode))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.AutoSaveFlag(parAutoSaveFlag))
            Dim BeDisposedOfSqlCmAndSqlCn As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParObj, GetInsertSql)
            Try
                DBSQLTool.GetDBVal(parSqlCm)
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If BeDisposedOfSqlCmAndSqlCn = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Only four parameters are bound: the two keys, plus ModifyDTime and ModifyUser with
        ''' Nothing. The latter two exist so that the stamping update in GetDeleteSql finds its
        ''' placeholders bound. The result is returned as Object, but its value is the string "Y".
        ''' </summary>
        Public Shared Function DeleteData(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As Object
            Dim ParObj As New DBBaseTool.ParameterCollection
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyDTime(Nothing))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyUser(Nothing))
            Dim BeDisposedOfSqlCmAndSqlCn As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParObj, GetDeleteSql)
            Try
                DBSQLTool.GetDBVal(parSqlCm)
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If BeDisposedOfSqlCmAndSqlCn = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Parameters are added under the same "&lt;&gt; Nothing" tests GetSelectSql uses, so the
        ''' bound parameters always match the emitted placeholders. BeCloseCn is True only when the
        ''' caller passed neither a connection nor a transaction. In that case Finally closes
        ''' parSqlCn through CloseCn, and in every other case the connection is left to the caller.
        ''' </summary>
        Public Shared Function GetSelectData(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            Dim ParObj As New DBBaseTool.ParameterCollection
            If parActKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            If parPrjCaseKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            Dim BeCloseCn As Boolean = (parSqlCn Is Nothing AndAlso parTrans Is Nothing)
            Try
                Dim rtn As DataTable
                rtn = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, parSelectTxt, parWhereTxt, parOrderTxt), ParObj, parSqlCm, parSqlCn, parTrans))
                rtn.TableName = TableName
                Return rtn
            Catch ex As Exception
                Throw ex
            Finally

                If BeCloseCn Then DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function
        ''' <summary>
        ''' Has the same steps and result as GetSelectData. GetEmptyDT and GetSelectDataForDDL go
        ''' through this one.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            Dim ParObj As New DBBaseTool.ParameterCollection
            If parActKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            If parPrjCaseKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            Dim BeCloseCn As Boolean = (parSqlCn Is Nothing AndAlso parTrans Is Nothing)
            Try
                Dim rtn As DataTable
                rtn = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, parSelectTxt, parWhereTxt, parOrderTxt), ParObj, parSqlCm, parSqlCn, parTrans))
                rtn.TableName = TableName
                Return rtn
            Catch ex As Exception
                Throw ex
            Finally

                If BeCloseCn Then DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function

        ''' <summary>
        ''' Appending "And 1=2" makes the WHERE clause false. The query therefore returns zero rows
        ''' but the full default column set, joined ficSubsidyData columns included. It costs a
        ''' database round trip.
        ''' </summary>
        Public Shared Function GetEmptyDT() As DataTable
            Dim ParSql As String = " And 1=2 "
            Return GetSelectDT(Nothing, Nothing, Nothing, ParSql, Nothing)
        End Function

        ''' <summary>
        ''' Builds the table without touching the database, with every column typed as string. It
        ''' adds OldActKeys and OldPrjCaseKeys, which are not table columns, so edit screens can
        ''' keep the original key beside a changed one. It leaves out the joined ficSubsidyData
        ''' columns and PassUser.
        ''' </summary>
        Public Shared Function GetEmptyDTByStringType() As DataTable
            Dim rtnDt As New DataTable
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ActKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldActKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PrjCaseKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldPrjCaseKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("CreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("CreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("attachFilesCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("AutoSaveFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            rtnDt.TableName = TableName
            Return rtnDt
        End Function

        ''' <summary>
        ''' Returns only ActKeys and PrjCaseKeys for the rows the filters select. ParSql always
        ''' takes the place of the select list, while the WHERE and ORDER text and the connection
        ''' handling work as in GetSelectDT.
        ''' </summary>
        Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            Dim ParObj As New DBBaseTool.ParameterCollection
            If parActKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            If parPrjCaseKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            'sql陳述
            Dim ParSql As String = " Select ActKeys, PrjCaseKeys"
            Dim BeCloseCn As Boolean = (parSqlCn Is Nothing AndAlso parTrans Is Nothing)
            Try
                Dim rtn As DataTable

                rtn = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, ParSql, parWhereTxt, parOrderTxt), ParObj, parSqlCm, parSqlCn, parTrans))
                rtn.TableName = TableName

                Return rtn
            Catch ex As Exception
                Throw ex
            Finally
                If BeCloseCn Then DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function
        ''' <summary>
        ''' Builds an empty, offline table with just the two key columns as strings. Their names
        ''' come from TablePKColName, so it lines up with key-only tables without a query.
        ''' </summary>
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
            Dim rtnDT As New DataTable
            Dim rtnCol As DataColumn

            rtnCol = New DataColumn
            rtnCol.ColumnName = DataModule.RelActSubSidyDtl.TablePKColName.ActKeys
            rtnCol.DataType = System.Type.GetType("System.String")
            rtnDT.Columns.Add(rtnCol)

            rtnCol = New DataColumn
            rtnCol.ColumnName = DataModule.RelActSubSidyDtl.TablePKColName.PrjCaseKeys
            rtnCol.DataType = System.Type.GetType("System.String")
            rtnDT.Columns.Add(rtnCol)

            Return rtnDT
        End Function
        ''' <summary>
        ''' Finds the largest value of each key not supplied and returns the next value after it;
        ''' supplied keys become filters. For example, parActKeys "A1" with no PrjCaseKeys builds
        ''' "Select Max(PrjCaseKeys) As PrjCaseKeys" limited to ActKeys = "A1". An existing command
        ''' or transaction can be passed in, and errors are rethrown.
        ''' </summary>
        Public Shared Function GetMaxPKCode(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
            Dim ParObj As New DBBaseTool.ParameterCollection
            If parActKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            If parPrjCaseKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))

            Dim ParSql As String
            If parActKeys = Nothing Then
                ' ParSql starts as Nothing, so the first Max item gets no leading comma and only a
                ' second item does.
                If ParSql <> Nothing Then ParSql &= ", "
                ParSql &= "Max(ActKeys) As ActKeys"
            End If
            If parPrjCaseKeys = Nothing Then
                If ParSql <> Nothing Then ParSql &= ", "
                ParSql &= "Max(PrjCaseKeys) As PrjCaseKeys"
            End If
            ParSql = " Select " + ParSql

            Dim rtnObj As SqlClient.SqlCommand
            Try
                rtnObj = DBSQLTool.CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, ParSql), ParObj, parSqlCm, parSqlCn, parSqlTrans)
                Dim rtnString As String
                ' Appending "" turns a null result, as Max returns over zero rows, into "". That
                ' case then yields "1".
                rtnString = DBSQLTool.GetDBVal(rtnObj) & ""
                If rtnString = "" Then
                    rtnString = "1"
                ElseIf IsNumeric(rtnString) Then
                    ' A purely numeric result is incremented as a number, so "41" becomes "42" and
                    ' "007" becomes "8", losing its zeros.
                    rtnString = CDbl(rtnString) + 1
                Else
                    ' Keeps everything up to and including the last colon and increments the
                    ' numeric tail, so "12:7" becomes "12:8". Text with no colon takes the whole
                    ' string as the tail. A tail that is not numeric makes CDbl throw, and the
                    ' exception propagates.
                    rtnString = rtnString.Substring(0, rtnString.LastIndexOf(":") + 1) & CStr(CDbl(rtnString.Substring(rtnString.LastIndexOf(":") + 1)) + 1)
                End If
                Return rtnString
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Delegates to GetSelectDT with a fixed three-column select list, intended for dropdown
        ''' sources. The key filters, the join, connection handling and the default "Order By 1"
        ''' still apply, so rows come back ordered by ActKeys.
        ''' </summary>
        Public Shared Function GetSelectDataForDDL(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            Dim ParObj As New DBBaseTool.ParameterCollection
            If parActKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            If parPrjCaseKeys <> Nothing Then ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            Dim ParSql As String = " Select ActKeys, PrjCaseKeys, S.CreateDTime"
            Try
                Return GetSelectDT(parActKeys, parPrjCaseKeys, ParSql, , , parSqlCm, parSqlCn, parSqlTrans)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Passes the whole DataTable and the DML type to SqlDmlPreparation, which does the
        ''' row-level writes. The two-argument CheckConnection decides whether this call owns the
        ''' transaction. Only when it does does this method commit, roll back, close the connection
        ''' and dispose the transaction.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As System.Data.DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
            Dim BeDisposedOfSqlCmAndSqlCn As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

            Try
                Dim ObjSqlDml As New MyAutoUpdateDBData.SqlDmlPreparation
                With ObjSqlDml
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    ' The target table comes from the DataTable, not from this class. A table
                    ' whose TableName is missing or different is written wherever that name
                    ' points.
                    .TableName = parDT.TableName
                    .UpdateData()
                End With
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Commit()
            Catch ex As Exception
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If BeDisposedOfSqlCmAndSqlCn = True Then
                    DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Writes every table in the DataSet through the DataTable overload, passing its own
        ''' connection and transaction down. All tables run inside one transaction, and when this
        ''' call owns it, a failure in any table rolls back the tables written before it.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
            Dim BeDisposedOfSqlCmAndSqlCn As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

            Try
                For Each ObjDT As DataTable In parDS.Tables
                    AutoUpdateDataToDBSrv(ObjDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
                Next
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Commit()
            Catch ex As Exception
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If BeDisposedOfSqlCmAndSqlCn = True Then
                    DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub


        '更新案件決議
        Public Shared Function GetUpdatePassFlagSql() As String
            ' Writes only the keys, the modify stamps and the three pass fields, and finds the row
            ' by the old keys. Unlike GetEditSql, it leaves the create fields, attachFilesCode and
            ' AutoSaveFlag untouched.
            Dim rtnVal As String
            rtnVal = _
                " Update RelActSubSidyDtl Set " & vbCrLf & _
                "       ActKeys = @parActKeys, PrjCaseKeys = @parPrjCaseKeys " & vbCrLf & _
                "       , ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf & _
                "       , PassFlag = @parPassFlag, PassDate = @parPassDate " & vbCrLf & _
                "       , PassDTime = @parPassDTime " & vbCrLf & _
                "           Where 1=1 " & vbCrLf & _
                "                And ActKeys = @parOldActKeys And PrjCaseKeys = @parOldPrjCaseKeys" & vbCrLf

            Return rtnVal
        End Function

        ''' <summary>
        ''' Runs GetUpdatePassFlagSql with the same old-key fallback, commit and cleanup rules as
        ''' UpdateData. It returns "Y", and failures are rethrown after any rollback it owns.
        ''' </summary>
        Public Shared Function UpdatePassFlag(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parPassDate As String = Nothing, Optional ByVal parPassDTime As String = Nothing, Optional ByVal parAttachFilesCode As String = Nothing, Optional ByVal parAutoSaveFlag As String = Nothing, Optional ByVal parOldActKeys As String = Nothing, Optional ByVal parOldPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
            '建立Table參數元件
            Dim ParObj As New DBBaseTool.ParameterCollection
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ActKeys(parActKeys))
            ' An empty old key falls back to the new key, so an ordinary call updates the row in
            ' place.
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.OldActKeys(IIf(parOldActKeys <> Nothing, parOldActKeys, parActKeys)))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.OldPrjCaseKeys(IIf(parOldPrjCaseKeys <> Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyDTime(parModifyDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.ModifyUser(parModifyUser))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassFlag(parPassFlag))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassDate(parPassDate))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.PassDTime(parPassDTime))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.attachFilesCode(parAttachFilesCode))
            ParObj.Add(DataModule.RelActSubSidyDtl.TableDBParameter.AutoSaveFlag(parAutoSaveFlag))

            'Sql陳述與Table參數傳入檢核連結(Connection)與交易(Transaction)
            Dim BeDisposedOfSqlCmAndSqlCn As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, ParObj, GetUpdatePassFlagSql)
            Try
                '執行單一結果查詢
                DBSQLTool.GetDBVal(parSqlCm)
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If BeDisposedOfSqlCmAndSqlCn = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                '釋放資源
                If BeDisposedOfSqlCmAndSqlCn = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try

        End Function

    End Class

End Namespace
