' Builds parameterised SQL for the MmsDraftsBoxAttachment table, whose rows are keyed by the pair
' draftsNo and attNo, and runs it through the imported database helpers. The Get...Sql functions
' only produce text. The data methods fill a ParameterCollection from TableDBParameter, pair it
' with that text and execute it, so the parameter names must match the @par names in the SQL. Each
' write method runs inside the connection and transaction the caller passes ByRef; when
' CheckConnection returns true, the method instead commits or rolls back and closes them itself.
' Reads go through GetSelectSql, where a key of 0 means no filter on that column.
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports System.Data.SqlClient
Imports MyDataTableTool
Imports MyAutoUpdateDBData
Imports MyAutoUpdateDBData.EnumClass
Imports DB.EMail.DAT.DataModule.mmsDraftsBoxAttachment


Namespace DAL


''' <summary>
''' All members are Shared and the class keeps no state, so every call carries its own parameters,
''' connection and transaction.
''' </summary>
Public Class MmsDraftsBoxAttachment

#Region "Base Func"

    ''' <summary>
    ''' Removes the rows matching both key parameters. The leading 1=1 lets each real condition
    ''' begin with And.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim sbSql As String

        sbSql = " Delete From  MmsDraftsBoxAttachment" & vbCrLf _
            & " Where 1=1 " & vbCrLf _
            & " And draftsNo = @pardraftsNo" & vbCrLf _
            & " And attNo = @parattNo" & vbCrLf _
            & "; "

        Return sbSql
    End Function

    Public Shared Function GetEditSql() As String
        Dim sbSql As String

        sbSql = " Update MmsDraftsBoxAttachment Set " & vbCrLf _
            & "               draftsNo = @pardraftsNo, attNo = @parattNo " & vbCrLf _
            & ", attFileName = @parattFileName, attExtension = @parattExtension " & vbCrLf _
            & ", attContent = @parattContent, attContentType = @parattContentType " & vbCrLf _
            & ", attLength = @parattLength, attMemo = @parattMemo, attDesc = @parattDesc " & vbCrLf _
            & "    Where 1=1 " & vbCrLf _
            & "                And draftsNo = @parOlddraftsNo" & vbCrLf _
            & "                And attNo = @parOldattNo" & vbCrLf _
            & ""

        Return sbSql
    End Function

    ''' <summary>
    ''' The column list and the value list are in the same order, so InsertData must supply all nine
    ''' parameters.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim sbSql As String

        sbSql = " Insert Into MmsDraftsBoxAttachment ( " & vbCrLf _
            & "draftsNo , attNo , attFileName" & vbCrLf _
            & " , attExtension , attContent , attContentType" & vbCrLf _
            & " , attLength , attMemo , attDesc" & vbCrLf _
            & "                                  ) Values (" & vbCrLf _
            & "@pardraftsNo , @parattNo , @parattFileName" & vbCrLf _
            & " , @parattExtension , @parattContent , @parattContentType" & vbCrLf _
            & " , @parattLength , @parattMemo , @parattDesc" & vbCrLf _
            & "                            )" & ""

        Return sbSql
    End Function

    Public Shared Function GetSelectSql(Optional ByVal pardraftsNo As Integer = 0, Optional parattNo As Integer = 0, Optional parSelectTxt As String = vbNullString, Optional parWhereTxt As String = vbNullString, Optional parOrderTxt As String = vbNullString) As String
        Dim sbSql As String

        ' parSelectTxt replaces the whole select clause and must contain the Select keyword
        ' itself; the From clause is always appended after it.
        If parSelectTxt <> vbNullString Then
            sbSql = parSelectTxt
        Else
            sbSql = " Select Top 100 Percent * "
        End If
        sbSql = sbSql & " " & " From  MmsDraftsBoxAttachment" & vbCrLf _
            & "  Where 1=1 " & vbCrLf

        If pardraftsNo <> 0 Then
            sbSql = sbSql & " And draftsNo =  @pardraftsNo"
        End If
        If parattNo <> 0 Then
            sbSql = sbSql & " And attNo =  @parattNo"
        End If
        ' Appended verbatim after the key filters, so it must start with a space and its own And,
        ' as in GetEmptyDT's " And 1=2 ".
        If parWhereTxt <> vbNullString Then
            sbSql = sbSql & parWhereTxt
        End If

        sbSql = sbSql & " " & " Order By  "
        ' Without parOrderTxt the query orders by column position 1, so an Order By clause is
        ' always present.
        If parOrderTxt <> vbNullString Then
            sbSql = sbSql & parOrderTxt
        Else
            sbSql = sbSql & " " & " 1  "
        End If
        Return sbSql
    End Function

    ''' <summary>
    ''' Assigned to the TableName of the DataTables the read methods return; AutoUpdateDataToDBSrv
    ''' later passes that name on to SqlDmlPreparation.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            TableName = "mmsDraftsBoxAttachment"
        End Get
    End Property

    ''' <summary>
    ''' Returns "Y" on success and rethrows any failure. The new key goes in parDraftsNo and
    ''' parAttNo; the parOld arguments name the row to change.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parDraftsNo As Integer, ByVal parAttNo As Integer, Optional ByVal parAttFileName As String = vbNullString, Optional ByVal parAttExtension As String = vbNullString, Optional ByVal parAttContent As Byte() = Nothing, Optional ByVal parAttContentType As String = vbNullString, Optional ByVal parAttLength As Integer = 0, Optional ByVal parAttMemo As String = vbNullString, Optional ByVal parAttDesc As String = vbNullString, Optional ByVal parOldDraftsNo As Integer = 0, Optional ByVal parOldAttNo As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim bOwnCn As Boolean
        Dim params As New ParameterCollection

        params.Add(TableDBParameter.draftsNo(parDraftsNo))
        ' A 0 old key falls back to the new one. UpdateData(7, 2) updates row (7,2) in place,
        ' while UpdateData(7, 3, parOldAttNo:=2) renumbers attachment 2 of draft 7 to 3.
        params.Add(TableDBParameter.OlddraftsNo(IIf(parOldDraftsNo <> 0, parOldDraftsNo, parDraftsNo)))
        params.Add(TableDBParameter.attNo(parAttNo))
        params.Add(TableDBParameter.OldattNo(IIf(parOldAttNo <> 0, parOldAttNo, parAttNo)))
        params.Add(TableDBParameter.attFileName(parAttFileName))
        params.Add(TableDBParameter.attExtension(parAttExtension))
        params.Add(TableDBParameter.attContent(parAttContent))
        params.Add(TableDBParameter.attContentType(parAttContentType))
        params.Add(TableDBParameter.attLength(parAttLength))
        params.Add(TableDBParameter.attMemo(parAttMemo))
        params.Add(TableDBParameter.attDesc(parAttDesc))
        ' CheckConnection receives the command, connection and transaction ByRef together with the
        ' parameters and SQL; GetDBVal then executes whatever command it leaves in parSqlCm.
        bOwnCn = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, params, GetEditSql())
        Try
            GetDBVal(parSqlCm)
            ' Commits only when bOwnCn is true; otherwise the caller's transaction is left open
            ' here so several calls can be committed together.
            If bOwnCn = True Then
                parSqlTrans.Commit()
            End If
            UpdateData = "Y"
        Catch ex As Exception
            If bOwnCn = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Disposal is also limited to the bOwnCn case, so objects the caller passed in stay
            ' usable after the call.
            If bOwnCn = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows the same connection and transaction flow as UpdateData, without old keys. The caller
    ''' chooses attNo, for example from GetNewPKCode.
    ''' </summary>
    Public Shared Function InsertData(ByVal parDraftsNo As Integer, ByVal parAttNo As Integer, Optional ByVal parAttFileName As String = vbNullString, Optional ByVal parAttExtension As String = vbNullString, Optional ByVal parAttContent As Byte() = Nothing, Optional ByVal parAttContentType As String = vbNullString, Optional ByVal parAttLength As Integer = 0, Optional ByVal parAttMemo As String = vbNullString, Optional ByVal parAttDesc As String = vbNullString, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim bOwnCn As Boolean
        Dim params As New ParameterCollection

        params.Add(TableDBParameter.draftsNo(parDraftsNo))
        params.Add(TableDBParameter.attNo(parAttNo))
        params.Add(TableDBParameter.attFileName(parAttFileName))
        params.Add(TableDBParameter.attExtension(parAttExtension))
        params.Add(TableDBParameter.attContent(parAttContent))
        params.Add(TableDBParameter.attContentType(parAttContentType))
        params.Add(TableDBParameter.attLength(parAttLength))
        params.Add(TableDBParameter.attMemo(parAttMemo))
        params.Add(TableDBParameter.attDesc(parAttDesc))
        bOwnCn = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, params, GetInsertSql())

        Try
            GetDBVal(parSqlCm)
            If bOwnCn = True Then
                parSqlTrans.Commit()
            End If
            InsertData = "Y"
        Catch ex As Exception
            If bOwnCn = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bOwnCn = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' With no declared return type, this returns Object, holding "Y" on success.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parDraftsNo As Integer, ByVal parAttNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim bOwnCn As Boolean
        Dim params As New ParameterCollection

        params.Add(TableDBParameter.draftsNo(parDraftsNo))
        params.Add(TableDBParameter.attNo(parAttNo))
        bOwnCn = CheckConnection(parSqlCn, parSqlTrans, parSqlCm, params, GetDeleteSql())

        Try
            GetDBVal(parSqlCm)
            If bOwnCn = True Then
                parSqlTrans.Commit()
            End If
            DeleteData = "Y"
        Catch ex As Exception
            If bOwnCn = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bOwnCn = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Parameters are appended to parParams when the caller gives one, so that same collection
    ''' object gains the key parameters after the call.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional parDraftsNo As Integer = 0, Optional parAttNo As Integer = 0, Optional parSelectTxt As String = vbNullString, Optional parWhereTxt As String = vbNullString, Optional parOrderTxt As String = vbNullString, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim params As ParameterCollection = parParams
        Dim sSql As String
        Dim dt As DataTable
        If params Is Nothing Then
            params = New ParameterCollection
        End If
        ' Only keys that are not 0 get a parameter, matching the conditions GetSelectSql adds for
        ' the same values.
        If parDraftsNo <> 0 Then
            params.Add(TableDBParameter.draftsNo(parDraftsNo))
        End If
        If parAttNo <> 0 Then
            params.Add(TableDBParameter.attNo(parAttNo))
        End If
        Try
            sSql = GetSelectSql(parDraftsNo, parAttNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' Nothing is passed in place of a command, so parSqlCm is not used by this method.
            dt = GetDBTable(CreateSqlCommand(sSql, params, Nothing, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            GetSelectDT = dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The condition 1=2 matches no rows, so the result carries the table's real column schema and
    ''' TableName but is empty.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        GetEmptyDT = GetSelectDT(0, 0, Nothing, " And 1=2 ")
    End Function

    ''' <summary>
    ''' Every column is string typed, and OlddraftsNo and OldattNo mirror the old-key parameters of
    ''' UpdateData, so a row can hold both the current and the original key.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dtResult As New DataTable
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("draftsNo", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("OlddraftsNo", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attNo", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldattNo", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attFileName", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attExtension", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContent", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContentType", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attLength", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attMemo", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.Columns.Add(DataColumnTool.GetNewDataColumnObj("attDesc", DataColumnTool.DataColumnDataType.TypeString))
        dtResult.TableName = TableName
        GetEmptyDTByStringType = dtResult
    End Function

    ''' <summary>
    ''' parSelectTxt is not used; the select list is always the two key columns set below.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parDraftsNo As Integer = 0, Optional parAttNo As Integer = 0, Optional parSelectTxt As String = vbNullString, Optional parWhereTxt As String = vbNullString, Optional parOrderTxt As String = vbNullString, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim params As ParameterCollection = parParams
        Dim sSql As String
        Dim dt As DataTable
        If params Is Nothing Then
            params = New ParameterCollection
        End If

        If parDraftsNo <> 0 Then
            params.Add(TableDBParameter.draftsNo(parDraftsNo))
        End If
        If parAttNo <> 0 Then
            params.Add(TableDBParameter.attNo(parAttNo))
        End If
        ' Only the two key columns are selected here.
        sSql = " Select draftsNo, attNo"
        Try
            sSql = GetSelectSql(parDraftsNo, parAttNo, sSql, parWhereTxt, parOrderTxt)

            dt = GetDBTable(CreateSqlCommand(sSql, params, Nothing, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            GetPrimaryKeyDataDT = dt
        Catch ex As Exception
            Throw ex
        Finally
            ' When no transaction was passed, CloseCn is called on parSqlCn after the read,
            ' whether it succeeded or failed.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Two Int32 key columns with no rows; unlike the other builders, no TableName is set.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim dtResult As New DataTable
        Dim dc As DataColumn
        dc = New DataColumn
        dc.ColumnName = TablePKColName.draftsNo
        dc.DataType = Type.GetType("System.Int32")
        dtResult.Columns.Add(dc)
        dc = New DataColumn
        dc.ColumnName = TablePKColName.attNo
        dc.DataType = Type.GetType("System.Int32")
        dtResult.Columns.Add(dc)
        GetPrimaryKeyEmptyDT = dtResult
    End Function

    ''' <summary>
    ''' Computes the next key value as the maximum plus 1, optionally within the given draft or
    ''' attachment number.
    ''' </summary>
    Public Shared Function GetNewPKCode(Optional ByVal parDraftsNo As Integer = 0, Optional parAttNo As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim params As New ParameterCollection
        Dim sSql, sResultCode As String

        If parDraftsNo <> 0 Then
            params.Add(TableDBParameter.draftsNo(parDraftsNo))
        End If
        If parAttNo <> 0 Then
            params.Add(TableDBParameter.attNo(parAttNo))
        End If
        ' Only keys left at 0 get a Max column. sSql starts as Nothing, which VB compares equal to
        ' vbNullString, so no comma precedes the first item.
        If parDraftsNo = 0 Then
            If sSql <> vbNullString Then
                sSql = sSql & ", "
            End If
            sSql = sSql & "Max(draftsNo) As draftsNo"
        End If
        If parAttNo = 0 Then
            If sSql <> vbNullString Then
                sSql = sSql & ", "
            End If
            sSql = sSql & "Max(attNo) As attNo"
        End If
        sSql = " Select " & sSql
        Try
            ' Example: GetNewPKCode(7) runs " Select Max(attNo) As attNo From
            ' MmsDraftsBoxAttachment Where 1=1 And draftsNo = @pardraftsNo Order By 1".
            sSql = GetSelectSql(parDraftsNo, parAttNo, sSql)
            ' Appending "" turns a null result, such as Max over no rows, into an empty string
            ' before the checks below.
            sResultCode = GetDBVal(CreateSqlCommand(sSql, params, parSqlCm, parSqlCn, parSqlTrans)) & ""
            ' An empty result gives "1"; otherwise the value plus 1, so a maximum of 3 yields "4".
            If sResultCode = "" Then
                sResultCode = "1"
            Else
                If IsNumeric(sResultCode) Then
                    sResultCode = (CDbl(sResultCode) + 1).ToString
                Else
                    sResultCode = (CDbl(sResultCode) + 1).ToString
                End If
            End If
            GetNewPKCode = sResultCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Each row gets a display key such as "7:2", built by LTrim turning the two integers into
    ''' text, next to attFileName; the arguments are passed on unchanged to GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDTForDDL(Optional ByVal parDraftsNo As Integer = 0, Optional parAttNo As Integer = 0, Optional parSelectTxt As String = vbNullString, Optional parWhereTxt As String = vbNullString, Optional parOrderTxt As String = vbNullString, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim sSelectText As String
        sSelectText = " Select LTrim(draftsNo) + ':' + LTrim(attNo), attFileName"
        Try
            GetSelectDTForDDL = GetSelectDT(parDraftsNo, parAttNo, sSelectText, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A Nothing table is skipped silently. parSqlCm is accepted but not used here.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim bOwnCn As Boolean
        Dim objSqlDmlPreparation As SqlDmlPreparation

        If Not parDT Is Nothing Then
            ' This CheckConnection overload is given only the connection and transaction, since
            ' SqlDmlPreparation builds its own statements from the table.
            bOwnCn = CheckConnection(parSqlCn, parSqlTrans)
            Try
                objSqlDmlPreparation = New SqlDmlPreparation
                With objSqlDmlPreparation
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    ' The target table comes from parDT.TableName, so tables from GetSelectDT or
                    ' GetEmptyDT, which carry TableName, supply the right name.
                    .TableName = parDT.TableName
                    .UpdateData()
                End With
                ' As in the write methods, commit, rollback and cleanup happen here only when
                ' bOwnCn is true.
                If bOwnCn = True Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception
                If bOwnCn = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Cleanup goes through CloseCn and disposes the transaction, rather than disposing
                ' a command.
                If bOwnCn = True Then
                    CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' parDS must not be Nothing, because its Tables collection is read directly.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim bOwnCn As Boolean
        Dim dt As DataTable

        bOwnCn = CheckConnection(parSqlCn, parSqlTrans)
        Try
            ' Every table receives the same connection and transaction objects, so all tables are
            ' written through one shared transaction.
            For Each dt In parDS.Tables
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            ' The commit happens once, after every table has been processed, so when bOwnCn is
            ' true a failure in any table rolls back the whole set.
            If bOwnCn = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
                If bOwnCn = True Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
        Finally
            If bOwnCn = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
