' Reads and writes rows of the ActVisa table, which is keyed by acmYear, acmNo and acvNo. The
' Get…Sql functions build parameterised SQL text; UpdateData, InsertData and DeleteData fill a
' ParameterCollection through TableDBParameter, hand it with that text to CheckConnection, and run
' it with GetDBVal. The read functions add key parameters only for non-zero keys and pass the
' matching GetSelectSql text to CreateSqlCommand, then fill a DataTable with GetDBTable. Every
' database method accepts an optional command, connection and transaction by reference. When the
' method opens its own transaction it commits, rolls back and closes; otherwise it leaves that
' work to the caller.
Imports DB.ActMain.DAT.DataModule.actVisa
Imports DB.ActMain.DAT.DataModule

Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyAutoUpdateDBData.EnumClass
Imports MyAutoUpdateDBData
Imports MyDataTableTool


Namespace DAL
''' <summary>
''' All members are Shared and the class keeps no fields, so calls share state only through the
''' command, connection and transaction objects that callers pass by reference.
''' </summary>
Public Class ActVisa

    ''' <summary>
    ''' Each returned DataTable gets this name. The DataTable overload of AutoUpdateDataToDBSrv
    ''' reads parDT.TableName to choose its target table, so tables from this class already carry
    ''' the right name.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "actVisa"

        End Get
    End Property

    ''' <summary>
    ''' The Where 1=1 lets every key condition start with And. All three key parameters must be in
    ''' the collection, because each one appears in the text.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim mySql As String

        mySql = " Delete From  ActVisa" & vbCrLf & _
              " Where 1=1 " & vbCrLf & _
              " And acmYear = @paracmYear" & vbCrLf & _
              " And acmNo = @paracmNo" & vbCrLf & _
              " And acvNo = @paracvNo" & vbCrLf & _
              "; "

        Return mySql
    End Function

    Public Shared Function GetEditSql() As String
        Dim mySql As String

        mySql = " Update ActVisa Set " & vbCrLf & _
                "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
                ", acvNo = @paracvNo, acvBgtYear = @paracvBgtYear " & vbCrLf & _
                ", acvBgtMonth = @paracvBgtMonth, acvPlanCode = @paracvPlanCode " & vbCrLf & _
                ", acvOutlayYear = @paracvOutlayYear, acvOutlayCode = @paracvOutlayCode " & vbCrLf & _
                ", acvBgtSourceCode = @paracvBgtSourceCode, acvAccKind = @paracvAccKind " & vbCrLf & _
                ", acvBizCode = @paracvBizCode, acvPrePayFlag = @paracvPrePayFlag " & vbCrLf & _
                ", acvMoney = @paracvMoney, acvMemo = @paracvMemo " & vbCrLf & _
                ", acmNoPrv = @paracmNoPrv, inspect = @parinspect " & vbCrLf & _
                ", acvBgtDepCode = @paracvBgtDepCode, acvPassAdjustMoney = @paracvPassAdjustMoney " & vbCrLf & _
                ", acvNextYearFlag = @paracvNextYearFlag, acvPassMoney = @paracvPassMoney " & vbCrLf & _
                ", acvBgtKind = @paracvBgtKind, acvBgtKindSet = @paracvBgtKindSet " & vbCrLf & _
                ", acvPlanCateCode = @paracvPlanCateCode, acvCostKind = @paracvCostKind " & vbCrLf & _
                ", acvDesc = @paracvDesc, acvPlanCodePN = @paracvPlanCodePN " & vbCrLf & _
                ", acvOutlayCodePN = @paracvOutlayCodePN, acvPrePayKind = @paracvPrePayKind " & vbCrLf & _
                ", acvPrePayMoney = @paracvPrePayMoney, acvGroupPay = @paracvGroupPay " & vbCrLf & _
                "                    Where 1=1 " & vbCrLf & _
                "                And acmYear = @parOldacmYear" & vbCrLf & _
                "                And acmNo = @parOldacmNo" & vbCrLf & _
                "                And acvNo = @parOldacvNo" & vbCrLf & _
                ""

        Return mySql
    End Function

    ''' <summary>
    ''' There are 30 columns and 30 placeholders, matched by position. A new column must go into
    ''' both lists at the same position, and InsertData must add its parameter.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim mySql As String

        mySql = " Insert Into ActVisa ( " & vbCrLf & _
"acmYear , acmNo , acvNo" & vbCrLf & _
" , acvBgtYear , acvBgtMonth , acvPlanCode" & vbCrLf & _
" , acvOutlayYear , acvOutlayCode , acvBgtSourceCode" & vbCrLf & _
" , acvAccKind , acvBizCode , acvPrePayFlag" & vbCrLf & _
" , acvMoney , acvMemo , acmNoPrv" & vbCrLf & _
" , inspect , acvBgtDepCode , acvPassAdjustMoney" & vbCrLf & _
" , acvNextYearFlag , acvPassMoney , acvBgtKind" & vbCrLf & _
" , acvBgtKindSet , acvPlanCateCode , acvCostKind" & vbCrLf & _
" , acvDesc , acvPlanCodePN , acvOutlayCodePN" & vbCrLf & _
" , acvPrePayKind , acvPrePayMoney , acvGroupPay" & vbCrLf & _
"                                  ) Values (" & vbCrLf & _
"@paracmYear , @paracmNo , @paracvNo" & vbCrLf & _
" , @paracvBgtYear , @paracvBgtMonth , @paracvPlanCode" & vbCrLf & _
" , @paracvOutlayYear , @paracvOutlayCode , @paracvBgtSourceCode" & vbCrLf & _
" , @paracvAccKind , @paracvBizCode , @paracvPrePayFlag" & vbCrLf & _
" , @paracvMoney , @paracvMemo , @paracmNoPrv" & vbCrLf & _
" , @parinspect , @paracvBgtDepCode , @paracvPassAdjustMoney" & vbCrLf & _
" , @paracvNextYearFlag , @paracvPassMoney , @paracvBgtKind" & vbCrLf & _
" , @paracvBgtKindSet , @paracvPlanCateCode , @paracvCostKind" & vbCrLf & _
" , @paracvDesc , @paracvPlanCodePN , @paracvOutlayCodePN" & vbCrLf & _
" , @paracvPrePayKind , @paracvPrePayMoney , @paracvGroupPay" & vbCrLf & _
"                            )"

        Return mySql
    End Function

    Public Shared Function GetSelectSql(Optional paracmYear As Integer = 0, Optional paracmNo As Integer = 0, Optional paracvNo As Integer = 0, Optional parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim mySql As String

        ' VB compares a Nothing string as an empty string, so both Nothing and "" fall back to
        ' Select *.
        If parSelectTxt <> Nothing Then
            mySql = parSelectTxt
        Else
            mySql = " Select * "
        End If

        mySql += "  From  ActVisa" & vbCrLf & _
            "                                Where 1=1 " & vbCrLf

        ' A key that is 0 adds no condition and so matches every value. The year must be greater
        ' than 0 to filter, while acmNo and acvNo filter on any non-zero value.
        If paracmYear > 0 Then
            mySql += " And acmYear = " & " @paracmYear"
        End If
        If paracmNo <> 0 Then
            mySql += " And acmNo = " & " @paracmNo"
        End If
        If paracvNo <> 0 Then
            mySql += " And acvNo = " & " @paracvNo"
        End If

        ' The text is appended unchanged after the key conditions. It must therefore begin with
        ' its own " And …" and supply its own parameters.
        If parWhereTxt <> Nothing Then
            mySql += parWhereTxt
        End If

        ' With no parOrderTxt the query sorts by its first selected column, which is acmYear when
        ' Select * is used.
        mySql += "  Order By  "
        If parOrderTxt <> Nothing Then
            mySql += parOrderTxt
        Else
            mySql += "  1  "
        End If

        Return mySql
    End Function

    ''' <summary>
    ''' Updates one row through GetEditSql and returns "Y" when the statement runs without an
    ''' exception. To move a row to a new key, pass the new key in parAcmYear/parAcmNo/parAcvNo and
    ''' the current key in parOld…. For example, parAcvNo=4 with parOldAcvNo=3 renumbers row 3 to 4.
    ''' Every optional field left out is written as its default.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, Optional ByVal parAcvBgtYear As Integer = 0, Optional ByVal parAcvBgtMonth As Integer = 0, Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0, Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing, Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing, Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvMoney As Double = 0, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parInspect As String = Nothing, Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parAcvPassAdjustMoney As Double = 0, Optional ByVal parAcvNextYearFlag As String = Nothing, Optional ByVal parAcvPassMoney As Double = 0, Optional ByVal parAcvBgtKind As String = Nothing, Optional ByVal parAcvBgtKindSet As String = Nothing, Optional ByVal parAcvPlanCateCode As String = Nothing, Optional ByVal parAcvCostKind As String = Nothing, Optional ByVal parAcvDesc As String = Nothing, Optional ByVal parAcvPlanCodePN As String = Nothing, Optional ByVal parAcvOutlayCodePN As String = Nothing, Optional ByVal parAcvPrePayKind As String = Nothing, Optional ByVal parAcvPrePayMoney As Double = 0, Optional ByVal parAcvGroupPay As String = Nothing, Optional ByVal parOldAcmYear As Integer = 0, Optional ByVal parOldAcmNo As Integer = 0, Optional ByVal parOldAcvNo As Integer = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim cols As New ParameterCollection
        Dim newSqlTrans As Boolean

        cols.Add(TableDBParameter.acmYear(parAcmYear))
        ' An old key of 0 means "unchanged", so the Where clause uses the new key. IIf returns
        ' Object, so CInt converts the result back for the Integer parameter. For example,
        ' parOldAcmYear=0 and parAcmYear=5 give @parOldacmYear = 5.
        cols.Add(TableDBParameter.OldacmYear(CInt(IIf(parOldAcmYear <> 0, parOldAcmYear, parAcmYear))))
        cols.Add(TableDBParameter.acmNo(parAcmNo))
        cols.Add(TableDBParameter.OldacmNo(CInt(IIf(parOldAcmNo <> 0, parOldAcmNo, parAcmNo))))
        cols.Add(TableDBParameter.acvNo(parAcvNo))
        cols.Add(TableDBParameter.OldacvNo(CInt(IIf(parOldAcvNo <> 0, parOldAcvNo, parAcvNo))))
        cols.Add(TableDBParameter.acvBgtYear(parAcvBgtYear))
        cols.Add(TableDBParameter.acvBgtMonth(parAcvBgtMonth))
        cols.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        cols.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        cols.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        cols.Add(TableDBParameter.acvBgtSourceCode(parAcvBgtSourceCode))
        cols.Add(TableDBParameter.acvAccKind(parAcvAccKind))
        cols.Add(TableDBParameter.acvBizCode(parAcvBizCode))
        cols.Add(TableDBParameter.acvPrePayFlag(parAcvPrePayFlag))
        cols.Add(TableDBParameter.acvMoney(parAcvMoney))
        cols.Add(TableDBParameter.acvMemo(parAcvMemo))
        cols.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
        cols.Add(TableDBParameter.inspect(parInspect))
        cols.Add(TableDBParameter.acvBgtDepCode(parAcvBgtDepCode))
        cols.Add(TableDBParameter.acvPassAdjustMoney(parAcvPassAdjustMoney))
        cols.Add(TableDBParameter.acvNextYearFlag(parAcvNextYearFlag))
        cols.Add(TableDBParameter.acvPassMoney(parAcvPassMoney))
        cols.Add(TableDBParameter.acvBgtKind(parAcvBgtKind))
        cols.Add(TableDBParameter.acvBgtKindSet(parAcvBgtKindSet))
        cols.Add(TableDBParameter.acvPlanCateCode(parAcvPlanCateCode))
        cols.Add(TableDBParameter.acvCostKind(parAcvCostKind))
        cols.Add(TableDBParameter.acvDesc(parAcvDesc))
        cols.Add(TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
        cols.Add(TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
        cols.Add(TableDBParameter.acvPrePayKind(parAcvPrePayKind))
        cols.Add(TableDBParameter.acvPrePayMoney(parAcvPrePayMoney))
        cols.Add(TableDBParameter.acvGroupPay(parAcvGroupPay))

        ' The SQL text and the parameters go to CheckConnection, which prepares parSqlCm. The code
        ' treats a True result as meaning this call owns the transaction and connection, and must
        ' commit or roll back and then release them.
        newSqlTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cols, GetEditSql())

        Try
            GetDBVal(parSqlCm)

            'Commit the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            'Rollback the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' The command and connection are disposed only when this call created the transaction.
            ' Objects the caller supplied stay open so the caller can run more statements in the
            ' same transaction.
            If newSqlTrans Then
                'Close the connection
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row through GetInsertSql, adding parameters for the same 30 columns in the same
    ''' order. It returns "Y" on success, and it shares UpdateData's rules for committing and
    ''' cleaning up. Optional fields left out are stored as their defaults.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, Optional ByVal parAcvBgtYear As Integer = 0, Optional ByVal parAcvBgtMonth As Integer = 0, Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0, Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing, Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing, Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvMoney As Double = 0, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parInspect As String = Nothing, Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parAcvPassAdjustMoney As Double = 0, Optional ByVal parAcvNextYearFlag As String = Nothing, Optional ByVal parAcvPassMoney As Double = 0, Optional ByVal parAcvBgtKind As String = Nothing, Optional ByVal parAcvBgtKindSet As String = Nothing, Optional ByVal parAcvPlanCateCode As String = Nothing, Optional ByVal parAcvCostKind As String = Nothing, Optional ByVal parAcvDesc As String = Nothing, Optional ByVal parAcvPlanCodePN As String = Nothing, Optional ByVal parAcvOutlayCodePN As String = Nothing, Optional ByVal parAcvPrePayKind As String = Nothing, Optional ByVal parAcvPrePayMoney As Double = 0, Optional ByVal parAcvGroupPay As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim cols As New ParameterCollection
        Dim newSqlTrans As Boolean

        cols.Add(TableDBParameter.acmYear(parAcmYear))
        cols.Add(TableDBParameter.acmNo(parAcmNo))
        cols.Add(TableDBParameter.acvNo(parAcvNo))
        cols.Add(TableDBParameter.acvBgtYear(parAcvBgtYear))
        cols.Add(TableDBParameter.acvBgtMonth(parAcvBgtMonth))
        cols.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        cols.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        cols.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        cols.Add(TableDBParameter.acvBgtSourceCode(parAcvBgtSourceCode))
        cols.Add(TableDBParameter.acvAccKind(parAcvAccKind))
        cols.Add(TableDBParameter.acvBizCode(parAcvBizCode))
        cols.Add(TableDBParameter.acvPrePayFlag(parAcvPrePayFlag))
        cols.Add(TableDBParameter.acvMoney(parAcvMoney))
        cols.Add(TableDBParameter.acvMemo(parAcvMemo))
        cols.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
        cols.Add(TableDBParameter.inspect(parInspect))
        cols.Add(TableDBParameter.acvBgtDepCode(parAcvBgtDepCode))
        cols.Add(TableDBParameter.acvPassAdjustMoney(parAcvPassAdjustMoney))
        cols.Add(TableDBParameter.acvNextYearFlag(parAcvNextYearFlag))
        cols.Add(TableDBParameter.acvPassMoney(parAcvPassMoney))
        cols.Add(TableDBParameter.acvBgtKind(parAcvBgtKind))
        cols.Add(TableDBParameter.acvBgtKindSet(parAcvBgtKindSet))
        cols.Add(TableDBParameter.acvPlanCateCode(parAcvPlanCateCode))
        cols.Add(TableDBParameter.acvCostKind(parAcvCostKind))
        cols.Add(TableDBParameter.acvDesc(parAcvDesc))
        cols.Add(TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
        cols.Add(TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
        cols.Add(TableDBParameter.acvPrePayKind(parAcvPrePayKind))
        cols.Add(TableDBParameter.acvPrePayMoney(parAcvPrePayMoney))
        cols.Add(TableDBParameter.acvGroupPay(parAcvGroupPay))

        ' From this point the flow matches UpdateData: own the transaction only when
        ' CheckConnection reports True, then commit on success, roll back on exception, and
        ' release in Finally.
        newSqlTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cols, GetInsertSql())

        Try
            GetDBVal(parSqlCm)

            'Commit the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            'Rollback the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If newSqlTrans Then
                'Close the connection
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes through GetDeleteSql, using only the three key parameters. The declared return type
    ''' is Object, but the method returns the string "Y" on success, as the other write methods do.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As Object
        Dim cols As New ParameterCollection
        Dim newSqlTrans As Boolean

        cols.Add(TableDBParameter.acmYear(parAcmYear))
        cols.Add(TableDBParameter.acmNo(parAcmNo))
        cols.Add(TableDBParameter.acvNo(parAcvNo))

        newSqlTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cols, GetDeleteSql())

        Try
            GetDBVal(parSqlCm)

            'Commit the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            'Rollback the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If newSqlTrans Then
                'Close the connection
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs GetSelectSql with the given filters and returns the rows as a DataTable named after the
    ''' table. An exception is rethrown after the Finally block has run.
    ''' </summary>
    Public Shared Function GetSelectData(Optional parAcmYear As Integer = 0, Optional parAcmNo As Integer = 0, Optional parAcvNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim cols As New ParameterCollection
        Dim dt As DataTable

        ' For an Integer, Nothing is 0, so a key parameter is added only for a non-zero key. This
        ' matches the non-zero tests in GetSelectSql for acmNo and acvNo.
        If parAcmYear <> Nothing Then
            cols.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmNo <> Nothing Then
            cols.Add(TableDBParameter.acmNo(parAcmNo))
        End If
        If parAcvNo <> Nothing Then
            cols.Add(TableDBParameter.acvNo(parAcvNo))
        End If

        Try
            ' The caller's command, connection and transaction go to CreateSqlCommand, so the
            ' query can run inside a transaction the caller has already opened.
            Dim mySqlCm As SqlClient.SqlCommand = CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcvNo, parSelectTxt, parWhereTxt, parOrderTxt), cols, parSqlCm, parSqlCn, parSqlTrans)

            dt = GetDBTable(mySqlCm)
            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then
                CloseCn(parSqlCn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does the same work as GetSelectData: it filters on non-zero keys, names the table, and
    ''' closes the connection only when no transaction was passed in. GetEmptyDT and
    ''' GetSelectDataForDDL both rely on it.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional parAcmYear As Integer = 0, Optional parAcmNo As Integer = 0, Optional parAcvNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim cols As New ParameterCollection
        Dim dt As DataTable
        Dim mySqlCm As SqlClient.SqlCommand

        If parAcmYear <> Nothing Then
            cols.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmNo <> Nothing Then
            cols.Add(TableDBParameter.acmNo(parAcmNo))
        End If
        If parAcvNo <> Nothing Then
            cols.Add(TableDBParameter.acvNo(parAcvNo))
        End If

        Try
            mySqlCm = CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcvNo, parSelectTxt, parWhereTxt, parOrderTxt), cols, parSqlCm, parSqlCn, parSqlTrans)

            dt = GetDBTable(mySqlCm)
            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then
                CloseCn(parSqlCn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' The extra " And 1=2 " can never be true, so Select * returns no rows but still brings back
    ''' the table's column schema. The result is an empty, correctly typed table named actVisa.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable

        Return GetSelectDT(0, 0, 0, Nothing, " And 1=2 ")

    End Function

    ''' <summary>
    ''' Builds a table without querying the database. All of its columns are typed as strings, so
    ''' raw text can be held before it is converted for UpdateData or InsertData.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim resultDt As New DataTable

        With resultDt
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acmYear", DataColumnTool.DataColumnDataType.TypeString))
            ' The Old… key columns match UpdateData's parOld… parameters. They are not in
            ' GetInsertSql's column list.
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmYear", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmNo", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvNo", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacvNo", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtYear", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtMonth", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCode", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayYear", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCode", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtSourceCode", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvAccKind", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBizCode", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPrePayFlag", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvMemo", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNoPrv", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("inspect", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtDepCode", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPassAdjustMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvNextYearFlag", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPassMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtKind", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtKindSet", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCateCode", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvCostKind", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvDesc", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCodePN", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCodePN", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPrePayKind", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPrePayMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(DataColumnTool.GetNewDataColumnObj("acvGroupPay", DataColumnTool.DataColumnDataType.TypeString))
            ' The name is set so the table matches the ones returned by the queries and can be
            ' passed to AutoUpdateDataToDBSrv.
            .TableName = TableName
        End With

        Return resultDt

    End Function

    ''' <summary>
    ''' This method always selects only acmYear, acmNo and acvNo, and parSelectTxt is replaced by
    ''' that list. Filtering, parWhereTxt, ordering and connection closing work as in GetSelectData.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional parAcmYear As Integer = 0, Optional parAcmNo As Integer = 0, Optional parAcvNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim cols As New ParameterCollection
        Dim selectTxt As String
        Dim dt As DataTable

        If parAcmYear <> Nothing Then
            cols.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmNo <> Nothing Then
            cols.Add(TableDBParameter.acmNo(parAcmNo))
        End If
        If parAcvNo <> Nothing Then
            cols.Add(TableDBParameter.acvNo(parAcvNo))
        End If

        selectTxt = " Select acmYear, acmNo, acvNo"

        Try
            Dim mySqlCm As SqlClient.SqlCommand = CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcvNo, selectTxt, parWhereTxt, parOrderTxt), cols, parSqlCm, parSqlCn, parSqlTrans)

            dt = GetDBTable(mySqlCm)
            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then
                CloseCn(parSqlCn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the three key columns as Int32 locally, without a database call. Column names come
    ''' from TablePKColName. Unlike the other table builders, this method does not set TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim dt As New DataTable
        Dim dc As DataColumn

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acmYear
        dc.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acmNo
        dc.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acvNo
        dc.DataType = System.Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        Return dt
    End Function

    Public Shared Function GetMaxPKCode(Optional parAcmYear As Integer = 0, Optional parAcmNo As Integer = 0, Optional parAcvNo As Integer = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim cols As New ParameterCollection
        Dim selectTxt As String
        Dim CodeValue As String

        If parAcmYear <> Nothing Then
            cols.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcmNo <> Nothing Then
            cols.Add(TableDBParameter.acmNo(parAcmNo))
        End If
        If parAcvNo <> Nothing Then
            cols.Add(TableDBParameter.acvNo(parAcvNo))
        End If

        ' selectTxt starts as Nothing, which compares equal to "", so the first Max term gets no
        ' leading comma and each later one does. With all three keys 0, the result is
        ' "Max(acmYear) As acmYear, Max(acmNo) As acmNo, Max(acvNo) As acvNo".
        If parAcmYear = 0 Then
            If selectTxt <> Nothing Then selectTxt += ", "
            selectTxt += "Max(acmYear) As acmYear"
        End If

        If parAcmNo = 0 Then
            If selectTxt <> Nothing Then selectTxt += ", "
            selectTxt += "Max(acmNo) As acmNo"
        End If
        If parAcvNo = 0 Then
            If selectTxt <> Nothing Then selectTxt += ", "
            selectTxt += "Max(acvNo) As acvNo"
        End If

        ' The leading " Select " is added after the terms are joined, and the text goes to
        ' GetSelectSql as its parSelectTxt.
        selectTxt = " Select " & selectTxt

        Try
            ' Like the other reads, this one passes the caller's command, connection and
            ' transaction to CreateSqlCommand. It has no Finally that closes the connection, so the
            ' connection stays with the caller.
            Dim mySqlCm As SqlClient.SqlCommand = CreateSqlCommand( _
            GetSelectSql( _
                                                 parAcmYear, parAcmNo, parAcvNo, selectTxt), cols, parSqlCm, parSqlCn, parSqlTrans)

            '取得資料庫最大的資料
            CodeValue = GetDBVal(mySqlCm) & ""
            '若目前資料庫無資料，則給初始碼
            If CodeValue = "" Then
                ' Appending & "" turns a database null from Max over no rows into "", so an empty
                ' scope starts numbering at 1.
                CodeValue = "1"
                '若資料庫已存在的最大碼為數字，則自動加1
            ElseIf IsNumeric(CodeValue) Then
                ' The String is converted to a number and increased by one, and the sum is stored
                ' back as text. For example, "7" becomes "8".
                CodeValue = CodeValue + 1

            Else
                CodeValue = CodeValue + 1
            End If
            Return CodeValue

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Delegates to GetSelectDT with the select list fixed to the three key columns and with no
    ''' extra parameters. Connection handling therefore follows GetSelectDT, including the close
    ''' when no transaction is supplied.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional parAcmYear As Integer = 0, Optional parAcmNo As Integer = 0, Optional parAcvNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim selectTxt As String

        selectTxt = " Select acmYear, acmNo, acvNo"

        Try
            Return GetSelectDT(parAcmYear, parAcmNo, parAcvNo, selectTxt, parWhereTxt, parOrderTxt, Nothing, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Sends the changes in one DataTable to the database through SqlDmlPreparation, using the DML
    ''' kind given in parSqlDMLType. This overload calls CheckConnection with only the transaction
    ''' and connection, and commits, rolls back and closes only when that call reports a new
    ''' transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim newSqlTrans As Boolean
        Dim mySqlDmlPreparationObj As SqlDmlPreparation

        '測試sqlCn.state是否關閉，如果是關閉則開啟連線
        '設定transaction
        newSqlTrans = CheckConnection(parSqlTrans, parSqlCn)

        Try
            mySqlDmlPreparationObj = New SqlDmlPreparation

            ' SqlDmlPreparation gets the table, the connection and the transaction, so its
            ' statements run inside the transaction this method or its caller controls.
            With mySqlDmlPreparationObj
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table comes from parDT.TableName. A table that has not been named
                ' through this class's readers or builders must be named before this call.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            'Commit the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            'Rollback the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' When this call owns the transaction, the connection is closed through CloseCn and
            ' the transaction is disposed. A transaction supplied by the caller stays open for the
            ' caller to commit.
            If newSqlTrans Then
                'Close the connection
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Applies the DataTable overload to each table in the DataSet, giving all of them one
    ''' connection and one transaction. It commits or rolls back once, at the end, when it created
    ''' that transaction itself.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim newSqlTrans As Boolean
        Dim dt As DataTable
        '測試sqlCn.state是否關閉，如果是關閉則開啟連線
        '設定transaction
        newSqlTrans = CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' The loop passes the same connection and transaction to each per-table call. An
            ' exception from any table ends the loop and reaches the Catch below, which rolls back
            ' the shared transaction when this call owns it.
            For Each dt In parDS.Tables
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next

            'Commit the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            'Rollback the SqlTransaction
            If newSqlTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup runs here only when this call created the transaction. A connection and
            ' transaction supplied by the caller are left open.
            If newSqlTrans Then
                'Close the connection
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
