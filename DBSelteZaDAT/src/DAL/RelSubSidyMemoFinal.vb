' Builds parameterized SQL text for a link table keyed by PrjCaseKeys and MemoKeys, and runs
' select, insert, update and delete against it. Data is returned as DataTables, or as a "Y" status
' for writes. The Get...Sql builders emit placeholders named by TableDBPara. Each data method
' fills a ParameterCollection with the matching TableDBParameter values and hands both to the
' MyDBTools helpers. Write methods take an optional command, connection and transaction. When
' CheckConnection returns True, the method commits or rolls back and then releases those objects
' itself; otherwise the transaction is left to the caller. Key generation, combo lists and the
' bulk-update overloads are layered over the same select builder or over SqlDmlPreparation.
Imports DB.SelteZa.DAT.DataModule.RelSubSidyMemoFinal
Namespace DAL
Public Class RelSubSidyMemoFinal

#Region "SQL"

    Public Shared Function GetDeleteSql() As String
        Dim strSQL As String

        ' With both keys the text reads Delete From <table> Where 1=1 And <PrjCaseKeys col> =
        ' <param> And <MemoKeys col> = <param>. Neither filter is optional, so both placeholders
        ' must always be bound, as DeleteData does.
        strSQL = _
              " Delete From  " & TableDBName.RelSubSidyMemoFinal & vbCrLf & _
              " Where 1=1 " & vbCrLf & _
              " And " & TableDBColName.PrjCaseKeys & " = " & TableDBPara.PrjCaseKeys & vbCrLf & _
              " And " & TableDBColName.MemoKeys & " = " & TableDBPara.MemoKeys & vbCrLf & _
              "; "

        Return strSQL
    End Function

    ''' <summary>
    ''' Set uses the new-key placeholders and Where uses the Old placeholders, so one statement can
    ''' move a row from its old key pair to a new one. UpdateData binds all four.
    ''' </summary>
    Public Shared Function GetEditSql() As String
        Dim strSQL As String

        strSQL = _
              " Update " & TableDBName.RelSubSidyMemoFinal & " Set " & vbCrLf & _
              "               " & TableDBColName.PrjCaseKeys & " = " & TableDBPara.PrjCaseKeys & ", " & _
                                  TableDBColName.MemoKeys & " = " & TableDBPara.MemoKeys & " " & vbCrLf & _
              "    Where 1=1 " & vbCrLf & _
              "                And " & TableDBColName.PrjCaseKeys & " = " & TableDBPara.OldPrjCaseKeys & vbCrLf & _
              "                And " & TableDBColName.MemoKeys & " = " & TableDBPara.OldMemoKeys & vbCrLf & _
              ""

        Return strSQL
    End Function

    Public Shared Function GetInsertSql() As String
        Dim strSQL As String

        ' The column list and the Values list are matched by position, so both must keep the same
        ' order: PrjCaseKeys, then MemoKeys.
        strSQL = " Insert Into " & TableDBName.RelSubSidyMemoFinal & " ( " & vbCrLf & TableDBColName.PrjCaseKeys & " , " & TableDBColName.MemoKeys & "                       " & vbCrLf & _
                                        "                                  " & ") Values (" & vbCrLf & _
                                        TableDBPara.PrjCaseKeys & " , " & TableDBPara.MemoKeys & "                       " & vbCrLf & _
                                        "                            )"

        Return strSQL
    End Function

    '<param name="parSelectTxt">Select 串</param>
    '<param name="parWhereTxt">Where 串</param>
    '<param name="parOrderTxt">Order By 串</param>
    Public Shared Function GetSelectSql(Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parMemoKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim strSQL As String

        ' VB compares a String with Nothing as if it were an empty string. An empty parSelectTxt
        ' therefore counts as omitted, and the same holds for every "<> Nothing" and "= Nothing"
        ' test on strings in this class.
        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            ' The default projection is every column, with Top 100 Percent keeping all rows.
            strSQL = " Select Top 100 Percent * "
        End If

        ' "Where 1=1" is always true, so each later filter can begin with " And " no matter which
        ' filters came before it.
        strSQL += " " & _
                  " From  " & TableDBName.RelSubSidyMemoFinal & vbCrLf & _
                  "  Where 1=1 " & vbCrLf

        ' A key filter adds only a placeholder. Callers must bind the matching parameter under the
        ' same condition, as GetSelectDT and GetNewPKCode do.
        If parPrjCaseKeys <> Nothing Then
            strSQL += " And " & TableDBColName.PrjCaseKeys & " =  " & TableDBPara.PrjCaseKeys
        End If

        If parMemoKeys <> Nothing Then
            strSQL += " And " & TableDBColName.MemoKeys & " =  " & TableDBPara.MemoKeys
        End If


        '<param name="parWhereTxt">Where 串</param>
        If parWhereTxt <> Nothing Then
            ' parWhereTxt is appended verbatim right after the key filters, so it must start with
            ' its own " And ". GetEmptyDT, for example, passes " And 1=2 ".
            strSQL += parWhereTxt
        End If

        ' Order By is always emitted. Without parOrderTxt it becomes "Order By 1", which sorts by
        ' the first selected column.
        strSQL += " " & _
                  " Order By  "

        If parOrderTxt <> Nothing Then
            strSQL += parOrderTxt
        Else
            strSQL += " " & _
                      " 1  "
        End If

        Return strSQL
    End Function

    Public Shared ReadOnly Property TableName() As String
        Get
            ' This name is also given to every DataTable the select methods return.
            Return TableDBName.RelSubSidyMemoFinal
        End Get
    End Property
#End Region

#Region "Update"

    Public Shared Function UpdateData(ByVal parPrjCaseKeys As String, _
                                      ByVal parMemoKeys As String, _
                                      Optional ByVal parOldPrjCaseKeys As String = Nothing, _
                                      Optional ByVal parOldMemoKeys As String = Nothing, _
                                      Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As Data.SqlClient.SqlTransaction = Nothing) As String
        ' When the old keys are omitted they default to the new ones, and the statement rewrites
        ' the row in place. For example, new ("P1","M2") with old ("P1","M1") moves memo M1 to M2
        ' under P1. Returns "Y" on success; any error is rethrown.
        Dim bolNewByMe As Boolean

        '參數
        Dim parParams As New MyDBTools.DBBaseTool.ParameterCollection
        parParams.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        parParams.Add(TableDBParameter.OldPrjCaseKeys(IIf(parOldPrjCaseKeys <> Nothing, parOldPrjCaseKeys, parPrjCaseKeys)))
        parParams.Add(TableDBParameter.MemoKeys(parMemoKeys))
        parParams.Add(TableDBParameter.OldMemoKeys(IIf(parOldMemoKeys <> Nothing, parOldMemoKeys, parMemoKeys)))

        ' CheckConnection receives the parameters and the edit SQL, and parSqlCm is then executed.
        ' The helper is relied on to prepare the command, and its Boolean result decides who owns
        ' the transaction.
        bolNewByMe = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, parParams, GetEditSql())

        Try
            '執行
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            ' Commit happens only when the flag is True. A caller-supplied transaction stays open,
            ' so several calls can be grouped and committed together.
            If bolNewByMe Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            ' Rollback uses the same condition, so an outer transaction is left for the caller to
            ' roll back after the rethrow.
            If bolNewByMe Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Disposal happens only when the flag is True, so a caller's command and connection
            ' remain usable after the call.
            If bolNewByMe Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    Public Shared Function InsertData(ByVal parPrjCaseKeys As String, _
                                      ByVal parMemoKeys As String, _
                                      Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As Data.SqlClient.SqlTransaction = Nothing) As String
        ' Adds one row from the two key values. Ownership, commit and rollback follow the same
        ' rule as UpdateData.
        Dim bolNewByMe As Boolean

        '參數
        Dim parParams As New MyDBTools.DBBaseTool.ParameterCollection
        parParams.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        parParams.Add(TableDBParameter.MemoKeys(parMemoKeys))

        bolNewByMe = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, parParams, GetInsertSql())

        Try
            '執行
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If bolNewByMe Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If bolNewByMe Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolNewByMe Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    Public Shared Function DeleteData(ByVal parPrjCaseKeys As String, _
                                      ByVal parMemoKeys As String, _
                                      Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As Data.SqlClient.SqlTransaction = Nothing)
        ' Removes the row matching both keys under the same ownership rule. It also yields "Y" on
        ' success.
        Dim bolNewByMe As Boolean

        '參數
        Dim parParams As New MyDBTools.DBBaseTool.ParameterCollection
        parParams.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        parParams.Add(TableDBParameter.MemoKeys(parMemoKeys))

        bolNewByMe = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, parParams, GetDeleteSql())

        Try
            '執行
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If bolNewByMe Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If bolNewByMe Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolNewByMe Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

#End Region

#Region "DataTable"

    '<param name="parWhereTxt">Where 串</param>
    '<param name="parOrderTxt">Order By 串</param>
    Public Shared Function GetSelectDT(Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parMemoKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As Data.SqlClient.SqlTransaction = Nothing) As DataTable

        ' A caller-supplied collection is extended, not replaced, so parameters referenced in
        ' parWhereTxt can be passed in alongside the key filters. Because it is ByRef, the caller
        ' also sees the key parameters added here.
        If parParams Is Nothing Then
            parParams = New MyDBTools.DBBaseTool.ParameterCollection
        End If

        ' These use the same conditions as GetSelectSql, so each placeholder it writes gets a
        ' parameter.
        If parPrjCaseKeys <> Nothing Then parParams.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then parParams.Add(TableDBParameter.MemoKeys(parMemoKeys))

        Try
            Return MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parPrjCaseKeys, parMemoKeys, parSelectTxt, parWhereTxt, parOrderTxt), parParams, Nothing, parSqlCn, parSqlTrans).GetDBTable(TableName)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '取得空白的 DataTable (有欄位名稱，但無資料)
    Public Shared Function GetEmptyDT() As DataTable
        ' 1=2 is never true, so the query returns the table's columns with no rows.
        Dim strSel As String = " And 1=2 "   '將會讓資料是空的
        Return GetSelectDT(Nothing, Nothing, Nothing, strSel)
    End Function

    Public Shared Function GetEmptyDTByStringType() As DataTable
        ' Builds an unbound table of string columns holding both keys plus their Old counterparts,
        ' the same four values UpdateData binds. It is named after the database table, which
        ' AutoUpdateDataToDBSrv passes on as the target.
        Dim dt As New DataTable

        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj(TableDBColName.PrjCaseKeys, MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj(TablePKColNameOld.OldPrjCaseKeys, MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj(TableDBColName.MemoKeys, MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj(TablePKColNameOld.OldMemoKeys, MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.TableName = TableName()

        Return dt
    End Function

    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parMemoKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
                                               Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                                               Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As Data.SqlClient.SqlTransaction = Nothing) As DataTable
        '參數
        Dim parmsPK As MyDBTools.DBBaseTool.ParameterCollection = parParams
        ' Returns only the two key columns for rows matching the filters. The fixed projection
        ' below takes the place of any parSelectTxt.
        If parmsPK Is Nothing Then parmsPK = New MyDBTools.DBBaseTool.ParameterCollection
        ' The flag is computed before the query runs, from whether the caller passed neither a
        ' connection nor a transaction. Only then does the Finally close the connection.
        Dim bolNewByMe As Boolean = parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing

        If parPrjCaseKeys <> Nothing Then parmsPK.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then parmsPK.Add(TableDBParameter.MemoKeys(parMemoKeys))

        ' The column names are written literally here rather than taken from TableDBColName.
        Dim strSel As String = " Select PrjCaseKeys, MemoKeys"

        Try
            Return MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parPrjCaseKeys, parMemoKeys, strSel, parWhereTxt, parOrderTxt), parmsPK, Nothing, parSqlCn, parSqlTrans).GetDBTable(TableName)
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed here only when the caller did not pass one in.
            If bolNewByMe Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    '<summary>取得空白的主鍵 DataTable (有欄位名稱，但無資料)</summary>
    '<returns>傳回 DataTable</returns>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' Creates two string columns named by TablePKColName. Unlike GetEmptyDTByStringType, it
        ' adds no Old columns and sets no table name.
        Dim redt As New DataTable

        Dim dc As DataColumn

        dc = New DataColumn
        dc.ColumnName = TablePKColName.PrjCaseKeys
        dc.DataType = System.Type.GetType("System.String")
        redt.Columns.Add(dc)
        dc = New DataColumn
        dc.ColumnName = TablePKColName.MemoKeys
        dc.DataType = System.Type.GetType("System.String")
        redt.Columns.Add(dc)

        Return redt
    End Function

#End Region

#Region "特定 Function"

    Private Shared Function GetNumericMaxSql(ByVal parColName As String) As String
        ' Both sides are trimmed first, so values padded with spaces are compared on their digits.
        Dim strCol As String = "LTrim(RTrim(" & parColName & "))"
        ' Values that are non-empty and contain only digits are cast to Decimal(38,0), so stored
        ' "9" and "10" give 10 rather than the text maximum "9". If no value qualifies, Coalesce
        ' falls back to the plain text Max of the column.
        Return "Coalesce(LTrim(Max(Case When " & strCol & " <> '' And " & strCol & " Not Like '%[^0-9]%' Then Cast(" & strCol & " As Decimal(38, 0)) End)), Max(" & parColName & "))"
    End Function

    '<summary>取得流水號的新代碼</summary>
    Public Shared Function GetNewPKCode(Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parMemoKeys As String = Nothing, Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        '參數
        Dim parParams As New MyDBTools.DBBaseTool.ParameterCollection
        ' Computes the next code for whichever key is omitted, among the rows that match the
        ' supplied one. For example, with parPrjCaseKeys "P1" and memo keys "3" and "12" stored
        ' for it, the numeric max 12 gives "13".
        If parPrjCaseKeys <> Nothing Then parParams.Add(TableDBParameter.PrjCaseKeys(parPrjCaseKeys))
        If parMemoKeys <> Nothing Then parParams.Add(TableDBParameter.MemoKeys(parMemoKeys))

        Dim strSelSQL As String

        ' Only omitted keys get a max column. strSelSQL starts as Nothing, which concatenates as
        ' empty, so the first column gets no leading comma.
        If parPrjCaseKeys = Nothing Then
            If strSelSQL <> Nothing Then strSelSQL += ", "
            strSelSQL += GetNumericMaxSql(TableDBColName.PrjCaseKeys) & " As " & TableDBColName.PrjCaseKeys
        End If
        If parMemoKeys = Nothing Then
            If strSelSQL <> Nothing Then strSelSQL += ", "
            strSelSQL += GetNumericMaxSql(TableDBColName.MemoKeys) & " As " & TableDBColName.MemoKeys
        End If

        strSelSQL = " Select " + strSelSQL

        Try
            ' The select text and the key filters go through GetSelectSql, so the max is taken
            ' over filtered rows only. Appending "" turns a Nothing result into an empty string.
            Dim strMaxCode As String = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parPrjCaseKeys, parMemoKeys, strSelSQL, Nothing, Nothing), parParams, parSqlCm, parSqlCn, parSqlTrans).GetDBVal & ""

            ' With no matching rows the max is NULL, which ends up here as "", so numbering starts
            ' at "1".
            If strMaxCode = "" Then
                strMaxCode = "1"
                '因為還是空的，所以第一筆代號為 1 
            Else
                If IsNumeric(strMaxCode) Then
                    ' A numeric result such as "41" becomes 42, and the assignment stores it back
                    ' as the text "42".
                    strMaxCode = CDbl(strMaxCode) + 1
                Else
                    ' Non-numeric text such as "A:7" splits after its last colon (index 1). The
                    ' prefix "A:" is kept and 7 + 1 is appended, giving "A:8". With no colon,
                    ' intPos is -1 and the whole value goes to CDbl, which throws; the exception
                    ' is rethrown.
                    Dim intPos As Integer = strMaxCode.LastIndexOf(":"c)
                    strMaxCode = strMaxCode.Substring(0, intPos + 1) & CStr(CDbl(strMaxCode.Substring(intPos + 1)) + 1)
                End If
            End If

            Return strMaxCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '<summary>取得 DataTable (Combo 用)</summary>
    '<returns>傳回 DataTable</returns>
    Public Shared Function GetSelectDTForDDL(Optional ByVal parPrjCaseKeys As String = Nothing, Optional ByVal parMemoKeys As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
                                             Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                                             Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As Data.SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As Data.SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As Data.SqlClient.SqlTransaction = Nothing) As DataTable
        ' Produces one unnamed column joining both keys with ':' after trimming leading spaces,
        ' e.g. "P1:M2". The key filters, parWhereTxt and ordering still apply through GetSelectDT.
        Dim strSelDDL As String = " Select LTrim(" & TablePKColName.PrjCaseKeys & ")" & " + ':' + " & "LTrim(" & TablePKColName.MemoKeys & ")"

        Try
            Return RelSubSidyMemoFinal.GetSelectDT(parPrjCaseKeys, parMemoKeys, strSelDDL, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "AutoUpdateDataToDBSrv"

    '自動更新資料至 DBServer (Arg 只傳 DataTable 及 SqlDMLType 請參考其他參數的傳入值, 使用情境適用於只含單一 Table 的資料庫異動作業)
    '<param name="parDT">須異動的 DataTable</param>
    '<param name="parSqlDMLType">執行異動的型態( Insert, Update, Delete)</param>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' A Nothing DataTable is skipped without opening any connection.
        If parDT IsNot Nothing Then
            Dim bolNewByMe As Boolean

            ' Only the connection and transaction are checked here; parSqlCm is not used by this
            ' overload.
            bolNewByMe = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)

            Try
                ' SqlDmlPreparation receives the rows, the connection, the transaction and the DML
                ' type. The target table name comes from parDT.TableName, so the DataTable must
                ' carry the database table's name, as GetEmptyDTByStringType sets it.
                Dim SqlDmlPrep As New MyAutoUpdateDBData.SqlDmlPreparation
                With SqlDmlPrep
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    .TableName = parDT.TableName

                    .UpdateData()
                End With

                If bolNewByMe Then parSqlTrans.Commit()
            Catch ex As Exception
                If bolNewByMe Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If bolNewByMe Then
                    ' When owned, the connection is closed through CloseCn and the transaction is
                    ' disposed.
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End If
    End Sub

    '自動更新資料至 DBServer (Arg 只傳 DataSet 及 SqlDMLType 請參考其他參數的傳入值)
    '<param name="parDS">須異動的 DataSet</param>
    '<param name="parSqlDMLType">執行異動的型態( Insert, Update, Delete)</param>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bolNewByMe As Boolean

        ' Opens or adopts one connection and transaction for the whole DataSet before any table is
        ' processed.
        bolNewByMe = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)

        Try
            ' Each table goes to the DataTable overload with this method's connection and
            ' transaction, so every table's changes run through the same transaction. An exception
            ' rethrown from any table reaches the Catch here.
            For Each dt As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next

            ' When this overload holds the transaction, all tables are committed together only
            ' after the loop finishes.
            If bolNewByMe Then parSqlTrans.Commit()
        Catch ex As Exception
            If bolNewByMe Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If bolNewByMe Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
