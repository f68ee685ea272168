' Builds and runs SQL for the rmtCodeRemitKindName table: fixed SQL text builders, parameterized
' insert, update and delete methods, DataTable readers, and bulk saving of DataTables or DataSets.
' Write methods fill a ParameterCollection from TableDBParameter factories, pass it with the SQL
' text to CheckConnection, which receives the command, connection and transaction ByRef, and then
' run the command through GetDBVal. When CheckConnection returns True, the method commits or rolls
' back and releases the objects itself; otherwise it leaves the transaction to the caller. Readers
' go through GetSelectSql, which appends caller fragments after "Where 1=1". An Integer left as
' Nothing arrives as 0, which these methods treat as "no code given".
Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports DB.Remit.DAT.DataModule
Imports DB.Remit.DAT.DataModule.rmtCodeRemitKindName
Imports MyAutoUpdateDBData
Imports MyAutoUpdateDBData.EnumClass
Imports MyDataTableTool.DataColumnTool

Namespace DAL
''' <summary>
''' Every member is Shared, so the class keeps no state between calls; connections and transactions
''' live only in the ByRef arguments that callers pass in.
''' </summary>
Public Class RmtCodeRemitKindName

    Public Shared Function GetDeleteSql() As String
        Dim m_sqlTxt As String = " Update rmtCodeRemitKindName Set " & vbCrLf & _
        "rmkModifyUser = @parrmkModifyUser" & vbCrLf & _
        ", rmkModifyDTime = @parrmkModifyDTime" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And rmkCode = @parrmkCode" & vbCrLf & _
        "; " & vbCrLf & _
        " Delete From  RmtCodeRemitKindName" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And rmkCode = @parrmkCode" & vbCrLf & _
        "; "
        Return m_sqlTxt
    End Function

    Public Shared Function GetEditSql() As String
        Dim m_sqlTxt As String = " Update RmtCodeRemitKindName Set " & vbCrLf & _
        "               rmkCode = @parrmkCode, rmkName = @parrmkName " & vbCrLf & _
        ", rmfMemo = @parrmfMemo, rmkDesc = @parrmkDesc " & vbCrLf & _
        ", rmkStopFlag = @parrmkStopFlag, rmkStopDate = @parrmkStopDate " & vbCrLf & _
        ", rmkCreateUser = @parrmkCreateUser, rmkCreateDTime = @parrmkCreateDTime " & vbCrLf & _
        ", rmkModifyUser = @parrmkModifyUser, rmkModifyDTime = @parrmkModifyDTime " & vbCrLf & _
        "                    Where 1=1 " & vbCrLf & _
        "                And rmkCode = @parOldrmkCode" & vbCrLf
        Return m_sqlTxt
    End Function

    ''' <summary>
    ''' Lists all ten columns in the same order as their parameters; InsertData supplies one
    ''' parameter for each.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim m_sqlTxt As String = " Insert Into RmtCodeRemitKindName ( " & vbCrLf & _
        "rmkCode , rmkName , rmfMemo" & vbCrLf & _
        " , rmkDesc , rmkStopFlag , rmkStopDate" & vbCrLf & _
        " , rmkCreateUser , rmkCreateDTime , rmkModifyUser" & vbCrLf & _
        " , rmkModifyDTime                       " & vbCrLf & _
        "                                  ) Values (" & vbCrLf & _
        "@parrmkCode , @parrmkName , @parrmfMemo" & vbCrLf & _
        " , @parrmkDesc , @parrmkStopFlag , @parrmkStopDate" & vbCrLf & _
        " , @parrmkCreateUser , @parrmkCreateDTime , @parrmkModifyUser" & vbCrLf & _
        " , @parrmkModifyDTime                       " & vbCrLf & _
       "                            )"
        Return m_sqlTxt
    End Function

    ''' <summary>
    ''' parrmkCode is an Integer, so an omitted value arrives as 0 and adds no key filter. The
    ''' string tests use VB's comparison with Nothing, which also treats an empty string as absent.
    ''' parSelectTxt must hold only the select list, since " From" is always appended after it.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parrmkCode As Integer = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing _
                                        ) As String
        Dim m_SqlTxt As String
        If parSelectTxt <> Nothing Then
            m_SqlTxt = parSelectTxt
        Else
            m_SqlTxt = " Select * "
        End If

        m_SqlTxt &= "  From  RmtCodeRemitKindName" & vbCrLf & _
        "                                Where 1=1 " & vbCrLf

        ' The key filter is added only for positive codes. For example, GetSelectSql(5) yields "
        ' Select *  From RmtCodeRemitKindName Where 1=1  And rmkCode = @parrmkCode  Order By 1",
        ' and the caller must bind @parrmkCode.
        If parrmkCode > 0 Then m_SqlTxt &= " And rmkCode =  @parrmkCode"

        ' The fragment is appended with no separator, so callers start it with " And ..." (as
        ' GetEmptyDT does), and any parameter names it uses must be in the collection passed to
        ' the reader.
        If parWhereTxt <> Nothing Then m_SqlTxt &= parWhereTxt

        m_SqlTxt &= "  Order By  "
        If parOrderTxt <> Nothing Then
            m_SqlTxt &= parOrderTxt
        Else
            ' "Order By 1" sorts by the first selected column, so the default order follows
            ' whatever select list was used.
            m_SqlTxt &= "  1  "
        End If
        Return m_SqlTxt
    End Function

    ''' <summary>
    ''' Every DataTable that the readers return is stamped with this name, and AutoUpdateDataToDBSrv
    ''' reads parDT.TableName to pick its target table, so tables from these readers can be saved
    ''' back without renaming.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "rmtCodeRemitKindName"
        End Get
    End Property

#Region "Update/Insert/Delete Data"

    ''' <summary>
    ''' Returns "Y" on success; any failure is rethrown after a rollback when this call owns the
    ''' transaction.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parRmkCode As Integer, _
                                         Optional ByVal parRmkName As String = Nothing, _
                                         Optional ByVal parRmfMemo As String = Nothing, _
                                         Optional ByVal parRmkDesc As String = Nothing, _
                                         Optional ByVal parRmkStopFlag As String = Nothing, _
                                         Optional ByVal parRmkStopDate As String = Nothing, _
                                         Optional ByVal parRmkCreateUser As String = Nothing, _
                                         Optional ByVal parRmkCreateDTime As String = Nothing, _
                                         Optional ByVal parRmkModifyUser As String = Nothing, _
                                         Optional ByVal parRmkModifyDTime As String = Nothing, _
                                         Optional ByVal parOldRmkCode As Integer = Nothing, _
                                         Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                         Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                         Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                         ) As String
        Dim m_params As New ParameterCollection()
        m_params.Add(TableDBParameter.rmkCode(parRmkCode))
        ' With parOldRmkCode omitted (0), the old code falls back to parRmkCode, so a plain update
        ' matches the row by its own code. For example, UpdateData(7, ..., parOldRmkCode:=3)
        ' renames row 3 to code 7, while UpdateData(7, ...) edits row 7 in place.
        m_params.Add(TableDBParameter.OldrmkCode(CInt(IIf(parOldRmkCode <> Nothing, parOldRmkCode, parRmkCode))))
        m_params.Add(TableDBParameter.rmkName(parRmkName))
        m_params.Add(TableDBParameter.rmfMemo(parRmfMemo))
        m_params.Add(TableDBParameter.rmkDesc(parRmkDesc))
        m_params.Add(TableDBParameter.rmkStopFlag(parRmkStopFlag))
        m_params.Add(TableDBParameter.rmkStopDate(parRmkStopDate))
        m_params.Add(TableDBParameter.rmkCreateUser(parRmkCreateUser))
        m_params.Add(TableDBParameter.rmkCreateDTime(parRmkCreateDTime))
        m_params.Add(TableDBParameter.rmkModifyUser(parRmkModifyUser))
        m_params.Add(TableDBParameter.rmkModifyDTime(parRmkModifyDTime))

        ' CheckConnection binds GetEditSql and m_params to the command and reports whether this
        ' method must finish the transaction; the Try, Catch and Finally blocks below act only on
        ' that flag.
        Dim isInTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, m_params, GetEditSql)
        Try
            ' GetDBVal runs the statement; its return value is not used, and a missing row raises
            ' no error here.
            GetDBVal(parSqlCm)
            If isInTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If isInTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Only objects this call is responsible for are released; when the caller passed its
            ' own transaction, the command and connection stay open for further work in it.
            If isInTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Has the same flow as UpdateData but has no old-code parameter, because the insert has no
    ''' Where clause; a duplicate code surfaces as the database's exception.
    ''' </summary>
    Public Shared Function InsertData(ByVal parRmkCode As Integer, _
                                         Optional ByVal parRmkName As String = Nothing, _
                                         Optional ByVal parRmfMemo As String = Nothing, _
                                         Optional ByVal parRmkDesc As String = Nothing, _
                                         Optional ByVal parRmkStopFlag As String = Nothing, _
                                         Optional ByVal parRmkStopDate As String = Nothing, _
                                         Optional ByVal parRmkCreateUser As String = Nothing, _
                                         Optional ByVal parRmkCreateDTime As String = Nothing, _
                                         Optional ByVal parRmkModifyUser As String = Nothing, _
                                         Optional ByVal parRmkModifyDTime As String = Nothing, _
                                         Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                         Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                         Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                         ) As String
        Dim m_params As New ParameterCollection()
        m_params.Add(TableDBParameter.rmkCode(parRmkCode))
        m_params.Add(TableDBParameter.rmkName(parRmkName))
        m_params.Add(TableDBParameter.rmfMemo(parRmfMemo))
        m_params.Add(TableDBParameter.rmkDesc(parRmkDesc))
        m_params.Add(TableDBParameter.rmkStopFlag(parRmkStopFlag))
        m_params.Add(TableDBParameter.rmkStopDate(parRmkStopDate))
        m_params.Add(TableDBParameter.rmkCreateUser(parRmkCreateUser))
        m_params.Add(TableDBParameter.rmkCreateDTime(parRmkCreateDTime))
        m_params.Add(TableDBParameter.rmkModifyUser(parRmkModifyUser))
        m_params.Add(TableDBParameter.rmkModifyDTime(parRmkModifyDTime))

        Dim isInTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, m_params, GetInsertSql)
        Try
            GetDBVal(parSqlCm)
            If isInTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If isInTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isInTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Needs only the key and the modify stamp, matching the three parameters of GetDeleteSql; it
    ''' returns "Y" typed as Object.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parRmkCode As Integer, _
                                      Optional ByVal parRmkModifyUser As String = Nothing, _
                                      Optional ByVal parRmkModifyDTime As String = Nothing, _
                                      Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                      ) As Object
        Dim m_params As New ParameterCollection()
        m_params.Add(TableDBParameter.rmkCode(parRmkCode))
        m_params.Add(TableDBParameter.rmkModifyUser(parRmkModifyUser))
        m_params.Add(TableDBParameter.rmkModifyDTime(parRmkModifyDTime))

        Dim isInTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, m_params, GetDeleteSql)
        Try
            GetDBVal(parSqlCm)
            If isInTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If isInTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isInTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function
#End Region

#Region "Select Data"
    ''' <summary>
    ''' parParams is ByRef and is used directly when given, so the rmkCode parameter is added into
    ''' the caller's own collection; reusing that collection for a second call with a code would add
    ''' rmkCode again.
    ''' </summary>
    Public Shared Function GetSelectDT( _
                                        Optional ByVal parRmkCode As Integer = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing, _
                                        Optional ByRef parParams As ParameterCollection = Nothing, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                       ) As DataTable
        Dim m_Params As ParameterCollection = parParams
        If m_Params Is Nothing Then
            m_Params = New ParameterCollection()
        End If
        ' For a negative code the parameter is still added, but GetSelectSql writes no filter for
        ' it, so all rows come back.
        If parRmkCode <> Nothing Then m_Params.Add(TableDBParameter.rmkCode(parRmkCode))
        Try
            Dim m_sqlTxt As String = GetSelectSql(parRmkCode, parSelectTxt, parWhereTxt, parOrderTxt)
            ' Unlike GetPrimaryKeyDataDT, no Finally block closes the connection here, so a
            ' connection passed in stays as CreateSqlCommand and GetDBTable leave it.
            Dim m_dt As DataTable = GetDBTable(CreateSqlCommand(m_sqlTxt, m_Params, parSqlCm, parSqlCn, parSqlTrans))
            m_dt.TableName = TableName
            Return m_dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function GetEmptyDT() As DataTable
        ' The " And 1=2 " condition matches no row, so the result has the table's real column
        ' types and no data, which makes it a typed template for new rows.
        Return GetSelectDT(, , " And 1=2 ")
    End Function

    ''' <summary>
    ''' Builds a template entirely in memory with every column typed as string, plus an OldrmkCode
    ''' column mirroring UpdateData's old-key parameter; its column set differs from the database
    ''' table's.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim m_DT As DataTable = New DataTable()
        m_DT.Columns.Add(GetNewDataColumnObj("rmkCode", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("OldrmkCode", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkName", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmfMemo", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkDesc", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkStopFlag", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkStopDate", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkCreateUser", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkCreateDTime", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkModifyUser", DataColumnDataType.TypeString))
        m_DT.Columns.Add(GetNewDataColumnObj("rmkModifyDTime", DataColumnDataType.TypeString))
        m_DT.TableName = TableName
        Return m_DT
    End Function

    ''' <summary>
    ''' Always selects only rmkCode, so parSelectTxt has no effect. parSqlCn is closed when the
    ''' method ends unless the caller passed a transaction.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT( _
                                        Optional ByVal parRmkCode As Integer = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing, _
                                        Optional ByRef parParams As ParameterCollection = Nothing, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                        ) As DataTable
        Dim m_Params As ParameterCollection = parParams
        If m_Params Is Nothing Then m_Params = New ParameterCollection()
        ' The key parameter goes into the caller's collection, as in GetSelectDT, and the SQL
        ' filters on it only when it is positive.
        If parRmkCode <> Nothing Then m_Params.Add(TableDBParameter.rmkCode(parRmkCode))
        Dim m_selectTxt As String = " Select rmkCode"
        Try
            Dim m_sqlTxt As String = GetSelectSql(parRmkCode, m_selectTxt, parWhereTxt, parOrderTxt)
            Dim m_dt As DataTable = GetDBTable(CreateSqlCommand(m_sqlTxt, m_Params, parSqlCm, parSqlCn, parSqlTrans))
            m_dt.TableName = TableName
            Return m_dt
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Holds one Int32 column named by TablePKColName.rmkCode. Unlike the other templates, it gets
    ''' no TableName, so it must be named before it is passed to AutoUpdateDataToDBSrv.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim m_dt As DataTable = New DataTable()
        Dim m_dc As DataColumn

        m_dc = New DataColumn()
        m_dc.ColumnName = TablePKColName.rmkCode
        m_dc.DataType = System.Type.GetType("System.Int32")
        m_dt.Columns.Add(m_dc)
        Return m_dt
    End Function

    ''' <summary>
    ''' Suggests the next key as the current maximum plus one, returned as a string. If a positive
    ''' parRmkCode is given, the maximum is taken only over that code, so the result is that code
    ''' plus one if the row exists.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parRmkCode As Integer = Nothing, _
                                              Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                              Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                              Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                              ) As String
        Dim m_Params As New ParameterCollection()
        If parRmkCode <> Nothing Then m_Params.Add(TableDBParameter.rmkCode(parRmkCode))
        Dim m_selectTxt As String = " Select Max(rmkCode) As rmkCode"
        Dim m_MaxVal As String
        Try
            ' This reads without locking, so two callers can get the same value unless they run
            ' inside one transaction that serializes the insert.
            Dim m_command As SqlCommand = CreateSqlCommand(GetSelectSql(parRmkCode, m_selectTxt), m_Params, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns the scalar into a string; an empty result, such as on an empty
            ' table, starts the sequence at "1". For example, a maximum of 41 gives "42".
            m_MaxVal = GetDBVal(m_command) & ""
            If m_MaxVal = "" Then
                m_MaxVal = "1"
            ElseIf IsNumeric(m_MaxVal) Then
                m_MaxVal = CStr(CDbl(m_MaxVal) + 1)
            Else
                m_MaxVal = CStr(CDbl(m_MaxVal) + 1)
            End If
            Return m_MaxVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns only the rmkCode column whatever parSelectTxt holds.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parRmkCode As Integer = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing, _
                                        Optional ByRef parParams As ParameterCollection = Nothing, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                       ) As DataTable
        ' The call is delegated to GetSelectDT, so the parameter, table-name and connection
        ' behaviour are the same as there.
        Dim m_selectTxt As String = " Select rmkCode"
        Try
            Return GetSelectDT(parRmkCode, m_selectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "DB Server <-> DataTable Update"

    ''' <summary>
    ''' Saves the table's rows through SqlDmlPreparation using the given DML type. The target is
    ''' parDT.TableName, so the table must carry the database table name, as the readers here set
    ''' it.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim SqlTxt As String = AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType)
        Dim isInTrans As Boolean
        ' This overload gets only the transaction and the connection; the returned flag decides
        ' whether this call commits, rolls back, closes the connection and disposes the
        ' transaction.
        isInTrans = CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim p As SqlDmlPreparation = New SqlDmlPreparation()
            With p
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                ' UpdateData on SqlDmlPreparation does the write, using the connection and
                ' transaction set just above; the order of setting properties before this call
                ' matters, since the call reads them.
                .UpdateData()
            End With
            If isInTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If isInTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isInTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Saves every table in the DataSet by calling the single-table overload with the same
    ''' connection and transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim isInTrans As Boolean
        ' CheckConnection runs once for the whole set, so when this call owns the transaction, a
        ' failure on any table rolls back the work of the tables before it, and the commit comes
        ' only after the last table.
        isInTrans = CheckConnection(parSqlTrans, parSqlCn)
        Try
            For Each m_dt As DataTable In parDS.Tables
                ' parSqlCm is skipped and each table is matched by its own TableName, so every
                ' table in the set must be named after its database table.
                AutoUpdateDataToDBSrv(m_dt, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next
            If isInTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If isInTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Closing the connection and disposing the transaction happen once, after all tables,
            ' and only when this call opened the transaction.
            If isInTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
#End Region

End Class
End Namespace
