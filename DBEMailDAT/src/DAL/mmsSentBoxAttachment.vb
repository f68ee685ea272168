' Builds the SQL text for the mmsSentBoxAttachment table and runs its reads and writes; each row
' is keyed by the pair mailSentNo and attNo. The Get*Sql functions produce parameterised
' statements. UpdateData, InsertData and DeleteData fill in their placeholders by collecting
' TableDBParameter entries and passing both to CheckConnection and GetDBVal. The read functions go
' through GetSelectSql and CreateSqlCommand and stamp their result with TableName, which
' AutoUpdateDataToDBSrv later reads from the table it is given. Each write method takes an
' optional command, connection and transaction by reference; when CheckConnection returns True,
' the method commits or rolls back and releases them itself, and otherwise leaves that to the
' caller.
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyDataTableTool
Imports DB.EMail.DAT.DataModule.mmsSentBoxAttachment
Imports DB.EMail.DAT.DataModule

Imports MyAutoUpdateDBData

Namespace DAL
''' <summary>
''' Shared-only helpers for one table; nothing is kept between calls except what callers pass in by
''' reference.
''' </summary>
Public Class mmsSentBoxAttachment
    Public Shared Function GetDeleteSql() As String
        Dim SqlTxt As String
        SqlTxt = ""
        SqlTxt &= " Delete From  mmsSentBoxAttachment" & ControlChars.NewLine
        ' Where 1=1 lets every following condition start with And, so conditions can be added or
        ' dropped without special-casing the first.
        SqlTxt &= " Where 1=1 " & ControlChars.NewLine
        SqlTxt &= " And mailSentNo = @parmailSentNo" & ControlChars.NewLine
        SqlTxt &= " And attNo = @parattNo" & ControlChars.NewLine
        SqlTxt &= "; "

        Return SqlTxt
    End Function

    Public Shared Function GetEditSql() As String
        Dim SqlTxt As String
        SqlTxt = ""
        SqlTxt &= " Update mmsSentBoxAttachment Set " & ControlChars.NewLine
        SqlTxt &= "               mailSentNo = @parmailSentNo, attNo = @parattNo " & ControlChars.NewLine
        SqlTxt &= ", mailYear = @parmailYear, mailNo = @parmailNo " & ControlChars.NewLine
        SqlTxt &= ", attFileName = @parattFileName, attExtension = @parattExtension " & ControlChars.NewLine
        SqlTxt &= ", attContent = @parattContent, attContentType = @parattContentType " & ControlChars.NewLine
        SqlTxt &= ", attLength = @parattLength, attMemo = @parattMemo, attDesc = @parattDesc " & ControlChars.NewLine
        SqlTxt &= "                    Where 1=1 " & ControlChars.NewLine
        SqlTxt &= "                And mailSentNo = @parOldmailSentNo" & ControlChars.NewLine
        SqlTxt &= "                And attNo = @parOldattNo" & ControlChars.NewLine
        SqlTxt &= ""

        Return SqlTxt
    End Function

    ''' <summary>
    ''' The column list and the Values list run in the same order, eleven entries each; adding a
    ''' column means adding it to both lists and adding a matching TableDBParameter call in
    ''' InsertData.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim SqlTxt As String
        SqlTxt = ""
        SqlTxt &= " Insert Into mmsSentBoxAttachment ( " & ControlChars.NewLine
        SqlTxt &= "mailSentNo , attNo , mailYear" & ControlChars.NewLine
        SqlTxt &= " , mailNo , attFileName , attExtension" & ControlChars.NewLine
        SqlTxt &= " , attContent , attContentType , attLength" & ControlChars.NewLine
        SqlTxt &= " , attMemo , attDesc                       " & ControlChars.NewLine
        SqlTxt &= "                                  ) Values (" & ControlChars.NewLine
        SqlTxt &= "@parmailSentNo , @parattNo , @parmailYear" & ControlChars.NewLine
        SqlTxt &= " , @parmailNo , @parattFileName , @parattExtension" & ControlChars.NewLine
        SqlTxt &= " , @parattContent , @parattContentType , @parattLength" & ControlChars.NewLine
        SqlTxt &= " , @parattMemo , @parattDesc                       " & ControlChars.NewLine
        SqlTxt &= "                            )"

        Return SqlTxt
    End Function

    Public Shared Function GetSelectSql(Optional ByVal parmailSentNo As Integer = 0, Optional ByVal parattNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim SqlTxt As String
        ' VB treats Nothing and "" as equal in string comparison, so an empty parSelectTxt also
        ' falls back to Select *.
        If parSelectTxt <> Nothing Then
            SqlTxt = parSelectTxt
        Else
            SqlTxt = " Select * "
        End If
        SqlTxt &= "  From  mmsSentBoxAttachment" & ControlChars.NewLine
        SqlTxt &= "                                Where 1=1 " & ControlChars.NewLine
        If parmailSentNo > 0 Then
            ' No trailing space or newline is added after the key filters, so parWhereTxt must
            ' start with its own leading space and an And.
            SqlTxt &= " And mailSentNo =  @parmailSentNo"
        End If
        If parattNo > 0 Then
            SqlTxt &= " And attNo =  @parattNo"
        End If

        ' parWhereTxt is appended exactly as given; any placeholder it uses must be supplied
        ' through the caller's parameter collection.
        If parWhereTxt <> Nothing Then SqlTxt &= parWhereTxt

        SqlTxt &= "  Order By  "
        If parOrderTxt <> Nothing Then
            SqlTxt &= parOrderTxt
        Else
            ' Ordering by 1 sorts on the first selected column whenever the caller gives no order.
            SqlTxt &= "  1  "
        End If
        Return SqlTxt
    End Function

    ''' <summary>
    ''' Assigned to every DataTable the read methods return; AutoUpdateDataToDBSrv takes the target
    ''' table name from the DataTable itself.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "mmsSentBoxAttachment"
        End Get
    End Property

#Region "Update,Insert,Delete"
    ''' <summary>
    ''' Every column is in the SET list, so any optional argument left out writes its default (0, or
    ''' whatever TableDBParameter makes of Nothing) over the stored value rather than keeping it.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parMailSentNo As Integer, ByVal parAttNo As Integer, _
                                Optional ByVal parMailYear As Integer = 0, Optional ByVal parMailNo As Integer = 0, Optional ByVal parAttFileName As String = Nothing, Optional ByVal parAttExtension As String = Nothing, Optional ByVal parAttContent As String = Nothing, Optional ByVal parAttContentType As String = Nothing, Optional ByVal parAttLength As Integer = 0, Optional ByVal parAttMemo As String = Nothing, Optional ByVal parAttDesc As String = Nothing, _
                                Optional ByVal parOldMailSentNo As Integer = 0, Optional ByVal parOldAttNo As Integer = 0, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim Params As New ParameterCollection
        Params.Add(TableDBParameter.mailSentNo(parMailSentNo))
        ' A zero old key means the row keeps its key: UpdateData(5, 2) matches mailSentNo 5, attNo
        ' 2. UpdateData(5, 2, parOldAttNo:=1) finds attachment 1 of mail 5 and renumbers it to 2.
        Params.Add(TableDBParameter.OldmailSentNo(IIf(parOldMailSentNo <> 0, parOldMailSentNo, parMailSentNo)))
        Params.Add(TableDBParameter.attNo(parAttNo))
        Params.Add(TableDBParameter.OldattNo(IIf(parOldAttNo <> 0, parOldAttNo, parAttNo)))

        Params.Add(TableDBParameter.mailYear(parMailYear))
        Params.Add(TableDBParameter.mailNo(parMailNo))
        Params.Add(TableDBParameter.attFileName(parAttFileName))
        Params.Add(TableDBParameter.attExtension(parAttExtension))
        Params.Add(TableDBParameter.attContent(parAttContent))
        Params.Add(TableDBParameter.attContentType(parAttContentType))
        Params.Add(TableDBParameter.attLength(parAttLength))
        Params.Add(TableDBParameter.attMemo(parAttMemo))
        Params.Add(TableDBParameter.attDesc(parAttDesc))


        ' The command, transaction and connection go in by reference together with the parameters
        ' and the edit SQL; afterwards parSqlCm is the command that GetDBVal runs. The returned
        ' flag decides whether this method or its caller finishes the transaction.
        Dim UseNewTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetEditSql())
        Try
            ' GetDBVal executes the statement here; its return value is ignored.
            GetDBVal(parSqlCm)
            If UseNewTrans Then parSqlTrans.Commit()
            ' "Y" is the only value returned; any failure reaches the caller as the rethrown
            ' exception instead.
            Return "Y"
        Catch ex As Exception
            If UseNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' The command and connection are released only when this method owns them; a
            ' caller-supplied set is left open for the caller's further work.
            If UseNewTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Follows the same ownership and commit flow as UpdateData, but binds no old-key parameters
    ''' because the insert SQL has none.
    ''' </summary>
    Public Shared Function InsertData(ByVal parMailSentNo As Integer, ByVal parAttNo As Integer, _
                                Optional ByVal parMailYear As Integer = 0, Optional ByVal parMailNo As Integer = 0, Optional ByVal parAttFileName As String = Nothing, Optional ByVal parAttExtension As String = Nothing, Optional ByVal parAttContent As String = Nothing, Optional ByVal parAttContentType As String = Nothing, Optional ByVal parAttLength As Integer = 0, Optional ByVal parAttMemo As String = Nothing, Optional ByVal parAttDesc As String = Nothing, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim Params As New ParameterCollection
        Params.Add(TableDBParameter.mailSentNo(parMailSentNo))
        Params.Add(TableDBParameter.attNo(parAttNo))

        Params.Add(TableDBParameter.mailYear(parMailYear))
        Params.Add(TableDBParameter.mailNo(parMailNo))
        Params.Add(TableDBParameter.attFileName(parAttFileName))
        Params.Add(TableDBParameter.attExtension(parAttExtension))
        Params.Add(TableDBParameter.attContent(parAttContent))
        Params.Add(TableDBParameter.attContentType(parAttContentType))
        Params.Add(TableDBParameter.attLength(parAttLength))
        Params.Add(TableDBParameter.attMemo(parAttMemo))
        Params.Add(TableDBParameter.attDesc(parAttDesc))

        Dim UseNewTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetInsertSql())
        Try
            GetDBVal(parSqlCm)
            If UseNewTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If UseNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If UseNewTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Needs only the two key values; the flow for the connection, the transaction and the "Y"
    ''' result is the same as in UpdateData.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parMailSentNo As Integer, ByVal parAttNo As Integer, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim Params As New ParameterCollection
        Params.Add(TableDBParameter.mailSentNo(parMailSentNo))
        Params.Add(TableDBParameter.attNo(parAttNo))

        Dim UseNewTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetDeleteSql())
        Try
            GetDBVal(parSqlCm)
            If UseNewTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If UseNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If UseNewTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reads rows into a DataTable without committing or closing anything, so a caller-supplied
    ''' connection stays as it was passed.
    ''' </summary>
    Public Shared Function GetSelectDT( _
                        Optional ByVal parMailSentNo As Integer = 0, Optional ByVal parAttNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                      Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim SqlCmd As SqlClient.SqlCommand

        Dim Params As ParameterCollection = parParams
        If Params Is Nothing Then Params = New ParameterCollection()
        ' Key parameters are added only for non-zero keys, matching the filters GetSelectSql
        ' emits. They go into the caller's own parParams object when one is passed, alongside any
        ' parameters the caller's parWhereTxt needs.
        If parMailSentNo <> 0 Then Params.Add(TableDBParameter.mailSentNo(parMailSentNo))
        If parAttNo <> 0 Then Params.Add(TableDBParameter.attNo(parAttNo))

        Try
            ' The caller's command, connection and transaction are passed on by reference, so the
            ' query can run inside an existing transaction.
            SqlCmd = CreateSqlCommand(GetSelectSql(parMailSentNo, parAttNo, parSelectTxt, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parSqlTrans)
            Dim OneDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(SqlCmd)
            OneDT.TableName = TableName
            Return OneDT
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Shared Function GetEmptyDT() As DataTable
        ' The fourth positional argument is parWhereTxt; And 1=2 matches no row, so the result
        ' carries the table's real column names and types with no data.
        Return GetSelectDT(, , , " And 1=2 ")
    End Function
    ''' <summary>
    ''' Every column is typed as a string. The extra OldmailSentNo and OldattNo columns let one row
    ''' hold both the current and the previous key, mirroring UpdateData's arguments.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim ResultDT As New DataTable
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailSentNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldmailSentNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldattNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailYear", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attFileName", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attExtension", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContent", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContentType", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attLength", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attMemo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attDesc", DataColumnTool.DataColumnDataType.TypeString))

        ResultDT.TableName = TableName
        Return ResultDT
    End Function

#Region "Primary Key"
    ''' <summary>
    ''' parSelectTxt is ignored. Only the two key columns are selected.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT( _
                        Optional ByVal parMailSentNo As Integer = 0, Optional ByVal parAttNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                      Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim Params As ParameterCollection = parParams
        If Params Is Nothing Then Params = New ParameterCollection()
        If parMailSentNo <> 0 Then Params.Add(TableDBParameter.mailSentNo(parMailSentNo))
        If parAttNo <> 0 Then Params.Add(TableDBParameter.attNo(parAttNo))
        ' Forces the select list to the two key columns no matter what parSelectTxt holds.
        Dim SqlTxt As String = " Select mailSentNo, attNo"
        Try
            Dim SqlCmd As SqlCommand = CreateSqlCommand(GetSelectSql(parMailSentNo, parAttNo, SqlTxt, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parSqlTrans)
            Dim OneDT As DataTable = GetDBTable(SqlCmd)
            OneDT.TableName = TableName
            Return OneDT
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function
    ''' <summary>
    ''' Builds the two key columns locally as Int32 using the names in TablePKColName, without
    ''' querying the database.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim ResultDT As New DataTable
        Dim OneCol As System.Data.DataColumn

        OneCol = New System.Data.DataColumn()
        With OneCol
            .ColumnName = TablePKColName.mailSentNo : .DataType = System.Type.GetType("System.Int32")
        End With
        ResultDT.Columns.Add(OneCol)
        OneCol = New System.Data.DataColumn()
        With OneCol
            .ColumnName = TablePKColName.attNo : .DataType = System.Type.GetType("System.Int32")
        End With
        ResultDT.Columns.Add(OneCol)
        Return ResultDT
    End Function
    ''' <summary>
    ''' Returns one more than the largest key value, as a string. For example, GetMaxPKCode(5)
    ''' selects Max(attNo) for mailSentNo 5; if attachments 1, 2 and 3 exist, the result is "4".
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parMailSentNo As Integer = 0, Optional ByVal parAttNo As Integer = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim Params As New ParameterCollection
        If parMailSentNo <> 0 Then Params.Add(TableDBParameter.mailSentNo(parMailSentNo))
        If parAttNo <> 0 Then Params.Add(TableDBParameter.attNo(parAttNo))
        Dim SqlTxt As String = ""
        ' A key that is passed becomes a filter; a key that is not passed becomes a Max column.
        ' The comma is added only when an earlier Max term already exists.
        If parMailSentNo = 0 Then
            If SqlTxt <> Nothing Then SqlTxt &= ", "
            SqlTxt &= "Max(mailSentNo) As mailSentNo"
        End If
        If parAttNo = 0 Then
            If SqlTxt <> Nothing Then SqlTxt &= ", "
            SqlTxt &= "Max(attNo) As attNo"
        End If
        SqlTxt = " Select " & SqlTxt
        Try
            Dim SqlCmd As SqlCommand = CreateSqlCommand(GetSelectSql(parMailSentNo, parAttNo, SqlTxt, Nothing, Nothing), Params, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns the value read into a string so that an empty result can be
            ' tested below.
            Dim MaxCode As String = GetDBVal(SqlCmd) & ""
            ' No matching value starts numbering at "1"; otherwise the value goes through CDbl, is
            ' incremented, and is turned back into a string when assigned to MaxCode.
            If MaxCode = "" Then
                MaxCode = "1"
            Else
                If IsNumeric(MaxCode) Then
                    MaxCode = CDbl(MaxCode) + 1
                Else
                    MaxCode = CDbl(MaxCode) + 1
                End If
            End If
            Return MaxCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' parSelectTxt is ignored. Only the key pair is returned, through GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL( _
                        Optional ByVal parMailSentNo As Integer = 0, Optional ByVal parAttNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                      Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        ' The key pair alone is enough for a lightweight list; all filtering, parameters and
        ' transaction handling are left to GetSelectDT.
        Dim SqlTxt As String = " Select mailSentNo, attNo"
        Try
            Return GetSelectDT(parMailSentNo, parAttNo, SqlTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "Auto Update DataBase Server Data"
    ''' <summary>
    ''' The DataTable's own TableName chooses the target table, so the table should come from one of
    ''' the read methods above or be named the same way. Rows are written according to
    ''' parSqlDMLType.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' This overload of CheckConnection takes only the transaction and connection. When it
        ' returns True, the commit or rollback and the cleanup below are done here.
        Dim UseNewTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim UpdData As New SqlDmlPreparation
            With UpdData
                .DataSource = parDT : .SqlCn = parSqlCn : .SqlTrans = parSqlTrans : .SetSqlDMLType = parSqlDMLType : .TableName = parDT.TableName
                .UpdateData()
            End With
            If UseNewTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If UseNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' When this method owns the transaction, the connection is closed and the transaction
            ' disposed in Finally, so they are released whether the write succeeded or failed.
            If UseNewTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Each table in the DataSet is written through the same connection and transaction variables.
    ''' When UseNewTrans is True, the outcome for all tables is committed or rolled back once, after
    ''' the loop.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim UseNewTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            For Each OneDT As DataTable In parDS.Tables()
                ' Passes Nothing for the command because the DataTable overload does not use one;
                ' the shared connection and transaction go in by reference.
                AutoUpdateDataToDBSrv(OneDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If UseNewTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If UseNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If UseNewTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
#End Region

End Class
End Namespace
