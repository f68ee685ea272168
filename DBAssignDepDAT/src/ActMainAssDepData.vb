Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
''' <summary>
''' Reads and maintains the per-department rows of actMainAssDepData, which are keyed by year,
''' number and assNo. GetSelectData binds the year and number parameters and runs the text from
''' GetSelectSql. That text combines rows already saved (DataFlag '1') with every department in
''' codDepartName that has no saved row for that year and number (DataFlag '0'), so the caller sees
''' all departments in one result. InsertData, UpdateData and DeleteData each fill a parameter
''' collection, pair it with the matching Get...Sql text through CheckConnection, run it with
''' GetDBVal and return "Y". When CheckConnection returns True, the method commits or rolls back and
''' then disposes the command and connection itself; otherwise it leaves them untouched.
''' </summary>
Public Class ActMainAssDepData
#Region "Select"
    '----- 取得 Table 資料 -----
    ''' <summary>
    ''' 取得查詢 SQL Script
    ''' </summary>
    ''' <param name="parDataFlag">'0'=尚未儲存過(from codDepartName), '1'=已儲存過(from actMainAssDepData only)</param>
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, Optional ByVal paracmNo As Integer = 0,
                                        Optional ByVal parAssNo As Integer = 0, Optional ByVal parDataFlag As String = vbNullString,
                                        Optional ByVal parSelectTxt As String = vbNullString, Optional ByVal parWhereTxt As String = vbNullString, Optional ByVal parOrderTxt As String = vbNullString) As String

        ' The first half lists the rows saved for @parAcmYear and @parAcmNo, with the department
        ' name from a left join. The second half lists departments whose left join finds no saved
        ' row for that year and number (acmYear Is Null), so their data columns, including
        ' acmYear, acmNo and assNo, come back null. Union also drops duplicate rows, and the
        ' executing command must carry both parameters.
        Dim subSql As String
        subSql = " Select " & vbCrLf &
                "       acmAssDepCode, BD.dptName" & vbCrLf &
                "       , acmAssUserID " & vbCrLf &
                "       , acmAssMoney, acmAssMemo  " & vbCrLf &
                "       , '1' As DataFlag " & vbCrLf &
                 "       , acmYear, acmNo, assNo" & vbCrLf &
               "   From actMainAssDepData A " & vbCrLf &
                "       Left Join codDepartName BD On BD.dptCode=acmAssDepCode " & vbCrLf &
                "   Where acmYear=@parAcmYear And acmNo=@parAcmNo" & vbCrLf &
                " Union " & vbCrLf &
                " Select " & vbCrLf &
                "       dptCode As acmAssDepCode, BD.dptName " & vbCrLf &
                "       , Null As acmAssUserID " & vbCrLf &
                "       , Null As acmAssMoney, Null As acmAssMemo  " & vbCrLf &
                "       , '0' As DataFlag " & vbCrLf &
                  "       , acmYear, acmNo, assNo" & vbCrLf &
                "   From codDepartName BD " & vbCrLf &
                "       Left Join actMainAssDepData A On BD.dptCode=acmAssDepCode " & vbCrLf &
                "               And acmYear=@parAcmYear And acmNo=@parAcmNo" & vbCrLf &
                "   Where acmYear Is Null "

        ' In VB both an empty string and Nothing compare equal to vbNullString, so either gives
        ' the default Select * over the derived table DS; a custom select list must name DS
        ' columns.
        Dim SelectTxt As String = IIf(parSelectTxt <> vbNullString, parSelectTxt, " Select * " & vbCrLf)

        ' Where 1=1 lets each optional filter below be appended as a plain " And ..." condition.
        Dim strSQL As String = SelectTxt & vbCrLf &
                "  From ( " & vbCrLf &
                subSql & vbCrLf &
                " ) DS " & vbCrLf &
                "   Where 1=1 " & vbCrLf
        ' Single quotes in the flag are doubled before it is embedded as a literal; '0' keeps only
        ' unsaved departments and '1' only saved rows.
        If parDataFlag <> vbNullString Then
            strSQL = strSQL & " And DataFlag='" & Replace(parDataFlag, "'", "''") & "'"
        End If
        ' Rows from the unsaved half have a null assNo. With parAssNo = 2, for example, those rows
        ' fail assNo = 2 and only saved rows with assNo 2 remain. The command must then bind
        ' @parassNo, as GetSelectData does under the same test.
        If parAssNo > 0 Then
            strSQL = strSQL & " And assNo =  @parassNo"
        End If
        ' parWhereTxt is appended verbatim right after the previous condition, so it must bring
        ' its own leading space and And.
        If parWhereTxt <> vbNullString Then strSQL &= parWhereTxt
        strSQL &= "  Order By  "
        If parOrderTxt <> vbNullString Then
            strSQL &= parOrderTxt
        Else
            ' With no order given, rows are sorted by the first output column; under the default
            ' Select * that is acmAssDepCode.
            strSQL &= "  1  "
        End If
        GetSelectSql = strSQL
    End Function
#End Region

#Region "Edit"
    '----- 編修 Table 資料 -----
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAssNo As Integer, Optional ByVal parAcmAssDepCode As String = Nothing, Optional ByVal parAcmAssUserID As String = Nothing, Optional ByVal parAcmAssMoney As Double = 0, Optional ByVal parAcmAssMemo As String = Nothing, Optional ByVal parAcmAssModifyDTime As String = Nothing, Optional ByVal parAcmAssModifyUser As String = Nothing, Optional ByVal parOldAcmYear As Integer = 0, Optional ByVal parOldAcmNo As Integer = 0, Optional ByVal parOldAssNo As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '----- 設定參數 -----
        Dim param As ParameterCollection = New ParameterCollection
        ' Every value is bound, and zero, negative or empty inputs become SQL NULL. Because
        ' GetEditSql writes every column, an omitted optional argument clears that column instead
        ' of keeping its stored value.
        Dim pPara As SqlParameter

        pPara = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0)
        ' The old key falls back to the new key. With parOldAcmYear 0 and parAcmYear 113, 113 is
        ' bound, so the Where matches the row whose year stays the same; an old value is needed
        ' only when the key itself changes. The number and assNo follow the same rule below.
        pPara.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, System.Data.SqlTypes.SqlInt16.Null))
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        pPara.Value = IIf((parAcmYear > 0), parAcmYear, System.Data.SqlTypes.SqlInt16.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parOldAcmNo", SqlDbType.Int, 0)
        pPara.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, System.Data.SqlTypes.SqlInt32.Null))
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        pPara.Value = IIf(parAcmNo > 0, parAcmNo, System.Data.SqlTypes.SqlInt32.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parOldAssNo", SqlDbType.SmallInt, 0)
        pPara.Value = IIf(parOldAssNo > 0, parOldAssNo, IIf(parAssNo > 0, parAssNo, System.Data.SqlTypes.SqlInt16.Null))
        param.Add(pPara)

        pPara = New SqlParameter("@parAssNo", SqlDbType.SmallInt, 0)
        pPara.Value = IIf((parAssNo > 0), parAssNo, System.Data.SqlTypes.SqlInt16.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssDepCode", SqlDbType.VarChar, 0)
        pPara.Value = IIf(parAcmAssDepCode <> vbNullString, parAcmAssDepCode, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssUserID", SqlDbType.VarChar, 0)
        pPara.Value = IIf(parAcmAssUserID <> vbNullString, parAcmAssUserID, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssMoney", SqlDbType.Money, 0)
        ' A money value of 0 or below is stored as NULL, not as 0.
        pPara.Value = IIf(parAcmAssMoney > 0, parAcmAssMoney, System.Data.SqlTypes.SqlMoney.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssMemo", SqlDbType.NVarChar, 0)
        pPara.Value = IIf(parAcmAssMemo <> vbNullString, parAcmAssMemo, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssModifyDTime", SqlDbType.DateTime, 0)
        ' The modify time arrives as a string bound to a DateTime parameter, so it must be
        ' convertible to a date when the command runs, or execution throws.
        pPara.Value = IIf(parAcmAssModifyDTime <> vbNullString, parAcmAssModifyDTime, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssModifyUser", SqlDbType.NVarChar, 0)
        pPara.Value = IIf(parAcmAssModifyUser <> vbNullString, parAcmAssModifyUser, DBNull.Value)
        param.Add(pPara)

        '----- 開始執行資料存取動作 -----
        Dim callSQLMaint As Boolean
        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and the update text; the command executed next is the one it leaves
        ' in parSqlCm. A True result marks that this call owns the transaction and connection.
        callSQLMaint = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, param, GetEditSql())
        Try
            DBSQLTool.GetDBVal(parSqlCm) '執行
            ' The commit happens only when this call owns the transaction; inside a caller's
            ' transaction the caller decides whether to commit or roll back.
            If callSQLMaint Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back before the exception is rethrown, so a failure
            ' reaches the caller as an exception rather than as a result other than "Y".
            If callSQLMaint Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Cleanup runs on both success and failure, but only for owned objects, so a caller's
            ' command and connection stay usable for further statements.
            If callSQLMaint Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function
#End Region

#Region "CRUD SQL Script"
    '----- 編修時的 Sql Script -----
    Public Shared Function GetEditSql() As String
        ' All nine columns are set, including the key columns, while the filter uses the
        ' @parOld... values, so one statement can move a row to a new year, number or assNo.
        Dim strSQL As String
        strSQL = " Update ActMainAssDepData Set " & vbCrLf &
            "           acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf &
            "           , assNo = @parassNo, acmAssDepCode = @paracmAssDepCode " & vbCrLf &
            "           , acmAssUserID = @paracmAssUserID, acmAssMoney = @paracmAssMoney " & vbCrLf &
            "           , acmAssMemo = @paracmAssMemo, acmAssModifyDTime = @paracmAssModifyDTime, acmAssModifyUser = @paracmAssModifyUser " & vbCrLf &
        "       Where 1=1 " & vbCrLf &
                "               And acmYear = @parOldacmYear" & vbCrLf &
                "               And acmNo = @parOldacmNo" & vbCrLf &
                "               And assNo = @parOldassNo" & vbCrLf
        GetEditSql = strSQL
    End Function
    '----- 新增時的 Sql Script -----
    Public Shared Function GetInsertSql() As String

        Dim strSQL As String
        ' Inserts one row with all nine columns; the parameter names here must match the ones
        ' InsertData binds.
        strSQL = " Insert Into ActMainAssDepData ( " & vbCrLf &
            "           acmYear, acmNo, assNo" & vbCrLf &
            "           , acmAssDepCode, acmAssUserID, acmAssMoney" & vbCrLf &
            "           , acmAssMemo, acmAssModifyDTime , acmAssModifyUser" & vbCrLf &
            "           ) Values (" & vbCrLf &
            "           @paracmYear , @paracmNo , @parassNo" & vbCrLf &
            "           , @paracmAssDepCode , @paracmAssUserID , @paracmAssMoney" & vbCrLf &
            "           , @paracmAssMemo , @paracmAssModifyDTime , @paracmAssModifyUser" & vbCrLf &
            "           )"
        GetInsertSql = strSQL
    End Function
    '----- 刪除時的 Sql Script -----
    Public Shared Function GetDeleteSql(Optional parAssNo As Integer = 0) As String

        Dim strSQL As String
        ' Year and number always filter, so without an assNo every row of that year and number is
        ' deleted.
        strSQL = " Delete From  ActMainAssDepData" & vbCrLf &
            "               Where 1=1 " & vbCrLf &
            "                   And acmYear = @paracmYear" & vbCrLf &
            "                   And acmNo = @paracmNo" & vbCrLf
        ' Only a positive assNo narrows the delete to that assNo; DeleteData passes the same
        ' argument it binds.
        If parAssNo > 0 Then
            strSQL &= "                   And assNo = @parassNo" & vbCrLf
        End If
        GetDeleteSql = strSQL
    End Function

#End Region
    '----- 新增資料 -----

    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAssNo As Integer, Optional ByVal parAcmAssDepCode As String = Nothing, Optional ByVal parAcmAssUserID As String = Nothing, Optional ByVal parAcmAssMoney As Double = 0, Optional ByVal parAcmAssMemo As String = Nothing, Optional ByVal parAcmAssModifyDTime As String = Nothing, Optional ByVal parAcmAssModifyUser As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '----- 設定參數 -----
        Dim param As ParameterCollection = New ParameterCollection
        ' Binds the same values as UpdateData except the old-key parameters, with the same
        ' zero-or-empty-to-NULL mapping.
        Dim pPara As SqlParameter

        pPara = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        pPara.Value = IIf((parAcmYear > 0), parAcmYear, System.Data.SqlTypes.SqlInt16.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        pPara.Value = IIf(parAcmNo > 0, parAcmNo, System.Data.SqlTypes.SqlInt32.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parAssNo", SqlDbType.SmallInt, 0)
        pPara.Value = IIf((parAssNo > 0), parAssNo, System.Data.SqlTypes.SqlInt16.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssDepCode", SqlDbType.VarChar, 0)
        pPara.Value = IIf(parAcmAssDepCode <> vbNullString, parAcmAssDepCode, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssUserID", SqlDbType.VarChar, 0)
        ' Unlike UpdateData, a missing user ID is stored as an empty string rather than NULL.
        pPara.Value = IIf(parAcmAssUserID <> vbNullString, parAcmAssUserID, "")
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssMoney", SqlDbType.Money, 0)
        pPara.Value = IIf(parAcmAssMoney > 0, parAcmAssMoney, System.Data.SqlTypes.SqlMoney.Null)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssMemo", SqlDbType.NVarChar, 0)
        pPara.Value = IIf(parAcmAssMemo <> vbNullString, parAcmAssMemo, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssModifyDTime", SqlDbType.DateTime, 0)
        pPara.Value = IIf(parAcmAssModifyDTime <> vbNullString, parAcmAssModifyDTime, DBNull.Value)
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmAssModifyUser", SqlDbType.NVarChar, 0)
        pPara.Value = IIf(parAcmAssModifyUser <> vbNullString, parAcmAssModifyUser, DBNull.Value)
        param.Add(pPara)

        '----- 開始執行資料存取動作 -----
        Dim callSQLMaint As Boolean
        callSQLMaint = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, param, GetInsertSql())
        Try
            DBSQLTool.GetDBVal(parSqlCm) '執行
            If callSQLMaint Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If callSQLMaint Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If callSQLMaint Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function
    '----- 刪除資料 -----
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAssNo As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '----- 設定參數 -----
        Dim param As ParameterCollection = New ParameterCollection
        Dim pPara As SqlParameter
        pPara = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        ' Year and number are bound exactly as given, without the zero-to-NULL mapping used
        ' elsewhere, so a 0 filters on 0.
        pPara.Value = parAcmYear
        param.Add(pPara)

        pPara = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        pPara.Value = parAcmNo
        param.Add(pPara)

        ' @parAssNo is always added. It is NULL when not positive, and in that case GetDeleteSql
        ' includes no assNo condition that would read it.
        pPara = New SqlParameter("@parAssNo", SqlDbType.SmallInt, 0)
        pPara.Value = IIf((parAssNo > 0), parAssNo, System.Data.SqlTypes.SqlInt16.Null)
        param.Add(pPara)

        '----- 開始執行資料存取動作 -----
        Dim callSQLMaint As Boolean
        ' Uses the same ownership pattern as UpdateData: commit, rollback and disposal happen only
        ' when CheckConnection returns True.
        callSQLMaint = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, param, GetDeleteSql(parAssNo))
        Try
            DBSQLTool.GetDBVal(parSqlCm) '執行
            If callSQLMaint Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If callSQLMaint Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If callSQLMaint Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Builds the parameters, gets the text from GetSelectSql, and returns the DataTable that
    ''' GetDBTable reads through the command from CreateSqlCommand, which is given the caller's
    ''' command, connection and transaction when they are supplied.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAssNo As Integer = 0, Optional ByVal parDataFlag As String = vbNullString, Optional ByVal parSelectTxt As String = vbNullString, Optional ByVal parWhereTxt As String = vbNullString, Optional ByVal parOrderTxt As String = vbNullString, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
        Dim param As ParameterCollection
        Try
            Try
                param = New ParameterCollection
                Dim pPara As SqlParameter
                ' A year of 0 binds NULL, and acmYear = NULL is never true. The saved half
                ' therefore returns nothing, and the second half's join matches nothing, so every
                ' department comes back with DataFlag '0'. The number below behaves the same way.
                If (parAcmYear > 0) Then
                    pPara = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
                    pPara.Value = parAcmYear
                    param.Add(pPara)
                Else
                    pPara = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
                    pPara.Value = System.Data.SqlTypes.SqlInt16.Null
                    param.Add(pPara)
                End If
                If (parAcmNo > 0) Then
                    pPara = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
                    pPara.Value = parAcmNo
                    param.Add(pPara)
                Else
                    pPara = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
                    pPara.Value = System.Data.SqlTypes.SqlInt32.Null
                    param.Add(pPara)
                End If
                ' @parAssNo is added only when positive, which matches the assNo condition that
                ' GetSelectSql adds under the same test.
                If (parAssNo > 0) Then
                    pPara = New SqlParameter("@parAssNo", SqlDbType.SmallInt, 0)
                    pPara.Value = parAssNo
                    param.Add(pPara)
                End If


                ' The same arguments go to GetSelectSql, so the optional filters in the text and
                ' the parameters bound here line up.
                Dim strSQL As String = GetSelectSql(parAcmYear, parAcmNo, parAssNo, parDataFlag, parSelectTxt, parWhereTxt, parOrderTxt)
                Return GetDBTable(CreateSqlCommand(strSQL, param, parSqlCm, parSqlCn, parTrans))
            Catch ex As Exception
                Throw ex
            End Try
        Finally
            ' Without a transaction, the connection is closed after the read, including on
            ' failure; inside a caller's transaction it stays open for later statements.
            If parTrans Is Nothing Then Call CloseCn(parSqlCn)
        End Try
    End Function



End Class
