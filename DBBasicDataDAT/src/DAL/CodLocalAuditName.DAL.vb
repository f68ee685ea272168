Imports System.Data.SqlClient

Namespace DAL
''' <summary>
''' Each write method here follows the same steps: fill a parameter collection, let CheckConnection
''' prepare the connection, transaction and command, run the SQL, then commit or roll back. The
''' commit, rollback and cleanup happen only when CheckConnection returned True.
''' </summary>
Public Class CodLocalAuditName
#Region "CodLocalAuditName - Store SQLCode"

    Public Shared Function GetDeleteSql() As String

        ' The @parlaCode placeholder is filled from the parameter collection that DeleteData
        ' builds from parLaCode.
        Dim tmpSql = _
      " Delete From  CodLocalAuditName" & vbCrLf & _
      " Where 1=1 " & vbCrLf & _
      " And laCode = @parlaCode" & vbCrLf & _
      "; "

        Return tmpSql
    End Function

    Public Shared Function GetEditSql() As String

        ' Every column is overwritten, laCode included. The row is found by @parOldlaCode, so the
        ' key itself can be changed by passing a new laCode with the old one as OldlaCode.
        Dim tmpSql = " Update CodLocalAuditName Set " & vbCrLf & _
        "               laCode = @parlaCode, laName = @parlaName " & vbCrLf & _
        ", laCreateDate = @parlaCreateDate, laStopFlag = @parlaStopFlag " & vbCrLf & _
        ", laSoptDate = @parlaSoptDate, laMemo = @parlaMemo, laDesc = @parlaDesc " & vbCrLf & _
        "    Where 1=1 " & vbCrLf & _
        "                And laCode = @parOldlaCode" & vbCrLf


        Return tmpSql
    End Function

    Public Shared Function GetInsertSql() As String

        ' The placeholder names must match the parameters produced by TableDBParameter, which
        ' InsertData adds one for each column.
        Dim tmpSql = " Insert Into CodLocalAuditName ( " & vbCrLf & _
         "laCode , laName , laCreateDate" & vbCrLf & _
         " , laStopFlag , laSoptDate , laMemo" & vbCrLf & _
         " , laDesc                       " & vbCrLf & _
          "                                  ) Values (" & vbCrLf & _
          "@parlaCode , @parlaName , @parlaCreateDate" & vbCrLf & _
         " , @parlaStopFlag , @parlaSoptDate , @parlaMemo" & vbCrLf & _
         " , @parlaDesc                       " & vbCrLf & _
         "                            )"


        Return tmpSql
    End Function

    ''' <summary>
    ''' Unlike codVisaKind, parSelectTxt is used verbatim as the whole select clause, so it must
    ''' include "Select". The laCode filter adds only a placeholder. Callers add the matching
    ''' parameter under the same "not empty" test, which keeps the placeholder and the parameter in
    ''' step.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parlaCode As String = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing) As String
        Dim tmpSql As String


        If parSelectTxt <> Nothing Then
            tmpSql = parSelectTxt
        Else
            ' "Top 100 Percent" returns every row.
            tmpSql = " Select Top 100 Percent * "
        End If
        tmpSql &= "  From  CodLocalAuditName" & vbCrLf & _
                   "  Where 1=1 " & vbCrLf

        If parlaCode <> Nothing Then
            tmpSql = tmpSql & " And laCode =  @parlaCode"
        End If

        If parWhereTxt <> Nothing Then
            ' parWhereTxt is appended as is and follows the laCode filter with no line break, so
            ' it must start with a space and "And".
            tmpSql = tmpSql & parWhereTxt
        End If

        tmpSql = tmpSql & "  Order By  "
        If parOrderTxt <> Nothing Then
            tmpSql = tmpSql & parOrderTxt
        Else
            ' Without an order text, rows are sorted by the first selected column.
            tmpSql = tmpSql & "  1  "

        End If

        Return tmpSql
    End Function


    ''' <summary>
    ''' GetSelectDT and the other helpers give their tables this name. AutoUpdateDataToDBSrv passes
    ''' a table's name on as the target table, so these tables point back to codLocalAuditName.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "codLocalAuditName"
        End Get
    End Property

#End Region

#Region " CodLocalAuditName - UpdateData "
    ''' <summary>
    ''' Returns "Y" once the update has run, and rethrows any exception. The SQL sets every column,
    ''' so an omitted optional argument is still sent as a parameter and written; the column is not
    ''' left unchanged.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parLaCode As String, _
                Optional ByVal parLaName As String = Nothing, _
    Optional ByVal parLaCreateDate As String = Nothing, _
    Optional ByVal parLaStopFlag As String = Nothing, _
    Optional ByVal parLaSoptDate As String = Nothing, _
    Optional ByVal parLaMemo As String = Nothing, _
    Optional ByVal parLaDesc As String = Nothing, _
    Optional ByVal parOldLaCode As String = Nothing, _
                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim tmpBoolean As Boolean
        Dim _Parameters As New MyDBTools.DBBaseTool.ParameterCollection

        ' 資料欄位參數
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCode(parLaCode))
        ' When no old code is given, OldlaCode falls back to the new code, so the update matches
        ' the row by its current key.
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.OldlaCode(IIf(parOldLaCode <> Nothing, parOldLaCode, parLaCode)))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laName(parLaName))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCreateDate(parLaCreateDate))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laStopFlag(parLaStopFlag))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laSoptDate(parLaSoptDate))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laMemo(parLaMemo))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laDesc(parLaDesc))

        ' The connection, transaction and command are passed ByRef and may be filled in here. When
        ' the result is True, this method commits, rolls back and disposes them itself. When it is
        ' False, that work stays with the caller.
        tmpBoolean = MyDBTools.DBSQLTool.CheckConnection( _
                 parSqlCn, _
                 parSqlTrans, _
                 parSqlCm, _
                 _Parameters, _
                 GetEditSql())

        Try
            ' The command is run for its side effect, and its returned value is ignored.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If tmpBoolean Then
                parSqlTrans.Commit()
            End If
            Return "Y"

        Catch Ex As Exception
            If tmpBoolean Then
                parSqlTrans.Rollback()
            End If
            Throw Ex

        Finally
            ' Objects are disposed only when this method set them up. Objects the caller passed in
            ' stay open for the caller's later steps.
            If tmpBoolean Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function
#End Region

#Region " CodLocalAuditName - InsertData "
    ''' <summary>
    ''' Inserts one row using the same connection and transaction handling as UpdateData. No
    ''' OldlaCode parameter is added, because the insert SQL has no placeholder for it.
    ''' </summary>
    Public Shared Function InsertData(ByVal parLaCode As String, _
                Optional ByVal parLaName As String = Nothing, _
    Optional ByVal parLaCreateDate As String = Nothing, _
    Optional ByVal parLaStopFlag As String = Nothing, _
    Optional ByVal parLaSoptDate As String = Nothing, _
    Optional ByVal parLaMemo As String = Nothing, _
    Optional ByVal parLaDesc As String = Nothing, _
                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim tmpBoolean As Boolean
        Dim _Parameters As New MyDBTools.DBBaseTool.ParameterCollection

        ' 資料欄位參數
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCode(parLaCode))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laName(parLaName))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCreateDate(parLaCreateDate))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laStopFlag(parLaStopFlag))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laSoptDate(parLaSoptDate))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laMemo(parLaMemo))
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laDesc(parLaDesc))

        tmpBoolean = MyDBTools.DBSQLTool.CheckConnection( _
                 parSqlCn, _
                 parSqlTrans, _
                 parSqlCm, _
                 _Parameters, _
                 GetInsertSql())

        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If tmpBoolean Then
                parSqlTrans.Commit()
            End If
            Return "Y"

        Catch Ex As Exception
            If tmpBoolean Then
                parSqlTrans.Rollback()
            End If
            Throw Ex
        Finally
            If tmpBoolean Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

#End Region

#Region " CodLocalAuditName - DeleteData "
    ''' <summary>
    ''' Deletes the row matching parLaCode. The function has no As clause, so its "Y" result comes
    ''' back typed as Object.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parLaCode As String, _
                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim tmpBoolean As Boolean
        Dim _Parameters As New MyDBTools.DBBaseTool.ParameterCollection

        ' Primary Key 欄位參數
        _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCode(parLaCode))


        tmpBoolean = MyDBTools.DBSQLTool.CheckConnection( _
                    parSqlCn, _
                    parSqlTrans, _
                    parSqlCm, _
                    _Parameters, _
                    GetDeleteSql())

        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If tmpBoolean Then
                parSqlTrans.Commit()
            End If
            Return "Y"

        Catch Ex As Exception
            If tmpBoolean Then
                parSqlTrans.Rollback()
            End If
            Throw Ex
        Finally
            If tmpBoolean Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

#End Region

#Region " CodLocalAuditName - GetSelectDT "
    ''' <summary>
    ''' Reads rows through GetSelectSql. parParams lets a caller supply parameters for placeholders
    ''' written into parWhereTxt. The laCode parameter is added to that same collection when
    ''' parLaCode is not empty.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parLaCode As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, _
                                Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, _
                                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable


        Dim _Parameters As MyDBTools.DBBaseTool.ParameterCollection = parParams

        If _Parameters Is Nothing Then
            _Parameters = New MyDBTools.DBBaseTool.ParameterCollection
        End If

        ' Primary Key 欄位參數
        If parLaCode <> Nothing Then
            _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCode(parLaCode))
        End If

        Try
            ' 取得 sql 指令, 設定 primary key 參數, 取得資料表
            Dim tmpDT As DataTable = _
             MyDBTools.DBSQLTool.GetDBTable( _
             MyDBTools.DBSQLTool.CreateSqlCommand( _
             GetSelectSql(parLaCode, parSelectTxt, parWhereTxt, parOrderTxt), _
             _Parameters, _
             Nothing, _
             parSqlCn, _
             parSqlTrans))
            ' Naming the table lets it be sent back through AutoUpdateDataToDBSrv without being
            ' renamed.
            tmpDT.TableName = TableName
            Return tmpDT

        Catch Ex As Exception
            Throw Ex
        End Try

    End Function

    ''' <summary>
    ''' 回傳空的 Table (只有 Schema, 沒有資料)
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        ' The condition 1=2 is never true, so the query returns the table's columns with no rows.
        Dim tmpWhereTxt As String = " And 1=2 "
        Return GetSelectDT(Nothing, Nothing, tmpWhereTxt)
    End Function

    ''' <summary>
    ''' 取得 都為空的 DataTable 結構, 欄位型態均為 String
    ''' </summary>
    ''' <remarks>
    ''' 希望使用時只是把 DataTable 取出後, 填入自己取得的資料後 Merge 會 Source, Update to Session
    ''' </remarks>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        ' Every column is a string. The extra OldlaCode column matches UpdateData's OldlaCode
        ' argument, so a row can hold both the edited key and the key it had when loaded.
        Dim tmpDT As New DataTable

        With tmpDT.Columns
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldlaCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laCreateDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laStopFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laSoptDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("laDesc", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        End With

        tmpDT.TableName = TableName

        Return tmpDT
    End Function

#End Region

#Region " "
    ''' <summary>
    ''' Reads only the laCode column, using the same filtering as GetSelectDT. The connection is
    ''' closed afterwards only when the caller supplied neither a connection nor a transaction.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parLaCode As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, _
                                Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable

        Dim _Parameters As MyDBTools.DBBaseTool.ParameterCollection = parParams

        If _Parameters Is Nothing Then
            _Parameters = New MyDBTools.DBBaseTool.ParameterCollection
        End If

        If parLaCode <> Nothing Then
            _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCode(parLaCode))
        End If

        Dim tmpSelectTxt As String = " Select laCode"
        Dim tmpCloseCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing

        Try

            ' 取得 sql 指令, 設定 primary key 參數, 取得資料表
            Dim tmpDT As DataTable = _
             MyDBTools.DBSQLTool.GetDBTable( _
             MyDBTools.DBSQLTool.CreateSqlCommand( _
             GetSelectSql(parLaCode, tmpSelectTxt, parWhereTxt, parOrderTxt), _
             _Parameters, _
             Nothing, _
             parSqlCn, _
             parSqlTrans))
            tmpDT.TableName = TableName
            Return tmpDT

        Catch Ex As Exception
            Throw Ex
        Finally
            If tmpCloseCn Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End If
        End Try


    End Function

    ''' <summary>
    ''' 取得 Primary Key 欄位, 除此之外都為空值的 DataTable 結構
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' The only column is the key, with its name taken from TablePKColName. Unlike GetEmptyDT,
        ' no table name is set.
        Dim tmpDT As New DataTable
        Dim tmpDC As DataColumn

        tmpDC = New DataColumn
        tmpDC.ColumnName = DB.BasicData.DAT.DataModule.codLocalAuditName.TablePKColName.laCode
        tmpDC.DataType = System.Type.GetType("System.String")
        tmpDT.Columns.Add(tmpDC)

        Return tmpDT
    End Function

    ''' <summary>
    ''' 取得新的 laCode
    ''' </summary>
    Public Overloads Shared Function GetNewPKCode(Optional ByVal parLaCode As String = Nothing, _
                                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        ' Returns one more than the largest laCode. When parLaCode is given, the filter limits the
        ' maximum to that code. For a maximum of "41" the result is "42", and for "007" it is "8",
        ' because the number passes through a Double and leading zeros are lost.
        Dim _Parameters As New MyDBTools.DBBaseTool.ParameterCollection
        If parLaCode <> Nothing Then
            _Parameters.Add(DB.BasicData.DAT.DataModule.codLocalAuditName.TableDBParameter.laCode(parLaCode))
        End If

        Dim tmpSelectTxt As String = " Select Max(laCode) As laCode"

        Try

            ' 取得 sql 指令, 設定 primary key 參數, 取得資料
            Dim tmpCodId As String = _
             MyDBTools.DBSQLTool.GetDBVal( _
             MyDBTools.DBSQLTool.CreateSqlCommand( _
             GetSelectSql(parLaCode, tmpSelectTxt), _
             _Parameters, _
             parSqlCm, _
             parSqlCn, _
             parSqlTrans)) & ""

            ' When the query yields nothing, the result is empty and numbering starts at "1". A
            ' maximum that is not a number makes CDbl throw.
            If tmpCodId = "" Then
                tmpCodId = "1"
            Else
                If IsNumeric(tmpCodId) Then
                    tmpCodId = CStr(CDbl(tmpCodId) + 1)
                Else
                    tmpCodId = CStr(CDbl(tmpCodId) + 1)
                End If
            End If

            Return tmpCodId

        Catch Ex As Exception
            Throw Ex
        End Try

    End Function
#End Region

#Region " codLocalAuditName - DDL "

    Public Shared Function GetSelectDTForDDL(Optional ByVal parLaCode As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing _
                                , Optional ByVal parWhereTxt As String = Nothing _
                                , Optional ByVal parOrderTxt As String = Nothing _
                               , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                               , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlConnection = Nothing _
                               , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                ) As DataTable

        ' LTrim removes leading spaces from the code shown in a drop-down list. The work is
        ' delegated to GetSelectDT with this select text in place of the caller's.
        Dim tmpSelectTxt As String = " Select LTrim(laCode) As laCode, laName"
        Try
            Return GetSelectDT(parLaCode, tmpSelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)

        Catch Ex As Exception
            Throw Ex
        End Try
    End Function


#End Region

#Region " User (Class) Define My Auto Update DB Data Function "
    ''' <summary>
    ''' 自定義更新資料庫資料 Function 範例 : MyAutoUpdateDBData.UpdateTools.AutoUpdateDBData
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, _
                                            ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                                            Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                            Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                            Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' A Nothing table is skipped without opening anything. Otherwise the table, its name and
        ' the DML type go to SqlDmlPreparation, which runs the statements on the connection and
        ' transaction prepared here.
        If Not parDT Is Nothing Then

            Dim tmpBoolean As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)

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

                ' The commit happens here only when this call's CheckConnection set up the
                ' transaction. Otherwise the caller decides when to commit.
                If tmpBoolean Then parSqlTrans.Commit()

            Catch Ex As Exception
                If tmpBoolean Then parSqlTrans.Rollback()
                Throw Ex

            Finally
                ' When this call owns them, the connection is closed and then the transaction is
                ' disposed.
                If tmpBoolean Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Sends every table in the DataSet in turn. Each one uses the connection and transaction set
    ''' up by this call, and the tables are processed in the order of parDS.Tables.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, _
                                            ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                                            Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                            Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                            Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim tmpBoolean As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)

        Try
            ' An exception from any table jumps to the Catch below, which rolls back all the work
            ' when this call owns the transaction.
            For Each tmpDT As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(tmpDT, _
                                      parSqlDMLType, _
                                      Nothing, _
                                      parSqlCn, _
                                      parSqlTrans)
            Next

            If tmpBoolean Then parSqlTrans.Commit()

        Catch Ex As Exception
            If tmpBoolean Then parSqlTrans.Rollback()
            Throw Ex
        Finally
            If tmpBoolean Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub

#End Region

End Class
End Namespace
