' Reads and writes the ficSubsidyMemo table, whose rows are keyed by memoYear and memoNo. Shared
' functions return parameterised SQL text, and the data methods pair that text with a
' ParameterCollection built through TableDBParameter, then run it through MyDBTools.DBSQLTool.
' Insert, update and delete go through CheckConnection, whose Boolean result decides whether the
' method commits, rolls back and releases resources itself or leaves that to a caller who supplied
' the command, connection and transaction. Reads build a SELECT with GetSelectSql and name the
' returned DataTable after the table, and an optional Int32 key left at Nothing is 0, which the
' key filters treat as not given. GetMaxPKCode derives the next key as a maximum plus one, and the
' AutoUpdateDataToDBSrv overloads hand whole DataTables or DataSets to MyAutoUpdateDBData.
Imports MyDBTools.DBBaseTool
Imports DB.BeltaLor.DAT.DataModule.ficSubsidyMemo

Namespace DAL
    Public Class ficSubsidyMemo
        ''' <summary>
        ''' Deletes the row matching both key parameters; "Where 1=1" lets every condition begin
        ''' with And, and DeleteData supplies the two parameters through TableDBParameter.
        ''' </summary>
        Public Shared Function GetDeleteSql() As String
            Dim strSql As String
            strSql = " Delete From  ficSubsidyMemo
 Where 1=1 
 And memoYear = @parmemoYear
 And memoNo = @parmemoNo
; "
            Return strSql
        End Function

        Public Shared Function GetEditSql() As String
            Dim strSql As String

            strSql = " Update ficSubsidyMemo Set 
               memoYear = @parmemoYear, memoNo = @parmemoNo 
, Memo = @parMemo, memoAliasNo = @parmemoAliasNo 
, memoShareFlag = @parmemoShareFlag, memoDelFlag = @parmemoDelFlag 
, memoEditFlag = @parmemoEditFlag, memoShowFlag = @parmemoShowFlag 
                    Where 1=1 
                And memoYear = @parOldmemoYear
                And memoNo = @parOldmemoNo
"

            Return strSql
        End Function
        ''' <summary>
        ''' Inserts all eight columns in the same order as the placeholders; no key is generated
        ''' here, so the caller supplies memoYear and memoNo, for example from GetMaxPKCode.
        ''' </summary>
        Public Shared Function GetInsertSql() As String
            Dim strSql As String
            strSql = " Insert Into ficSubsidyMemo ( 
memoYear , memoNo , Memo
 , memoAliasNo , memoShareFlag , memoDelFlag
 , memoEditFlag , memoShowFlag                       
                                  ) Values (
@parmemoYear , @parmemoNo , @parMemo
 , @parmemoAliasNo , @parmemoShareFlag , @parmemoDelFlag
 , @parmemoEditFlag , @parmemoShowFlag                       
                            )"

            Return strSql
        End Function
        ''' <summary>
        ''' Builds the SELECT text piece by piece; with the default arguments it selects every row
        ''' of the table ordered by the first column.
        ''' </summary>
        Public Shared Function GetSelectSql(Optional ByVal parmemoYear As Int32 = Nothing, _
                                            Optional ByVal parmemoNo As Int32 = Nothing, _
                                            Optional ByVal parSelectTxt As String = Nothing, _
                                            Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing) As String
            Dim strSql As String
            ' Visual Basic compares a string with Nothing as if Nothing were "", so both an
            ' omitted argument and "" fall back to " Select * ".
            If (parSelectTxt <> Nothing) Then
                strSql = parSelectTxt
            Else
                strSql = " Select * "
            End If

            strSql = strSql & "  From  ficSubsidyMemo
                                Where 1=1 
"

            ' Int32 Nothing is 0, so "> Nothing" means a positive key; 0 or a negative value adds
            ' no clause.
            If parmemoYear > Nothing Then
                strSql = strSql & " And memoYear =  @parmemoYear"
            End If
            If parmemoNo > Nothing Then
                strSql = strSql & " And memoNo =  @parmemoNo"
            End If
            ' parWhereTxt is appended as is, with no space or And added, so it must start with a
            ' space and And, as GetEmptyDT's " And 1=2 " does.
            If (parWhereTxt <> Nothing) Then
                strSql = strSql & parWhereTxt
            End If

            ' parOrderTxt follows "Order By" directly, so it holds only the column list; without
            ' it "1" sorts by the first selected column. Example: GetSelectSql(5) gives " Select *
            ' From ficSubsidyMemo Where 1=1 And memoYear = @parmemoYear  Order By 1 ".
            strSql = strSql & "  Order By  "
            If (parOrderTxt <> Nothing) Then
                strSql = strSql & parOrderTxt
            Else
                strSql = strSql & "  1  "

            End If
            Return strSql
        End Function

        ''' <summary>
        ''' Assigned to every DataTable the select methods return; AutoUpdateDataToDBSrv takes its
        ''' target from parDT.TableName, so tables named this way point back at this table.
        ''' </summary>
        Public Shared ReadOnly Property TableName As String
            Get
                Return "ficSubsidyMemo"
            End Get
        End Property

        ''' <summary>
        ''' Writes one row through GetEditSql and returns "Y" on success; any failure is rethrown,
        ''' so "Y" is the only value it returns.
        ''' </summary>
        Public Shared Function UpdateData(ByVal parMemoYear As Int32, _
                                                  ByVal parMemoNo As Int32, _
                                   Optional ByVal parMemo As String = Nothing, _
                                   Optional ByVal parMemoAliasNo As Int32 = Nothing, _
                                   Optional ByVal parMemoShareFlag As String = Nothing, _
                                   Optional ByVal parMemoDelFlag As String = Nothing, _
                                   Optional ByVal parMemoEditFlag As String = Nothing, _
                                   Optional ByVal parMemoShowFlag As String = Nothing, _
                       Optional ByVal parOldMemoYear As Int32 = Nothing, _
                   Optional ByVal parOldMemoNo As Int32 = Nothing, _
                   Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
            Dim pblnCheckOpen As Boolean
            Dim pCollParamForUpdate As New ParameterCollection()
            pCollParamForUpdate.Add(TableDBParameter.memoYear(parMemoYear))
            ' An old key left at 0 defaults to the new one: parMemoYear 5 and parMemoNo 7 with no
            ' old values update row (5, 7) in place, while parMemoNo 9 with parOldMemoNo 7
            ' renumbers row 7 to 9.
            pCollParamForUpdate.Add(TableDBParameter.OldmemoYear(IIf(parOldMemoYear <> Nothing, parOldMemoYear, parMemoYear)))
            pCollParamForUpdate.Add(TableDBParameter.memoNo(parMemoNo))
            pCollParamForUpdate.Add(TableDBParameter.OldmemoNo(IIf(parOldMemoNo <> Nothing, parOldMemoNo, parMemoNo)))
            ' Every column is in the SET list, so omitted optional arguments are still handed to
            ' TableDBParameter, parMemoAliasNo as 0 and the strings as Nothing.
            pCollParamForUpdate.Add(TableDBParameter.Memo(parMemo))
            pCollParamForUpdate.Add(TableDBParameter.memoAliasNo(parMemoAliasNo))
            pCollParamForUpdate.Add(TableDBParameter.memoShareFlag(parMemoShareFlag))
            pCollParamForUpdate.Add(TableDBParameter.memoDelFlag(parMemoDelFlag))
            pCollParamForUpdate.Add(TableDBParameter.memoEditFlag(parMemoEditFlag))
            pCollParamForUpdate.Add(TableDBParameter.memoShowFlag(parMemoShowFlag))
            ' CheckConnection receives the command, transaction and connection by reference along
            ' with the parameters and the update SQL; a True result marks the transaction as this
            ' method's own.
            pblnCheckOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pCollParamForUpdate, GetEditSql)
            Try
                ' GetDBVal executes the statement; its return value is not used here.
                MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
                ' Commits only an owned transaction; with a caller's transaction the commit stays
                ' with the caller, so several writes can succeed or fail together.
                If pblnCheckOpen Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                ' Rollback follows the same ownership rule, and the exception is rethrown so the
                ' caller still sees the failure.
                If pblnCheckOpen Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' Only owned resources are released; a caller's command and connection are left
                ' open for further calls.
                If pblnCheckOpen Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function
        ''' <summary>
        ''' Same ownership pattern as UpdateData but with GetInsertSql and no old-key parameters;
        ''' returns "Y" or throws.
        ''' </summary>
        Public Shared Function InsertData(ByVal parMemoYear As Int32, _
                                   ByVal parMemoNo As Int32, _
                          Optional ByVal parMemo As String = Nothing, _
                          Optional ByVal parMemoAliasNo As Int32 = Nothing, _
                          Optional ByVal parMemoShareFlag As String = Nothing, _
                          Optional ByVal parMemoDelFlag As String = Nothing, _
                          Optional ByVal parMemoEditFlag As String = Nothing, _
                          Optional ByVal parMemoShowFlag As String = Nothing, _
                          Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
            Dim pblnCheckOpen As Boolean
            ' Eight parameters, one for each placeholder in GetInsertSql.
            Dim pCollParamForCreate As New ParameterCollection()
            pCollParamForCreate.Add(TableDBParameter.memoYear(parMemoYear))
            pCollParamForCreate.Add(TableDBParameter.memoNo(parMemoNo))
            pCollParamForCreate.Add(TableDBParameter.Memo(parMemo))
            pCollParamForCreate.Add(TableDBParameter.memoAliasNo(parMemoAliasNo))
            pCollParamForCreate.Add(TableDBParameter.memoShareFlag(parMemoShareFlag))
            pCollParamForCreate.Add(TableDBParameter.memoDelFlag(parMemoDelFlag))
            pCollParamForCreate.Add(TableDBParameter.memoEditFlag(parMemoEditFlag))
            pCollParamForCreate.Add(TableDBParameter.memoShowFlag(parMemoShowFlag))
            pblnCheckOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pCollParamForCreate, GetInsertSql)
            Try
                MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
                If pblnCheckOpen Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If pblnCheckOpen Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If pblnCheckOpen Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Declared without a return type, so it returns an Object holding "Y" on success; failures
        ''' are rethrown after an owned transaction is rolled back.
        ''' </summary>
        Public Shared Function DeleteData(ByVal parMemoYear As Int32, _
                                   ByVal parMemoNo As Int32, _
                          Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                          Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                          Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
            Dim pblnCheckOpen As Boolean
            ' Only the two key parameters are needed, matching the Where clause of GetDeleteSql.
            Dim pCollParamForDelete As New ParameterCollection()
            pCollParamForDelete.Add(TableDBParameter.memoYear(parMemoYear))
            pCollParamForDelete.Add(TableDBParameter.memoNo(parMemoNo))
            pblnCheckOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pCollParamForDelete, GetDeleteSql)
            Try
                MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
                If pblnCheckOpen Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If pblnCheckOpen Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If pblnCheckOpen Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Runs the SELECT from GetSelectSql with the given filters and returns the rows as a
        ''' DataTable named after the table.
        ''' </summary>
        Public Shared Function GetSelectData(Optional ByVal parMemoYear As Int32 = Nothing, _
                                             Optional ByVal parMemoNo As Int32 = Nothing, _
                                                 Optional ByVal parSelectTxt As String = Nothing, _
                                                 Optional ByVal parWhereTxt As String = Nothing, _
                                                 Optional ByVal parOrderTxt As String = Nothing, _
                                                 Optional ByRef parParams As ParameterCollection = Nothing, _
                                                 Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                                 Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                                 Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            ' A supplied parParams is used itself, not replaced, so the key parameters are added
            ' to the caller's collection; passing one collection to several calls adds them again
            ' each time.
            Dim pCollParam = parParams
            If pCollParam Is Nothing Then
                pCollParam = New ParameterCollection
            End If
            ' Adds a parameter for any key other than 0, while GetSelectSql adds its clause only
            ' above 0; for positive keys the clause and its parameter come together.
            If parMemoYear <> Nothing Then
                pCollParam.Add(TableDBParameter.memoYear(parMemoYear))
            End If
            If parMemoNo <> Nothing Then
                pCollParam.Add(TableDBParameter.memoNo(parMemoNo))
            End If
            ' The connection counts as this method's own only when the caller passed neither a
            ' connection nor a transaction; only then is it closed in Finally.
            Dim pblnOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing
            Try
                Dim pdtResult As DataTable
                Dim pstrSql = GetSelectSql(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt)
                ' The command runs on the caller's command, connection and transaction when given.
                pdtResult = MyDBTools.DBSQLTool.GetDBTable(MyDBTools.DBSQLTool.CreateSqlCommand(pstrSql, pCollParam, parSqlCm, parSqlCn, parSqlTrans))
                ' The table name lets the result be placed in a DataSet and later sent to
                ' AutoUpdateDataToDBSrv, which writes to the table named by TableName.
                pdtResult.TableName = TableName
                Return pdtResult
            Catch ex As Exception
                Throw ex
            Finally
                ' CloseCn receives parSqlCn as it stands after the query has run.
                If pblnOwnCn Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function


        ''' <summary>
        ''' Follows the same steps as GetSelectData; GetEmptyDT and GetSelectDataForDDL build on
        ''' this method.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parMemoYear As Int32 = Nothing, _
                                   Optional ByVal parMemoNo As Int32 = Nothing, _
                              Optional ByVal parSelectTxt As String = Nothing, _
                              Optional ByVal parWhereTxt As String = Nothing, _
                              Optional ByVal parOrderTxt As String = Nothing, _
                              Optional ByRef parParams As ParameterCollection = Nothing, _
                              Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                              Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                              Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            Dim pCollParam = parParams
            If pCollParam Is Nothing Then
                pCollParam = New ParameterCollection
            End If
            If parMemoYear <> Nothing Then
                pCollParam.Add(TableDBParameter.memoYear(parMemoYear))
            End If
            If parMemoNo <> Nothing Then
                pCollParam.Add(TableDBParameter.memoNo(parMemoNo))
            End If
            ' Same ownership rule: the connection is closed here only if neither a connection nor
            ' a transaction came in.
            Dim pblnOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing
            Try
                Dim pdtResult As DataTable
                Dim pstrSql = GetSelectSql(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt)
                pdtResult = MyDBTools.DBSQLTool.GetDBTable(MyDBTools.DBSQLTool.CreateSqlCommand(pstrSql, pCollParam, parSqlCm, parSqlCn, parSqlTrans))
                pdtResult.TableName = TableName
                Return pdtResult
            Catch ex As Exception
                Throw ex
            Finally
                If pblnOwnCn Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function


        Public Shared Function GetEmptyDT() As DataTable
            ' "Where 1=1 And 1=2" matches no row, so the result carries the columns and types from
            ' "Select *" with zero rows, a template for new records.
            Return GetSelectDT(, , , " And 1=2 ")
        End Function


        ''' <summary>
        ''' Builds the schema without a query: every column is a string, and OldmemoYear and
        ''' OldmemoNo sit beside the keys so an edited row can carry its original key, as
        ''' UpdateData's old-key parameters expect.
        ''' </summary>
        Public Shared Function GetEmptyDTByStringType() As DataTable

            Dim pDT As New DataTable
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldmemoYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldmemoNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("Memo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoAliasNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoShareFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoDelFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoEditFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            pDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memoShowFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            ' Naming the table lets AutoUpdateDataToDBSrv find its target from this DataTable.
            pDT.TableName = TableName
            Return pDT
        End Function


        ''' <summary>
        ''' Returns only the key columns of the rows matching the filters; any parSelectTxt passed
        ''' in is overwritten before the query.
        ''' </summary>
        Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parMemoYear As Int32 = Nothing, _
                                    Optional ByVal parMemoNo As Int32 = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing, _
                               Optional ByRef parParams As ParameterCollection = Nothing, _
                               Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                               Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                               Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
            Dim pCollParam = parParams
            If pCollParam Is Nothing Then
                pCollParam = New ParameterCollection
            End If
            If parMemoYear <> Nothing Then
                pCollParam.Add(TableDBParameter.memoYear(parMemoYear))
            End If
            If parMemoNo <> Nothing Then
                pCollParam.Add(TableDBParameter.memoNo(parMemoNo))
            End If
            ' Overwriting the argument fixes the result to exactly memoYear and memoNo, whatever
            ' the caller passed.
            parSelectTxt = " Select memoYear, memoNo"
            Dim pblnOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing
            Try
                Dim pdtResult As DataTable
                Dim pstrSql = GetSelectSql(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt)
                pdtResult = MyDBTools.DBSQLTool.GetDBTable(MyDBTools.DBSQLTool.CreateSqlCommand(pstrSql, pCollParam, parSqlCm, parSqlCn, parSqlTrans))
                pdtResult.TableName = TableName
                Return pdtResult
            Catch ex As Exception
                Throw ex
            Finally
                If pblnOwnCn Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function

        ''' <summary>
        ''' Builds an empty two-column Int32 key table without touching the database; the column
        ''' names come from TablePKColName.
        ''' </summary>
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
            Dim pDT As New DataTable
            Dim pCol As DataColumn
            pCol = New DataColumn()
            pCol.ColumnName = TablePKColName.memoYear
            pCol.DataType = Type.GetType("System.Int32")
            pDT.Columns.Add(pCol)
            pCol = New DataColumn()
            pCol.ColumnName = TablePKColName.memoNo
            pCol.DataType = Type.GetType("System.Int32")
            pDT.Columns.Add(pCol)
            Return pDT
        End Function

        ''' <summary>
        ''' 取得下一個Table主鍵值
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetMaxPKCode(Optional ByVal parMemoYear As Int32 = Nothing, _
                                            Optional ByVal parMemoNo As Int32 = Nothing, _
                                           Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                              Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                              Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

            ' Builds "Select Max(...)" over the key parts not given, filtered by those given, and
            ' returns that maximum plus one as a string.
            Dim pCollParam As New ParameterCollection
            Dim pstrSelectTxt As String
            Dim pstrMaxPKCode As String
            Dim psqlcm As SqlClient.SqlCommand

            If parMemoYear <> Nothing Then
                pCollParam.Add(TableDBParameter.memoYear(parMemoYear))
            End If
            If parMemoNo <> Nothing Then
                pCollParam.Add(TableDBParameter.memoNo(parMemoNo))
            End If

            ' Each key left at 0 becomes a Max column. Example: parMemoYear 5 and parMemoNo 0 give
            ' " Select Max(memoNo) As memoNo", and GetSelectSql adds "And memoYear =
            ' @parmemoYear", so the result is the next memoNo within year 5.
            If parMemoYear = Nothing Then
                ' pstrSelectTxt starts as Nothing, so a comma goes in only before a second Max
                ' column, giving "Max(memoYear) As memoYear, Max(memoNo) As memoNo" when both keys
                ' are 0.
                If pstrSelectTxt <> Nothing Then
                    pstrSelectTxt = pstrSelectTxt & ", "
                End If
                pstrSelectTxt = pstrSelectTxt & "Max(memoYear) As memoYear"
            End If
            If parMemoNo = Nothing Then
                If pstrSelectTxt <> Nothing Then
                    pstrSelectTxt = pstrSelectTxt & ", "
                End If
                pstrSelectTxt = pstrSelectTxt & "Max(memoNo) As memoNo"
            End If
            pstrSelectTxt = " Select " & pstrSelectTxt
            Try
                ' Where and order text are Nothing, so the query ends with the default "Order By
                ' 1".
                psqlcm = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parMemoYear, _
                                                                           parMemoNo, _
                                                                           pstrSelectTxt, _
                                                                           Nothing, _
                                                                           Nothing _
                                                                           ), _
                                                                     pCollParam, _
                                                                     parSqlCm, _
                                                                     parSqlCn, _
                                                                     parSqlTrans)

                ' Appending "" yields a String even when GetDBVal returns no value.
                pstrMaxPKCode = MyDBTools.DBSQLTool.GetDBVal(psqlcm) & ""
                ' An empty result, such as no rows for the given year, starts numbering at 1.
                If pstrMaxPKCode = "" Then
                    pstrMaxPKCode = "1"
                Else
                    ' Visual Basic evaluates a string plus an Integer numerically, so "7" + 1
                    ' gives 8, which is stored back as "8".
                    If IsNumeric(pstrMaxPKCode) Then
                        pstrMaxPKCode = pstrMaxPKCode + 1
                    Else
                        pstrMaxPKCode = pstrMaxPKCode + 1
                    End If
                End If
                Return pstrMaxPKCode
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the two key columns for a drop-down list, passing the filters, parameters and
        ''' connection objects through to GetSelectDT unchanged.
        ''' </summary>
        Public Shared Function GetSelectDataForDDL(Optional ByVal parMemoYear As Int32 = Nothing, _
                                                   Optional ByVal parMemoNo As Int32 = Nothing, _
                                                   Optional ByVal parSelectTxt As String = Nothing, _
                                                   Optional ByVal parWhereTxt As String = Nothing, _
                                                   Optional ByVal parOrderTxt As String = Nothing, _
                                                   Optional ByRef parParams As ParameterCollection = Nothing, _
                                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                    Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

            ' The caller's select text is replaced by the key columns.
            parSelectTxt = " Select memoYear, memoNo"
            Try
                ' GetSelectDT decides whether the connection is closed, by the same ownership rule
                ' as the other select methods.
                Return GetSelectDT(parMemoYear, parMemoNo, parSelectTxt, parWhereTxt, parOrderTxt, _
                                   parParams, parSqlCm, parSqlCn, parSqlTrans)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' 自動更新本類對應資料庫表數據
        '''  將數據庫與XML記錄對應調用類里
        ''' </summary>
        ''' <param name="parDT"></param>
        ''' <param name="parSqlDMLType"></param>
        ''' <param name="parSqlCm"></param>
        ''' <param name="parSqlCn"></param>
        ''' <param name="parSqlTrans"></param>
        ''' <remarks></remarks>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
            ' One-DataTable overload: MyAutoUpdateDBData.SqlDmlPreparation writes the table's rows
            ' with the DML type given, into the table named by parDT.TableName.
            Dim pstrSql As String

            pstrSql = MyAutoUpdateDBData.AutoGenSqlByDT.GetSqlTxtByDataTable( _
                                    parDT, parSqlDMLType, Nothing, Nothing, Nothing)
            Dim pblnCheckOpen As Boolean
            ' This two-argument CheckConnection covers only the transaction and the connection;
            ' its True result makes this method commit, roll back and close.
            pblnCheckOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
            Try
                Dim pSqlDml As New MyAutoUpdateDBData.SqlDmlPreparation
                ' The preparation object gets its source table, connection, transaction, DML type
                ' and target name before UpdateData runs, and the commit comes only after all rows
                ' are prepared.
                With pSqlDml
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    .TableName = parDT.TableName
                    .UpdateData()
                End With
                '寫回數據庫 Commit After All DataPrepare Finished
                If pblnCheckOpen Then parSqlTrans.Commit()
            Catch ex As Exception
                ' On failure an owned transaction is rolled back and the exception is rethrown.
                If pblnCheckOpen Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' The connection is closed through CloseCn and the transaction disposed only when
                ' this method owns them.
                If pblnCheckOpen Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' AutoUpdateDataToDBSrv 自動更新本類對應資料庫表數據
        '''  將數據庫與XML記錄對應調用類里
        ''' </summary>
        ''' <param name="parDS"></param>
        ''' <param name="parSqlDMLType"></param>
        ''' <param name="parSqlCm"></param>
        ''' <param name="parSqlCn"></param>
        ''' <param name="parSqlTrans"></param>
        ''' <remarks></remarks>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
            ' DataSet overload: the tables are written in the order of parDS.Tables under one
            ' connection and transaction check, and the commit comes only after the last table.
            Dim pblnCheckOpen As Boolean

            pblnCheckOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
            Try
                Dim pDT As DataTable
                For Each pDT In parDS.Tables
                    ' Each table gets this method's connection and transaction as they stand after
                    ' CheckConnection, and no command; an exception from any table reaches the
                    ' Catch below, which rolls back when the transaction is owned here.
                    AutoUpdateDataToDBSrv(pDT, parSqlDMLType, , parSqlCn, parSqlTrans)
                Next
                '寫回數據庫 Commit After All DataPrepare Finished
                If pblnCheckOpen Then parSqlTrans.Commit()
            Catch ex As Exception
                ' A rollback here also discards the tables written earlier in the loop under the
                ' same transaction.
                If pblnCheckOpen Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If pblnCheckOpen Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub
    End Class
End Namespace
