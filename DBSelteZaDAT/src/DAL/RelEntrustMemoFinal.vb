' Builds the SQL for the RelEntrustMemoFinal link table, which pairs a PrjCaseKeys value with a
' MemoKeys value, and runs that SQL through the MyDBTools helpers. InsertData, UpdateData and
' DeleteData each fill a parameter collection and pass it with their SQL text to CheckConnection.
' The Boolean that CheckConnection returns decides whether the method commits, rolls back and
' disposes the objects itself, or leaves that to a caller who passed its own connection and
' transaction. Every read goes through GetSelectSql, which joins ficEntrustMemo and adds the key
' filters only when a key is given. The parameter collection must receive those keys under the
' same conditions. The two AutoUpdateDataToDBSrv overloads hand whole DataTables to
' SqlDmlPreparation under one connection and transaction.
Imports System.Data.SqlClient
Imports DB.SelteZa.DAT.DataModule.RelEntrustMemoFinal

Namespace DAL


''' <summary>
''' All members are Shared and hold no state between calls. Connection, transaction and parameter
''' objects travel only through arguments.
''' </summary>
Public Class RelEntrustMemoFinal


    ''' <summary>
    ''' Get Delete SQL statement.
    ''' </summary>
    ''' <returns>SQL statement.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDeleteSql() As String
        Dim sqlTxt As String

        sqlTxt = " Delete From  RelEntrustMemoFinal" & vbCrLf
        ' "Where 1=1" lets each following condition begin with "And", so conditions can be added
        ' or removed without fixing up the first one.
        sqlTxt += " Where 1=1 " & vbCrLf
        ' The command must carry parameters with exactly these @par names. DeleteData adds them
        ' through TableDBParameter. A pair that matches no row deletes nothing and raises no
        ' error.
        sqlTxt += " And PrjCaseKeys = @parPrjCaseKeys" & vbCrLf
        sqlTxt += " And MemoKeys = @parMemoKeys" & vbCrLf
        sqlTxt += "; "
        Return sqlTxt
    End Function

    ''' <summary>
    ''' Get Edit SQL statement.
    ''' </summary>
    ''' <returns>SQL statement.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetEditSql() As String
        Dim sqlTxt As String

        ' Both key columns are set to the new values, and the row is found by the old values, so
        ' this statement can re-key a row. When no row matches, zero rows change without an error.
        sqlTxt = " Update RelEntrustMemoFinal Set " & vbCrLf
        sqlTxt += "               PrjCaseKeys = @parPrjCaseKeys, MemoKeys = @parMemoKeys " & vbCrLf
        sqlTxt += "    Where 1=1 " & vbCrLf
        sqlTxt += "                And PrjCaseKeys = @parOldPrjCaseKeys" & vbCrLf
        sqlTxt += "                And MemoKeys = @parOldMemoKeys" & vbCrLf
        Return sqlTxt
    End Function

    ''' <summary>
    ''' Get Insert SQL statement.
    ''' </summary>
    ''' <returns>SQL statement.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetInsertSql() As String
        Dim sqlTxt As String

        ' Only the two key columns are written, so any other column of the table gets its database
        ' default.
        sqlTxt = " Insert Into RelEntrustMemoFinal ( " & vbCrLf
        sqlTxt += "PrjCaseKeys , MemoKeys                       " & vbCrLf
        sqlTxt += "                                  ) Values (" & vbCrLf
        sqlTxt += "@parPrjCaseKeys , @parMemoKeys                       " & vbCrLf
        sqlTxt += "                            )"
        Return sqlTxt
    End Function

    ''' <summary>
    ''' Get Select SQL statement.
    ''' </summary>
    ''' <returns>SQL statement.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSelectSql(Optional ByVal parPrjCaseKeys As String = Nothing, _
                                    Optional ByVal parMemoKeys As String = Nothing, _
                                    Optional ByVal parSelectTxt As String = Nothing, _
                                    Optional ByVal parWhereTxt As String = Nothing, _
                                    Optional ByVal parOrderTxt As String = Nothing) As String
        Dim sqlTxt As String

        ' In VB, a string compared with Nothing treats Nothing as "". Both Nothing and an empty
        ' string therefore fall back to the default select list. A caller's select text needs no
        ' trailing space, because the From clause starts with spaces.
        If parSelectTxt <> Nothing Then
            sqlTxt = parSelectTxt
        Else
            ' With no select text, "*" returns the columns of both the link table and the joined
            ' ficEntrustMemo.
            sqlTxt = " Select Top 100 Percent * "
        End If
        sqlTxt += "  From  RelEntrustMemoFinal R " & vbCrLf
        ' This is an inner join, so only link rows whose MemoKeys equals the trimmed memoYear, a
        ' colon and the trimmed memoNo are returned. For example, memoYear " 7" and memoNo "15"
        ' match MemoKeys "7:15".
        sqlTxt += "       Join ficEntrustMemo E On LTrim(memoYear) + ':' + LTrim(memoNo)=MemoKeys " & vbCrLf
        sqlTxt += "   Where 1=1 " & vbCrLf
        ' A key filter appears only for a non-empty key. Callers add the matching parameter under
        ' the same test, so a filter never refers to a missing parameter.
        If parPrjCaseKeys <> Nothing Then
            sqlTxt += " And PrjCaseKeys =  @parPrjCaseKeys"
        End If
        If parMemoKeys <> Nothing Then
            sqlTxt += " And MemoKeys =  @parMemoKeys"
        End If
        ' The extra where text is appended verbatim after the other conditions, so it must start
        ' with " And". Any parameters it uses must already be in the collection the caller passes.
        If parWhereTxt <> Nothing Then
            sqlTxt += parWhereTxt
        End If
        ' Order By is always emitted. Without caller text it sorts by the first selected column
        ' ("1"), which also works for the single unnamed column of the dropdown query.
        sqlTxt += "  Order By  "
        If parOrderTxt <> Nothing Then
            sqlTxt += parOrderTxt
        Else
            sqlTxt += "  1  "
        End If
        Return sqlTxt
    End Function


    ''' <summary>
    ''' GetSelectDT, GetPrimaryKeyDataDT and GetEmptyDTByStringType stamp this name on their tables.
    ''' The DataTable overload of AutoUpdateDataToDBSrv forwards the table's own name to
    ''' SqlDmlPreparation.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "RelEntrustMemoFinal"
        End Get
    End Property

    ''' <summary>
    ''' Update data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateData(ByVal parPrjCaseKeys As String, _
                                 ByVal parMemoKeys As String, _
                                 Optional ByVal parOldPrjCaseKeys As String = Nothing, _
                                 Optional ByVal parOldMemoKeys As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim par As New MyDBTools.DBBaseTool.ParameterCollection(), isNewLocalTrans As Boolean
        par.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        ' When the old keys are omitted, they default to the new keys, so the Where clause finds
        ' the row by its current values. For example, UpdateData("A", "7:15") rewrites the row
        ' "A"/"7:15" to the same values instead of re-keying it.
        par.Add(TableDBParameter.OldPrjCaseKeys(IIf(parOldPrjCaseKeys <> Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
        par.Add(TableDBParameter.MemoKeys(parMemoKeys))
        par.Add(TableDBParameter.OldMemoKeys(IIf(parOldMemoKeys <> Nothing, parOldMemoKeys, parMemoKeys)))

        ' CheckConnection receives the SQL text and parameters together with the connection,
        ' transaction and command. Its result decides who owns the commit and the cleanup below.
        isNewLocalTrans = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, par, GetEditSql)

        Try
            ' The value GetDBVal returns is discarded. The method returns "Y" whenever no
            ' exception occurs, even if zero rows were updated.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            ' When the caller supplied the transaction, this method does not commit. The caller's
            ' later Commit decides whether the update is kept.
            If isNewLocalTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If isNewLocalTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' The command and connection are released only when this call owns them. A caller's
            ' connection stays open for further calls in the same transaction.
            If isNewLocalTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Add Data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertData(ByVal parPrjCaseKeys As String, _
                                      ByVal parMemoKeys As String, _
                                      Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' This follows the same ownership pattern as UpdateData, with only the two new keys as
        ' parameters.
        Dim par As New MyDBTools.DBBaseTool.ParameterCollection(), isNewLocalTrans As Boolean
        par.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        par.Add(TableDBParameter.MemoKeys(parMemoKeys))


        isNewLocalTrans = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, par, GetInsertSql)

        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If isNewLocalTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If isNewLocalTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isNewLocalTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delete Data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteData(ByVal parPrjCaseKeys As String, _
                                      ByVal parMemoKeys As String, _
                                      Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' This function has no As clause, so VB types its return as Object. It still returns the
        ' string "Y" on success.
        Dim par As New MyDBTools.DBBaseTool.ParameterCollection(), isNewLocalTrans As Boolean
        par.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        par.Add(TableDBParameter.MemoKeys(parMemoKeys))

        isNewLocalTrans = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, par, GetDeleteSql)
        Try
            ' The row is matched on both keys. A pair that does not exist still reaches the commit
            ' and returns "Y".
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If isNewLocalTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If isNewLocalTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isNewLocalTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Get Select DataTable.
    ''' </summary>
    ''' <param name="parPrjCaseKeys"></param>
    ''' <param name="parMemoKeys"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <param name="parParams"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSelectDT(Optional ByVal parPrjCaseKeys As String = Nothing, _
                                       Optional ByVal parMemoKeys As String = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' The key parameters are added into the caller's collection itself, because it is passed
        ' ByRef. Reusing one collection for a second call carries the earlier parameters into it.
        Dim par As MyDBTools.DBBaseTool.ParameterCollection = parParams
        If par Is Nothing Then par = New MyDBTools.DBBaseTool.ParameterCollection()
        If parPrjCaseKeys <> Nothing Then
            par.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        End If
        If parMemoKeys <> Nothing Then
            par.Add(TableDBParameter.MemoKeys(parMemoKeys))
        End If

        Try
            Dim sqlTxt As String
            sqlTxt = GetSelectSql(parPrjCaseKeys, parMemoKeys, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim sqlCm As SqlCommand
            ' Nothing is passed in place of parSqlCm, so this read always gets a command from
            ' CreateSqlCommand. Only the connection and transaction are taken from the caller.
            sqlCm = MyDBTools.DBSQLTool.CreateSqlCommand(sqlTxt, par, Nothing, parSqlCn, parSqlTrans)
            Dim dataTable As DataTable
            dataTable = MyDBTools.DBSQLTool.GetDBTable(sqlCm)
            ' The name is set after loading, so the table can go straight back to
            ' AutoUpdateDataToDBSrv, which reads parDT.TableName.
            dataTable.TableName = TableName
            Return dataTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Get Empty DataTable.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmptyDT() As DataTable
        '=====Begin 網頁查詢條件=====
        Dim parWhereTxt As String = " And 1=2 "
        '=====End 網頁查詢條件=====
        Return GetSelectDT(parPrjCaseKeys:=Nothing, parMemoKeys:=Nothing, parSelectTxt:=Nothing, parWhereTxt:=parWhereTxt, parOrderTxt:=Nothing)
    End Function

    ''' <summary>
    ''' Get Empty data table by String Type.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        ' The Old columns let one row carry both the current and the original keys, the same pairs
        ' that UpdateData takes as parameters. All four columns are strings.
        Dim dataTable As New DataTable
        dataTable.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PrjCaseKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dataTable.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldPrjCaseKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dataTable.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("MemoKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dataTable.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldMemoKeys", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dataTable.TableName = TableName
        Return dataTable
    End Function


    ''' <summary>
    ''' Get DataTable for TableColName.PrjCaseKeys and TableColName.MemoKeys type only.
    ''' </summary>
    ''' <param name="parPrjCaseKeys"></param>
    ''' <param name="parMemoKeys"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <param name="parParams"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parPrjCaseKeys As String = Nothing, _
                                       Optional ByVal parMemoKeys As String = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        ' The filters and parameter handling match GetSelectDT. The select list is always forced
        ' to the two key columns, so parSelectTxt has no effect.
        Dim par As MyDBTools.DBBaseTool.ParameterCollection = parParams
        If par Is Nothing Then par = New MyDBTools.DBBaseTool.ParameterCollection()
        If parPrjCaseKeys <> Nothing Then
            par.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        End If
        If parMemoKeys <> Nothing Then
            par.Add(TableDBParameter.MemoKeys(parMemoKeys))
        End If
        Dim sqlColTxt As String
        sqlColTxt = " Select PrjCaseKeys, MemoKeys"
        ' Decided before the query runs: the Finally block calls CloseCn only when the caller
        ' supplied neither a connection nor a transaction.
        Dim isOwnCn As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing
        Try
            Dim sqlTxt As String
            sqlTxt = GetSelectSql(parPrjCaseKeys, parMemoKeys, sqlColTxt, parWhereTxt, parOrderTxt)
            Dim sqlCm As SqlCommand
            sqlCm = MyDBTools.DBSQLTool.CreateSqlCommand(sqlTxt, par, Nothing, parSqlCn, parSqlTrans)
            Dim dataTable As DataTable
            dataTable = MyDBTools.DBSQLTool.GetDBTable(sqlCm)
            dataTable.TableName = TableName
            Return dataTable
        Catch ex As Exception
            Throw ex
        Finally
            If isOwnCn Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Get DataTable for TableColName.PrjCaseKeys and TableColName.MemoKeys type only.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' The columns are named from TablePKColName and typed String. Unlike
        ' GetEmptyDTByStringType, this table has no rows and no TableName set.
        Dim dataTable As New DataTable
        Dim dataColumn As DataColumn

        dataColumn = New DataColumn
        dataColumn.ColumnName = TablePKColName.PrjCaseKeys
        dataColumn.DataType = System.Type.GetType("System.String")
        dataTable.Columns.Add(dataColumn)
        dataColumn = New DataColumn
        dataColumn.ColumnName = TablePKColName.MemoKeys
        dataColumn.DataType = System.Type.GetType("System.String")
        dataTable.Columns.Add(dataColumn)
        Return dataTable
    End Function

    ''' <summary>
    ''' The largest all-digit value of the column compared as a number, else its text maximum.
    ''' </summary>
    Private Shared Function GetNumericMaxSql(ByVal parColName As String) As String
        ' Each value is trimmed first. The CASE yields a Decimal(38, 0) only for non-empty text
        ' with no character outside 0-9, and Max takes the largest of those. When no value is all
        ' digits, that Max is NULL, and Coalesce falls back to the text maximum of the raw column.
        ' For example, '9', '10' and 'A:3' give '10', while 'A:3' and 'A:12' give 'A:3' by text
        ' order.
        Dim col As String = "LTrim(RTrim(" & parColName & "))"
        Return "Coalesce(LTrim(Max(Case When " & col & " <> '' And " & col & " Not Like '%[^0-9]%' Then Cast(" & col & " As Decimal(38, 0)) End)), Max(" & parColName & "))"
    End Function

    ''' <summary>
    ''' Get Max Primary Key Code
    ''' </summary>
    ''' <param name="parPrjCaseKeys"></param>
    ''' <param name="parMemoKeys"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNewPKCode(Optional ByVal parPrjCaseKeys As String = Nothing, _
                                    Optional ByVal parMemoKeys As String = Nothing, _
                                    Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                    Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                    Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' Each key that is supplied becomes a filter. Each key that is left out gets a maximum
        ' expression in the select list.
        Dim par As New MyDBTools.DBBaseTool.ParameterCollection(), sql As String
        If parPrjCaseKeys <> Nothing Then
            par.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        End If
        If parMemoKeys <> Nothing Then
            par.Add(TableDBParameter.MemoKeys(parMemoKeys))
        End If
        If parPrjCaseKeys = Nothing Then
            ' sql starts as Nothing, so the first expression gets no leading comma. VB treats
            ' Nothing as "" when it is concatenated.
            If sql <> Nothing Then sql += ", "
            sql += GetNumericMaxSql("PrjCaseKeys") & " As PrjCaseKeys"
        End If
        If parMemoKeys = Nothing Then
            If sql <> Nothing Then sql += ", "
            sql += GetNumericMaxSql("MemoKeys") & " As MemoKeys"
        End If
        ' The finished list is passed to GetSelectSql as its select text. The maximum is therefore
        ' taken over the joined rows that survive the key filters, and the default Order By 1 is
        ' appended.
        sql = " Select " & sql
        Try
            Dim sqlCm As SqlCommand, objVal As String
            ' Unlike the other reads, this call forwards parSqlCm to CreateSqlCommand.
            sqlCm = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parPrjCaseKeys, parMemoKeys, sql), par, parSqlCm, parSqlCn, parSqlTrans)
            ' Concatenating with "" turns Nothing or DBNull into "". For example, with no matching
            ' rows, Max returns NULL and the code goes to the "1" branch.
            objVal = MyDBTools.DBSQLTool.GetDBVal(sqlCm) & ""
            If objVal = "" Then
                objVal = "1"
            Else
                ' A plain number is incremented as a Double. For example, "10" becomes "11".
                If IsNumeric(objVal) Then
                    objVal = CStr(CDbl(objVal) + 1)
                Else
                    ' For text such as "7:15", only the part after the last colon is incremented,
                    ' giving "7:16". With no colon, pos is -1, so the whole text goes to CDbl, and
                    ' non-numeric text throws there.
                    Dim pos As Integer = objVal.LastIndexOf(":"c)
                    objVal = objVal.Substring(0, pos + 1) & CStr(CDbl(objVal.Substring(pos + 1)) + 1)
                End If
            End If
            Return objVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Get DataTable for DropDownList.
    ''' </summary>
    ''' <param name="parPrjCaseKeys"></param>
    ''' <param name="parMemoKeys"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt">Order By must contain TableColName.PrjCaseKeys and TableColName.MemoKeys.</param>
    ''' <param name="parParams"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSelectDTForDDL(Optional ByVal parPrjCaseKeys As String = Nothing, _
                                             Optional ByVal parMemoKeys As String = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim selectTxt As String
        ' This returns one unnamed text column of the form "case:memo" for list binding.
        ' parSelectTxt is replaced here.
        selectTxt = " Select LTrim(PrjCaseKeys) + ':' + LTrim(MemoKeys)"
        ' The concatenated column has no alias, and by default it is sorted with Order By 1 as
        ' text. For example, "A:10" comes before "A:9".
        Try
            Return GetSelectDT(parPrjCaseKeys, parMemoKeys, selectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Update Data To DB Server
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                                            Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                            Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim isNewLocalTrans As Boolean
        ' A Nothing table is skipped entirely, so no connection is checked or opened.
        If parDT IsNot Nothing Then
            ' Only the connection and transaction are checked here. No SQL text or parameters are
            ' given, because SqlDmlPreparation builds its own statements.
            isNewLocalTrans = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)
            Try
                With New MyAutoUpdateDBData.SqlDmlPreparation
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    ' The target table is taken from the DataTable's own name, so it must name a
                    ' real database table. Tables built by this class carry TableName.
                    .TableName = parDT.TableName
                    .UpdateData()
                End With
                If isNewLocalTrans Then parSqlTrans.Commit()
            Catch ex As Exception
                If isNewLocalTrans Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' The connection is closed through CloseCn and the transaction disposed only when
                ' this call owns them. A caller's transaction stays usable afterwards.
                If isNewLocalTrans Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Update Data To DB Server
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                                           Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                           Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim isNewLocalTrans As Boolean
        ' One check covers the whole DataSet. Each table is then handed the same connection and
        ' transaction, and this overload commits or rolls back once after the loop when its own
        ' flag is set.
        isNewLocalTrans = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)
        Dim dataTable As DataTable
        Try
            ' A Nothing DataSet throws inside the Try, so an owned transaction is rolled back
            ' before the exception reaches the caller.
            For Each dataTable In parDS.Tables
                AutoUpdateDataToDBSrv(dataTable, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If isNewLocalTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If isNewLocalTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isNewLocalTrans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub


End Class

End Namespace
