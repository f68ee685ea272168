Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool.ParameterCollection
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool.DataColumnTool.DataColumnDataType
Imports MyDataTableTool.DataColumnTool
Imports DB.BeltaLor.DAT.DataModule

Namespace DAL
Public Class RelActEntrustDtl

    ''' <summary>
    ''' One batch of two statements sharing the same key parameters. The Update first stamps
    ''' ModifyDTime and ModifyUser on the matching row, then the Delete removes it. Both run in the
    ''' single GetDBVal call made by DeleteData.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim strSql As String
        ' Where 1=1 lets each key condition start with And. It matches only on the exact ActKeys
        ' and PrjCaseKeys pair, so at most the row with that key pair is touched.
        strSql = " Update RelActEntrustDtl Set " & vbCrLf _
               & "ModifyDTime = @parModifyDTime" & vbCrLf _
               & ", ModifyUser = @parModifyUser" & vbCrLf _
               & " Where 1=1 " & vbCrLf _
               & " And ActKeys = @parActKeys" & vbCrLf _
               & " And PrjCaseKeys = @parPrjCaseKeys" & vbCrLf _
               & "; " & vbCrLf _
               & " Delete From  RelActEntrustDtl" & vbCrLf _
               & " Where 1=1 " & vbCrLf _
               & " And ActKeys = @parActKeys" & vbCrLf _
               & " And PrjCaseKeys = @parPrjCaseKeys" & vbCrLf _
               & "; "
        Return strSql
    End Function


    Public Shared Function GetEditSql() As String
        Dim strSql As String
        strSql = " Update RelActEntrustDtl Set " & vbCrLf _
               & "               ActKeys = @parActKeys, PrjCaseKeys = @parPrjCaseKeys " & vbCrLf _
               & ", CreateDTime = @parCreateDTime, CreateUser = @parCreateUser " & vbCrLf _
               & ", ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf _
               & ", PassFlag = @parPassFlag, PassDate = @parPassDate " & vbCrLf _
               & ", PassDTime = @parPassDTime, attachFilesCode = @parattachFilesCode, AutoSaveFlag = @parAutoSaveFlag " & vbCrLf _
               & "                    Where 1=1 " & vbCrLf _
               & "                And ActKeys = @parOldActKeys And PrjCaseKeys = @parOldPrjCaseKeys" & vbCrLf _
               & ""
        Return strSql
    End Function


    ''' <summary>
    ''' The column list and the Values list run in the same order, eleven entries each. A column
    ''' added to one list needs its parameter at the same position in the other, and a matching Add
    ''' in InsertData.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim strSql As String
        strSql = " Insert Into RelActEntrustDtl ( " & vbCrLf _
               & "ActKeys , PrjCaseKeys , CreateDTime" & vbCrLf _
               & " , CreateUser , ModifyDTime , ModifyUser" & vbCrLf _
               & " , PassFlag , PassDate , PassDTime" & vbCrLf _
               & " , attachFilesCode , AutoSaveFlag                       " & vbCrLf _
               & "                                  ) Values (" & vbCrLf _
               & "@parActKeys , @parPrjCaseKeys , @parCreateDTime" & vbCrLf _
               & " , @parCreateUser , @parModifyDTime , @parModifyUser" & vbCrLf _
               & " , @parPassFlag , @parPassDate , @parPassDTime" & vbCrLf _
               & " , @parattachFilesCode , @parAutoSaveFlag                       " & vbCrLf _
               & "                            )"
        Return strSql
    End Function


    Public Shared Function GetSelectSql(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSql As String
        ' VB compares a string to Nothing as if it were "", so an empty string counts as not
        ' supplied here and in every other "= Nothing" test in this class.
        If Not parSelectTxt = Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If

        ' The join rebuilds the case key from ficEntrustData. For example, prjYear " 105" and
        ' prjCaseNo "12" become "105:12", which must equal E.PrjCaseKeys. With Select *, the
        ' columns of both tables are returned, and rows with no matching ficEntrustData row still
        ' appear.
        strSql = strSql & "  From  RelActEntrustDtl E " & vbCrLf & _
                          "       Left Join ficEntrustData ED On  LTrim(ED.prjYear) +':'+ LTrim(ED.prjCaseNo)= E.PrjCaseKeys " & vbCrLf & _
                          "      Where 1=1 " & vbCrLf
        ' Each placeholder is added only when its argument is set. Callers must add the matching
        ' parameter under the same condition, as GetSelectDT and the others do.
        If Not parActKeys = Nothing Then
            strSql = strSql & " And ActKeys =  @parActKeys"

        End If
        If Not parPrjCaseKeys = Nothing Then
            strSql = strSql & " And PrjCaseKeys =  @parPrjCaseKeys"

        End If
        ' parWhereTxt is appended as is, right after "Where 1=1", so it must begin with its own "
        ' And ...". For example, GetEmptyDT passes " And 1=2 ".
        If Not parWhereTxt = Nothing Then
            strSql = strSql & parWhereTxt
        End If
        ' Without parOrderTxt the query orders by the first column of the select list, because
        ' "Order By 1" is positional.
        strSql = strSql & "  Order By  "
        If Not parOrderTxt = Nothing Then
            strSql = strSql & parOrderTxt
        Else
            strSql = strSql & "  1  "
        End If
        Return strSql
    End Function


    ''' <summary>
    ''' The name stamped on every DataTable these methods return. AutoUpdateDataToDBSrv reads
    ''' DataTable.TableName to know which table to write.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "RelActEntrustDtl"
        End Get
    End Property

    ''' <summary>
    ''' Updates one row through GetEditSql and returns "Y" on success. Every column in the Set
    ''' clause is written, so an omitted optional argument is bound through TableDBParameter with
    ''' Nothing rather than keeping the stored value.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByVal parCreateDTime As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parPassDate As String = Nothing, Optional ByVal parPassDTime As String = Nothing, Optional ByVal parAttachFilesCode As String = Nothing, Optional ByVal parAutoSaveFlag As String = Nothing, Optional ByVal parOldActKeys As String = Nothing, Optional ByVal parOldPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim blnManuTrans As Boolean
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection

        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        ' When no old key is given, the old key falls back to the new key, so a plain edit matches
        ' the row it already addresses. A key rename happens only when parOldActKeys differs from
        ' parActKeys.
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.OldActKeys(IIf(Not parOldActKeys = Nothing, parOldActKeys, parActKeys)))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        ' Same fallback for the case key. Passing parOldPrjCaseKeys "105:12" with parPrjCaseKeys
        ' "105:13" moves that row to case "105:13".
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.OldPrjCaseKeys(IIf(Not parOldPrjCaseKeys = Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.CreateDTime(parCreateDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.CreateUser(parCreateUser))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyDTime(parModifyDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyUser(parModifyUser))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassFlag(parPassFlag))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassDate(parPassDate))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassDTime(parPassDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.attachFilesCode(parAttachFilesCode))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.AutoSaveFlag(parAutoSaveFlag))


        ' CheckConnection receives the command, transaction and connection ByRef along with the
        ' SQL text and parameters. The command executed next is whatever parSqlCm holds
        ' afterwards. Its Boolean result decides whether this method commits, rolls back and
        ' releases the objects. When it is False, the caller owns the transaction and must commit
        ' it.
        blnManuTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, objParameterCollection, RelActEntrustDtl.GetEditSql)

        Try
            ' GetDBVal is used only to execute the statement. Its return value is ignored, and
            ' success is signalled by the "Y" below.
            GetDBVal(parSqlCm)
            If blnManuTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If blnManuTrans Then
                parSqlTrans.Rollback()
            End If
            ' The exception is rethrown after any rollback, so callers see failures as exceptions,
            ' never as a return value other than "Y".
            Throw ex
        Finally
            ' The command and connection are released only when this call took ownership of the
            ' transaction. A caller-supplied connection stays open for the caller's later calls.
            If blnManuTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row through GetInsertSql with the same ownership rules as UpdateData. A
    ''' duplicate key pair or other database error surfaces as the rethrown exception, after a
    ''' rollback if this call owns the transaction.
    ''' </summary>
    Public Shared Function InsertData(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByVal parCreateDTime As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parPassDate As String = Nothing, Optional ByVal parPassDTime As String = Nothing, Optional ByVal parAttachFilesCode As String = Nothing, Optional ByVal parAutoSaveFlag As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim blnManuTrans As Boolean
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection

        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.CreateDTime(parCreateDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.CreateUser(parCreateUser))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyDTime(parModifyDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyUser(parModifyUser))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassFlag(parPassFlag))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassDate(parPassDate))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassDTime(parPassDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.attachFilesCode(parAttachFilesCode))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.AutoSaveFlag(parAutoSaveFlag))


        ' The parameter set here has no Old... keys, because the insert text references none.
        blnManuTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, objParameterCollection, RelActEntrustDtl.GetInsertSql)

        Try
            GetDBVal(parSqlCm)
            If blnManuTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If blnManuTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnManuTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row for the key pair through GetDeleteSql and returns "Y" when the batch runs
    ''' without error, even if no row matched.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing)
        Dim blnManuTrans As Boolean
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection

        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        ' Both stamp parameters are bound with Nothing because the Update half of the delete batch
        ' references @parModifyDTime and @parModifyUser. Without these Adds the batch would lack
        ' those two parameters.
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyDTime(Nothing))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyUser(Nothing))

        blnManuTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, objParameterCollection, RelActEntrustDtl.GetDeleteSql)

        Try
            GetDBVal(parSqlCm)
            If blnManuTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If blnManuTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnManuTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs GetSelectSql and returns the rows as a DataTable named RelActEntrustDtl. Its code is
    ''' identical to GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As System.Data.DataTable
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection
        If Not parActKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        If Not parPrjCaseKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))

        ' The connection is closed in Finally only when the caller passed neither a connection nor
        ' a transaction. A connection or transaction the caller supplied stays open for further
        ' calls.
        Dim blnOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            Dim strSql As String = GetSelectSql(parActKeys, parPrjCaseKeys, parSelectTxt, parWhereTxt, parOrderTxt)
            ' Parameters are added only for supplied keys. Placeholders written inside parWhereTxt
            ' other than these two keys therefore have no bound value.
            Dim objSqlCommand As System.Data.SqlClient.SqlCommand = CreateSqlCommand(strSql, objParameterCollection, parSqlCm, parSqlCn, parTrans)

            Dim oDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(objSqlCommand)
            oDT.TableName = RelActEntrustDtl.TableName
            Return oDT
        Catch ex As Exception
            Throw ex
        Finally
            If blnOwnCn Then CloseCn(parSqlCn)
        End Try
    End Function


    ''' <summary>
    ''' Same query and connection handling as GetSelectData. GetEmptyDT and GetSelectDataForDDL
    ''' build on this one.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As System.Data.DataTable
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection
        If Not parActKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        If Not parPrjCaseKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))

        Dim blnOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            Dim strSql As String = GetSelectSql(parActKeys, parPrjCaseKeys, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim objSqlCommand As System.Data.SqlClient.SqlCommand = CreateSqlCommand(strSql, objParameterCollection, parSqlCm, parSqlCn, parTrans)

            Dim oDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(objSqlCommand)
            oDT.TableName = RelActEntrustDtl.TableName
            Return oDT
        Catch ex As Exception
            Throw ex
        Finally
            If blnOwnCn Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' The " And 1=2 " filter matches no row. The result is the full Select * column layout,
    ''' including the joined ficEntrustData columns, with zero rows.
    ''' </summary>
    Public Shared Function GetEmptyDT() As Data.DataTable
        Return GetSelectDT(parWhereTxt:=" And 1=2 ")
    End Function

    ''' <summary>
    ''' Builds the table shape in memory without touching the database. Every column is typed as
    ''' string, and OldActKeys and OldPrjCaseKeys are included alongside the stored columns to carry
    ''' the previous key values. The table is named RelActEntrustDtl so it can be fed to
    ''' AutoUpdateDataToDBSrv.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As Data.DataTable
        Dim strTableName As String = RelActEntrustDtl.TableName
        Dim EmptyDT As New Data.DataTable

        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ActKeys", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldActKeys", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PrjCaseKeys", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldPrjCaseKeys", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("CreateDTime", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("CreateUser", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ModifyDTime", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ModifyUser", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassFlag", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassDate", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassDTime", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("attachFilesCode", TypeString))
        EmptyDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("AutoSaveFlag", TypeString))



        EmptyDT.TableName = strTableName
        Return EmptyDT

    End Function

    ''' <summary>
    ''' Returns only the two key columns for the rows matching the optional keys and parWhereTxt,
    ''' reusing the join and ordering from GetSelectSql.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As System.Data.DataTable
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection
        If Not parActKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        If Not parPrjCaseKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))

        ' This fixed select list is passed in place of the caller's parSelectTxt, so the result
        ' always has just ActKeys and PrjCaseKeys.
        Dim strSql As String = " Select ActKeys, PrjCaseKeys"
        Dim blnOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            Dim strFullSql As String = GetSelectSql(parActKeys, parPrjCaseKeys, strSql, parWhereTxt, parOrderTxt)
            Dim objSqlCommand As System.Data.SqlClient.SqlCommand = CreateSqlCommand(strFullSql, objParameterCollection, parSqlCm, parSqlCn, parTrans)

            Dim oDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(objSqlCommand)
            oDT.TableName = RelActEntrustDtl.TableName
            Return oDT
        Catch ex As Exception
            Throw ex
        Finally
            If blnOwnCn Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' An offline, zero-row table holding just the two key columns as strings. The column names
    ''' come from DataModule's TablePKColName, not literals.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim EmptyDT As New Data.DataTable
        Dim objData As Data.DataColumn
        objData = New Data.DataColumn
        With objData
            .ColumnName = DataModule.RelActEntrustDtl.TablePKColName.ActKeys
            .DataType = System.Type.GetType("System.String")
        End With
        EmptyDT.Columns.Add(objData)
        objData = New Data.DataColumn
        With objData
            .ColumnName = DataModule.RelActEntrustDtl.TablePKColName.PrjCaseKeys
            .DataType = System.Type.GetType("System.String")
        End With
        EmptyDT.Columns.Add(objData)

        Return EmptyDT
    End Function

    Public Shared Function GetMaxPKCode(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection
        Dim strSelect As String
        If Not parActKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        If Not parPrjCaseKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        ' strSelect starts as Nothing, so the first appended Max gets no leading comma and the
        ' second one does. With both keys empty the list is "Max(ActKeys) As ActKeys,
        ' Max(PrjCaseKeys) As PrjCaseKeys".
        If parActKeys = Nothing Then
            If Not strSelect = Nothing Then
                strSelect = strSelect & ", "
            End If
            strSelect = strSelect & "Max(ActKeys) As ActKeys"
        End If
        If parPrjCaseKeys = Nothing Then
            If Not strSelect = Nothing Then
                strSelect = strSelect & ", "
            End If
            strSelect = strSelect & "Max(PrjCaseKeys) As PrjCaseKeys"
        End If


        strSelect = " Select " & strSelect
        Dim strSql As String
        Dim objSqlCommand As System.Data.SqlClient.SqlCommand
        Try
            objSqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parActKeys, parPrjCaseKeys, strSelect), objParameterCollection, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a Nothing result into an empty string, so the three-way test
            ' below can compare with "".
            strSql = MyDBTools.DBSQLTool.GetDBVal(objSqlCommand) & ""
            If strSql = "" Then
                ' With no existing value to extend, numbering starts at "1".
                strSql = "1"
            ElseIf IsNumeric(strSql) Then
                ' A purely numeric Max is incremented as a number, so "41" gives "42".
                strSql = strSql + 1
            Else
                ' Otherwise the text after the last colon is incremented and the prefix is kept,
                ' so "105:12" gives "105:13". The suffix must therefore be numeric. With no colon,
                ' LastIndexOf returns -1, giving an empty prefix, and the whole string is
                ' incremented.
                strSql = strSql.Substring(0, strSql.LastIndexOf(":") + 1) & (strSql.Substring(strSql.LastIndexOf(":") + 1) + 1)
            End If
            Return strSql
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A short list, apparently for a drop-down: the two keys and the creation time, filtered by
    ''' whichever keys are supplied. The caller's connection and transaction are forwarded to
    ''' GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parActKeys As String = Nothing, Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As System.Data.DataTable
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection
        If Not parActKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        If Not parPrjCaseKeys = Nothing Then objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))

        ' CreateDTime is qualified with E so it names the RelActEntrustDtl column rather than any
        ' same-named column from the joined table.
        Dim strSelect As String = " Select ActKeys, PrjCaseKeys, E.CreateDTime"

        Try
            Return GetSelectDT(parActKeys, parPrjCaseKeys, strSelect, , , parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the rows of parDT to the table named by parDT.TableName using MyAutoUpdateDBData's
    ''' SqlDmlPreparation for the given DML type. The table name must be set, as it is on the tables
    ''' returned by this class.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim blnManuTrans As Boolean
        Dim strSqlTxt As String
        strSqlTxt = MyAutoUpdateDBData.AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType)
        ' This two-argument CheckConnection sets up the transaction and connection used below.
        ' When it returns True, this call commits, rolls back and closes them itself.
        blnManuTrans = CheckConnection(parSqlTrans, parSqlCn)

        Try
            Dim oDmlOper As New MyAutoUpdateDBData.SqlDmlPreparation
            ' The connection and transaction set on the preparation object are the ones from
            ' CheckConnection. Its UpdateData therefore runs inside this call's transaction or
            ' inside the caller's.
            With oDmlOper
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With
            If blnManuTrans Then
                parSqlTrans.Commit()
            End If

        Catch ex As Exception
            If blnManuTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Owned resources are released in Finally after commit or rollback: the connection
            ' through CloseCn, then the transaction.
            If blnManuTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes every table in the DataSet, each under its own TableName, inside one transaction. A
    ''' failure on any table rolls back the tables already written when this call owns the
    ''' transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim blnManuTrans As Boolean
        blnManuTrans = CheckConnection(parSqlTrans, parSqlCn)

        Try
            For Each oDt As DataTable In parDS.Tables
                ' The connection and transaction from this call are passed along to each per-table
                ' call. The single Commit or Rollback below therefore covers all the tables
                ' together.
                AutoUpdateDataToDBSrv(oDt, parSqlDMLType, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
            Next
            If blnManuTrans Then
                parSqlTrans.Commit()
            End If

        Catch ex As Exception
            If blnManuTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnManuTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A narrower edit than GetEditSql. It can still rewrite the keys, but otherwise sets only the
    ''' modify stamp and the three Pass columns. CreateDTime, CreateUser, attachFilesCode and
    ''' AutoSaveFlag keep their stored values.
    ''' </summary>
    Public Shared Function GetUpdatePassFlagSql() As String
        Dim strSql As String
        strSql = " Update RelActEntrustDtl Set " & vbCrLf _
               & "               ActKeys = @parActKeys, PrjCaseKeys = @parPrjCaseKeys " & vbCrLf _
               & ", ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf _
               & ", PassFlag = @parPassFlag, PassDate = @parPassDate " & vbCrLf _
               & ", PassDTime = @parPassDTime " & vbCrLf _
               & "                    Where 1=1 " & vbCrLf _
               & "                And ActKeys = @parOldActKeys And PrjCaseKeys = @parOldPrjCaseKeys" & vbCrLf _
               & ""
        Return strSql
    End Function
    '更新審核狀態
    Public Shared Function UpdatePassFlag(ByVal parActKeys As String, ByVal parPrjCaseKeys As String, Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parModifyUser As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parPassDate As String = Nothing, Optional ByVal parPassDTime As String = Nothing, Optional ByVal parAttachFilesCode As String = Nothing, Optional ByVal parAutoSaveFlag As String = Nothing, Optional ByVal parOldActKeys As String = Nothing, Optional ByVal parOldPrjCaseKeys As String = Nothing, Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As String
        ' Updates the review fields through GetUpdatePassFlagSql, following the same old-key
        ' fallback, ownership and "Y" return conventions as UpdateData.
        Dim blnManuTrans As Boolean
        Dim objParameterCollection As New MyDBTools.DBBaseTool.ParameterCollection

        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ActKeys(parActKeys))
        ' As in UpdateData, an omitted old key defaults to the new key, so the row addressed by
        ' the current keys is the one updated.
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.OldActKeys(IIf(Not parOldActKeys = Nothing, parOldActKeys, parActKeys)))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.OldPrjCaseKeys(IIf(Not parOldPrjCaseKeys = Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyDTime(parModifyDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.ModifyUser(parModifyUser))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassFlag(parPassFlag))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassDate(parPassDate))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.PassDTime(parPassDTime))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.attachFilesCode(parAttachFilesCode))
        objParameterCollection.Add(DataModule.RelActEntrustDtl.TableDBParameter.AutoSaveFlag(parAutoSaveFlag))


        ' The SQL passed here is the pass-flag text, so only the columns in its Set clause change,
        ' whatever other parameters are in the collection.
        blnManuTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, objParameterCollection, RelActEntrustDtl.GetUpdatePassFlagSql)

        Try
            GetDBVal(parSqlCm)
            If blnManuTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If blnManuTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Same release rule as the other executors: the command and connection are disposed
            ' only when this call owns the transaction.
            If blnManuTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


End Class
End Namespace
