Imports DB.ActPayee.DAT.DataModule.actPayeeMain
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyEnumTools.EnumTool
Imports MyExtensionsTools.StringTools.StrSeparate
Imports System.Data.SqlClient



Namespace DAL
''' <summary>
''' Data access for the ActPayeeMain table, whose rows are identified by the pair aceYear and aceNo.
''' Most methods build parameterised SQL text and run it through the shared DB helpers. The write
''' methods accept an optional command, connection and transaction, so a caller can either let one
''' call run on its own or join it to work already in progress.
''' </summary>
Public Class ActPayeeMain
    Public Shared Function GetDeleteSql() As String
        Dim tmpSql As String
        tmpSql = " Update actPayeeMain Set " & vbCrLf
        tmpSql &= "aceModifyUser = @paraceModifyUser" & vbCrLf
        tmpSql &= ", aceModifyDTime = @paraceModifyDTime" & vbCrLf
        tmpSql &= " Where 1=1 " & vbCrLf
        tmpSql &= " And aceYear = @paraceYear" & vbCrLf
        tmpSql &= " And aceNo = @paraceNo" & vbCrLf
        tmpSql &= "; " & vbCrLf
        ' The Update above runs first, in the same batch. This writes the modify user and time
        ' into the row just before the Delete removes it, and the Delete uses the identical key
        ' conditions, so both statements hit the same row.
        tmpSql &= " Delete From  ActPayeeMain" & vbCrLf
        tmpSql &= " Where 1=1 " & vbCrLf
        tmpSql &= " And aceYear = @paraceYear" & vbCrLf
        tmpSql &= " And aceNo = @paraceNo" & vbCrLf
        tmpSql &= "; "
        Return tmpSql
    End Function
    Public Shared Function GetEditSql() As String
        Dim tmpSql As String = ""
        tmpSql &= " Update ActPayeeMain Set " & vbCrLf
        tmpSql &= "               aceYear = @paraceYear, aceNo = @paraceNo " & vbCrLf
        tmpSql &= ", aceWordNum = @paraceWordNum, aceKind = @paraceKind " & vbCrLf
        tmpSql &= ", aceSDate = @paraceSDate, aceEDate = @paraceEDate " & vbCrLf
        tmpSql &= ", aceDataCnt = @paraceDataCnt, aceMoney = @paraceMoney " & vbCrLf
        tmpSql &= ", aceTransferMoney = @paraceTransferMoney, aceMemo = @paraceMemo " & vbCrLf
        tmpSql &= ", aceDesc = @paraceDesc, aceDataSourCode = @paraceDataSourCode " & vbCrLf
        tmpSql &= ", aceDataSourKind = @paraceDataSourKind, aceCreateUser = @paraceCreateUser " & vbCrLf
        tmpSql &= ", aceCreateDTime = @paraceCreateDTime, aceModifyUser = @paraceModifyUser " & vbCrLf
        tmpSql &= ", aceModifyDTime = @paraceModifyDTime, aceTransferFlag = @paraceTransferFlag " & vbCrLf
        tmpSql &= ", aceTransferDate = @paraceTransferDate, acePassFlag = @paracePassFlag " & vbCrLf
        tmpSql &= ", acePassDate = @paracePassDate, acePassUser = @paracePassUser " & vbCrLf
        tmpSql &= ", acePassDTime = @paracePassDTime, acePassMemo = @paracePassMemo " & vbCrLf
        tmpSql &= "                    Where 1=1 " & vbCrLf
        ' The old key is what locates the row. UpdateData copies the new key into the old
        ' parameters when no old key is given, so in that case this WHERE clause matches the new
        ' key itself.
        tmpSql &= "                And aceYear = @parOldaceYear" & vbCrLf
        tmpSql &= "                And aceNo = @parOldaceNo" & vbCrLf
        tmpSql &= ""

        Return tmpSql
    End Function
    ''' <summary>
    ''' The column list and the value list are in the same order, column by column, so a column
    ''' added to one must be added to the other at the same position. Every value comes from a
    ''' parameter that InsertData supplies.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim tmpSql As String = ""
        tmpSql &= " Insert Into ActPayeeMain ( " & vbCrLf
        tmpSql &= "aceYear , aceNo , aceWordNum" & vbCrLf
        tmpSql &= " , aceKind , aceSDate , aceEDate" & vbCrLf
        tmpSql &= " , aceDataCnt , aceMoney , aceTransferMoney" & vbCrLf
        tmpSql &= " , aceMemo , aceDesc , aceDataSourCode" & vbCrLf
        tmpSql &= " , aceDataSourKind , aceCreateUser , aceCreateDTime" & vbCrLf
        tmpSql &= " , aceModifyUser , aceModifyDTime , aceTransferFlag" & vbCrLf
        tmpSql &= " , aceTransferDate , acePassFlag , acePassDate" & vbCrLf
        tmpSql &= " , acePassUser , acePassDTime , acePassMemo" & vbCrLf
        tmpSql &= "                                  ) Values (" & vbCrLf
        tmpSql &= "@paraceYear , @paraceNo , @paraceWordNum" & vbCrLf
        tmpSql &= " , @paraceKind , @paraceSDate , @paraceEDate" & vbCrLf
        tmpSql &= " , @paraceDataCnt , @paraceMoney , @paraceTransferMoney" & vbCrLf
        tmpSql &= " , @paraceMemo , @paraceDesc , @paraceDataSourCode" & vbCrLf
        tmpSql &= " , @paraceDataSourKind , @paraceCreateUser , @paraceCreateDTime" & vbCrLf
        tmpSql &= " , @paraceModifyUser , @paraceModifyDTime , @paraceTransferFlag" & vbCrLf
        tmpSql &= " , @paraceTransferDate , @paracePassFlag , @paracePassDate" & vbCrLf
        tmpSql &= " , @paracePassUser , @paracePassDTime , @paracePassMemo" & vbCrLf
        tmpSql &= "                            )"
        Return tmpSql
    End Function
    Public Shared Function GetSelectSql(Optional ByVal paraceYear As Integer = 0, Optional ByVal paraceNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim tmpSql As String
        ' Under VB string comparison, Nothing equals the empty string, so passing "" also falls
        ' back to Select *. A supplied select text must itself begin with Select, as the callers'
        ' " Select aceYear, aceNo" does.
        If parSelectTxt <> Nothing Then
            tmpSql = parSelectTxt
        Else : tmpSql = " Select * "
        End If
        tmpSql &= "  From  ActPayeeMain" & vbCrLf & " Where 1=1 " & vbCrLf
        ' The year condition is always emitted, even when paraceYear is 0. Every caller of this
        ' SQL therefore has to add an @paraceYear parameter, and GetSelectDT, GetPrimaryKeyDataDT
        ' and GetMaxPKCode all do so unconditionally.
        tmpSql &= " And aceYear =  @paraceYear"
        ' The aceNo condition appears only for a nonzero number. The callers add the @paraceNo
        ' parameter under the same nonzero test, so the text and the parameters stay in step.
        If paraceNo <> 0 Then tmpSql &= " And aceNo =  @paraceNo"
        ' The extra text is appended raw after the key conditions. Because the statement already
        ' has Where 1=1, the text has to begin with its own " And ", as in GetEmptyDT's " And 1=2
        ' ".
        If parWhereTxt <> Nothing Then tmpSql &= parWhereTxt
        ' With no order text the result is ordered by "1", which means the first selected column.
        ' For Select * that is whichever column comes first in the table.
        tmpSql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            tmpSql &= parOrderTxt
        Else
            tmpSql &= "  1  "
        End If
        Return tmpSql
    End Function
    ''' <summary>
    ''' This lower-case name is stamped onto every DataTable that the select methods return.
    ''' AutoUpdateDataToDBSrv later reads a table's TableName to choose the target table.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            TableName = "actPayeeMain"
        End Get
    End Property
    ''' <summary>
    ''' Updates one row and returns "Y" on success; any failure is rethrown after the rollback step.
    ''' The optional fields pass Nothing or 0 straight through as parameter values, so the update
    ''' writes them over the row's stored values. To renumber a row, pass the new key together with
    ''' parOldAceYear and parOldAceNo.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parAceWordNum As String = Nothing, Optional ByVal parAceKind As String = Nothing, Optional ByVal parAceSDate As String = Nothing, Optional ByVal parAceEDate As String = Nothing, Optional ByVal parAceDataCnt As Integer = 0, Optional ByVal parAceMoney As Double = 0, Optional ByVal parAceTransferMoney As Double = 0, Optional ByVal parAceMemo As String = Nothing, Optional ByVal parAceDesc As String = Nothing, Optional ByVal parAceDataSourCode As String = Nothing, Optional ByVal parAceDataSourKind As String = Nothing, Optional ByVal parAceCreateUser As String = Nothing, Optional ByVal parAceCreateDTime As String = Nothing, Optional ByVal parAceModifyUser As String = Nothing, Optional ByVal parAceModifyDTime As String = Nothing, Optional ByVal parAceTransferFlag As String = Nothing, Optional ByVal parAceTransferDate As String = Nothing, Optional ByVal parAcePassFlag As String = Nothing, Optional ByVal parAcePassDate As String = Nothing, Optional ByVal parAcePassUser As String = Nothing, Optional ByVal parAcePassDTime As String = Nothing, Optional ByVal parAcePassMemo As String = Nothing, Optional ByVal parOldAceYear As Integer = 0, Optional ByVal parOldAceNo As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim tmpParams As New ParameterCollection
        tmpParams.Add(TableDBParameter.aceYear(parAceYear))
        ' IIf substitutes the new key when no old key is given. For example, with parAceNo 5 and
        ' parOldAceNo 3, the WHERE clause finds row 3 and renumbers it to 5. With parOldAceNo 0,
        ' both values are 5 and the row is updated in place.
        tmpParams.Add(TableDBParameter.OldaceYear(IIf(parOldAceYear <> 0, parOldAceYear, parAceYear)))
        tmpParams.Add(TableDBParameter.aceNo(parAceNo))
        tmpParams.Add(TableDBParameter.OldaceNo(IIf(parOldAceNo <> 0, parOldAceNo, parAceNo)))
        tmpParams.Add(TableDBParameter.aceWordNum(parAceWordNum))
        tmpParams.Add(TableDBParameter.aceKind(parAceKind))
        tmpParams.Add(TableDBParameter.aceSDate(parAceSDate))
        tmpParams.Add(TableDBParameter.aceEDate(parAceEDate))
        tmpParams.Add(TableDBParameter.aceDataCnt(parAceDataCnt))
        tmpParams.Add(TableDBParameter.aceMoney(parAceMoney))
        tmpParams.Add(TableDBParameter.aceTransferMoney(parAceTransferMoney))
        tmpParams.Add(TableDBParameter.aceMemo(parAceMemo))
        tmpParams.Add(TableDBParameter.aceDesc(parAceDesc))
        tmpParams.Add(TableDBParameter.aceDataSourCode(parAceDataSourCode))
        tmpParams.Add(TableDBParameter.aceDataSourKind(parAceDataSourKind))
        tmpParams.Add(TableDBParameter.aceCreateUser(parAceCreateUser))
        tmpParams.Add(TableDBParameter.aceCreateDTime(parAceCreateDTime))
        tmpParams.Add(TableDBParameter.aceModifyUser(parAceModifyUser))
        tmpParams.Add(TableDBParameter.aceModifyDTime(parAceModifyDTime))
        tmpParams.Add(TableDBParameter.aceTransferFlag(parAceTransferFlag))
        tmpParams.Add(TableDBParameter.aceTransferDate(parAceTransferDate))
        tmpParams.Add(TableDBParameter.acePassFlag(parAcePassFlag))
        tmpParams.Add(TableDBParameter.acePassDate(parAcePassDate))
        tmpParams.Add(TableDBParameter.acePassUser(parAcePassUser))
        tmpParams.Add(TableDBParameter.acePassDTime(parAcePassDTime))
        tmpParams.Add(TableDBParameter.acePassMemo(parAcePassMemo))
        ' CheckConnection receives the SQL text and the parameters together with the ByRef
        ' command, transaction and connection. When it returns True, this method owns the
        ' transaction from here on: it commits or rolls back below and then disposes the command
        ' and closes the connection. When it returns False, all of that is left to the caller.
        Dim tmpExeCmd As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpParams, GetEditSql)
        Try
            ' GetDBVal is called only to run the statement, and its returned value is discarded.
            ' Whatever the statement produces, success is reported as "Y".
            GetDBVal(parSqlCm)

            ' The commit is inside the Try, after the statement has run. A failed commit therefore
            ' also reaches the Catch and its rollback.
            If tmpExeCmd = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If tmpExeCmd = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Disposal is also gated on tmpExeCmd. A command and connection that the caller passed
            ' in survive this call, so the caller can run further statements in the same
            ' transaction.
            If tmpExeCmd = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row and returns "Y" on success; a failure is rethrown after the rollback. It
    ''' follows the same commit, rollback and dispose pattern as UpdateData. It adds no old-key
    ''' parameters, because GetInsertSql has no WHERE clause.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parAceWordNum As String = Nothing, Optional ByVal parAceKind As String = Nothing, Optional ByVal parAceSDate As String = Nothing, Optional ByVal parAceEDate As String = Nothing, Optional ByVal parAceDataCnt As Integer = 0, Optional ByVal parAceMoney As Double = 0, Optional ByVal parAceTransferMoney As Double = 0, Optional ByVal parAceMemo As String = Nothing, Optional ByVal parAceDesc As String = Nothing, Optional ByVal parAceDataSourCode As String = Nothing, Optional ByVal parAceDataSourKind As String = Nothing, Optional ByVal parAceCreateUser As String = Nothing, Optional ByVal parAceCreateDTime As String = Nothing, Optional ByVal parAceModifyUser As String = Nothing, Optional ByVal parAceModifyDTime As String = Nothing, Optional ByVal parAceTransferFlag As String = Nothing, Optional ByVal parAceTransferDate As String = Nothing, Optional ByVal parAcePassFlag As String = Nothing, Optional ByVal parAcePassDate As String = Nothing, Optional ByVal parAcePassUser As String = Nothing, Optional ByVal parAcePassDTime As String = Nothing, Optional ByVal parAcePassMemo As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim tmpParams As New ParameterCollection
        tmpParams.Add(TableDBParameter.aceYear(parAceYear))
        tmpParams.Add(TableDBParameter.aceNo(parAceNo))
        tmpParams.Add(TableDBParameter.aceWordNum(parAceWordNum))
        tmpParams.Add(TableDBParameter.aceKind(parAceKind))
        tmpParams.Add(TableDBParameter.aceSDate(parAceSDate))
        tmpParams.Add(TableDBParameter.aceEDate(parAceEDate))
        tmpParams.Add(TableDBParameter.aceDataCnt(parAceDataCnt))
        tmpParams.Add(TableDBParameter.aceMoney(parAceMoney))
        tmpParams.Add(TableDBParameter.aceTransferMoney(parAceTransferMoney))
        tmpParams.Add(TableDBParameter.aceMemo(parAceMemo))
        tmpParams.Add(TableDBParameter.aceDesc(parAceDesc))
        tmpParams.Add(TableDBParameter.aceDataSourCode(parAceDataSourCode))
        tmpParams.Add(TableDBParameter.aceDataSourKind(parAceDataSourKind))
        tmpParams.Add(TableDBParameter.aceCreateUser(parAceCreateUser))
        tmpParams.Add(TableDBParameter.aceCreateDTime(parAceCreateDTime))
        tmpParams.Add(TableDBParameter.aceModifyUser(parAceModifyUser))
        tmpParams.Add(TableDBParameter.aceModifyDTime(parAceModifyDTime))
        tmpParams.Add(TableDBParameter.aceTransferFlag(parAceTransferFlag))
        tmpParams.Add(TableDBParameter.aceTransferDate(parAceTransferDate))
        tmpParams.Add(TableDBParameter.acePassFlag(parAcePassFlag))
        tmpParams.Add(TableDBParameter.acePassDate(parAcePassDate))
        tmpParams.Add(TableDBParameter.acePassUser(parAcePassUser))
        tmpParams.Add(TableDBParameter.acePassDTime(parAcePassDTime))
        tmpParams.Add(TableDBParameter.acePassMemo(parAcePassMemo))
        ' The parameter collection must cover every placeholder in GetInsertSql. A column added to
        ' the insert text needs a matching TableDBParameter entry above.
        Dim tmpExeCmd As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpParams, GetInsertSql)
        Try
            GetDBVal(parSqlCm)

            If tmpExeCmd = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If tmpExeCmd = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If tmpExeCmd = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row by its key after the batch has stamped the given modify user and time on it.
    ''' It returns "Y" when the batch runs, and a failure is rethrown after the rollback. A key that
    ''' matches no row is not treated as an error here.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parAceModifyUser As String = Nothing, Optional ByVal parAceModifyDTime As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim tmpParams As New ParameterCollection
        tmpParams.Add(TableDBParameter.aceYear(parAceYear))
        tmpParams.Add(TableDBParameter.aceNo(parAceNo))
        tmpParams.Add(TableDBParameter.aceModifyUser(parAceModifyUser))
        tmpParams.Add(TableDBParameter.aceModifyDTime(parAceModifyDTime))
        ' The same CheckConnection ownership rule as UpdateData applies, but here the command runs
        ' the two-statement batch from GetDeleteSql.
        Dim tmpExeCmd As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpParams, GetDeleteSql)
        Try
            GetDBVal(parSqlCm)
            If tmpExeCmd = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If tmpExeCmd = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If tmpExeCmd = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the selected rows as a DataTable named actPayeeMain. If the caller passes a
    ''' parameter collection, the year and number parameters are appended to that same collection,
    ''' so the caller's object still carries them after the call returns.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parAceYear As Integer = 0, Optional ByVal parAceNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim tmpParams As ParameterCollection = parParams
        If tmpParams Is Nothing Then
            tmpParams = New ParameterCollection
        End If
        ' The year parameter is added even for 0, to satisfy the aceYear condition that
        ' GetSelectSql always emits.
        tmpParams.Add(TableDBParameter.aceYear(parAceYear))
        If parAceNo <> 0 Then
            tmpParams.Add(TableDBParameter.aceNo(parAceNo))
        End If
        Try
            Dim tmpSqlCmd As SqlCommand
            tmpSqlCmd = CreateSqlCommand(GetSelectSql(parAceYear, parAceNo, parSelectTxt, parWhereTxt, parOrderTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans)
            ' The table is renamed before it is returned. The AutoUpdateDataToDBSrv overloads
            ' depend on this name, so a table fetched here can be sent back without being renamed.
            Dim tmpDT As DataTable = GetDBTable(tmpSqlCmd)
            tmpDT.TableName = TableName
            Return tmpDT
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(0, 0, Nothing, " And 1=2 ")
    End Function
    ''' <summary>
    ''' Builds the table locally, with no database call. Every column is string-typed, including
    ''' OldaceYear and OldaceNo, which mirror UpdateData's old-key arguments so that one row can
    ''' hold both the new key and the old key.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim oDT As New DataTable
        With oDT
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldaceYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldaceNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceWordNum", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceSDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceEDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceDataCnt", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceTransferMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceDesc", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceDataSourCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceDataSourKind", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceCreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceCreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceKind", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceTransferFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acePassFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("aceTransferDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .TableName = TableName
        End With
        Return oDT
    End Function
    ''' <summary>
    ''' Returns only the aceYear and aceNo columns for the matching rows. Any select text the caller
    ''' passes is ignored, because tmpSql replaces it.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAceYear As Integer = 0, Optional ByVal parAceNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim tmpParams As ParameterCollection = parParams
        If tmpParams Is Nothing Then
            tmpParams = New ParameterCollection
        End If
        tmpParams.Add(TableDBParameter.aceYear(parAceYear))
        If parAceNo <> 0 Then
            tmpParams.Add(TableDBParameter.aceNo(parAceNo))
        End If
        Dim tmpSql As String = " Select aceYear, aceNo"
        Try
            Dim tmpSqlCmd As SqlCommand
            tmpSqlCmd = CreateSqlCommand(GetSelectSql(parAceYear, parAceNo, tmpSql, parWhereTxt, parOrderTxt), tmpParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim tmpDT As DataTable = GetDBTable(tmpSqlCmd)
            tmpDT.TableName = TableName
            Return tmpDT
        Catch ex As Exception
            Throw ex
        Finally
            ' When no transaction was passed in, the connection is handed to CloseCn as soon as
            ' the table has been read. Inside a caller's transaction, the connection is left open.
            If parSqlTrans Is Nothing Then
                CloseCn(parSqlCn)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the key columns locally, typed Int32 and named from TablePKColName. This differs from
    ''' GetEmptyDTByStringType, which gives the same key columns as strings.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim oDT As New DataTable

        Dim oDC As DataColumn

        oDC = New DataColumn
        oDC.ColumnName = TablePKColName.aceYear
        oDC.DataType = Type.GetType("System.Int32")
        oDT.Columns.Add(oDC)


        oDC = New DataColumn
        oDC.ColumnName = TablePKColName.aceNo
        oDC.DataType = Type.GetType("System.Int32")
        oDT.Columns.Add(oDC)

        Return oDT
    End Function
    ''' <summary>
    ''' Proposes the next key value as a string. It reads the maximum of whichever key part is
    ''' passed as 0 within the given year and returns that maximum plus one, or "1" when the result
    ''' is empty.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parAceYear As Integer = 0, Optional ByVal parAceNo As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim tmpParams As New ParameterCollection
        Dim tmpSql As String
        Dim tmpCode As String
        tmpParams.Add(TableDBParameter.aceYear(parAceYear))
        If parAceNo <> 0 Then
            tmpParams.Add(TableDBParameter.aceNo(parAceNo))
        End If
        ' tmpSql starts out as Nothing, and Nothing compares equal to "". The first Max term
        ' therefore gets no leading comma, and only a second term is preceded by ", ".
        If parAceYear = 0 Then
            If tmpSql <> Nothing Then
                tmpSql &= ", "
            End If
            tmpSql &= "Max(aceYear) As aceYear"
        End If
        If parAceNo = 0 Then
            If tmpSql <> Nothing Then
                tmpSql &= ", "
            End If
            tmpSql &= "Max(aceNo) As aceNo"
        End If
        ' Example: with parAceYear 7 and parAceNo 0, the statement becomes " Select Max(aceNo) As
        ' aceNo  From ActPayeeMain Where 1=1 And aceYear = @paraceYear Order By 1". This returns
        ' the highest number used in year 7.
        tmpSql = " Select " & tmpSql
        Try
            Dim tmpSqlCmd As SqlCommand = CreateSqlCommand(GetSelectSql(parAceYear, parAceNo, tmpSql), tmpParams, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a null result, such as a year that has no rows yet, into the
            ' empty string tested next.
            tmpCode = GetDBVal(tmpSqlCmd) & ""
            If tmpCode = "" Then
                tmpCode = "1"
            Else
                If IsNumeric(tmpCode) Then
                    ' VB converts the string to a number for the +1 and then back to a string. For
                    ' example, a maximum of "41" yields "42".
                    tmpCode = tmpCode + 1
                Else
                    tmpCode = tmpCode + 1
                End If
            End If
            Return tmpCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' A thin wrapper over GetSelectDT that always selects only the key columns. Any select text
    ''' the caller passes is replaced, while the where text, order text, parameters and connection
    ''' objects are passed through unchanged.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parAceYear As Integer = 0, Optional ByVal parAceNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim tmpSql As String = " Select aceYear, aceNo"
        Try
            Return GetSelectDT(parAceYear, parAceNo, tmpSql, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Hands a whole DataTable to SqlDmlPreparation, which applies the requested kind of DML to the
    ''' database. The two-argument CheckConnection decides whether this call owns the transaction.
    ''' If it does, the call commits or rolls back, then closes the connection and disposes the
    ''' transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim tmpExeCmd As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim oSqlDmlPreparation As New MyAutoUpdateDBData.SqlDmlPreparation
            With oSqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table is taken from the DataTable's own name. A table obtained from
                ' this class's select methods is already named actPayeeMain.
                .TableName = parDT.TableName
                .UpdateData()
            End With


            If tmpExeCmd = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If tmpExeCmd = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup here differs from the single-row writers: it goes through CloseCn and also
            ' disposes the transaction, and it does so only when this call opened the work itself.
            If tmpExeCmd = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies the DataSet table by table through the DataTable overload. Each table receives the
    ''' same connection and transaction objects, and a failure in any table ends the loop and
    ''' reaches this method's Catch.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim tmpExeCmd As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim oDT As DataTable
            ' The tables are processed in the order they appear in the DataSet's Tables
            ' collection. Each table's TableName selects its target, so every table in the set
            ' must carry the name of a real table.
            For Each oDT In parDS.Tables
                AutoUpdateDataToDBSrv(oDT, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next

            ' The commit happens only after every table has been processed. It is gated by this
            ' outer call's own CheckConnection result, not by the results of the inner calls.
            If tmpExeCmd = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If tmpExeCmd = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If tmpExeCmd = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
