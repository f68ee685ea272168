' Reads and writes rows of the mmsOutBoxAttachment table, whose rows are keyed by mailYear, mailNo
' and attNo. The Get...Sql functions hold the SQL text. InsertData, UpdateData and DeleteData fill
' a ParameterCollection through TableDBParameter, pass it with that text to CheckConnection, and
' run the command with GetDBVal. The select functions build a command with CreateSqlCommand and
' read it with GetDBTable. Every data method takes optional command, connection and transaction
' objects by reference, so several calls can share one transaction, and a method commits, rolls
' back or closes only when CheckConnection returns True. An Integer key argument of 0, the default
' when it is omitted, means no value.
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.VisualBasic
Imports MyDBTools.DBSQLTool
Imports DB.EMail.DAT.DataModule.mmsOutBoxAttachment
Imports DB.EMail.DAT.DataModule
Imports MyDBTools.DBBaseTool
Imports MyAutoUpdateDBData
Imports MyDataTableTool
Imports MyWebTools.WebTool

Namespace DAL
Public Class mmsOutBoxAttachment

    ''' <summary>
    ''' Removes only the row that matches all three key parameters. The 1=1 lets every condition
    ''' start with And.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim sSql As String

        sSql = _
        " Delete From  mmsOutBoxAttachment
 Where 1=1 
 And mailYear = @parmailYear
 And mailNo = @parmailNo
 And attNo = @parattNo
; "

        Return sSql
    End Function

    Public Shared Function GetEditSql() As String
        Dim sSql As String

        sSql = _
        " Update mmsOutBoxAttachment Set 
               mailYear = @parmailYear, mailNo = @parmailNo 
, attNo = @parattNo, attFileName = @parattFileName 
, attExtension = @parattExtension, attContent = @parattContent 
, attContentType = @parattContentType, attLength = @parattLength 
, attMemo = @parattMemo, attDesc = @parattDesc 
                    Where 1=1 
                And mailYear = @parOldmailYear
                And mailNo = @parOldmailNo
                And attNo = @parOldattNo
"
        Return sSql
    End Function

    ''' <summary>
    ''' The column list and the value list must stay in the same order. The ten parameters named
    ''' here are the ones InsertData adds.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim sSql As String

        sSql = _
        " Insert Into mmsOutBoxAttachment ( 
mailYear , mailNo , attNo
 , attFileName , attExtension , attContent
 , attContentType , attLength , attMemo
 , attDesc                       
                                  ) Values (
@parmailYear , @parmailNo , @parattNo
 , @parattFileName , @parattExtension , @parattContent
 , @parattContentType , @parattLength , @parattMemo
 , @parattDesc                       
                            )"

        Return sSql
    End Function

    Public Shared Function GetSelectSql(Optional ByVal parmailYear As Integer = Nothing, Optional ByVal parmailNo As Integer = Nothing, Optional ByVal parattNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim sSql As String

        ' In VB, comparing a String with Nothing treats "" as equal to Nothing, so an empty
        ' parSelectTxt also falls back to Select *.
        If parSelectTxt <> Nothing Then
            sSql = parSelectTxt
        Else
            sSql = " Select * "
        End If

        sSql &= "  From  mmsOutBoxAttachment
                                Where 1=1 
"
        ' Only positive keys add a filter. The @par parameter each filter names has to be in the
        ' command's parameters, and GetSelectDT and GetMaxPKCode add them.
        If parmailYear > 0 Then sSql &= " And mailYear =  @parmailYear"
        If parmailNo > 0 Then sSql &= " And mailNo =  @parmailNo"
        If parattNo > 0 Then sSql &= " And attNo =  @parattNo"
        ' parWhereTxt is appended as it is, with no space or And added, so it must start with its
        ' own space and And, as GetEmptyDT's " And 1=2 " does. Any parameters it names come in
        ' through parParams.
        If parWhereTxt <> Nothing Then
            sSql &= parWhereTxt
        End If
        ' Without parOrderTxt, Order By 1 sorts the rows by the first selected column.
        sSql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            sSql &= parOrderTxt
        Else
            sSql &= "  1  "
        End If

        Return sSql
    End Function

    ''' <summary>
    ''' The select methods give their DataTables this name, and AutoUpdateDataToDBSrv passes a
    ''' table's TableName on to SqlDmlPreparation.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "mmsOutBoxAttachment"
        End Get
    End Property

    ''' <summary>
    ''' Updates one row and returns "Y" on success; any error is rethrown. The Old key arguments
    ''' pick the row to change, and the plain key arguments are its key afterwards.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parAttNo As Integer, Optional ByVal parAttFileName As String = Nothing, Optional ByVal parAttExtension As String = Nothing, Optional ByVal parAttContent As String = Nothing, Optional ByVal parAttContentType As String = Nothing, Optional ByVal parAttLength As Integer = Nothing, Optional ByVal parAttMemo As String = Nothing, Optional ByVal parAttDesc As String = Nothing, Optional ByVal parOldMailYear As Integer = Nothing, Optional ByVal parOldMailNo As Integer = Nothing, Optional ByVal parOldAttNo As Integer = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim sHasTrans As Boolean
        Dim sSqlParamS As ParameterCollection

        sSqlParamS = New ParameterCollection
        sSqlParamS.Add(TableDBParameter.mailYear(parMailYear))
        ' When an Old key is 0, the new key is used instead, so the row is updated in place. For
        ' example, parAttNo=2 with parOldAttNo omitted matches attNo 2, while parOldAttNo=1 moves
        ' the row with attNo 1 to attNo 2.
        sSqlParamS.Add(TableDBParameter.OldmailYear(IIf(parOldMailYear <> Nothing, parOldMailYear, parMailYear)))
        sSqlParamS.Add(TableDBParameter.mailNo(parMailNo))
        sSqlParamS.Add(TableDBParameter.OldmailNo(IIf(parOldMailNo <> Nothing, parOldMailNo, parMailNo)))
        sSqlParamS.Add(TableDBParameter.attNo(parAttNo))
        sSqlParamS.Add(TableDBParameter.OldattNo(IIf(parOldAttNo <> Nothing, parOldAttNo, parAttNo)))

        ' Every field is always sent, so an optional argument left out writes Nothing, or 0 for
        ' attLength, over the stored value.
        sSqlParamS.Add(TableDBParameter.attFileName(parAttFileName))
        sSqlParamS.Add(TableDBParameter.attExtension(parAttExtension))
        ' The content string is stored as its UTF-8 bytes, so a non-ASCII character such as "é"
        ' takes 2 bytes. A parAttContent of Nothing gives no bytes, which attContent stores as
        ' null. attLength is stored as passed and is not derived from these bytes.
        Dim sAttContentByte As Byte() = System.Text.Encoding.UTF8.GetBytes(If(parAttContent, ""))
        sSqlParamS.Add(TableDBParameter.attContent(sAttContentByte))
        sSqlParamS.Add(TableDBParameter.attContentType(parAttContentType))
        sSqlParamS.Add(TableDBParameter.attLength(parAttLength))
        sSqlParamS.Add(TableDBParameter.attMemo(parAttMemo))
        sSqlParamS.Add(TableDBParameter.attDesc(parAttDesc))

        ' parSqlCm is passed ByRef to CheckConnection together with the parameters and the edit
        ' SQL, and GetDBVal then runs parSqlCm. The command that CheckConnection leaves in that
        ' variable is the one that runs.
        sHasTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, sSqlParamS, GetEditSql())
        Try

            Call GetDBVal(parSqlCm)
            ' Commits only when CheckConnection returned True. Otherwise any transaction passed in
            ' is left for the caller to commit.
            If sHasTrans Then parSqlTrans.Commit()
            Return "Y"

        Catch ex As Exception
            ' Rolls back only when sHasTrans is True, then rethrows, so the caller sees the
            ' failure in either case.
            If sHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Command and connection are disposed only when sHasTrans is True. Otherwise they stay
            ' open for the caller's next call.
            If sHasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row with the key the caller gives and returns "Y". It does not pick a key
    ''' itself; GetMaxPKCode computes the next number.
    ''' </summary>
    Public Shared Function InsertData(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parAttNo As Integer, Optional ByVal parAttFileName As String = Nothing, Optional ByVal parAttExtension As String = Nothing, Optional ByVal parAttContent As String = Nothing, Optional ByVal parAttContentType As String = Nothing, Optional ByVal parAttLength As Integer = Nothing, Optional ByVal parAttMemo As String = Nothing, Optional ByVal parAttDesc As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim sHasTrans As Boolean
        Dim sSqlParamS As ParameterCollection
        '==================================================
        sSqlParamS = New ParameterCollection
        sSqlParamS.Add(TableDBParameter.mailYear(parMailYear))
        sSqlParamS.Add(TableDBParameter.mailNo(parMailNo))
        sSqlParamS.Add(TableDBParameter.attNo(parAttNo))

        sSqlParamS.Add(TableDBParameter.attFileName(parAttFileName))
        sSqlParamS.Add(TableDBParameter.attExtension(parAttExtension))
        ' The content string becomes UTF-8 bytes, just as in UpdateData.
        Dim sAttContentByte As Byte() = System.Text.Encoding.UTF8.GetBytes(If(parAttContent, ""))
        sSqlParamS.Add(TableDBParameter.attContent(sAttContentByte))
        sSqlParamS.Add(TableDBParameter.attContentType(parAttContentType))
        sSqlParamS.Add(TableDBParameter.attLength(parAttLength))
        sSqlParamS.Add(TableDBParameter.attMemo(parAttMemo))
        sSqlParamS.Add(TableDBParameter.attDesc(parAttDesc))

        ' Same flow as UpdateData: CheckConnection sets up parSqlCm, and commit, rollback and
        ' cleanup happen only when it returns True.
        sHasTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, sSqlParamS, GetInsertSql())
        Try

            Call GetDBVal(parSqlCm)
            If sHasTrans Then parSqlTrans.Commit()
            Return "Y"

        Catch ex As Exception
            If sHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If sHasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Needs only the three key parameters. Because no return type is declared, the "Y" it returns
    ''' is typed Object.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parAttNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim sHasTrans As Boolean
        Dim sSqlParamS As ParameterCollection
        '==================================================
        sSqlParamS = New ParameterCollection
        sSqlParamS.Add(TableDBParameter.mailYear(parMailYear))
        sSqlParamS.Add(TableDBParameter.mailNo(parMailNo))
        sSqlParamS.Add(TableDBParameter.attNo(parAttNo))
        sHasTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, sSqlParamS, GetDeleteSql())
        Try

            Call GetDBVal(parSqlCm)

            If sHasTrans Then parSqlTrans.Commit()
            Return "Y"

        Catch ex As Exception
            If sHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If sHasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows chosen by the key arguments and the optional select, where and order text,
    ''' named after TableName. It does not close the connection itself.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parMailYear As Integer = Nothing, Optional ByVal parMailNo As Integer = Nothing, Optional ByVal parAttNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim sSqlParamS As ParameterCollection
        Dim sDT As DataTable
        Dim sSQLCm As SqlCommand

        '==================================================
        sSqlParamS = parParams
        ' parParams is ByRef, so when the caller passes a collection, the key parameters are added
        ' to that same collection.
        If sSqlParamS Is Nothing Then
            sSqlParamS = New ParameterCollection
        End If

        ' For an Integer, <> Nothing means nonzero, so a key of 0 adds no parameter.
        If parMailYear <> Nothing Then
            sSqlParamS.Add(TableDBParameter.mailYear(parMailYear))
        End If
        If parMailNo <> Nothing Then
            sSqlParamS.Add(TableDBParameter.mailNo(parMailNo))
        End If
        If parAttNo <> Nothing Then
            sSqlParamS.Add(TableDBParameter.attNo(parAttNo))
        End If

        Try
            ' The same key arguments go to GetSelectSql, so its And clauses line up with the
            ' parameters added above.
            sSQLCm = CreateSqlCommand(GetSelectSql(parMailYear, parMailNo, parAttNo, parSelectTxt, parWhereTxt, parOrderTxt), sSqlParamS, parSqlCm, parSqlCn, parSqlTrans)
            sDT = GetDBTable(sSQLCm)
            sDT.TableName = TableName
            Return sDT
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' " And 1=2 " is never true, so the query returns no rows. The DataTable still gets the
    ''' columns that Select * returns, ready to be filled and sent to AutoUpdateDataToDBSrv.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Dim sParams As ParameterCollection = Nothing
        Dim sParamCM As SqlCommand = Nothing
        Dim sParamCN As SqlConnection = Nothing
        Dim sParamTrans As SqlTransaction = Nothing
        '-----------------------------------------------------------
        Return GetSelectDT(parWhereTxt:=" And 1=2 ", parParams:=sParams, parSqlCm:=sParamCM, parSqlCn:=sParamCN, parSqlTrans:=sParamTrans)
    End Function

    ''' <summary>
    ''' Builds the table in memory with every column typed String and no database call. The Old key
    ''' columns carry the same names as the Old parameters used by UpdateData.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable 'if need string type keycode needs use this type.
        Dim sDT As New DataTable

        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailYear", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldmailYear", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("mailNo", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldmailNo", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attNo", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldattNo", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attFileName", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attExtension", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContent", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attContentType", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attLength", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attMemo", DataColumnTool.DataColumnDataType.TypeString))
        sDT.Columns.Add(DataColumnTool.GetNewDataColumnObj("attDesc", DataColumnTool.DataColumnDataType.TypeString))
        ' Naming the table lets AutoUpdateDataToDBSrv pass the right target table name on.
        sDT.TableName = TableName
        Return sDT
    End Function

    ''' <summary>
    ''' Filters like GetSelectDT but always selects only the three key columns, so parSelectTxt is
    ''' ignored.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parMailYear As Integer = Nothing, Optional ByVal parMailNo As Integer = Nothing, Optional ByVal parAttNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim sSqlParamS As ParameterCollection
        Dim sDT As DataTable
        Dim sSql As String
        Dim sSQLCm As SqlCommand
        '==================================================
        sSqlParamS = parParams
        If sSqlParamS Is Nothing Then
            sSqlParamS = New ParameterCollection
        End If
        If parMailYear <> Nothing Then
            sSqlParamS.Add(TableDBParameter.mailYear(parMailYear))
        End If
        If parMailNo <> Nothing Then
            sSqlParamS.Add(TableDBParameter.mailNo(parMailNo))
        End If
        If parAttNo <> Nothing Then
            sSqlParamS.Add(TableDBParameter.attNo(parAttNo))
        End If
        ' Replaces any select text, so the result has exactly the key columns, ordered by mailYear
        ' unless parOrderTxt is given.
        sSql = " Select mailYear, mailNo, attNo"

        Try
            sSQLCm = CreateSqlCommand(GetSelectSql(parMailYear, parMailNo, parAttNo, sSql, parWhereTxt, parOrderTxt), sSqlParamS, parSqlCm, parSqlCn, parSqlTrans)
            sDT = GetDBTable(sSQLCm)
            sDT.TableName = TableName
            Return sDT
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds the key-only shape locally with Int32 columns named from TablePKColName. Unlike
    ''' GetEmptyDT it runs no query and sets no TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim sDT As DataTable
        Dim sColumn As DataColumn
        '==================================================
        sDT = New DataTable

        '========================Set Column Name
        sColumn = New DataColumn
        sColumn.ColumnName = TablePKColName.mailYear
        sColumn.DataType = System.Type.GetType("System.Int32")
        sDT.Columns.Add(sColumn)
        sColumn = New DataColumn
        sColumn.ColumnName = TablePKColName.mailNo
        sColumn.DataType = System.Type.GetType("System.Int32")
        sDT.Columns.Add(sColumn)
        sColumn = New DataColumn
        sColumn.ColumnName = TablePKColName.attNo
        sColumn.DataType = System.Type.GetType("System.Int32")
        sDT.Columns.Add(sColumn)
        '========================

        Return sDT
    End Function

    ''' <summary>
    ''' Returns the next number for the key column or columns left at 0, as a String, within the
    ''' rows matching the keys that were given. Typical use is with mailYear and mailNo given, to
    ''' get the next attNo.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parMailYear As Integer = Nothing, Optional ByVal parMailNo As Integer = Nothing, Optional ByVal parAttNo As Integer = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim sSqlParamS As ParameterCollection
        Dim sSql, sNewPk As String
        Dim sSqlCm As SqlCommand

        sSqlParamS = New ParameterCollection
        If parMailYear <> Nothing Then
            sSqlParamS.Add(TableDBParameter.mailYear(parMailYear))
        End If
        If parMailNo <> Nothing Then
            sSqlParamS.Add(TableDBParameter.mailNo(parMailNo))
        End If
        If parAttNo <> Nothing Then
            sSqlParamS.Add(TableDBParameter.attNo(parAttNo))
        End If
        sSql = ""
        ' One Max is selected for each key that was not given. For example, mailYear=10 and
        ' mailNo=5 give " Select Max(attNo) As attNo" filtered on those two keys. With no key
        ' given, all three Max values are selected.
        If parMailYear = Nothing Then
            If sSql <> Nothing Then sSql &= ", "
            sSql &= "Max(mailYear) As mailYear"
        End If
        If parMailNo = Nothing Then
            If sSql <> Nothing Then sSql &= ", "
            sSql &= "Max(mailNo) As mailNo"
        End If
        If parAttNo = Nothing Then
            If sSql <> Nothing Then sSql &= ", "
            sSql &= "Max(attNo) As attNo"
        End If
        sSql = " Select " & sSql

        Try
            ' Only positive keys add conditions, matching the parameters added above.
            sSqlCm = CreateSqlCommand(GetSelectSql(parMailYear, parMailNo, parAttNo, sSql), sSqlParamS, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" makes the result a String, so a result with no value becomes "".
            sNewPk = GetDBVal(sSqlCm) & ""

            ' An empty result, such as when no attachment exists yet, gives "1". Otherwise the
            ' value is incremented, so a maximum of 3 returns "4".
            If sNewPk = "" Then
                sNewPk = "1"
            ElseIf IsNumeric(sNewPk) Then
                ' Adding a number to a numeric String in VB converts it, so "3" + 1 is 4, which is
                ' stored back as "4".
                sNewPk = sNewPk + 1
            Else
                sNewPk = sNewPk + 1
            End If

            Return sNewPk
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns only the key columns. parSelectTxt is ignored.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parMailYear As Integer = Nothing, Optional ByVal parMailNo As Integer = Nothing, Optional ByVal parAttNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim sSql As String

        ' Goes through GetSelectDT, so the connection is not closed here, unlike in
        ' GetPrimaryKeyDataDT.
        sSql = " Select mailYear, mailNo, attNo"
        Try
            Return GetSelectDT(parMailYear, parMailNo, parAttNo, sSql, parWhereTxt, parOrderTxt, parParams, parSqlCm:=parSqlCm, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Hands the DataTable to SqlDmlPreparation, which performs the DML kind given by
    ''' parSqlDMLType. parSqlCm is accepted but not passed on.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim sHasTrans As Boolean
        Dim sSqlDMLPre As SqlDmlPreparation
        '==================================================
        sHasTrans = CheckConnection(parSqlTrans, parSqlCn)
        Try
            sSqlDMLPre = New SqlDmlPreparation
            With sSqlDMLPre
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table comes from the DataTable's own name, which is why the
                ' DataTables returned here are named with TableName.
                .TableName = parDT.TableName
                Call .UpdateData()
            End With

            If sHasTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If sHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' The connection is closed and the transaction disposed only when sHasTrans is True.
            ' Otherwise both stay with the caller.
            If sHasTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sends each table of the DataSet, in collection order, through the DataTable overload.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim sHasTrans As Boolean
        Dim sDT As DataTable
        '==================================================
        sHasTrans = CheckConnection(parSqlTrans, parSqlCn)
        Try
            For Each sDT In parDS.Tables
                ' Each table gets the same connection and transaction, so all of them are written
                ' within that one transaction.
                Call AutoUpdateDataToDBSrv(sDT, parSqlDMLType, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
            Next
            ' Commits once after every table has been sent. When sHasTrans is True, an error in
            ' any table rolls back the whole set.
            If sHasTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If sHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If sHasTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
