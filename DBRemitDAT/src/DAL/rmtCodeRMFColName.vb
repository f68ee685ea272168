' Reads and writes rows of the RmtCodeRMFColName table, keyed by mdfColNo, through the shared
' helpers of MyDBTools. The Get*Sql functions build the SQL text, with placeholders named @par
' plus the column name. The data methods fill a ParameterCollection through
' DataModule.rmtCodeRMFColName.TableDBParameter and hand the SQL and parameters to
' CheckConnection, GetDBVal or GetDBTable. Whenever CheckConnection returns True, the write
' methods also commit or roll back and then close what they used; otherwise the caller's
' connection and transaction are left for the caller to finish. Every DataTable these methods
' return is given the TableName value, which the AutoUpdateDataToDBSrv overloads later read to
' target their writes.
Imports System.Data.SqlClient
Imports MyDataTableTool
Imports MyAutoUpdateDBData
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

Namespace DAL
    Public Class RmtCodeRMFColName

        Public Shared Function GetDeleteSql() As String
            GetDeleteSql = " Delete From  RmtCodeRMFColName" & vbNewLine & _
                " Where 1=1 " & vbNewLine & _
                " And mdfColNo = @parmdfColNo" & vbNewLine & _
                "; "
        End Function

        Public Shared Function GetEditSql() As String
            '寫法要設定 決定哪一個 第幾個參數是 where 只要寫在後面的where參數就好了(變數)
            GetEditSql = " Update RmtCodeRMFColName Set " & vbNewLine & _
                            "               mdfColNo = @parmdfColNo, mdfColName = @parmdfColName " & vbNewLine & _
                            ", mdfDBFieldName = @parmdfDBFieldName, mdfStopFlag = @parmdfStopFlag " & vbNewLine & _
                            ", mdfStopDate = @parmdfStopDate, mdfMemo = @parmdfMemo, mdfDesc = @parmdfDesc " & vbNewLine & _
                                "                    Where 1=1 " & vbNewLine & _
                                "                And mdfColNo = @parOldmdfColNo" & vbNewLine
        End Function

        ''' <summary>
        ''' Lists the seven columns in the same order as their placeholders, so a column added here
        ''' needs a matching placeholder and a matching parameter in InsertData.
        ''' </summary>
        Public Shared Function GetInsertSql() As String
            GetInsertSql = " Insert Into RmtCodeRMFColName ( " & vbNewLine & _
            "mdfColNo , mdfColName , mdfDBFieldName" & vbNewLine & _
            " , mdfStopFlag , mdfStopDate , mdfMemo" & vbNewLine & _
            " , mdfDesc                       " & vbNewLine & _
            "                                  ) Values (" & vbNewLine & _
            "@parmdfColNo , @parmdfColName , @parmdfDBFieldName" & vbNewLine & _
            " , @parmdfStopFlag , @parmdfStopDate , @parmdfMemo" & vbNewLine & _
            " , @parmdfDesc                       " & vbNewLine & _
            "                            )"
        End Function

        Public Shared Function GetSelectSql(Optional ByVal parmdfColNo As String = Nothing _
                                         , Optional ByVal parSelectTxt As String = Nothing _
                                         , Optional ByVal parWhereTxt As String = Nothing _
                                         , Optional ByVal parOrderTxt As String = Nothing) As String
            ' VB compares a Nothing string as equal to "", so an empty string here, as for every
            ' other optional text, counts as not given. parSelectTxt replaces the whole select
            ' clause and must include the word Select.
            If (parSelectTxt <> Nothing) Then
                GetSelectSql = parSelectTxt
            Else
                GetSelectSql = " Select * "
            End If
            ' Everything after "Where 1=1" is added as " And ..." text, so the filters below can
            ' be appended in any combination.
            GetSelectSql += "  From  RmtCodeRMFColName" & vbNewLine & _
                            "                                Where 1=1 " & vbNewLine
            ' The key filter is added under the same "<> Nothing" test that GetSelectDT and
            ' GetPrimaryKeyDataDT use before binding the parameter, so the placeholder and its
            ' value appear together.
            If (parmdfColNo <> Nothing) Then
                GetSelectSql += " And mdfColNo =  @parmdfColNo"
            End If
            ' parWhereTxt is pasted in as written, so it must start with " And". Any placeholders
            ' in it need their parameters supplied through parParams by the caller.
            If (parWhereTxt <> Nothing) Then
                GetSelectSql += parWhereTxt
            End If
            ' "Order By" is always written, so parOrderTxt holds only the column list. Without
            ' one, "1" orders by the first selected column.
            GetSelectSql += "  Order By  "
            If (parOrderTxt <> Nothing) Then
                GetSelectSql += parOrderTxt
            Else
                GetSelectSql += "  1  "
            End If
        End Function

        ''' <summary>
        ''' Given to every DataTable this class fills. AutoUpdateDataToDBSrv reads a table's
        ''' TableName to decide where to write, so tables built here carry that target with them.
        ''' </summary>
        Public Shared ReadOnly Property TableName() As String
            Get
                Return "rmtCodeRMFColName"
            End Get
        End Property

        ''' <summary>
        ''' Returns "Y" once the statement has run; any failure is rethrown instead of returned.
        ''' Optional fields left out are still bound, each with the value Nothing that
        ''' TableDBParameter receives.
        ''' </summary>
        Public Shared Function UpdateData( _
                      ByVal parMdfColNo As String _
                      , Optional ByVal parMdfColName As String = Nothing _
                      , Optional ByVal parMdfDBFieldName As String = Nothing _
                      , Optional ByVal parMdfStopFlag As String = Nothing _
                      , Optional ByVal parMdfStopDate As String = Nothing _
                      , Optional ByVal parMdfMemo As String = Nothing _
                      , Optional ByVal parMdfDesc As String = Nothing _
                      , Optional ByVal parOldMdfColNo As String = Nothing _
                      , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                     , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                     , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        ) As String
            Dim blConnect As Boolean
            Dim MyParams As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection()
            With MyParams
                '---Update---
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColNo(parMdfColNo))
                ' Without parOldMdfColNo, the old key equals the new key, so the row is matched by
                ' parMdfColNo and left under the same key. Example: parMdfColNo "B02" with
                ' parOldMdfColNo "B01" moves row B01 to key B02.
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.OldmdfColNo(IIf(parOldMdfColNo <> Nothing, parOldMdfColNo, parMdfColNo)))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColName(parMdfColName))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfDBFieldName(parMdfDBFieldName))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfStopFlag(parMdfStopFlag))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfStopDate(parMdfStopDate))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfMemo(parMdfMemo))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfDesc(parMdfDesc))
            End With
            ' GetDBVal below runs parSqlCm, so this call must leave that command holding the edit
            ' SQL and MyParams.
            blConnect = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, MyParams, GetEditSql())
            Try
                GetDBVal(parSqlCm)
                ' Commits only when the flag is True. When it is False, the caller's transaction
                ' stays open and the caller decides the outcome.
                If blConnect Then
                    parSqlTrans.Commit()
                End If
                UpdateData = "Y"
            Catch ex As Exception
                If blConnect Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Disposes the command and closes the connection only when the flag is True, so
                ' objects the caller still owns stay usable.
                If blConnect Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Same flow as UpdateData, but with no old-key parameter, since the insert statement has
        ''' no Where clause. Returns "Y" on success.
        ''' </summary>
        Public Shared Function InsertData( _
                      ByVal parMdfColNo As String _
                      , Optional ByVal parMdfColName As String = Nothing _
                      , Optional ByVal parMdfDBFieldName As String = Nothing _
                      , Optional ByVal parMdfStopFlag As String = Nothing _
                      , Optional ByVal parMdfStopDate As String = Nothing _
                      , Optional ByVal parMdfMemo As String = Nothing _
                      , Optional ByVal parMdfDesc As String = Nothing _
                      , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                     , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                     , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        ) As String
            Dim blConnect As Boolean
            Dim MyParams As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection()
            With MyParams
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColNo(parMdfColNo))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColName(parMdfColName))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfDBFieldName(parMdfDBFieldName))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfStopFlag(parMdfStopFlag))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfStopDate(parMdfStopDate))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfMemo(parMdfMemo))
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfDesc(parMdfDesc))
            End With
            ' A failed insert, for example a duplicate key, raises from GetDBVal and is rethrown
            ' after the rollback.
            blConnect = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, MyParams, GetInsertSql())
            Try
                GetDBVal(parSqlCm)
                If blConnect Then
                    parSqlTrans.Commit()
                End If
                InsertData = "Y"
            Catch ex As Exception
                If blConnect Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blConnect Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Declares no return type, so it returns Object, which holds "Y" after a successful
        ''' delete. Only the key is bound, because the delete statement uses nothing else.
        ''' </summary>
        Public Shared Function DeleteData( _
                      ByVal parMdfColNo As String _
                      , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                     , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                     , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        )
            Dim blConnect As Boolean
            Dim MyParams As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection()
            With MyParams
                .Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColNo(parMdfColNo))
            End With
            ' When no row has the key, the delete affects nothing, but the method still commits
            ' and returns "Y".
            blConnect = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, MyParams, GetDeleteSql())
            Try
                GetDBVal(parSqlCm)
                If blConnect Then
                    parSqlTrans.Commit()
                End If
                DeleteData = "Y"
            Catch ex As Exception
                If blConnect Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blConnect Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Runs GetSelectSql with the same four texts and fills a DataTable through
        ''' CreateSqlCommand and GetDBTable.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parMdfColNo As String = Nothing _
                                         , Optional ByVal parSelectTxt As String = Nothing _
                                         , Optional ByVal parWhereTxt As String = Nothing _
                                         , Optional ByVal parOrderTxt As String = Nothing _
                                         , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                         , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                         , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                         , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                    ) As DataTable
            ' A collection passed in parParams is used directly, so the key parameter added below
            ' lands in the caller's object too, and reusing that collection for a second keyed
            ' call adds the key again.
            Dim MyParams As DBBaseTool.ParameterCollection = parParams
            Dim MyDT As DataTable
            If (MyParams Is Nothing) Then
                MyParams = New DBBaseTool.ParameterCollection()
            End If
            ' The key parameter is bound only under the same test that makes GetSelectSql write
            ' @parmdfColNo, so the placeholder and its value stay in step.
            If (parMdfColNo <> Nothing) Then
                MyParams.Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColNo(parMdfColNo))
            End If
            Try
                MyDT = GetDBTable(CreateSqlCommand(GetSelectSql(parMdfColNo, parSelectTxt, parWhereTxt, parOrderTxt) _
                                                        , MyParams _
                                                        , parSqlCm _
                                                        , parSqlCn _
                                                        , parSqlTrans))
                ' Set after filling so that a table read here can be passed straight to
                ' AutoUpdateDataToDBSrv.
                MyDT.TableName = TableName
                GetSelectDT = MyDT
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' The third positional argument is parWhereTxt. " And 1=2 " matches no row, so the result
        ''' carries the columns of "Select *" and no rows.
        ''' </summary>
        Public Shared Function GetEmptyDT() As DataTable
            GetEmptyDT = GetSelectDT(, , " And 1=2 ")
        End Function
        ''' <summary>
        ''' 取得空的DataTable結構(取得方式全部為字串)
        ''' </summary>
        Public Shared Function GetEmptyDTByStringType() As DataTable
            ' Every column is a string, whatever its type in the database, and the columns keep
            ' the same names as the table so rows can be filled from text input.
            Dim MyDT As New DataTable
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfColNo", DataColumnTool.DataColumnDataType.TypeString))
            ' This column is not in the table. It mirrors the OldmdfColNo parameter that
            ' UpdateData binds for @parOldmdfColNo, so a row can carry its key from before an
            ' edit.
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldmdfColNo", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfColName", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfDBFieldName", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfStopFlag", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfStopDate", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfMemo", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mdfDesc", DataColumnTool.DataColumnDataType.TypeString))
            MyDT.TableName = TableName
            GetEmptyDTByStringType = MyDT
        End Function

        ''' <summary>
        ''' parSelectTxt is accepted but not used: only mdfColNo is selected. The other filters and
        ''' ordering work as in GetSelectDT.
        ''' </summary>
        Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parMdfColNo As String = Nothing _
                                         , Optional ByVal parSelectTxt As String = Nothing _
                                         , Optional ByVal parWhereTxt As String = Nothing _
                                         , Optional ByVal parOrderTxt As String = Nothing _
                                         , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                         , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                         , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                         , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                    ) As DataTable
            Dim MyParams As DBBaseTool.ParameterCollection = parParams
            If (MyParams Is Nothing) Then MyParams = New DBBaseTool.ParameterCollection()
            If (parMdfColNo <> Nothing) Then
                MyParams.Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColNo(parMdfColNo))
            End If
            ' Passed in place of parSelectTxt, so the result always has exactly one column, the
            ' key.
            Dim sSelectSQL As String = " Select mdfColNo"
            Dim MyDT As DataTable
            Try
                MyDT = GetDBTable(CreateSqlCommand(GetSelectSql(parMdfColNo, sSelectSQL, parWhereTxt, parOrderTxt) _
                                                        , MyParams _
                                                        , parSqlCm _
                                                        , parSqlCn _
                                                        , parSqlTrans))
                MyDT.TableName = TableName
                GetPrimaryKeyDataDT = MyDT
            Catch ex As Exception
                Throw ex
            Finally
                ' CloseCn gets the passed connection on every exit, success or failure, unless the
                ' caller gave a transaction, so a caller without one must not count on it staying
                ' open afterwards.
                If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
            End Try
        End Function

        ''' <summary>
        ''' Builds, without reading the database, a table with one string column named by
        ''' TablePKColName.mdfColNo. Unlike the other builders, it leaves TableName unset.
        ''' </summary>
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
            Dim MyDT As DataTable = New DataTable
            Dim MyDC As DataColumn
            MyDC = New DataColumn
            ' The column name comes from DataModule rather than a literal, so it follows whatever
            ' name that module gives the key.
            MyDC.ColumnName = DataModule.rmtCodeRMFColName.TablePKColName.mdfColNo
            MyDC.DataType = System.Type.GetType("System.String")
            MyDT.Columns.Add(MyDC)

            GetPrimaryKeyEmptyDT = MyDT
        End Function

        ''' <summary>
        ''' Returns the next key as the largest mdfColNo plus one. Given parMdfColNo, only that key
        ''' is matched, so the result is that key plus one when it exists, or "1" when it does not.
        ''' </summary>
        Public Shared Function GetMaxPKCode(Optional ByVal parMdfColNo As String = Nothing _
                                          , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                         , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                         , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                    ) As String
            Dim MyParams As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection()
            If (parMdfColNo <> Nothing) Then
                MyParams.Add(DataModule.rmtCodeRMFColName.TableDBParameter.mdfColNo(parMdfColNo))
            End If
            ' Max over no rows gives NULL. Appending "" below turns that, and a Nothing result,
            ' into an empty string.
            Dim sSelectSQL As String = " Select Max(mdfColNo) As mdfColNo"
            Dim sMaxNoCode As String
            Try
                ' The row is also ordered by "1", which has no effect on a single aggregate row.
                sMaxNoCode = GetDBVal(CreateSqlCommand(GetSelectSql(parMdfColNo, sSelectSQL) _
                                           , MyParams _
                                           , parSqlCm _
                                           , parSqlCn _
                                           , parSqlTrans)) & ""
                ' An empty table gives "1". A numeric maximum goes through VB's string-to-number
                ' addition and back: "41" becomes "42", and "007" becomes "8", so leading zeros
                ' are lost.
                If sMaxNoCode = "" Then
                    sMaxNoCode = "1"
                ElseIf IsNumeric(sMaxNoCode) Then
                    sMaxNoCode = sMaxNoCode + 1
                Else
                    sMaxNoCode = sMaxNoCode + 1
                End If
                GetMaxPKCode = sMaxNoCode
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Selects only mdfColNo for list controls. parSelectTxt is ignored, and everything else
        ''' goes through GetSelectDT unchanged.
        ''' </summary>
        Public Shared Function GetSelectDataForDDL(Optional ByVal parMdfColNo As String = Nothing _
                                                 , Optional ByVal parSelectTxt As String = Nothing _
                                                 , Optional ByVal parWhereTxt As String = Nothing _
                                                 , Optional ByVal parOrderTxt As String = Nothing _
                                                 , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
                                                 , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                 , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                 , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                 ) As DataTable
            ' Unlike GetPrimaryKeyDataDT, this path does not close the connection afterwards;
            ' connection handling is left to GetSelectDT's helpers and the caller.
            Dim strSelectSQL As String = " Select mdfColNo"
            Try
                GetSelectDataForDDL = GetSelectDT(parMdfColNo, strSelectSQL, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#Region "自動做資料一維 二維的update"
        ''' <summary>
        ''' Writes the changes in one DataTable through SqlDmlPreparation, using the statement type
        ''' given by parSqlDMLType. parSqlCm is accepted but not used.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable _
                                               , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                               , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                 , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                               , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                               )
            Dim strSqlTxt As String = AutoGenSqlByDT.GetSqlTxtByDataTable(parDT _
                                                                          , parSqlDMLType)
            ' When the flag is True, this method owns the transaction: it commits or rolls back
            ' and then closes and disposes. When False, all of that stays with the caller.
            Dim blConnect As Boolean = CheckConnection(parSqlTrans, parSqlCn)
            Try
                With New SqlDmlPreparation
                    ' The DataTable itself is the source, so the rows and their states at this
                    ' moment decide what is written.
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    ' The write target is the table's own TableName, so a DataTable built by hand
                    ' must have it set to the database table.
                    .TableName = parDT.TableName
                    .UpdateData()
                End With
                ' This commit happens only after UpdateData returns without error, so a failure
                ' leaves nothing committed.
                If blConnect Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception
                If blConnect Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Only objects obtained through CheckConnection here are closed and disposed; a
                ' caller's connection and transaction stay open.
                If blConnect Then
                    CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' 自動修改集合裡的DataTable, 依每筆資料的RowState自動處理成SQL語法, 進行資料異動
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet _
                                               , ByVal parSqlDMLType As EnumClass.SqlDMLType _
                                               , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                 , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                               , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                               )
            ' The transaction is checked once here and then shared, by reference, with each
            ' per-table call, so all tables are written on the same connection and transaction
            ' objects.
            Dim blConnect As Boolean = CheckConnection(parSqlTrans, parSqlCn)
            Try
                ' Tables are written in the order of parDS.Tables. Where constraints link them,
                ' that order decides which rows exist first.
                For Each MyDT As DataTable In parDS.Tables
                    AutoUpdateDataToDBSrv(MyDT, parSqlDMLType, , parSqlCn, parSqlTrans)
                Next
                ' The commit here runs once, after every table has been handed over. An error in
                ' any table reaches the rollback instead.
                If blConnect Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception
                If blConnect Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                If blConnect Then
                    CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub
#End Region


    End Class

End Namespace
