Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports DB.Remit.DAT.DataModule.rmtMediaFileDtl
Imports MyDBTools
Imports MyDataTableTool

Namespace DAL
''' <summary>
''' Data access for RmtMediaFileDtl rows keyed by the pair rmfNo and rmdNo. Shared SQL builders feed
''' the insert, update, delete and query methods. Each of those methods takes an optional command,
''' connection and transaction, so a caller can run several of them inside one unit of work.
''' </summary>
Public Class RmtMediaFileDtl
#Region " Const Sql "
    ''' <summary>
    ''' Deletes the single row that matches both key parts. Starting with "Where 1=1" lets every
    ''' condition be appended as "And ..." without tracking which one comes first. The parameter
    ''' names here must match the ones DeleteData adds.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim strBuf As String
        strBuf = " Delete From  RmtMediaFileDtl" & vbCrLf
        strBuf += " Where 1=1 " & vbCrLf
        strBuf += " And rmfNo = @parrmfNo" & vbCrLf
        strBuf += " And rmdNo = @parrmdNo" & vbCrLf
        strBuf += "; "
        Return strBuf
    End Function

    Public Shared Function GetEditSql() As String
        Dim strBuf As String
        strBuf = " Update RmtMediaFileDtl Set " & vbCrLf
        strBuf += "               rmfNo = @parrmfNo, rmdNo = @parrmdNo " & vbCrLf
        strBuf += ", rmdFieldName = @parrmdFieldName, rmdDBFieldName = @parrmdDBFieldName " & vbCrLf
        strBuf += ", rmdStartPosition = @parrmdStartPosition, rmdFieldLength = @parrmdFieldLength " & vbCrLf
        strBuf += ", rmdDecimalDigits = @parrmdDecimalDigits, rmdAlignment = @parrmdAlignment " & vbCrLf
        strBuf += ", rmdFillContent = @parrmdFillContent, rmdDefValue = @parrmdDefValue " & vbCrLf
        strBuf += ", rmdVariableName = @parrmdVariableName, rmdMemo = @parrmdMemo " & vbCrLf
        strBuf += ", rmdOrderNo = @parrmdOrderNo, rmdRowPosition = @parrmdRowPosition, rmdMainTableFlag = @parrmdMainTableFlag " & vbCrLf
        strBuf += "                    Where 1=1 " & vbCrLf
        strBuf += "                And rmfNo = @parOldrmfNo" & vbCrLf
        strBuf += "                And rmdNo = @parOldrmdNo" & vbCrLf
        Return strBuf
    End Function

    Public Shared Function GetInsertSql() As String
        Dim strBuf As String
        strBuf = " Insert Into RmtMediaFileDtl ( " & vbCrLf
        strBuf += "rmfNo , rmdNo , rmdFieldName" & vbCrLf
        strBuf += " , rmdDBFieldName , rmdStartPosition , rmdFieldLength" & vbCrLf
        strBuf += " , rmdDecimalDigits , rmdAlignment , rmdFillContent" & vbCrLf
        strBuf += " , rmdDefValue , rmdVariableName , rmdMemo" & vbCrLf
        strBuf += " , rmdOrderNo , rmdRowPosition , rmdMainTableFlag" & vbCrLf
        strBuf += "                                  ) Values (" & vbCrLf
        strBuf += "@parrmfNo , @parrmdNo , @parrmdFieldName" & vbCrLf
        strBuf += " , @parrmdDBFieldName , @parrmdStartPosition , @parrmdFieldLength" & vbCrLf
        strBuf += " , @parrmdDecimalDigits , @parrmdAlignment , @parrmdFillContent" & vbCrLf
        strBuf += " , @parrmdDefValue , @parrmdVariableName , @parrmdMemo" & vbCrLf
        strBuf += " , @parrmdOrderNo , @parrmdRowPosition , @parrmdMainTableFlag" & vbCrLf
        strBuf += "                            )"
        Return strBuf
    End Function

    Public Shared Function GetSelectSql( _
            Optional ByVal parrmfNo As Integer = Nothing _
            , Optional ByVal parrmdNo As Integer = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
            ) As String
        Dim strBuf As String
        ' parSelectTxt replaces the whole select clause and must stop before From, because the
        ' From clause is always appended after it. Comparing a string with Nothing in VB treats
        ' Nothing as empty, so an empty string also falls back to Select *.
        If parSelectTxt <> Nothing Then strBuf = parSelectTxt Else strBuf = " Select * "
        strBuf += "  From  RmtMediaFileDtl" & vbCrLf & "                                Where 1=1 " & vbCrLf
        If parrmfNo > 0 Then
            strBuf += " And rmfNo =  @parrmfNo"
        End If
        If parrmdNo > 0 Then
            strBuf += " And rmdNo =  @parrmdNo"
        End If
        ' This text is appended as-is, so the caller's text must begin with its own space and
        ' "And". That is how GetEmptyDT can pass " And 1=2 ".
        If parWhereTxt <> Nothing Then strBuf += parWhereTxt

        ' Without parOrderTxt the rows are ordered by ordinal 1, meaning the first column of the
        ' select list.
        strBuf += "  Order By  "
        If parOrderTxt <> Nothing Then strBuf += parOrderTxt Else strBuf += "  1  "

        Return strBuf
    End Function

    ''' <summary>
    ''' Name given to the DataTables returned by the query methods. AutoUpdateDataToDBSrv passes
    ''' parDT.TableName on to the update helper, so tables produced here already carry the name it
    ''' needs.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "rmtMediaFileDtl"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns "Y" on success and rethrows any error. Nonzero old-key arguments let a caller move a
    ''' row to a new key. Leave them at 0 to update the row whose key equals parRmfNo and parRmdNo.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parRmfNo As Integer _
            , ByVal parRmdNo As Integer _
            , Optional ByVal parRmdFieldName As String = Nothing _
            , Optional ByVal parRmdDBFieldName As String = Nothing _
            , Optional ByVal parRmdStartPosition As Integer = Nothing _
            , Optional ByVal parRmdFieldLength As Integer = Nothing _
            , Optional ByVal parRmdDecimalDigits As Integer = Nothing _
            , Optional ByVal parRmdAlignment As String = Nothing _
            , Optional ByVal parRmdFillContent As String = Nothing _
            , Optional ByVal parRmdDefValue As String = Nothing _
            , Optional ByVal parRmdVariableName As Integer = Nothing _
            , Optional ByVal parRmdMemo As String = Nothing _
            , Optional ByVal parRmdOrderNo As Integer = Nothing _
            , Optional ByVal parRmdRowPosition As String = Nothing _
            , Optional ByVal parRmdMainTableFlag As String = Nothing _
            , Optional ByVal parOldRmfNo As Integer = Nothing _
            , Optional ByVal parOldRmdNo As Integer = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As String
        Dim HasTrans As Boolean
        Dim MyParams As New ParameterCollection
        MyParams.Add(TableDBParameter.rmfNo(parRmfNo))
        ' Here 0 means "not given", so an old key of 0 cannot be addressed. Example: parRmfNo 4
        ' with parOldRmfNo 0 binds OldrmfNo as 4, and the WHERE clause then matches the row's
        ' current key.
        MyParams.Add(TableDBParameter.OldrmfNo(IIf(parOldRmfNo <> 0, parOldRmfNo, parRmfNo)))
        MyParams.Add(TableDBParameter.rmdNo(parRmdNo))
        MyParams.Add(TableDBParameter.OldrmdNo(IIf(parOldRmdNo <> 0, parOldRmdNo, parRmdNo)))
        MyParams.Add(TableDBParameter.rmdFieldName(parRmdFieldName))
        MyParams.Add(TableDBParameter.rmdDBFieldName(parRmdDBFieldName))
        MyParams.Add(TableDBParameter.rmdStartPosition(parRmdStartPosition))
        MyParams.Add(TableDBParameter.rmdFieldLength(parRmdFieldLength))
        MyParams.Add(TableDBParameter.rmdDecimalDigits(parRmdDecimalDigits))
        MyParams.Add(TableDBParameter.rmdAlignment(parRmdAlignment))
        MyParams.Add(TableDBParameter.rmdFillContent(parRmdFillContent))
        MyParams.Add(TableDBParameter.rmdDefValue(parRmdDefValue))
        MyParams.Add(TableDBParameter.rmdVariableName(parRmdVariableName))
        MyParams.Add(TableDBParameter.rmdMemo(parRmdMemo))
        MyParams.Add(TableDBParameter.rmdOrderNo(parRmdOrderNo))
        MyParams.Add(TableDBParameter.rmdRowPosition(parRmdRowPosition))
        MyParams.Add(TableDBParameter.rmdMainTableFlag(parRmdMainTableFlag))
        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and the SQL. Its Boolean result decides ownership: when true, this
        ' method commits or rolls back and disposes the command and connection itself; when false,
        ' it leaves them to the caller.
        HasTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, MyParams, GetEditSql)
        Try
            ' GetDBVal runs the prepared command and its return value is not checked, so the
            ' method reports "Y" whenever no exception is raised.
            DBSQLTool.GetDBVal(parSqlCm)
            If HasTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch Ex As Exception
            ' Rollback happens only for a transaction this call owns. A transaction supplied by
            ' the caller is left open, so the caller can decide the outcome of the whole unit of
            ' work.
            If HasTrans Then parSqlTrans.Rollback()
            Throw Ex
        Finally
            If HasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Follows the same ownership, commit and rollback pattern as UpdateData, but without old-key
    ''' parameters. Any database error is rethrown after a rollback when this call owns the
    ''' transaction.
    ''' </summary>
    Public Shared Function InsertData(ByVal parRmfNo As Integer _
            , ByVal parRmdNo As Integer _
            , Optional ByVal parRmdFieldName As String = Nothing _
            , Optional ByVal parRmdDBFieldName As String = Nothing _
            , Optional ByVal parRmdStartPosition As Integer = Nothing _
            , Optional ByVal parRmdFieldLength As Integer = Nothing _
            , Optional ByVal parRmdDecimalDigits As Integer = Nothing _
            , Optional ByVal parRmdAlignment As String = Nothing _
            , Optional ByVal parRmdFillContent As String = Nothing _
            , Optional ByVal parRmdDefValue As String = Nothing _
            , Optional ByVal parRmdVariableName As Integer = Nothing _
            , Optional ByVal parRmdMemo As String = Nothing _
            , Optional ByVal parRmdOrderNo As Integer = Nothing _
            , Optional ByVal parRmdRowPosition As String = Nothing _
            , Optional ByVal parRmdMainTableFlag As String = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As String
        Dim HasTrans As Boolean
        Dim MyParams As New ParameterCollection
        MyParams.Add(TableDBParameter.rmfNo(parRmfNo))
        MyParams.Add(TableDBParameter.rmdNo(parRmdNo))
        MyParams.Add(TableDBParameter.rmdFieldName(parRmdFieldName))
        MyParams.Add(TableDBParameter.rmdDBFieldName(parRmdDBFieldName))
        MyParams.Add(TableDBParameter.rmdStartPosition(parRmdStartPosition))
        MyParams.Add(TableDBParameter.rmdFieldLength(parRmdFieldLength))
        MyParams.Add(TableDBParameter.rmdDecimalDigits(parRmdDecimalDigits))
        MyParams.Add(TableDBParameter.rmdAlignment(parRmdAlignment))
        MyParams.Add(TableDBParameter.rmdFillContent(parRmdFillContent))
        MyParams.Add(TableDBParameter.rmdDefValue(parRmdDefValue))
        MyParams.Add(TableDBParameter.rmdVariableName(parRmdVariableName))
        MyParams.Add(TableDBParameter.rmdMemo(parRmdMemo))
        MyParams.Add(TableDBParameter.rmdOrderNo(parRmdOrderNo))
        MyParams.Add(TableDBParameter.rmdRowPosition(parRmdRowPosition))
        MyParams.Add(TableDBParameter.rmdMainTableFlag(parRmdMainTableFlag))
        HasTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, MyParams, GetInsertSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If HasTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch Ex As Exception
            If HasTrans Then parSqlTrans.Rollback()
            Throw Ex
        Finally
            If HasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes the one row with this key pair. The method is declared without a return type, so the
    ''' "Y" it returns comes back as Object.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parRmfNo As Integer _
            , ByVal parRmdNo As Integer _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            )
        Dim HasTrans As Boolean
        Dim MyParams As New ParameterCollection
        MyParams.Add(TableDBParameter.rmfNo(parRmfNo))
        MyParams.Add(TableDBParameter.rmdNo(parRmdNo))
        HasTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, MyParams, GetDeleteSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If HasTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch Ex As Exception
            If HasTrans Then parSqlTrans.Rollback()
            Throw Ex
        Finally
            If HasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The SQL and the parameters come from the same key arguments, so a positive key produces both
    ''' the filter and its bound value. A supplied parParams collection is reused and has the key
    ''' parameters added to it. That lets parWhereTxt refer to extra parameters the caller placed
    ''' there beforehand.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parRmfNo As Integer = Nothing _
            , Optional ByVal parRmdNo As Integer = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
            , Optional ByRef parParams As ParameterCollection = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As DataTable
        Dim MyParams As ParameterCollection = parParams
        If MyParams Is Nothing Then MyParams = New ParameterCollection
        ' Comparing an Integer with Nothing compares it with 0, so for any non-negative key these
        ' checks agree with the > 0 test in GetSelectSql.
        If parRmfNo <> Nothing Then MyParams.Add(TableDBParameter.rmfNo(parRmfNo))
        If parRmdNo <> Nothing Then MyParams.Add(TableDBParameter.rmdNo(parRmdNo))
        Try
            Dim sqlSelect As String
            sqlSelect = GetSelectSql(parRmfNo, parRmdNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' The caller's command, connection and transaction are handed to CreateSqlCommand when
            ' given. This method does not close the connection afterwards, whereas
            ' GetPrimaryKeyDataDT does so when no transaction is passed.
            Dim MySqlCm As SqlCommand = DBSQLTool.CreateSqlCommand(sqlSelect, MyParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim MyDT As DataTable = DBSQLTool.GetDBTable(MySqlCm)
            MyDT.TableName = TableName
            Return MyDT
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' " And 1=2 " is never true, so the query returns no rows, but the DataTable still carries the
    ''' table's column schema and TableName. The arguments are positional, and the fourth one is
    ''' parWhereTxt.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(, , , " And 1=2 ")
    End Function

    ''' <summary>
    ''' Builds the table without a database call, and every column is a string. The Old key columns
    ''' mirror UpdateData's old-key arguments, so one row can hold both the current key and the
    ''' original key.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim myDT As New DataTable
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmfNo", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldrmfNo", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdNo", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldrmdNo", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdFieldName", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdDBFieldName", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdStartPosition", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdFieldLength", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdDecimalDigits", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdAlignment", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdFillContent", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdDefValue", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdVariableName", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdMemo", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdOrderNo", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdRowPosition", DataColumnTool.DataColumnDataType.TypeString))
        myDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("rmdMainTableFlag", DataColumnTool.DataColumnDataType.TypeString))
        myDT.TableName = TableName
        Return myDT
    End Function

    ''' <summary>
    ''' The select list is fixed to the two key columns, while filters and ordering work as in
    ''' GetSelectDT. When no transaction is passed, the connection is closed in Finally whether the
    ''' query succeeded or failed.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parRmfNo As Integer = Nothing _
            , Optional ByVal parRmdNo As Integer = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
            , Optional ByRef parParams As ParameterCollection = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As DataTable
        Dim MyParams As ParameterCollection = parParams
        If MyParams Is Nothing Then MyParams = New ParameterCollection
        If parRmfNo <> Nothing Then MyParams.Add(TableDBParameter.rmfNo(parRmfNo))
        If parRmdNo <> Nothing Then MyParams.Add(TableDBParameter.rmdNo(parRmdNo))
        Dim MySelecTxt As String
        MySelecTxt = " Select rmfNo, rmdNo"
        Try
            Dim sqlSelect As String
            sqlSelect = GetSelectSql(parRmfNo, parRmdNo, MySelecTxt, parWhereTxt, parOrderTxt)
            Dim MySqlCm As SqlCommand = DBSQLTool.CreateSqlCommand(sqlSelect, MyParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim MyDT As DataTable = DBSQLTool.GetDBTable(MySqlCm)
            MyDT.TableName = TableName
            Return MyDT
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds a two-column schema offline, with Int32 key columns named from TablePKColName. Unlike
    ''' the other table builders, it sets no TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim mydt As New DataTable
        Dim MyCol As DataColumn
        MyCol = New DataColumn
        MyCol.ColumnName = TablePKColName.rmfNo
        MyCol.DataType = Type.GetType("System.Int32")
        mydt.Columns.Add(MyCol)

        MyCol = New DataColumn
        MyCol.ColumnName = TablePKColName.rmdNo
        MyCol.DataType = Type.GetType("System.Int32")
        mydt.Columns.Add(MyCol)

        Return mydt
    End Function

    Public Shared Function GetMaxPKCode(Optional ByVal parRmfNo As Integer = Nothing _
            , Optional ByVal parRmdNo As Integer = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As String
        Dim MyParams As New ParameterCollection
        If parRmfNo <> Nothing Then MyParams.Add(TableDBParameter.rmfNo(parRmfNo))
        If parRmdNo <> Nothing Then MyParams.Add(TableDBParameter.rmdNo(parRmdNo))
        Dim MySelecTxt As String
        ' MySelecTxt starts as Nothing, and the comma is added only once something is already
        ' there. When neither key is given, this produces "Max(rmfNo) As rmfNo, Max(rmdNo) As
        ' rmdNo".
        If parRmfNo = Nothing Then
            If MySelecTxt <> Nothing Then MySelecTxt += ", "
            MySelecTxt += "Max(rmfNo) As rmfNo"
        End If
        If parRmdNo = Nothing Then
            If MySelecTxt <> Nothing Then MySelecTxt += ", "
            MySelecTxt += "Max(rmdNo) As rmdNo"
        End If
        MySelecTxt = " Select " & MySelecTxt

        Try
            Dim MySqlCm As SqlCommand
            Dim MaxPKCode As String
            MySqlCm = DBSQLTool.CreateSqlCommand(GetSelectSql(parRmfNo, parRmdNo, MySelecTxt), MyParams, parSqlCm, parSqlCn, parSqlTrans)
            ' Concatenating with "" turns a Nothing or DBNull result into an empty string, which
            ' is what Max yields over no matching rows. That case returns "1", so the first key
            ' under a new filter starts at 1.
            MaxPKCode = DBSQLTool.GetDBVal(MySqlCm) & ""
            If MaxPKCode = "" Then
                MaxPKCode = "1"
            Else
                If IsNumeric(MaxPKCode) Then
                    ' With late binding, the string is converted to a number before the addition
                    ' and the sum is stored back as text, so "12" becomes "13".
                    MaxPKCode = MaxPKCode + 1
                Else
                    MaxPKCode = MaxPKCode + 1
                End If
            End If
            Return MaxPKCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards to GetSelectDT with a select list fixed to the key columns, suited to filling a
    ''' list. The filters, ordering, parameters and connection arguments pass through unchanged.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parRmfNo As Integer = Nothing _
            , Optional ByVal parRmdNo As Integer = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
            , Optional ByRef parParams As ParameterCollection = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
            ) As DataTable
        Dim MySelecTxt As String
        MySelecTxt = " Select rmfNo, rmdNo"

        Try
            Return GetSelectDT(parRmfNo, parRmdNo, MySelecTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Hands the whole DataTable to SqlDmlPreparation along with the connection, the transaction
    ''' and the DML kind given by parSqlDMLType. The target table name is read from parDT.TableName,
    ''' so the table must carry a name, such as the one GetSelectDT sets.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable _
            , ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
            , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
            )
        Dim HasTrans As Boolean
        Dim mySqlStr As String = MyAutoUpdateDBData.AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType, Nothing, Nothing, Nothing)
        ' This overload of CheckConnection works with only the transaction and the connection.
        ' When it reports ownership, this call commits or rolls back, then closes the connection
        ' and disposes the transaction in Finally.
        HasTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim mySqlDmlPreparation As New MyAutoUpdateDBData.SqlDmlPreparation
            With mySqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With
            If HasTrans Then parSqlTrans.Commit()
            Exit Sub
        Catch ex As Exception
            If HasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If HasTrans Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Applies one DML kind to every table in the DataSet in turn, passing the same connection and
    ''' transaction objects to each table's update. When this call owns the transaction, it commits
    ''' only after the last table succeeds. The first exception stops the loop, so later tables are
    ''' not attempted, and it triggers the rollback.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet _
            , ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
            , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
            )
        Dim HasTrans As Boolean
        HasTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim MyDT As DataTable
            For Each MyDT In parDS.Tables
                AutoUpdateDataToDBSrv(MyDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If HasTrans Then parSqlTrans.Commit()
            Exit Sub
        Catch ex As Exception
            If HasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If HasTrans Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
