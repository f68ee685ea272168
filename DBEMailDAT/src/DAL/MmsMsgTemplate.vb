' Builds the SQL text for the MmsMsgTemplate table and runs parameterized reads and writes against
' it. The Get...Sql functions supply statement text. UpdateData, InsertData and DeleteData fill a
' ParameterCollection through TableDBParameter and hand it to DBSQLTool.CheckConnection, which
' prepares the command. When CheckConnection reports that it opened the transaction, the method
' commits, rolls back and cleans up itself; otherwise the caller's transaction is left to the
' caller. Read methods go through GetSelectSql and name their tables mmsMsgTemplate, so the
' results can be passed back to AutoUpdateDataToDBSrv, which saves them through SqlDmlPreparation.
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyAutoUpdateDBData
Imports MyDataTableTool.DataColumnTool
Imports DB.EMail.DAT.DataModule.mmsMsgTemplate

Namespace DAL
    ''' <summary>
    ''' Every member is Shared and the class has no fields, so calls share no state and each works
    ''' only on its arguments and the connection objects passed in.
    ''' </summary>
    Public Class MmsMsgTemplate
        Public Shared Function GetDeleteSql() As String
            Dim strRtn As String
            ' The row is first stamped with the modifying user and time and then deleted in the
            ' same batch. Both statements match on the one @parmmtNo parameter, so DeleteData
            ' supplies only mmtNo, mmtModifyUser and mmtModifyDTime.
            strRtn = " Update mmsMsgTemplate Set " & vbCrLf &
                        "mmtModifyUser = @parmmtModifyUser" & vbCrLf &
                        ", mmtModifyDTime = @parmmtModifyDTime" & vbCrLf &
                    " Where 1=1 " & vbCrLf &
                    " And mmtNo = @parmmtNo" & vbCrLf &
                    "; " & vbCrLf &
                    " Delete From  MmsMsgTemplate" & vbCrLf &
                        " Where 1=1 " & vbCrLf &
                        " And mmtNo = @parmmtNo" & vbCrLf &
                    "; "

            Return strRtn
        End Function

        Public Shared Function GetEditSql() As String
            Dim strRtn As String
            ' mmtNo appears in the Set list while the row is found by @parOldmmtNo, so one
            ' statement can change the key itself. UpdateData fills @parOldmmtNo with the new
            ' number when no old one is given, which turns this into a plain in-place update.
            strRtn = " Update MmsMsgTemplate Set " & vbCrLf &
        "               mmtNo = @parmmtNo, mmtSubject = @parmmtSubject " & vbCrLf &
                        ", mmtContent = @parmmtContent, mmtCateCode = @parmmtCateCode " & vbCrLf &
                        ", mmtMode = @parmmtMode, mmtCreateUser = @parmmtCreateUser " & vbCrLf &
                        ", mmtCreateDTime = @parmmtCreateDTime, mmtModifyUser = @parmmtModifyUser " & vbCrLf &
                        ", mmtModifyDTime = @parmmtModifyDTime, mmtAliasName = @parmmtAliasName " & vbCrLf &
        "    Where 1=1 " & vbCrLf &
        "                And mmtNo = @parOldmmtNo" & vbCrLf

            Return strRtn
        End Function

        Public Shared Function GetInsertSql() As String
            Dim strRtn As String
            ' The ten column names and the ten @par... placeholders must stay in the same order,
            ' and InsertData must add a parameter for each placeholder.
            strRtn = " Insert Into MmsMsgTemplate ( " & vbCrLf &
                        "mmtNo , mmtSubject , mmtContent" & vbCrLf &
                         " , mmtCateCode , mmtMode , mmtCreateUser" & vbCrLf &
                         " , mmtCreateDTime , mmtModifyUser , mmtModifyDTime" & vbCrLf &
                         " , mmtAliasName                       " & vbCrLf &
                         "                                  ) Values (" & vbCrLf &
        "@parmmtNo , @parmmtSubject , @parmmtContent" & vbCrLf &
                         " , @parmmtCateCode , @parmmtMode , @parmmtCreateUser" & vbCrLf &
                         " , @parmmtCreateDTime , @parmmtModifyUser , @parmmtModifyDTime" & vbCrLf &
                         " , @parmmtAliasName                       " & vbCrLf &
                         "                            )"
            Return strRtn
        End Function

        Public Shared Function GetSelectSql(Optional ByVal parmmtNo As Integer = Nothing _
                                          , Optional ByVal parSelectTxt As String = Nothing _
                                          , Optional ByVal parWhereTxt As String = Nothing _
                                          , Optional ByVal parOrderTxt As String = Nothing) As String
            Dim strSQL As String
            ' Comparing a String with Nothing using <> treats Nothing as an empty string, so an
            ' empty parSelectTxt also falls back to the default select list.
            If parSelectTxt <> Nothing Then
                strSQL = parSelectTxt
            Else
                strSQL = " Select Top 100 Percent * "
            End If
            ' "Where 1=1" lets every optional filter be appended as " And ..." without checking
            ' whether it is the first condition.
            strSQL = strSQL & "  From  MmsMsgTemplate" & vbCrLf &
                             "  Where 1=1 " & vbCrLf
            ' The appended text ends without a space or line break, so any parWhereTxt must begin
            ' with its own leading space and connective, for example " And 1=2 ".
            If parmmtNo <> 0 Then strSQL = strSQL & " And mmtNo =  @parmmtNo"
            ' parWhereTxt is inserted verbatim. Any parameters it names must be supplied by the
            ' caller in the ParameterCollection used to run the command.
            If parWhereTxt <> Nothing Then strSQL = strSQL & parWhereTxt
            ' The statement always ends with an Order By. Without parOrderTxt it sorts by the
            ' first selected column, whatever the select list puts there.
            strSQL = strSQL & "  Order By  "
            If parOrderTxt <> Nothing Then
                strSQL = strSQL & parOrderTxt
            Else
                strSQL = strSQL & "  1  "
            End If
            Return strSQL
        End Function

        ''' <summary>
        ''' This name is stamped on every DataTable returned here. AutoUpdateDataToDBSrv reads it
        ''' back from the table to pick its target.
        ''' </summary>
        Public Shared ReadOnly Property TableName() As String
            Get
                Return "mmsMsgTemplate"
            End Get
        End Property
#Region "Update Data Save"

        ''' <summary>
        ''' Returns "Y" when the update runs and rethrows any failure after rolling back a
        ''' transaction it opened itself. Passing parOldMmtNo different from parMmtNo renumbers the
        ''' row.
        ''' </summary>
        Public Shared Function UpdateData(ByVal parMmtNo As Integer _
                                    , Optional ByVal parMmtSubject As String = Nothing _
                                    , Optional ByVal parMmtContent As String = Nothing _
                                    , Optional ByVal parMmtCateCode As String = Nothing _
                                    , Optional ByVal parMmtMode As String = Nothing _
                                    , Optional ByVal parMmtCreateUser As String = Nothing _
                                    , Optional ByVal parMmtCreateDTime As String = Nothing _
                                    , Optional ByVal parMmtModifyUser As String = Nothing _
                                    , Optional ByVal parMmtModifyDTime As String = Nothing _
                                    , Optional ByVal parMmtAliasName As String = Nothing _
                                    , Optional ByVal parOldMmtNo As Integer = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

            Dim blnOpenTrans As Boolean
            Dim pcCol As New ParameterCollection

            pcCol.Add(TableDBParameter.mmtNo(parMmtNo))
            ' The fallback keeps the Where clause of GetEditSql pointing at the row being edited.
            ' Example: UpdateData(12) sets both @parmmtNo and @parOldmmtNo to 12, while
            ' UpdateData(12, ..., parOldMmtNo:=9) moves row 9 to number 12.
            pcCol.Add(TableDBParameter.OldmmtNo(CInt(IIf(parOldMmtNo <> 0, parOldMmtNo, parMmtNo))))
            pcCol.Add(TableDBParameter.mmtSubject(parMmtSubject))
            pcCol.Add(TableDBParameter.mmtContent(parMmtContent))
            pcCol.Add(TableDBParameter.mmtCateCode(parMmtCateCode))
            pcCol.Add(TableDBParameter.mmtMode(parMmtMode))
            pcCol.Add(TableDBParameter.mmtCreateUser(parMmtCreateUser))
            pcCol.Add(TableDBParameter.mmtCreateDTime(parMmtCreateDTime))
            pcCol.Add(TableDBParameter.mmtModifyUser(parMmtModifyUser))
            pcCol.Add(TableDBParameter.mmtModifyDTime(parMmtModifyDTime))
            pcCol.Add(TableDBParameter.mmtAliasName(parMmtAliasName))

            ' The command, connection and transaction arguments are passed ByRef so
            ' CheckConnection can fill them in. The command used below comes from it, and the
            ' returned flag records whether this call owns the transaction.
            blnOpenTrans = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, pcCol, GetEditSql)

            Try
                DBSQLTool.GetDBVal(parSqlCm)
                ' Commit happens only for a transaction opened here. Inside a caller's transaction
                ' the change stays uncommitted until the caller commits.
                If blnOpenTrans = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If blnOpenTrans = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' Cleanup is tied to the same flag, so a connection and command supplied by the
                ' caller remain open and usable after the call.
                If blnOpenTrans = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Follows the same ownership pattern as UpdateData and returns "Y" on success. The key is
        ''' not generated here; callers can take it from GetNewPKCode.
        ''' </summary>
        Public Shared Function InsertData(ByVal parMmtNo As Integer _
                                    , Optional ByVal parMmtSubject As String = Nothing _
                                    , Optional ByVal parMmtContent As String = Nothing _
                                    , Optional ByVal parMmtCateCode As String = Nothing _
                                    , Optional ByVal parMmtMode As String = Nothing _
                                    , Optional ByVal parMmtCreateUser As String = Nothing _
                                    , Optional ByVal parMmtCreateDTime As String = Nothing _
                                    , Optional ByVal parMmtModifyUser As String = Nothing _
                                    , Optional ByVal parMmtModifyDTime As String = Nothing _
                                    , Optional ByVal parMmtAliasName As String = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
            Dim blnOpenTrans As Boolean
            Dim pcCol As New ParameterCollection

            pcCol.Add(TableDBParameter.mmtNo(parMmtNo))
            pcCol.Add(TableDBParameter.mmtSubject(parMmtSubject))
            pcCol.Add(TableDBParameter.mmtContent(parMmtContent))
            pcCol.Add(TableDBParameter.mmtCateCode(parMmtCateCode))
            pcCol.Add(TableDBParameter.mmtMode(parMmtMode))
            pcCol.Add(TableDBParameter.mmtCreateUser(parMmtCreateUser))
            pcCol.Add(TableDBParameter.mmtCreateDTime(parMmtCreateDTime))
            pcCol.Add(TableDBParameter.mmtModifyUser(parMmtModifyUser))
            pcCol.Add(TableDBParameter.mmtModifyDTime(parMmtModifyDTime))
            pcCol.Add(TableDBParameter.mmtAliasName(parMmtAliasName))

            blnOpenTrans = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, pcCol, GetInsertSql)

            Try
                DBSQLTool.GetDBVal(parSqlCm)
                If blnOpenTrans = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If blnOpenTrans = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If blnOpenTrans = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Takes only what GetDeleteSql needs: the key plus the modifying user and time written
        ''' just before the row is removed.
        ''' </summary>
        Public Shared Function DeleteData(ByVal parMmtNo As Integer _
                                    , Optional ByVal parMmtModifyUser As String = Nothing _
                                    , Optional ByVal parMmtModifyDTime As String = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing)
            Dim blnOpenTrans As Boolean
            Dim pcCol As New ParameterCollection

            pcCol.Add(TableDBParameter.mmtNo(parMmtNo))
            pcCol.Add(TableDBParameter.mmtModifyUser(parMmtModifyUser))
            pcCol.Add(TableDBParameter.mmtModifyDTime(parMmtModifyDTime))

            blnOpenTrans = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, pcCol, GetDeleteSql)

            Try
                DBSQLTool.GetDBVal(parSqlCm)
                If blnOpenTrans = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If blnOpenTrans = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If blnOpenTrans = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Runs GetSelectSql and returns the rows as a DataTable named mmsMsgTemplate. The command
        ''' is built on the supplied connection and transaction rather than on parSqlCm.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parMmtNo As Integer = Nothing _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    , Optional ByRef parParams As ParameterCollection = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim dt_Rtn As DataTable
            Dim pa_Col As ParameterCollection = parParams
            Dim sqlCmd As SqlCommand

            ' ParameterCollection is a reference type, so a collection passed in parParams gets
            ' the @parmmtNo parameter added to it and the caller sees that change afterwards.
            If pa_Col Is Nothing Then pa_Col = New ParameterCollection
            ' The parameter is added under the same condition that makes GetSelectSql emit the
            ' mmtNo filter, so placeholder and parameter always appear together.
            If parMmtNo <> 0 Then pa_Col.Add(TableDBParameter.mmtNo(parMmtNo))

            Try
                Dim strSQL As String = GetSelectSql(parMmtNo _
                                           , parSelectTxt _
                                           , parWhereTxt _
                                           , parOrderTxt)
                sqlCmd = DBSQLTool.CreateSqlCommand(strSQL, pa_Col, Nothing, parSqlCn, parSqlTrans)
                dt_Rtn = DBSQLTool.GetDBTable(sqlCmd)
                ' Naming the table lets it go straight back into AutoUpdateDataToDBSrv, which
                ' takes its target table from this name.
                dt_Rtn.TableName = TableName

                Return dt_Rtn
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            ' "And 1=2" is never true, so the query returns the table's columns and types with
            ' zero rows, ready to fill for an insert.
            Return GetSelectDT(0, Nothing, " And 1=2 ")
        End Function

        ''' <summary>
        ''' Every column here, including OldmmtNo, which the table itself lacks, is created as a
        ''' string. This mirrors the parameter set UpdateData builds, not the database types.
        ''' </summary>
        Public Shared Function GetEmptyDTByStringType() As DataTable
            Dim dt_Rtn As New DataTable

            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtNo", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("OldmmtNo", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtSubject", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtContent", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtCateCode", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtMode", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtCreateUser", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtCreateDTime", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtModifyUser", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtModifyDTime", DataColumnDataType.TypeString))
            dt_Rtn.Columns.Add(GetNewDataColumnObj("mmtAliasName", DataColumnDataType.TypeString))

            dt_Rtn.TableName = TableName

            Return dt_Rtn
        End Function

        ''' <summary>
        ''' Returns only key values, limited by the optional filter, where-text and order. When no
        ''' transaction is supplied the connection is closed before returning.
        ''' </summary>
        Shared Function GetPrimaryKeyDataDT(Optional ByVal parMmtNo As Integer = Nothing _
                                            , Optional ByVal parSelectTxt As String = Nothing _
                                            , Optional ByVal parWhereTxt As String = Nothing _
                                            , Optional ByVal parOrderTxt As String = Nothing _
                                            , Optional ByRef parParams As ParameterCollection = Nothing _
                                            , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                            , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                            , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim pa_Col As ParameterCollection = parParams
            Dim sqlCmd As SqlCommand

            If pa_Col Is Nothing Then pa_Col = New ParameterCollection
            If parMmtNo <> Nothing Then pa_Col.Add(TableDBParameter.mmtNo(parMmtNo))

            ' Any select list the caller passes is replaced, so the result always has only the
            ' mmtNo column.
            parSelectTxt = " Select mmtNo"

            Try
                Dim dt_Rtn As DataTable
                Dim strSQL As String = GetSelectSql(parMmtNo _
                                           , parSelectTxt _
                                           , parWhereTxt _
                                           , parOrderTxt)

                sqlCmd = DBSQLTool.CreateSqlCommand(strSQL, pa_Col, Nothing, parSqlCn, parSqlTrans)
                dt_Rtn = DBSQLTool.GetDBTable(sqlCmd)
                dt_Rtn.TableName = TableName

                Return dt_Rtn
            Catch ex As Exception
                Throw ex
            Finally
                ' A connection that holds the caller's transaction stays open for the caller.
                If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
            End Try

        End Function

        ''' <summary>
        ''' Builds an unfilled table with a single Int32 column named by TablePKColName.mmtNo. No
        ''' query is run.
        ''' </summary>
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
            Dim dt_Rtn As New DataTable
            Dim pk_Col As DataColumn

            pk_Col = New DataColumn
            pk_Col.ColumnName = TablePKColName.mmtNo
            pk_Col.DataType = System.Type.GetType("System.Int32")

            dt_Rtn.Columns.Add(pk_Col)

            Return dt_Rtn
        End Function

        ''' <summary>
        ''' Computes the next key as one more than the largest mmtNo. Example: with 41 as the
        ''' highest existing number it returns "42"; on an empty table it returns "1". A nonzero
        ''' parMmtNo limits Max to that key, giving parMmtNo + 1 when the row exists.
        ''' </summary>
        Public Shared Function GetNewPKCode(Optional ByVal parMmtNo As Integer = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
            Dim PK_Col As New ParameterCollection
            Dim strSQL As String
            Dim strPKNo As String

            ' As in GetSelectDT, the parameter is added only when GetSelectSql will write the
            ' matching filter.
            If parMmtNo <> 0 Then PK_Col.Add(TableDBParameter.mmtNo(parMmtNo))
            strSQL = " Select Max(mmtNo) As mmtNo"
            Try
                Dim SqlComm As SqlCommand
                SqlComm = DBSQLTool.CreateSqlCommand(GetSelectSql(parMmtNo, strSQL), PK_Col, parSqlCm, parSqlCn, parSqlTrans)
                ' Concatenating with "" turns a missing result into an empty string, which the
                ' next check maps to the first number, 1.
                strPKNo = DBSQLTool.GetDBVal(SqlComm) & ""
                If strPKNo = "" Then
                    strPKNo = "1"
                Else
                    If IsNumeric(strPKNo) Then
                        ' The String plus Integer relies on VB's late conversion: "41" is read as
                        ' a number, 1 is added and the sum is assigned back as text, "42".
                        strPKNo = strPKNo + 1
                    Else
                        strPKNo = strPKNo + 1
                    End If
                End If
                Return strPKNo
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Delegates to GetSelectDT with a fixed select list of two columns, so any parSelectTxt
        ''' argument is ignored.
        ''' </summary>
        Public Shared Function GetSelectDTForDDL(Optional ByVal parMmtNo As Integer = Nothing _
                                    , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    , Optional ByRef parParams As ParameterCollection = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim strSQLSelText As String
            ' LTrim turns the integer key into text on the server. With the default "Order By 1",
            ' rows then sort as strings, so key 10 comes before key 9.
            strSQLSelText = " Select LTrim(mmtNo), mmtSubject"
            Try
                Return GetSelectDT(parMmtNo, strSQLSelText, parWhereTxt, parOrderTxt _
                                    , parParams, parSqlCm, parSqlCn, parSqlTrans)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Saves the rows of parDT to the table named by parDT.TableName, using the statement kind
        ''' given by parSqlDMLType. Commits, rolls back and closes only when it opened the
        ''' transaction itself.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable _
                                        , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing)
            Dim blnOpenTrans As Boolean

            ' A Nothing table is silently skipped: no connection is checked and nothing is
            ' written.
            If parDT Is Nothing = False Then
                ' Only the connection and transaction are prepared here, because SqlDmlPreparation
                ' builds its own statements from the table.
                blnOpenTrans = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)
                Try
                    Dim SqlPre As New SqlDmlPreparation

                    With SqlPre
                        .DataSource = parDT
                        .SqlCn = parSqlCn
                        .SqlTrans = parSqlTrans
                        .SetSqlDMLType = parSqlDMLType
                        ' The target comes from the DataTable rather than from the TableName
                        ' property, so tables from GetSelectDT and GetEmptyDT already carry the
                        ' right name.
                        .TableName = parDT.TableName
                        .UpdateData()
                    End With

                    If blnOpenTrans = True Then parSqlTrans.Commit()
                Catch ex As Exception
                    If blnOpenTrans = True Then parSqlTrans.Rollback()
                    Throw ex
                Finally
                    ' The connection is closed before the transaction object is disposed. Both
                    ' steps happen only when this call created them.
                    If blnOpenTrans = True Then
                        DBSQLTool.CloseCn(parSqlCn)
                        parSqlTrans.Dispose()
                    End If
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Saves every table of parDS in turn with the same DML type. parDS must not be Nothing,
        ''' because the loop reads its Tables before anything is written.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet _
                                        , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing)
            Dim blnOpenTrans As Boolean
            Dim dt As DataTable

            ' Prepared once for the whole DataSet, so each table's save below runs on this one
            ' connection and transaction.
            blnOpenTrans = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)

            Try

                ' Each table is routed by its own TableName, so one DataSet may hold tables bound
                ' for different targets.
                For Each dt In parDS.Tables

                    AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)

                Next

                ' The commit comes only after the loop, so an exception in any table reaches the
                ' Catch and rolls back a transaction opened here before anything is committed.
                If blnOpenTrans = True Then parSqlTrans.Commit()
            Catch ex As Exception
                If blnOpenTrans = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If blnOpenTrans = True Then
                    DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub

    End Class

End Namespace
