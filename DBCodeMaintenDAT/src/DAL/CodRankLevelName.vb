' Provides data access for the CodRankLevelName table. Shared functions build parameterized
' Delete, Update, Insert and Select text, and wrapper methods bind values through the DataModule
' parameter builders, run that text and return "Y" or a DataTable. Write wrappers take an optional
' command, connection and transaction by reference. When CheckConnection reports that the method
' set up its own transaction, the method commits or rolls back and releases the objects itself;
' otherwise the caller keeps ownership, so several calls can share one transaction. The
' Select-based readers name their tables from TableName, and the AutoUpdateDataToDBSrv overloads
' pass that name on when writing DataTable or DataSet changes back.
Imports DB.CodeMainten.DAT.DataModule
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyAutoUpdateDBData
Imports MyDataTableTool

Namespace DAL
    ''' <summary>
    ''' Holds only Shared members: the SQL builders return text with named placeholders, and the
    ''' data methods below pair that text with a ParameterCollection whose entries fill those
    ''' placeholders.
    ''' </summary>
    Public Class CodRankLevelName
        '------刪除SQL指令的函數---------
        Public Shared Function GetDeleteSql() As String
            ' Removes the rows whose key ralCode equals @parralCode; Where 1=1 keeps the same
            ' And-chaining shape the other builders use, and DeleteData binds the only parameter.
            Dim strSql As String = " Delete From  CodRankLevelName" & vbCrLf & _
                                   " Where 1=1 " & vbCrLf & _
                                   " And ralCode = @parralCode" & vbCrLf & _
                                   "; "

            Return strSql
        End Function
        '------------------------------

        '------修改SQL指令的函數---------
        Public Shared Function GetEditSql() As String
            ' The Set list assigns every column, including the key itself, so an update can rename
            ' a record: the row is located by @parOldralCode and ralCode is then written from
            ' @parralCode. For example, changing code A01 to A02 means @parOldralCode = A01 and
            ' @parralCode = A02; when both are equal the key stays as it is.
            Dim strSql As String = " Update CodRankLevelName" & _
                                   " Set " & vbCrLf & _
                                   "               "


            strSql = strSql & "ralCode"
            strSql = strSql & " = @parralCode"
            strSql = strSql & ", ralName"
            strSql = strSql & " = @parralName " & vbCrLf

            strSql = strSql & ", ralAliasNo"
            strSql = strSql & " = @parralAliasNo"
            strSql = strSql & ", ralAliasName"
            strSql = strSql & " = @parralAliasName " & vbCrLf

            strSql = strSql & ", ralLevel"
            strSql = strSql & " = @parralLevel"
            strSql = strSql & ", ralCreateDate"
            strSql = strSql & " = @parralCreateDate " & vbCrLf

            strSql = strSql & ", ralStopFlag"
            strSql = strSql & " = @parralStopFlag"
            strSql = strSql & ", ralStopDate"
            strSql = strSql & " = @parralStopDate"
            strSql = strSql & ", ralOrderNo"
            strSql = strSql & " = @parralOrderNo " & vbCrLf

            ' Matching uses the old key only; UpdateData fills @parOldralCode with the current
            ' code when no old code is given, so a plain edit still finds its row.
            strSql = strSql & "                    Where 1=1 " & vbCrLf & _
                                   "                And ralCode" & _
                                   " = @parOldralCode" & vbCrLf

            Return strSql
        End Function
        '------------------------------

        '------新增SQL指令的函數---------
        Public Shared Function GetInsertSql() As String
            ' The column list and the Values list are built in the same order, nine entries each,
            ' so the nth column receives the nth placeholder; adding a column means adding it to
            ' both halves at the same position and binding a matching parameter in InsertData.
            Dim strSql As String = " Insert Into CodRankLevelName ( " & vbCrLf & _
                                  "ralCode"
            strSql = strSql & " , ralName"
            strSql = strSql & " , ralAliasNo" & vbCrLf

            strSql = strSql & " , ralAliasName"
            strSql = strSql & " , ralLevel"
            strSql = strSql & " , ralCreateDate" & vbCrLf

            strSql = strSql & " , ralStopFlag"
            strSql = strSql & " , ralStopDate"
            strSql = strSql & " , ralOrderNo" & vbCrLf

            strSql = strSql & "                                  ) Values (" & vbCrLf

            ' SqlClient binds placeholders by name, so each one must match the name of a parameter
            ' object that InsertData adds; an unmatched name makes the statement fail when it
            ' runs.
            strSql = strSql & "@parralCode"
            strSql = strSql & " , @parralName"
            strSql = strSql & " , @parralAliasNo" & vbCrLf

            strSql = strSql & " , @parralAliasName"
            strSql = strSql & " , @parralLevel"
            strSql = strSql & " , @parralCreateDate" & vbCrLf

            strSql = strSql & " , @parralStopFlag"
            strSql = strSql & " , @parralStopDate"
            strSql = strSql & " , @parralOrderNo" & vbCrLf

            strSql = strSql & "                            )"

            Return strSql
        End Function
        '------------------------------

        '-----查詢SQL指令的函數----------
        Public Shared Function GetSelectSql(Optional ByVal parralCode As String = Nothing,
                                            Optional ByVal parSelectTxt As String = Nothing,
                                            Optional ByVal parWhereTxt As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing) As String
            ' Builds the query in four slots: select list, the fixed From and Where 1=1, optional
            ' key and extra filters, then Order By. Tracing GetSelectSql("A01") gives roughly "
            ' Select * From CodRankLevelName Where 1=1 And ralCode = @parralCode Order By 1"; the
            ' value for @parralCode is not placed in the text and must be bound by the caller.
            Dim strSql As String

            ' In VB, comparing a String with Nothing through <> treats Nothing as "", so an empty
            ' string counts as absent here and in the checks below; passing "" still yields Select
            ' *.
            If parSelectTxt <> Nothing Then
                strSql = parSelectTxt
            Else
                strSql = " Select * "
            End If
            strSql = strSql & " " & _
                            " From  CodRankLevelName" & vbCrLf & _
                            "                                Where 1=1 " & vbCrLf
            ' Only the placeholder is added; a caller that passes parralCode must also bind a
            ' ralCode parameter, as GetSelectDT does, or SQL Server rejects the undeclared
            ' variable.
            If parralCode <> Nothing Then
                strSql = strSql & " And ralCode = " & _
                         " @parralCode"
            End If
            ' parWhereTxt is appended verbatim with no separator, right after the Where line break
            ' or directly after "@parralCode", so it needs its own leading space and And, as in
            ' GetEmptyDT's " And 1=2 ".
            If parWhereTxt <> Nothing Then
                strSql = strSql & parWhereTxt
            End If
            ' Without order text the query sorts by "1", the first column of the select list,
            ' which keeps the Order By clause valid for any select text.
            strSql = strSql & "  Order By  "
            If parOrderTxt <> Nothing Then
                strSql = strSql & parOrderTxt
            Else
                strSql = strSql & "  1  "
            End If
            Return strSql
        End Function
        '------------------------------

        Public Shared ReadOnly Property TableName() As String
            Get
                ' Names the DataTables the readers return; AutoUpdateDataToDBSrv hands
                ' DataTable.TableName to SqlDmlPreparation, so this value ties a fetched table
                ' back to its database table.
                Return "codRankLevelName"
            End Get
        End Property

        '-----更新資料到資料庫------
        Public Shared Function UpdateData(
                                 ByVal parRalCode As String,
                                        Optional ByVal parRalName As String = Nothing,
                                        Optional ByVal parRalAliasNo As String = Nothing,
                                        Optional ByVal parRalAliasName As String = Nothing,
                                        Optional ByVal parRalLevel As Integer = Nothing,
                                        Optional ByVal parRalCreateDate As String = Nothing,
                                        Optional ByVal parRalStopFlag As String = Nothing,
                                        Optional ByVal parRalStopDate As String = Nothing,
                                        Optional ByVal parRalOrderNo As Integer = Nothing,
                                        Optional ByVal parOldRalCode As String = Nothing,
                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                            Optional ByRef parSqlTrans As SqlTransaction = Nothing
                        ) As String

            ' Set by CheckConnection; a True result is treated as this method owning the
            ' transaction, so only then does it commit, roll back and release the command and
            ' connection.
            Dim blnMyTrans As Boolean

            ' Every column is bound even when its optional argument was left out, and the Update
            ' writes every column, so callers pass all current values, not only changed ones; an
            ' omitted Integer such as ralLevel reaches its builder as 0.
            Dim inParams As New ParameterCollection
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            ' IIf picks the old code when one is given and non-empty, otherwise the new code, so
            ' the Where clause matches either the record being renamed or, for a plain edit, the
            ' record itself.
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.OldralCode(IIf(parOldRalCode <> Nothing, parOldRalCode, parRalCode)))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralName(parRalName))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralAliasNo(parRalAliasNo))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralAliasName(parRalAliasName))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralLevel(parRalLevel))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCreateDate(parRalCreateDate))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralStopFlag(parRalStopFlag))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralStopDate(parRalStopDate))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralOrderNo(parRalOrderNo))
            ' CheckConnection receives the ByRef command, transaction and connection plus the
            ' parameters and the Update text; afterwards parSqlCm is the command that runs, and
            ' the Boolean result decides who finishes the transaction.
            blnMyTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, inParams, CodRankLevelName.GetEditSql)

            Try

                ' The value returned by execution is discarded; "Y" is the answer once execution
                ' completes without an exception.
                GetDBVal(parSqlCm)
                If blnMyTrans = True Then
                    parSqlTrans.Commit()
                End If
                Return "Y"
            Catch ex As Exception
                ' On failure a self-owned transaction is rolled back before the exception is
                ' rethrown; a caller's transaction is left for the caller to roll back.
                If blnMyTrans = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Runs on success and failure alike but only releases objects this method set up;
                ' caller-supplied command and connection stay open so the caller can keep working
                ' in the same transaction.
                If blnMyTrans = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try

        End Function
        ''' <summary>
        ''' Follows the same ownership pattern as UpdateData but binds no old-key parameter, since
        ''' the Insert text has no Where clause; server errors surface as the rethrown exception
        ''' after any self-owned rollback.
        ''' </summary>
        Public Shared Function InsertData(
                                 ByVal parRalCode As String,
                                        Optional ByVal parRalName As String = Nothing,
                                        Optional ByVal parRalAliasNo As String = Nothing,
                                        Optional ByVal parRalAliasName As String = Nothing,
                                        Optional ByVal parRalLevel As Integer = Nothing,
                                        Optional ByVal parRalCreateDate As String = Nothing,
                                        Optional ByVal parRalStopFlag As String = Nothing,
                                        Optional ByVal parRalStopDate As String = Nothing,
                                        Optional ByVal parRalOrderNo As Integer = Nothing,
                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                            Optional ByRef parSqlTrans As SqlTransaction = Nothing
                        ) As String

            Dim blnMyTrans As Boolean

            Dim inParams As New ParameterCollection
            ' The parameters bound here must cover every placeholder in GetInsertSql; omitted
            ' optional strings arrive as Nothing and omitted Integers as 0.
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralName(parRalName))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralAliasNo(parRalAliasNo))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralAliasName(parRalAliasName))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralLevel(parRalLevel))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCreateDate(parRalCreateDate))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralStopFlag(parRalStopFlag))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralStopDate(parRalStopDate))
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralOrderNo(parRalOrderNo))
            blnMyTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, inParams, CodRankLevelName.GetInsertSql)

            Try
                GetDBVal(parSqlCm)
                If blnMyTrans = True Then
                    parSqlTrans.Commit()
                End If
                Return "Y"
            Catch ex As Exception
                If blnMyTrans = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blnMyTrans = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try

        End Function
        '-------------------------------------
        '------------刪除資料庫資料-------------
        Public Shared Function DeleteData(
                                    ByVal parRalCode As String,
                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                            Optional ByRef parSqlTrans As SqlTransaction = Nothing
                            )
            ' The function has no As clause, so its result is typed Object; it still returns the
            ' string "Y" on success, like the other write methods.
            Dim blnMyTrans As Boolean

            Dim inParams As New ParameterCollection
            inParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            ' Only the key is bound, matching the single @parralCode placeholder in GetDeleteSql.
            blnMyTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, inParams, CodRankLevelName.GetDeleteSql)

            Try
                GetDBVal(parSqlCm)
                If blnMyTrans = True Then
                    parSqlTrans.Commit()
                End If
                Return "Y"
            Catch ex As Exception
                If blnMyTrans = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blnMyTrans = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try

        End Function
        '---------------------------------------
        '--------傳入參數回傳DataTable結果---------

        Public Shared Function GetSelectData(Optional ByVal parRalCode As String = Nothing,
                                            Optional ByVal parSelectTxt As String = Nothing,
                                            Optional ByVal parWhereTxt As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing,
                               Optional ByRef parParams As ParameterCollection = Nothing,
                               Optional ByRef parSqlCm As SqlCommand = Nothing,
                               Optional ByRef parSqlCn As SqlConnection = Nothing,
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing
                               ) As DataTable

            ' The key parameter is added only when a code is given, under the same test
            ' GetSelectSql uses to add the @parralCode condition, so the text and the parameters
            ' agree.
            Dim objParams As New ParameterCollection
            If parRalCode <> Nothing Then
                objParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            End If
            ' A caller-supplied connection or transaction makes the query run on those objects and
            ' keeps the Finally block from closing them; with neither, the command is created from
            ' the text and parameters alone.
            Dim blnCallerCn As Boolean = parSqlCn IsNot Nothing OrElse parSqlTrans IsNot Nothing

            Try
                Dim dt As DataTable
                Dim strSql As String

                strSql = CodRankLevelName.GetSelectSql(parRalCode, parSelectTxt, parWhereTxt, parOrderTxt)
                If blnCallerCn Then
                    dt = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, objParams, parSqlCm, parSqlCn, parSqlTrans))
                Else
                    dt = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, objParams))
                End If

                ' Naming the result lets it go straight to AutoUpdateDataToDBSrv, which takes the
                ' target table from DataTable.TableName.
                dt.TableName = TableName
                Return dt
            Catch ex As Exception
                Throw ex
            Finally
                ' Closing is skipped whenever the caller supplied a connection or transaction, so
                ' the caller's open connection survives the read.
                If Not blnCallerCn Then
                    DBSQLTool.CloseCn(parSqlCn)
                End If
            End Try

        End Function

        ''' <summary>
        ''' Takes the same steps as GetSelectData: bind the key only when given, build the text
        ''' through GetSelectSql, run on the caller's connection when one is supplied, and name the
        ''' table. GetEmptyDT and GetSelectDataForDDL call this one.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parRalCode As String = Nothing,
                                            Optional ByVal parSelectTxt As String = Nothing,
                                            Optional ByVal parWhereTxt As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing,
                               Optional ByRef parParams As ParameterCollection = Nothing,
                               Optional ByRef parSqlCm As SqlCommand = Nothing,
                               Optional ByRef parSqlCn As SqlConnection = Nothing,
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing
                               ) As DataTable

            Dim objParams As New ParameterCollection
            If parRalCode <> Nothing Then
                objParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            End If
            Dim blnCallerCn As Boolean = parSqlCn IsNot Nothing OrElse parSqlTrans IsNot Nothing

            Try
                Dim dt As DataTable
                Dim strSql As String

                strSql = CodRankLevelName.GetSelectSql(parRalCode, parSelectTxt, parWhereTxt, parOrderTxt)
                If blnCallerCn Then
                    dt = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, objParams, parSqlCm, parSqlCn, parSqlTrans))
                Else
                    dt = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, objParams))
                End If

                dt.TableName = TableName

                Return dt
            Catch ex As Exception
                Throw ex
            Finally
                If Not blnCallerCn Then
                    DBSQLTool.CloseCn(parSqlCn)
                End If
            End Try

        End Function
        '---------------------------------------
        Public Shared Function GetEmptyDT() As DataTable
            ' Appending " And 1=2 " makes the Where clause false for every row, so the query
            ' returns no data but still brings back the full Select * column set and types from
            ' the server, a blank table ready to fill and save.
            Dim strAddWhere As String
            strAddWhere = " And 1=2 "
            ' The two skipped arguments leave parRalCode and parSelectTxt as Nothing, giving
            ' roughly " Select * From CodRankLevelName Where 1=1 And 1=2 Order By 1".
            Return GetSelectDT(, , strAddWhere)
        End Function
        Public Shared Function GetEmptyDTByStringType() As DataTable
            ' Builds the schema locally without a query. Every column, including an extra
            ' OldralCode column that mirrors the old-key argument of UpdateData, is typed String,
            ' so ralLevel and ralOrderNo hold text and need converting before they go to
            ' UpdateData or InsertData.
            Dim dt As New DataTable
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralCode",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldralCode",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralName",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralAliasNo",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralAliasName",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralLevel",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralCreateDate",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralStopFlag",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralStopDate",
                        DataColumnTool.DataColumnDataType.TypeString))
            dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("ralOrderNo",
                        DataColumnTool.DataColumnDataType.TypeString))

            dt.TableName = TableName
            Return dt
        End Function
        '--------------------------------
        Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parRalCode As String = Nothing,
                                            Optional ByVal parSelectTxt As String = Nothing,
                                            Optional ByVal parWhereTxt As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing,
                               Optional ByRef parParams As ParameterCollection = Nothing,
                               Optional ByRef parSqlCm As SqlCommand = Nothing,
                               Optional ByRef parSqlCn As SqlConnection = Nothing,
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing
                               ) As DataTable

            ' Works like GetSelectDT but fixes the select list to ralCode alone; parSelectTxt is
            ' not used, so the result has that one column whatever is passed.
            Dim objParams As New ParameterCollection
            If parRalCode <> Nothing Then
                objParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            End If
            Dim strSelectTxt As String = " Select ralCode"
            Dim blnCallerCn As Boolean = parSqlCn IsNot Nothing OrElse parSqlTrans IsNot Nothing
            Try
                Dim dt As DataTable
                Dim strSql As String

                strSql = CodRankLevelName.GetSelectSql(parRalCode, strSelectTxt, parWhereTxt, parOrderTxt)
                If blnCallerCn Then
                    dt = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, objParams, parSqlCm, parSqlCn, parSqlTrans))
                Else
                    dt = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, objParams))
                End If

                dt.TableName = TableName
                Return dt
            Catch ex As Exception
                Throw ex
            Finally
                If Not blnCallerCn Then
                    DBSQLTool.CloseCn(parSqlCn)
                End If
            End Try

        End Function
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
            ' Builds a one-column String table whose column name comes from the DataModule
            ' key-name list, shaped like GetPrimaryKeyDataDT's result but with no rows and no
            ' TableName set.
            Dim dt As New DataTable
            Dim dc As DataColumn

            ''------以下為主鍵欄位
            dc = New DataColumn
            dc.ColumnName = DataModule.codRankLevelName.TablePKColName.ralCode
            dc.DataType = Type.GetType("System.String")
            dt.Columns.Add(dc)
            '---------------------------
            Return dt

        End Function


        Public Shared Function GetMaxPKCode(Optional ByVal parRalCode As String = Nothing,
                                            Optional ByRef parSqlCm As SqlCommand = Nothing,
                                            Optional ByRef parSqlCn As SqlConnection = Nothing,
                                            Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                            ) As String
            ' Proposes the next key by taking the largest existing ralCode and adding one.
            Dim objParams As New ParameterCollection
            Dim strSelectTxt As String
            If parRalCode <> Nothing Then
                objParams.Add(DataModule.codRankLevelName.TableDBParameter.ralCode(parRalCode))
            End If
            ' Left-padding every code to 40 characters with zeros makes the string Max follow
            ' numeric size: "9" and "10" become 39 zeros plus 9 and 38 zeros plus 10, and the
            ' second wins, where a plain text comparison would pick "9". Right keeps only the last
            ' 40 characters, so longer codes lose their leading characters.
            strSelectTxt = " Select Max(Right(Replicate('0', 40) + RTrim(ralCode), 40)) As ralCode"
            Try
                Dim objSqlCm As SqlCommand
                Dim strResult As String
                ' GetSelectSql receives the Max expression as its select list and, when parRalCode
                ' is given, the key filter, so the maximum is then taken only over rows with that
                ' exact code.
                objSqlCm = DBSQLTool.CreateSqlCommand(GetSelectSql(parRalCode, strSelectTxt), objParams, parSqlCm, parSqlCn, parSqlTrans)
                ' Concatenating with "" turns the fetched value into a String so the empty check
                ' below can test it.
                strResult = DBSQLTool.GetDBVal(objSqlCm) & ""
                ' An empty result, as from a table with no rows, starts numbering at "1".
                If strResult = "" Then
                    strResult = "1"
                Else
                    ' CDbl drops the padding zeros and the addition yields a number that is stored
                    ' back into the String variable: a maximum of 38 zeros followed by "41"
                    ' becomes 41 + 1 = 42 and is returned as "42", so leading zeros in existing
                    ' codes are not carried over.
                    If IsNumeric(strResult) Then
                        strResult = CDbl(strResult) + 1
                    Else
                        strResult = CDbl(strResult) + 1
                    End If
                End If
                Return strResult
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        Public Shared Function GetSelectDataForDDL(Optional ByVal parRalCode As String = Nothing,
                                            Optional ByVal parSelectTxt As String = Nothing,
                                            Optional ByVal parWhereTxt As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing,
                               Optional ByRef parParams As ParameterCollection = Nothing,
                               Optional ByRef parSqlCm As SqlCommand = Nothing,
                               Optional ByRef parSqlCn As SqlConnection = Nothing,
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing
                               ) As DataTable
            ' Fixes the select list to ralCode and ralName and ignores the caller's parSelectTxt;
            ' filters, order and the connection arguments pass through unchanged to GetSelectDT.
            Dim strSelectTxt As String

            strSelectTxt = " Select ralCode, ralName "
            Try
                ' The skipped argument leaves GetSelectDT's parParams unset; the connection
                ' objects are passed on, so an open caller connection is reused and left open.
                Return GetSelectDT(parRalCode, strSelectTxt, parWhereTxt, parOrderTxt,,
                                   parSqlCm, parSqlCn, parSqlTrans)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        '---------添加自动更新函数-----------
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType,
                                        Optional ByRef parSqlCm As SqlCommand = Nothing,
                                        Optional ByRef parSqlCn As SqlConnection = Nothing,
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                                )

            ' This CheckConnection overload receives only the transaction and connection; a True
            ' result makes this method commit, roll back, close the connection and dispose the
            ' transaction itself.
            Dim blnMyTrans As Boolean
            blnMyTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

            Try
                ' SqlDmlPreparation receives the rows, the connection and transaction, the kind of
                ' DML to apply and the target name taken from parDT.TableName, so the table must
                ' carry the database table's name, as the readers in this class set it.
                Dim sqlDmlPre As New SqlDmlPreparation
                With sqlDmlPre
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    .TableName = parDT.TableName
                    .UpdateData()
                End With

                ' Commit happens only after UpdateData returns without an exception; a failure
                ' rolls back a self-owned transaction before rethrowing.
                If blnMyTrans Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception
                If blnMyTrans Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blnMyTrans Then
                    DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try

        End Sub

        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType,
                                    Optional ByRef parSqlCm As SqlCommand = Nothing,
                                    Optional ByRef parSqlCn As SqlConnection = Nothing,
                                    Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                    )

            Dim blnMyTrans As Boolean
            ' Sets up the connection once, then passes the same connection and transaction
            ' variables into each per-table call, so all tables are written through them; each
            ' table's own TableName picks its target, so every table in the set needs a database
            ' table's name.
            blnMyTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

            Try
                Dim objDt As DataTable
                ' Tables are processed in the DataSet's order; a failure on one table stops the
                ' loop and, when this method owns the transaction, rolls it back before
                ' rethrowing.
                For Each objDt In parDS.Tables
                    AutoUpdateDataToDBSrv(objDt, parSqlDMLType,,
                                      parSqlCn, parSqlTrans)
                Next

                If blnMyTrans Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception
                If blnMyTrans Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Closes the connection and disposes the transaction only when this method set
                ' them up, leaving a caller's objects open.
                If blnMyTrans Then
                    DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try

        End Sub


    End Class
End Namespace
