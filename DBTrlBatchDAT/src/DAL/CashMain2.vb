Imports DB.TrlBatch.DAT.DataModule.cashMain2
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient
Imports MyDataTableTool.DataColumnTool

Namespace DAL
''' <summary>
''' Builds parameterized SQL for the CashMain2 table, which is keyed by csmYear and csmNo, and runs
''' it through the shared MyDBTools helpers to read, insert, update and delete rows. The Get...Sql
''' functions only assemble command text. UpdateData, InsertData and DeleteData fill a
''' ParameterCollection from TableDBParameter, pass it with that text to CheckConnection and execute
''' it with GetDBVal. The read functions go through GetSelectSql, CreateSqlCommand and GetDBTable.
''' Each executing method takes an optional command, connection and transaction so several calls can
''' share one transaction, and it commits, rolls back or closes only what CheckConnection reports it
''' owns. Returned DataTables are named after TableName, and the AutoUpdateDataToDBSrv overloads
''' read that name back to pick the target table.
''' </summary>
Public Class CashMain2
    ''' <summary>
    ''' 刪除SQL Command Text
    ''' </summary>
    ''' <returns>SQL Command Text</returns>
    Public Shared Function GetDeleteSql() As String
        ' Two statements run in one batch, and both match the row on @parcsmYear and @parcsmNo.
        ' The row is first stamped with ModifyDTime and ModifyUser and then deleted, so DeleteData
        ' must supply all four parameters.
        Dim mySql As String = " Update cashMain2 Set " & vbCrLf & _
                              "ModifyDTime = @parModifyDTime" & vbCrLf & _
                              ", ModifyUser = @parModifyUser" & vbCrLf & _
                              " Where 1=1 " & vbCrLf & _
                              " And csmYear = @parcsmYear" & vbCrLf & _
                              " And csmNo = @parcsmNo" & vbCrLf & _
                              "; " & vbCrLf & _
                              " Delete From  CashMain2" & vbCrLf & _
                              " Where 1=1 " & vbCrLf & _
                              " And csmYear = @parcsmYear" & vbCrLf & _
                              " And csmNo = @parcsmNo" & vbCrLf & _
                              "; "
        Return mySql
    End Function
    ''' <summary>
    ''' 修改SQL Command Text
    ''' </summary>
    ''' <returns>SQL Command Text</returns>
    Public Shared Function GetEditSql() As String
        ' Every column is overwritten, including the key and Create columns, so a caller must pass
        ' every value it wants to keep. The WHERE uses @parOldcsmYear and @parOldcsmNo, which lets
        ' one statement move a row to a new key. For example, old csmNo 5 with new csmNo 6
        ' renumbers the row.
        Dim mySql As String = " Update CashMain2 Set " & vbCrLf & _
                              "               csmYear = @parcsmYear, csmNo = @parcsmNo " & vbCrLf & _
                              ", csmSDate = @parcsmSDate, csmEDate = @parcsmEDate " & vbCrLf & _
                              ", csmMemo = @parcsmMemo, csmCnt = @parcsmCnt " & vbCrLf & _
                              ", csmMoney = @parcsmMoney, csmInFlag = @parcsmInFlag " & vbCrLf & _
                              ", csmInDate = @parcsmInDate, csmInMoney = @parcsmInMoney " & vbCrLf & _
                              ", CreateDTime = @parCreateDTime, CreateUser = @parCreateUser " & vbCrLf & _
                              ", ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf & _
                              ", acvTranID = @paracvTranID, acvTranBNo = @paracvTranBNo " & vbCrLf & _
                              ", acvTranDTime = @paracvTranDTime, acvTranUser = @paracvTranUser " & vbCrLf & _
                              ", acvExchNo = @paracvExchNo, acpGroupNo = @paracpGroupNo " & vbCrLf & _
                              ", csmBatchNo = @parcsmBatchNo, csmKind = @parcsmKind " & vbCrLf & _
                              ", csmPassDate = @parcsmPassDate, csmPassDTime = @parcsmPassDTime " & vbCrLf & _
                              ", csmPassFlag = @parcsmPassFlag, csmPassMemo = @parcsmPassMemo " & vbCrLf & _
                              ", csmPassUser = @parcsmPassUser, csmUnitPassDate = @parcsmUnitPassDate " & vbCrLf & _
                              ", csmUnitPassDTime = @parcsmUnitPassDTime, csmUnitPassFlag = @parcsmUnitPassFlag " & vbCrLf & _
                              ", csmUnitPassMemo = @parcsmUnitPassMemo, csmUnitPassUser = @parcsmUnitPassUser " & vbCrLf & _
                              "                    Where 1=1 " & vbCrLf & _
                              "                And csmYear = @parOldcsmYear" & vbCrLf & _
                              "                And csmNo = @parOldcsmNo" & vbCrLf
        Return mySql
    End Function
    ''' <summary>
    ''' 新增SQL Command Text
    ''' </summary>
    ''' <returns>SQL Command Text</returns>
    Public Shared Function GetInsertSql() As String
        ' Has one @par placeholder for each listed column, so InsertData must add a parameter for
        ' every column, even one whose value is Nothing.
        Dim mySql As String = " Insert Into CashMain2 ( " & vbCrLf & _
                              "csmYear , csmNo , csmSDate" & vbCrLf & _
                              " , csmEDate , csmMemo , csmCnt" & vbCrLf & _
                              " , csmMoney , csmInFlag , csmInDate" & vbCrLf & _
                              " , csmInMoney , CreateDTime , CreateUser" & vbCrLf & _
                              " , ModifyDTime , ModifyUser , acvTranID" & vbCrLf & _
                              " , acvTranBNo , acvTranDTime , acvTranUser" & vbCrLf & _
                              " , acvExchNo , acpGroupNo , csmBatchNo" & vbCrLf & _
                              " , csmKind , csmPassDate , csmPassDTime" & vbCrLf & _
                              " , csmPassFlag , csmPassMemo , csmPassUser" & vbCrLf & _
                              " , csmUnitPassDate , csmUnitPassDTime , csmUnitPassFlag" & vbCrLf & _
                              " , csmUnitPassMemo , csmUnitPassUser                       " & vbCrLf & _
                              "                                  ) Values (" & vbCrLf & _
                              "@parcsmYear , @parcsmNo , @parcsmSDate" & vbCrLf & _
                              " , @parcsmEDate , @parcsmMemo , @parcsmCnt" & vbCrLf & _
                              " , @parcsmMoney , @parcsmInFlag , @parcsmInDate" & vbCrLf & _
                              " , @parcsmInMoney , @parCreateDTime , @parCreateUser" & vbCrLf & _
                              " , @parModifyDTime , @parModifyUser , @paracvTranID" & vbCrLf & _
                              " , @paracvTranBNo , @paracvTranDTime , @paracvTranUser" & vbCrLf & _
                              " , @paracvExchNo , @paracpGroupNo , @parcsmBatchNo" & vbCrLf & _
                              " , @parcsmKind , @parcsmPassDate , @parcsmPassDTime" & vbCrLf & _
                              " , @parcsmPassFlag , @parcsmPassMemo , @parcsmPassUser" & vbCrLf & _
                              " , @parcsmUnitPassDate , @parcsmUnitPassDTime , @parcsmUnitPassFlag" & vbCrLf & _
                              " , @parcsmUnitPassMemo , @parcsmUnitPassUser                       " & vbCrLf & _
                              "                            )"
        Return mySql
    End Function
    ''' <summary>
    ''' 查詢SQL Command Text
    ''' </summary>
    ''' <param name="parcsmYear">csmYear</param>
    ''' <param name="parcsmNo">csmNo</param>
    ''' <param name="parSelectTxt">客製化SELECT TEXT</param>
    ''' <param name="parWhereTxt">客製化WHERE TEXT</param>
    ''' <param name="parOrderTxt">客製化ORDER BY TEXT</param>
    ''' <returns>SQL Command Text</returns>
    Public Shared Function GetSelectSql(Optional ByVal parcsmYear As Integer = Nothing _
                                        , Optional ByVal parcsmNo As Integer = Nothing _
                                        , Optional ByVal parSelectTxt As String = Nothing _
                                        , Optional ByVal parWhereTxt As String = Nothing _
                                        , Optional ByVal parOrderTxt As String = Nothing) As String
        ' String comparisons with Nothing in VB treat Nothing and "" alike, so an empty custom
        ' text counts as not supplied in every check below.
        Dim mySql As String

        ' A custom select text must contain the full " Select ..." clause, because the FROM part
        ' is appended straight after it.
        If parSelectTxt <> Nothing Then
            '使用客製化SELECT TEXT
            mySql = parSelectTxt
        Else
            mySql = " Select * " & vbCrLf
        End If
        ' "Where 1=1" lets each optional filter below start with " And" no matter which filters
        ' are present.
        mySql &= " " & _
                  " From  CashMain2" & vbCrLf & _
                  " Where 1=1 " & vbCrLf
        ' An Integer Optional defaulting to Nothing is 0, so a year of 0 adds no year filter.
        If parcsmYear <> Nothing Then
            mySql &= " And csmYear = " & " @parcsmYear"
        End If


        ' Only a positive csmNo adds the filter, so 0 or a negative number leaves csmNo
        ' unfiltered.
        If parcsmNo > 0 Then
            mySql &= " And csmNo = " & " @parcsmNo"

        End If

        ' The custom WHERE text is appended verbatim with no separator, so it must begin with a
        ' space and "And", as in GetEmptyDT's " And 1=2 ".
        If parWhereTxt <> Nothing Then
            '使用客製化WHERE TEXT
            mySql &= parWhereTxt
        End If

        ' "Order By" is always emitted, so parOrderTxt must hold only the column list, without its
        ' own "Order By".
        mySql &= " " & _
                  " Order By  "
        If parOrderTxt <> Nothing Then
            '使用客製化ORDER BY TEXT
            mySql &= parOrderTxt
        Else
            ' With no custom order, "Order By 1" sorts by the first selected column.
            mySql &= " " & _
                     " 1 " & _
                     " "
        End If

        ' Example: GetSelectSql(113, 5) yields " Select * ... From CashMain2 Where 1=1 And csmYear
        ' = @parcsmYear And csmNo = @parcsmNo Order By 1 ". The caller must supply both named
        ' parameters.
        Return mySql
    End Function
    ''' <summary>資料表名稱</summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            ' Each returned DataTable is given this name, and AutoUpdateDataToDBSrv uses
            ' parDT.TableName to choose the table to write.
            Return "cashMain2"
        End Get
    End Property

	''' <summary>
	''' Updates one row through GetEditSql and returns "Y" on success. Failures are rethrown rather
	''' than reported through the return value.
	''' </summary>
	Public Shared Function UpdateData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
										   Optional ByVal parCsmSDate As String = Nothing, _
										   Optional ByVal parCsmEDate As String = Nothing, _
										   Optional ByVal parCsmMemo As String = Nothing, _
										   Optional ByVal parCsmCnt As Integer = Nothing, _
										   Optional ByVal parCsmMoney As Double = Nothing, _
										   Optional ByVal parCsmInFlag As String = Nothing, _
										   Optional ByVal parCsmInDate As String = Nothing, _
										   Optional ByVal parCsmInMoney As Double = Nothing, _
										   Optional ByVal parCreateDTime As String = Nothing, _
										   Optional ByVal parCreateUser As String = Nothing, _
										   Optional ByVal parModifyDTime As String = Nothing, _
										   Optional ByVal parModifyUser As String = Nothing, _
										   Optional ByVal parAcvTranID As String = Nothing, _
										   Optional ByVal parAcvTranBNo As String = Nothing, _
										   Optional ByVal parAcvTranDTime As String = Nothing, _
										   Optional ByVal parAcvTranUser As String = Nothing, _
										   Optional ByVal parAcvExchNo As String = Nothing, _
										   Optional ByVal parAcpGroupNo As String = Nothing, _
										   Optional ByVal parCsmBatchNo As String = Nothing, _
										   Optional ByVal parCsmKind As String = Nothing, _
										   Optional ByVal parCsmPassDate As String = Nothing, _
										   Optional ByVal parCsmPassDTime As String = Nothing, _
										   Optional ByVal parCsmPassFlag As String = Nothing, _
										   Optional ByVal parCsmPassMemo As String = Nothing, _
										   Optional ByVal parCsmPassUser As String = Nothing, _
										   Optional ByVal parCsmUnitPassDate As String = Nothing, _
										   Optional ByVal parCsmUnitPassDTime As String = Nothing, _
										   Optional ByVal parCsmUnitPassFlag As String = Nothing, _
										   Optional ByVal parCsmUnitPassMemo As String = Nothing, _
										   Optional ByVal parCsmUnitPassUser As String = Nothing, _
										   Optional ByVal parOldCsmYear As Integer = Nothing, _
										   Optional ByVal parOldCsmNo As Integer = Nothing, _
										   Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
										   Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
										   Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
								) As String
		' Set by CheckConnection. When True, this method owns the transaction and must commit or
		' roll back and release the command and connection itself.
		Dim myTrans As Boolean
		Dim myParams As New ParameterCollection
		myParams.Add(TableDBParameter.csmYear(parCsmYear))
		' When no old key is given (the default 0), the old key equals the new key, so the row is
		' updated in place. Passing parCsmYear 113 and parOldCsmYear 112 moves a year-112 row to
		' year 113.
		myParams.Add(TableDBParameter.OldcsmYear(IIf(parOldCsmYear <> Nothing, parOldCsmYear, parCsmYear)))
		myParams.Add(TableDBParameter.csmNo(parCsmNo))
		myParams.Add(TableDBParameter.OldcsmNo(IIf(parOldCsmNo <> Nothing, parOldCsmNo, parCsmNo)))
		' Every column parameter is added whether or not the caller passed it, because GetEditSql
		' sets all columns. An omitted string goes through as Nothing, and an omitted number goes
		' through as 0.
		myParams.Add(TableDBParameter.csmSDate(parCsmSDate))
		myParams.Add(TableDBParameter.csmEDate(parCsmEDate))
		myParams.Add(TableDBParameter.csmMemo(parCsmMemo))
		myParams.Add(TableDBParameter.csmCnt(parCsmCnt))
		myParams.Add(TableDBParameter.csmMoney(parCsmMoney))
		myParams.Add(TableDBParameter.csmInFlag(parCsmInFlag))
		myParams.Add(TableDBParameter.csmInDate(parCsmInDate))
		myParams.Add(TableDBParameter.csmInMoney(parCsmInMoney))
		myParams.Add(TableDBParameter.CreateDTime(parCreateDTime))
		myParams.Add(TableDBParameter.CreateUser(parCreateUser))
		myParams.Add(TableDBParameter.ModifyDTime(parModifyDTime))
		myParams.Add(TableDBParameter.ModifyUser(parModifyUser))
		myParams.Add(TableDBParameter.acvTranID(parAcvTranID))
		myParams.Add(TableDBParameter.acvTranBNo(parAcvTranBNo))
		myParams.Add(TableDBParameter.acvTranDTime(parAcvTranDTime))
		myParams.Add(TableDBParameter.acvTranUser(parAcvTranUser))
		myParams.Add(TableDBParameter.acvExchNo(parAcvExchNo))
		myParams.Add(TableDBParameter.acpGroupNo(parAcpGroupNo))
		myParams.Add(TableDBParameter.csmBatchNo(parCsmBatchNo))
		myParams.Add(TableDBParameter.csmKind(parCsmKind))
		myParams.Add(TableDBParameter.csmPassDate(parCsmPassDate))
		myParams.Add(TableDBParameter.csmPassDTime(parCsmPassDTime))
		myParams.Add(TableDBParameter.csmPassFlag(parCsmPassFlag))
		myParams.Add(TableDBParameter.csmPassMemo(parCsmPassMemo))
		myParams.Add(TableDBParameter.csmPassUser(parCsmPassUser))
		myParams.Add(TableDBParameter.csmUnitPassDate(parCsmUnitPassDate))
		myParams.Add(TableDBParameter.csmUnitPassDTime(parCsmUnitPassDTime))
		myParams.Add(TableDBParameter.csmUnitPassFlag(parCsmUnitPassFlag))
		myParams.Add(TableDBParameter.csmUnitPassMemo(parCsmUnitPassMemo))
		myParams.Add(TableDBParameter.csmUnitPassUser(parCsmUnitPassUser))
		
		' Prepares parSqlCm with the edit text and the parameters, using or filling in the ByRef
		' command, connection and transaction.
		myTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParams, GetEditSql())

		Try

			' Executes the update. The value GetDBVal returns is not used.
			GetDBVal(parSqlCm)

			' A transaction that the caller supplied is left uncommitted so the caller can group
			' this update with other work.
			If myTrans = True Then
				parSqlTrans.Commit()
			End If
			Return "Y"
		Catch ex As Exception
			' Rolls back only an owned transaction before rethrowing, so a caller's transaction
			' stays for the caller to roll back.
			If myTrans = True Then
				parSqlTrans.Rollback()
			End If
			Throw ex
		Finally
			' Cleanup runs only for an owned transaction, and the caller's own command and
			' connection stay open for further calls.
			If myTrans = True Then
				parSqlCm.Dispose()
				parSqlCn.Close()
				parSqlCn.Dispose()
			End If

		End Try
	End Function
	''' <summary>
	''' Inserts one row through GetInsertSql with the same ownership rules as UpdateData. There are
	''' no old-key parameters, because the insert text has no WHERE clause.
	''' </summary>
	Public Shared Function InsertData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
										   Optional ByVal parCsmSDate As String = Nothing, _
										   Optional ByVal parCsmEDate As String = Nothing, _
										   Optional ByVal parCsmMemo As String = Nothing, _
										   Optional ByVal parCsmCnt As Integer = Nothing, _
										   Optional ByVal parCsmMoney As Double = Nothing, _
										   Optional ByVal parCsmInFlag As String = Nothing, _
										   Optional ByVal parCsmInDate As String = Nothing, _
										   Optional ByVal parCsmInMoney As Double = Nothing, _
										   Optional ByVal parCreateDTime As String = Nothing, _
										   Optional ByVal parCreateUser As String = Nothing, _
										   Optional ByVal parModifyDTime As String = Nothing, _
										   Optional ByVal parModifyUser As String = Nothing, _
										   Optional ByVal parAcvTranID As String = Nothing, _
										   Optional ByVal parAcvTranBNo As String = Nothing, _
										   Optional ByVal parAcvTranDTime As String = Nothing, _
										   Optional ByVal parAcvTranUser As String = Nothing, _
										   Optional ByVal parAcvExchNo As String = Nothing, _
										   Optional ByVal parAcpGroupNo As String = Nothing, _
										   Optional ByVal parCsmBatchNo As String = Nothing, _
										   Optional ByVal parCsmKind As String = Nothing, _
										   Optional ByVal parCsmPassDate As String = Nothing, _
										   Optional ByVal parCsmPassDTime As String = Nothing, _
										   Optional ByVal parCsmPassFlag As String = Nothing, _
										   Optional ByVal parCsmPassMemo As String = Nothing, _
										   Optional ByVal parCsmPassUser As String = Nothing, _
										   Optional ByVal parCsmUnitPassDate As String = Nothing, _
										   Optional ByVal parCsmUnitPassDTime As String = Nothing, _
										   Optional ByVal parCsmUnitPassFlag As String = Nothing, _
										   Optional ByVal parCsmUnitPassMemo As String = Nothing, _
										   Optional ByVal parCsmUnitPassUser As String = Nothing, _
										   Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
										   Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
										   Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
								) As String
		Dim myTrans As Boolean
		Dim myParams As New ParameterCollection
		' One parameter is added per column in the insert text, and an omitted optional value is
		' sent as Nothing or 0.
		myParams.Add(TableDBParameter.csmYear(parCsmYear))
		myParams.Add(TableDBParameter.csmNo(parCsmNo))
		myParams.Add(TableDBParameter.csmSDate(parCsmSDate))
		myParams.Add(TableDBParameter.csmEDate(parCsmEDate))
		myParams.Add(TableDBParameter.csmMemo(parCsmMemo))
		myParams.Add(TableDBParameter.csmCnt(parCsmCnt))
		myParams.Add(TableDBParameter.csmMoney(parCsmMoney))
		myParams.Add(TableDBParameter.csmInFlag(parCsmInFlag))
		myParams.Add(TableDBParameter.csmInDate(parCsmInDate))
		myParams.Add(TableDBParameter.csmInMoney(parCsmInMoney))
		myParams.Add(TableDBParameter.CreateDTime(parCreateDTime))
		myParams.Add(TableDBParameter.CreateUser(parCreateUser))
		myParams.Add(TableDBParameter.ModifyDTime(parModifyDTime))
		myParams.Add(TableDBParameter.ModifyUser(parModifyUser))
		myParams.Add(TableDBParameter.acvTranID(parAcvTranID))
		myParams.Add(TableDBParameter.acvTranBNo(parAcvTranBNo))
		myParams.Add(TableDBParameter.acvTranDTime(parAcvTranDTime))
		myParams.Add(TableDBParameter.acvTranUser(parAcvTranUser))
		myParams.Add(TableDBParameter.acvExchNo(parAcvExchNo))
		myParams.Add(TableDBParameter.acpGroupNo(parAcpGroupNo))
		myParams.Add(TableDBParameter.csmBatchNo(parCsmBatchNo))
		myParams.Add(TableDBParameter.csmKind(parCsmKind))
		myParams.Add(TableDBParameter.csmPassDate(parCsmPassDate))
		myParams.Add(TableDBParameter.csmPassDTime(parCsmPassDTime))
		myParams.Add(TableDBParameter.csmPassFlag(parCsmPassFlag))
		myParams.Add(TableDBParameter.csmPassMemo(parCsmPassMemo))
		myParams.Add(TableDBParameter.csmPassUser(parCsmPassUser))
		myParams.Add(TableDBParameter.csmUnitPassDate(parCsmUnitPassDate))
		myParams.Add(TableDBParameter.csmUnitPassDTime(parCsmUnitPassDTime))
		myParams.Add(TableDBParameter.csmUnitPassFlag(parCsmUnitPassFlag))
		myParams.Add(TableDBParameter.csmUnitPassMemo(parCsmUnitPassMemo))
		myParams.Add(TableDBParameter.csmUnitPassUser(parCsmUnitPassUser))
		
		' Prepares parSqlCm with the insert text, and it reports whether this call owns the
		' transaction.
		myTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParams, GetInsertSql())

		Try

			' Executes the insert. A duplicate key or a constraint failure raises an error that
			' reaches the Catch below.
			GetDBVal(parSqlCm)

			' Commits only when CheckConnection reported that this call owns the transaction.
			If myTrans = True Then
				parSqlTrans.Commit()
			End If
			Return "Y"
		Catch ex As Exception
			If myTrans = True Then
				parSqlTrans.Rollback()
			End If
			Throw ex
		Finally
			' Releases the command and connection only when this call created the transaction,
			' mirroring UpdateData.
			If myTrans = True Then
				parSqlCm.Dispose()
				parSqlCn.Close()
				parSqlCn.Dispose()
			End If

		End Try
	End Function
	''' <summary>
	''' Deletes one row by key. No return type is declared, so the function returns Object, and the
	''' value is "Y" on success.
	''' </summary>
	Public Shared Function DeleteData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
										   Optional ByVal parModifyDTime As String = Nothing, _
										   Optional ByVal parModifyUser As String = Nothing, _
										   Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
										   Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
										   Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
								 )
		Dim myTrans As Boolean
		Dim myParams As New ParameterCollection
		' The key parameters feed the WHERE of both statements in GetDeleteSql, and the Modify
		' parameters feed its preceding Update.
		myParams.Add(TableDBParameter.csmYear(parCsmYear))
		myParams.Add(TableDBParameter.csmNo(parCsmNo))
		myParams.Add(TableDBParameter.ModifyDTime(parModifyDTime))
		myParams.Add(TableDBParameter.ModifyUser(parModifyUser))
		
		' Prepares parSqlCm with the two-statement delete batch and decides whether this call owns
		' the transaction.
		myTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParams, GetDeleteSql())

		Try
			' Runs both statements of the batch in one execution, so the stamp and the delete
			' succeed or fail within the same transaction.
			GetDBVal(parSqlCm)
			' Commits only an owned transaction. Otherwise the caller decides when the delete
			' becomes permanent.
			If myTrans = True Then
				parSqlTrans.Commit()
			End If
			Return "Y"
		Catch ex As Exception
			If myTrans = True Then
				parSqlTrans.Rollback()
			End If
			Throw ex
		Finally
			' Cleanup is skipped when the caller supplied the transaction, so the caller's
			' connection stays usable.
			If myTrans = True Then
				parSqlCm.Dispose()
				parSqlCn.Close()
				parSqlCn.Dispose()
			End If
		End Try
	End Function

	''' <summary>
	''' 依傳入欄位資料，取回查詢結果資料集
	''' </summary>
	''' <param name="parSqlCm">SqlClient.SqlCommand</param>
	''' <param name="parSqlCn">SqlClient.SqlConnection</param>
	''' <param name="parSqlTrans">SqlClient.SqlTransaction</param>
	''' <returns>DataTable</returns>
    Public Shared Function GetSelectDT(Optional ByVal parCsmYear As Integer = Nothing _
                                       , Optional ByVal parCsmNo As Integer = Nothing _
                                       , Optional ByVal parSelectTxt As String = Nothing _
                                       , Optional ByVal parWhereTxt As String = Nothing _
                                       , Optional ByVal parOrderTxt As String = Nothing _
                                       , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                                       , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                       , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                       , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                               ) As DataTable

        ' Reads rows into a DataTable using GetSelectSql's text, and it closes the connection
        ' afterward unless a transaction was passed in.
        Dim myDt As DataTable
        ' A caller-supplied collection is reused, so parameters referenced in a custom parWhereTxt
        ' can be passed in alongside the key parameters.
        Dim tmpParams As MyDBTools.DBBaseTool.ParameterCollection = parParams
        If IsNothing(tmpParams) Then
            tmpParams = New MyDBTools.DBBaseTool.ParameterCollection
        End If
        ' The csmYear parameter is always added, even for 0, while GetSelectSql references it only
        ' when the year is non-zero.
        tmpParams.Add(TableDBParameter.csmYear(parCsmYear))

        ' csmNo is added only when it is non-zero, matching GetSelectSql, which filters on it only
        ' when it is positive.
        If parCsmNo <> Nothing Then
            tmpParams.Add(TableDBParameter.csmNo(parCsmNo))
        End If
        Try
            ' The SQL is built from the same key values that decided which parameters were added
            ' above.
            Dim mySql As String = GetSelectSql(parCsmYear, parCsmNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' CreateSqlCommand binds the text and parameters to the supplied or newly created
            ' command, connection and transaction.
            Dim mySqlCm As SqlCommand = CreateSqlCommand(mySql, tmpParams, parSqlCm, parSqlCn, parSqlTrans)
            myDt = GetDBTable(mySqlCm)
            ' Naming the table lets AutoUpdateDataToDBSrv later write it back to this table.
            myDt.TableName = TableName

            Return myDt
        Catch ex As Exception
            Throw ex
        Finally
            '關閉資料連線
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function
    ''' <summary>
    ''' 回傳欄位屬性與table相同的空的DataTable
    ''' </summary>
    ''' <returns>回傳欄位屬性與table相同的空的DataTable</returns>
    Public Shared Function GetEmptyDT() As DataTable

        ' Both keys are 0, so GetSelectSql adds no key filter.
        Const parCsmYear As Integer = Nothing
        Const parcsmNo As Integer = Nothing
        Const parSelectTxt As String = Nothing
        ' "1=2" is never true, so the query returns the table's columns with no rows.
        Const parWhereTxt As String = " And 1=2 "
        Const parOrderTxt As String = Nothing
        Dim myParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing
        Dim mySqlCm As SqlCommand = Nothing
        Dim mySqlCn As SqlConnection = Nothing
        Dim mySqlTrans As SqlTransaction = Nothing
        ' Uses local Nothing values for the ByRef arguments, so GetSelectDT opens and closes its
        ' own connection.
        Return GetSelectDT(parCsmYear, parcsmNo, parSelectTxt, parWhereTxt, parOrderTxt, myParams, mySqlCm, mySqlCn, mySqlTrans)
    End Function

    ''' <summary>
    ''' Builds in memory, without a database call, a table of all columns typed as String and named
    ''' TableName. It also has OldcsmYear and OldcsmNo, matching the old-key parameters of
    ''' UpdateData.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim myDT As New DataTable
        myDT.Columns.Add(GetNewDataColumnObj("csmYear", DataColumnDataType.TypeString))
        ' The old-key column sits beside its new-key column, so a row can carry both the original
        ' and the changed key.
        myDT.Columns.Add(GetNewDataColumnObj("OldcsmYear", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmNo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("OldcsmNo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmSDate", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmEDate", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmMemo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmCnt", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmMoney", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmInFlag", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmInDate", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmInMoney", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("CreateDTime", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("CreateUser", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("ModifyDTime", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("ModifyUser", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acvTranID", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acvTranBNo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acvTranDTime", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acvTranUser", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acvExchNo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpGroupNo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmBatchNo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmKind", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmPassDate", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmPassDTime", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmPassFlag", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmPassMemo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmPassUser", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmUnitPassDate", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmUnitPassDTime", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmUnitPassFlag", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmUnitPassMemo", DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("csmUnitPassUser", DataColumnDataType.TypeString))
        ' The name is needed by AutoUpdateDataToDBSrv, which reads parDT.TableName to pick the
        ' target table.
        myDT.TableName = TableName
        Return myDT
    End Function

    ''' <summary>
    ''' 依傳入欄位資料，取回主鍵欄位的空的資料集，方便客戶端使用(不包括複合主鍵)
    ''' </summary>
    ''' <param name="parSqlCm">SqlClient.SqlCommand</param>
    ''' <param name="parSqlCn">SqlClient.SqlConnection</param>
    ''' <param name="parSqlTrans">SqlClient.SqlTransaction</param>
    ''' <returns>DataTable</returns>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parCsmYear As Integer = Nothing _
                                               , Optional ByVal parCsmNo As Integer = Nothing _
                                               , Optional ByVal parSelectTxt As String = Nothing _
                                               , Optional ByVal parWhereTxt As String = Nothing _
                                               , Optional ByVal parOrderTxt As String = Nothing _
                                               , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                                               , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                               , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                               , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                                       ) As DataTable

        ' As in GetSelectDT, a caller's collection is reused so extra parameters for parWhereTxt
        ' can travel with it.
        Dim myParams As MyDBTools.DBBaseTool.ParameterCollection = parParams
        If IsNothing(myParams) Then
            myParams = New MyDBTools.DBBaseTool.ParameterCollection
        End If
        ' Here each key parameter is added only when it is non-zero, unlike GetSelectDT, which
        ' always adds csmYear.
        If parCsmYear <> Nothing Then myParams.Add(TableDBParameter.csmYear(parCsmYear))
        If parCsmNo <> Nothing Then myParams.Add(TableDBParameter.csmNo(parCsmNo))

        ' The select list is fixed to the two key columns, so the result holds only keys.
        Dim mySelectTxt As String = " Select csmYear, csmNo"

        Try
            ' Example: with year 113 and no csmNo, the query is " Select csmYear, csmNo From
            ' CashMain2 Where 1=1 And csmYear = @parcsmYear Order By 1 ".
            Dim mySql As String = GetSelectSql(parCsmYear, parCsmNo, mySelectTxt, parWhereTxt, parOrderTxt)
            Dim mySqlCm As SqlCommand = CreateSqlCommand(mySql, myParams, parSqlCm, parSqlCn, parSqlTrans)

            Dim myDt As DataTable = GetDBTable(mySqlCm)
            myDt.TableName = TableName
            Return myDt
        Catch ex As Exception
            Throw ex
        Finally
            '關閉資料連線
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function
    ''' <summary>
    ''' 回傳主鍵欄位的空白 DataTable
    ''' </summary>
    ''' <returns>空的 DataTable，欄位為主鍵欄位
    ''' </returns>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' Built in memory, with no database call, and unlike the other DataTables here it is not
        ' given a TableName.
        Dim myDt As New DataTable
        Dim myCol As DataColumn
        myCol = New DataColumn
        myCol.ColumnName = TablePKColName.csmYear
        ' Both key columns are typed Int32 to match the Integer key parameters used elsewhere in
        ' this class.
        myCol.DataType = Type.GetType("System.Int32")
        myDt.Columns.Add(myCol)

        myCol = New DataColumn
        myCol.ColumnName = TablePKColName.csmNo
        myCol.DataType = Type.GetType("System.Int32")
        myDt.Columns.Add(myCol)

        Return myDt
    End Function
    ''' <summary>
    ''' 取回資料表內主鍵欄位的值+1，主鍵欄位應被設定為不可重複跟不為Nulls才有效，否則應變成記錄內筆數
    ''' </summary>
    ''' <returns>主鍵欄位的值+1</returns>
    ''' <param name="parSqlCm">SqlClient.SqlCommand</param>
    ''' <param name="parSqlCn">SqlClient.SqlConnection</param>
    ''' <param name="parSqlTrans">SqlClient.SqlTransaction</param>
    Public Shared Function GetMaxPKCode(Optional ByVal parCsmYear As Integer = Nothing _
                                        , Optional ByVal parCsmNo As Integer = Nothing _
                                        , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                        , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                        , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                                ) As String

        ' A key passed as non-zero becomes a filter. A key left at 0 becomes the column whose
        ' maximum is requested.
        Dim myParams As New MyDBTools.DBBaseTool.ParameterCollection
        If parCsmYear <> Nothing Then myParams.Add(TableDBParameter.csmYear(parCsmYear))
        If parCsmNo <> Nothing Then myParams.Add(TableDBParameter.csmNo(parCsmNo))
        
        ' Starts as Nothing, so the first appended part gets no leading comma.
        Dim mySelectTxt As String
        '組選擇文字
        If parCsmYear = Nothing Then
            If mySelectTxt <> Nothing Then mySelectTxt &= ", "
            ' Selects the highest year when no year filter is given.
            mySelectTxt &= "Max(csmYear)" & " As csmYear"
        End If
        If parCsmNo = Nothing Then
            If mySelectTxt <> Nothing Then mySelectTxt &= ", "
            ' Example: GetMaxPKCode(113) leaves csmNo at 0, giving " Select Max(csmNo) As csmNo"
            ' filtered by csmYear = @parcsmYear.
            mySelectTxt &= "Max(csmNo)" & " As csmNo"
        End If
        ' The assembled list becomes the custom select text passed to GetSelectSql, which appends
        ' FROM, WHERE and "Order By 1".
        mySelectTxt = " Select " & mySelectTxt
        Try
            ' GetSelectSql receives the same key values, so its WHERE references exactly the
            ' parameters added above.
            Dim mySqlCm As SqlCommand = CreateSqlCommand(GetSelectSql(parCsmYear, parCsmNo, mySelectTxt), myParams, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a Nothing result into an empty string, so the checks below always
            ' compare strings.
            Dim myResult As String = GetDBVal(mySqlCm) & ""
            ' An empty result means there is no maximum to increase, so numbering starts at "1".
            If myResult = "" Then
                myResult = "1"
            ElseIf IsNumeric(myResult) Then
                ' Example: a maximum of "37" becomes 38, which is returned as "38".
                myResult = CDbl(myResult) + 1
            Else
                '非數值型態，但有值，不採用排序方式
                myResult = CDbl(myResult) + 1
            End If

            ' No Finally closes the connection here, unlike GetSelectDT, so connection handling
            ' rests on CreateSqlCommand and the caller.
            Return myResult
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 依傳入欄位資料，取回DropDownList的DataSource資料集
    ''' </summary>
    ''' <returns>DataTable</returns>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parCsmYear As Integer = Nothing _
                                               , Optional ByVal parCsmNo As Integer = Nothing _
                                               , Optional ByVal parSelectTxt As String = Nothing _
                                               , Optional ByVal parWhereTxt As String = Nothing _
                                               , Optional ByVal parOrderTxt As String = Nothing _
                                               , Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing _
                                               , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                               , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                               , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                                       ) As DataTable

        ' Restricts the columns to the two keys for list binding, and it delegates the filtering
        ' and the connection handling to GetSelectDT.
        Const mySelectTxt As String = " Select csmYear, csmNo"

        Try
            ' Passes the caller's parameters, command, connection and transaction through
            ' unchanged, so the same close-unless-in-transaction rule applies.
            Return GetSelectDT(parCsmYear, parCsmNo, mySelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' 自動進行新增、異動與刪除資料動作(不透過預存程式)(透過陣列傳入欄位資料)
    ''' </summary>
    ''' <param name="parDT">指定的DataTable</param>
    ''' <param name="parSqlDMLType">指定SQL語法類型</param>
    ''' <param name="parSqlCm">指定的SqlCommand</param>
    ''' <param name="parSqlCn">指定的SqlConnection</param>
    ''' <param name="parSqlTrans">指定的SqlTransaction</param>
    Public Shared Sub AutoUpdateDataToDBSrv( _
                                    ByRef parDT As DataTable _
                                    , ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
                                    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                        )
        ' This overload of CheckConnection sees only the transaction and connection. True means
        ' this call owns the transaction.
        Dim myTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' SqlDmlPreparation generates and runs the insert, update or delete statements for the
            ' rows of DataSource, within the given connection and transaction.
            Dim myUpdateSrv As New MyAutoUpdateDBData.SqlDmlPreparation
            With myUpdateSrv
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType

                ' The target table comes from the DataTable's own name, so tables from GetEmptyDT,
                ' GetSelectDT and similar methods must keep the "cashMain2" name.
                .TableName = parDT.TableName
                ' Runs the DML chosen by parSqlDMLType. Any failure is caught below so an owned
                ' transaction can be rolled back.
                .UpdateData()
            End With

            ' Commits only an owned transaction. A caller's transaction, including one from the
            ' DataSet overload, is left open.
            If myTrans = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If myTrans = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Closes the connection and disposes the transaction only when this call created them.
            If myTrans = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' 自動進行新增、異動與刪除資料動作(不透過預存程式)(透過DataSet傳入欄位資料)
    ''' </summary>
    ''' <param name="parDS">指定的DataSet</param>
    ''' <param name="parSqlDMLType">指定SQL語法類型</param>
    ''' <param name="parSqlCm">指定的SqlCommand</param>
    ''' <param name="parSqlCn">指定的SqlConnection</param>
    ''' <param name="parSqlTrans">指定的SqlTransaction</param>
    Public Shared Sub AutoUpdateDataToDBSrv( _
                                    ByRef parDS As DataSet _
                                    , ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
                                    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                        )
        ' Decides once for the whole DataSet whether this call owns the transaction that all
        ' tables will share.
        Dim myTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)

        Try

            ' Tables are written in DataSet order, so a parent table must come before its children
            ' if the database enforces keys between them.
            For Each myDT As DataTable In parDS.Tables
                ' Each table goes through the DataTable overload with the shared connection and
                ' transaction, and Nothing is passed for the command.
                AutoUpdateDataToDBSrv(myDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)

            Next

            ' The single commit covers every table written in the loop, so a failure in any table
            ' undoes all of them when this call owns the transaction.
            If myTrans = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If myTrans = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Releases the connection and transaction only after all tables are done, and only
            ' when this call created them.
            If myTrans = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub
End Class
End Namespace
