' Data access for the ficSubsidyData table, whose rows are keyed by prjYear and prjCaseNo. Each
' write method builds a ParameterCollection through the TableDBParameter factories and runs it
' with SQL text from GetInsertSql, GetEditSql or GetDeleteSql. The read methods assemble a query
' through GetSelectSql and return a DataTable named after the table. Every executing method takes
' an optional ByRef command, connection and transaction. When the caller passes none, the method
' works in its own transaction, commits on success, rolls back on error and closes what it opened;
' otherwise the work joins the caller's transaction, which is left open. The @par placeholders in
' each SQL string are filled from the collection the matching method builds, so a column added to
' one side needs a matching entry on the other.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports TableDBParameter = DB.BeltaLor.DAT.DataModule.ficSubsidyData.TableDBParameter
Imports TablePKColName = DB.BeltaLor.DAT.DataModule.ficSubsidyData.TablePKColName

Namespace DAL

	''' <summary>
	''' All members are Shared, so the class keeps no state between calls. Everything a call needs
	''' arrives as arguments, including any command, connection and transaction the caller wants
	''' reused.
	''' </summary>
	Public Class ficSubsidyData

		''' <summary>
		''' Builds a two-statement batch that runs as one command. The matching row is first stamped
		''' with ModifyDTime and ModifyUser and then deleted, both statements matching on prjYear
		''' and prjCaseNo. The same two key placeholders appear in each statement, so one parameter
		''' per key serves both statements.
		''' </summary>
		Public Shared Function GetDeleteSql() As String
			Dim result As String

			result = " Update ficSubsidyData Set " & vbCrLf & _
				"ModifyDTime = @parModifyDTime" & vbCrLf & _
				", ModifyUser = @parModifyUser" & vbCrLf & _
				" Where 1=1 " & vbCrLf & _
				" And prjYear = @parprjYear" & vbCrLf & _
				" And prjCaseNo = @parprjCaseNo" & vbCrLf & _
				"; " & vbCrLf & _
				" Delete From  ficSubsidyData" & vbCrLf & _
				" Where 1=1 " & vbCrLf & _
				" And prjYear = @parprjYear" & vbCrLf & _
				" And prjCaseNo = @parprjCaseNo" & vbCrLf & _
				"; "

			Return result

		End Function

		Public Shared Function GetEditSql() As String
			Dim result As String

			result = " Update ficSubsidyData Set " & vbCrLf & _
				"               prjYear = @parprjYear, prjCaseNo = @parprjCaseNo " & vbCrLf & _
				", prjCaseNum = @parprjCaseNum, OulName = @parOulName " & vbCrLf & _
				", acmMemo = @paracmMemo, PlanName = @parPlanName " & vbCrLf & _
				", subsidy_y = @parsubsidy_y, subsidy_n = @parsubsidy_n " & vbCrLf & _
				", PayMoney = @parPayMoney, KeepMoney = @parKeepMoney " & vbCrLf & _
				", TotalMoney = @parTotalMoney, finish_y = @parfinish_y " & vbCrLf & _
				", finish_n = @parfinish_n, bgt_y = @parbgt_y " & vbCrLf & _
				", bgt_n = @parbgt_n, unfinishmemo = @parunfinishmemo " & vbCrLf & _
				", ReturnMoney = @parReturnMoney, markdate = @parmarkdate " & vbCrLf & _
				", check_y = @parcheck_y, check_n = @parcheck_n " & vbCrLf & _
				", memo1 = @parmemo1, subsidykind = @parsubsidykind " & vbCrLf & _
				", CreateDTime = @parCreateDTime, CreateUser = @parCreateUser " & vbCrLf & _
				", ModifyDTime = @parModifyDTime, ModifyUser = @parModifyUser " & vbCrLf & _
				", PassFlag = @parPassFlag, PassDate = @parPassDate " & vbCrLf & _
				", PassDTime = @parPassDTime, attachFilesCode = @parattachFilesCode, AutoSaveFlag = @parAutoSaveFlag " & vbCrLf & _
				"                    Where 1=1 " & vbCrLf & _
				"                And prjYear = @parOldprjYear And prjCaseNo = @parOldprjCaseNo" & vbCrLf

			Return result

		End Function

		''' <summary>
		''' The column list and the Values list keep the same order, three per line. Adding a column
		''' means adding it at the same position in both lists and adding a matching parameter in
		''' InsertData. There are no Old key placeholders here, unlike the edit statement.
		''' </summary>
		Public Shared Function GetInsertSql() As String
			Dim result As String

			result = " Insert Into ficSubsidyData ( " & vbCrLf & _
				"prjYear , prjCaseNo , prjCaseNum" & vbCrLf & _
				" , OulName , acmMemo , PlanName" & vbCrLf & _
				" , subsidy_y , subsidy_n , PayMoney" & vbCrLf & _
				" , KeepMoney , TotalMoney , finish_y" & vbCrLf & _
				" , finish_n , bgt_y , bgt_n" & vbCrLf & _
				" , unfinishmemo , ReturnMoney , markdate" & vbCrLf & _
				" , check_y , check_n , memo1" & vbCrLf & _
				" , subsidykind , CreateDTime , CreateUser" & vbCrLf & _
				" , ModifyDTime , ModifyUser , PassFlag" & vbCrLf & _
				" , PassDate , PassDTime , attachFilesCode" & vbCrLf & _
				" , AutoSaveFlag                       " & vbCrLf & _
				"                                  ) Values (" & vbCrLf & _
				"@parprjYear , @parprjCaseNo , @parprjCaseNum" & vbCrLf & _
				" , @parOulName , @paracmMemo , @parPlanName" & vbCrLf & _
				" , @parsubsidy_y , @parsubsidy_n , @parPayMoney" & vbCrLf & _
				" , @parKeepMoney , @parTotalMoney , @parfinish_y" & vbCrLf & _
				" , @parfinish_n , @parbgt_y , @parbgt_n" & vbCrLf & _
				" , @parunfinishmemo , @parReturnMoney , @parmarkdate" & vbCrLf & _
				" , @parcheck_y , @parcheck_n , @parmemo1" & vbCrLf & _
				" , @parsubsidykind , @parCreateDTime , @parCreateUser" & vbCrLf & _
				" , @parModifyDTime , @parModifyUser , @parPassFlag" & vbCrLf & _
				" , @parPassDate , @parPassDTime , @parattachFilesCode" & vbCrLf & _
				" , @parAutoSaveFlag                       " & vbCrLf & _
				"                            )"

			Return result

		End Function

		''' <summary>
		''' Assembles a query from optional pieces. The key filters emit only placeholders;
		''' GetSelectDT, GetPrimaryKeyDataDT, GetMaxPKCode and GetSelectDataForDDL each add the
		''' parameters under their own non-zero tests. parSelectTxt, parWhereTxt and parOrderTxt are
		''' pasted in as raw SQL text, not bound as parameters.
		''' </summary>
		Public Shared Function GetSelectSql(Optional ByVal parprjYear As Integer = 0 _
																	, Optional ByVal parprjCaseNo As Integer = 0 _
																	, Optional ByVal parSelectTxt As String = Nothing _
																	, Optional ByVal parWhereTxt As String = Nothing _
																	, Optional ByVal parOrderTxt As String = Nothing _
														 ) As String
			'==================================================
			'功能說明：傳回SELECT的SQL語法
			'傳回值  ：SQL語法
			'==================================================
			Dim result As String

			' In VB, comparing a String with Nothing through <> treats Nothing as an empty string,
			' so both Nothing and "" fall back to Select *.
			If (parSelectTxt <> Nothing) Then
				result = parSelectTxt
			Else
				result = " Select * "
			End If

			' Where 1=1 lets every optional condition below begin with And, whether or not another
			' condition came before it.
			result = result & "  From  ficSubsidyData" & vbCrLf & _
				"                                Where 1=1 " & vbCrLf

			' A key of 0 or less adds no filter. Example: GetSelectSql(5, 0) gives Select * From
			' ficSubsidyData Where 1=1 And prjYear = @parprjYear Order By 1, with prjCaseNo left
			' unfiltered.
			If (parprjYear > 0) Then
				result += " And prjYear = " & " @parprjYear"
			End If
			If (parprjCaseNo > 0) Then
				result += " And prjCaseNo = " & " @parprjCaseNo"
			End If

			' parWhereTxt is appended with no separator, so it must bring its own leading space
			' and And, as GetEmptyDT's " And 1=2 " does.
			If (parWhereTxt <> Nothing) Then
				result &= parWhereTxt
			End If

			result &= "  Order By  "

			' Without an order, the query sorts by position 1, the first selected column, so the
			' Order By clause is always complete.
			If (parOrderTxt <> Nothing) Then
				result &= parOrderTxt
			Else
				result = result & "  1  "
			End If

			Return result

		End Function

		'******************************************************

		Public Shared ReadOnly Property TableName() As String

			Get
				' Used as the name of every DataTable returned by the query methods;
				' AutoUpdateDataToDBSrv later reads that name back as the table to write to.
				Return "ficSubsidyData"
			End Get

		End Property


		''' <summary>
		''' Binds one parameter for each placeholder in GetEditSql, including the two Old key
		''' values, and runs the statement through DBSQLTool. Returns "Y" on success; on failure it
		''' rethrows after any rollback it owns. The Integer Old key arguments default to Nothing,
		''' which for Integer is 0.
		''' </summary>
		Public Shared Function UpdateData(ByVal parPrjYear As Integer _
																			, ByVal parPrjCaseNo As Integer _
																			, Optional ByVal parPrjCaseNum As String = Nothing _
																			, Optional ByVal parOulName As String = Nothing _
																			, Optional ByVal parAcmMemo As String = Nothing _
																			, Optional ByVal parPlanName As String = Nothing _
																			, Optional ByVal parSubsidy_y As String = Nothing _
																			, Optional ByVal parSubsidy_n As String = Nothing _
																			, Optional ByVal parPayMoney As String = Nothing _
																			, Optional ByVal parKeepMoney As String = Nothing _
																			, Optional ByVal parTotalMoney As String = Nothing _
																			, Optional ByVal parFinish_y As String = Nothing _
																			, Optional ByVal parFinish_n As String = Nothing _
																			, Optional ByVal parBgt_y As String = Nothing _
																			, Optional ByVal parBgt_n As String = Nothing _
																			, Optional ByVal parUnfinishmemo As String = Nothing _
																			, Optional ByVal parReturnMoney As String = Nothing _
																			, Optional ByVal parMarkdate As String = Nothing _
																			, Optional ByVal parCheck_y As String = Nothing _
																			, Optional ByVal parCheck_n As String = Nothing _
																			, Optional ByVal parMemo1 As String = Nothing _
																			, Optional ByVal parSubsidykind As String = Nothing _
																			, Optional ByVal parCreateDTime As String = Nothing _
																			, Optional ByVal parCreateUser As String = Nothing _
																			, Optional ByVal parModifyDTime As String = Nothing _
																			, Optional ByVal parModifyUser As String = Nothing _
																			, Optional ByVal parPassFlag As String = Nothing _
																			, Optional ByVal parPassDate As String = Nothing _
																			, Optional ByVal parPassDTime As String = Nothing _
																			, Optional ByVal parAttachFilesCode As String = Nothing _
																			, Optional ByVal parAutoSaveFlag As String = Nothing _
																			, Optional ByVal parOldPrjYear As Integer = Nothing _
																			, Optional ByVal parOldPrjCaseNo As Integer = Nothing _
												, Optional ByRef parSqlCm As SqlCommand = Nothing _
												, Optional ByRef parSqlCn As SqlConnection = Nothing _
												, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
										) As String

			'==================================================
			'功能說明：更新資料
			'傳回值  ："Y"

			Dim myParameterCollection As New ParameterCollection
			Dim myIsCreateConn As Boolean

			'--設定Table的參數()
			With myParameterCollection
				.Add( _
					TableDBParameter. _
						prjYear(parPrjYear))
				' An Integer compared with Nothing is compared with 0, so an omitted or zero old
				' key falls back to the new key, and the Where clause matches the row by its
				' current key. Example: parPrjYear 5 with parOldPrjYear 0 binds OldprjYear 5. With
				' parOldPrjYear 4 it binds 4, and the row keyed 4 receives prjYear 5.
				.Add( _
					TableDBParameter. _
						OldprjYear(IIf((parOldPrjYear <> Nothing), parOldPrjYear, parPrjYear)))
				.Add( _
					TableDBParameter. _
						prjCaseNo(parPrjCaseNo))
				.Add( _
					TableDBParameter. _
						OldprjCaseNo(IIf((parOldPrjCaseNo <> Nothing), parOldPrjCaseNo, parPrjCaseNo)))
				.Add( _
					TableDBParameter. _
						prjCaseNum(parPrjCaseNum))
				.Add( _
					TableDBParameter. _
						OulName(parOulName))
				.Add( _
					TableDBParameter. _
						acmMemo(parAcmMemo))
				.Add( _
					TableDBParameter. _
						PlanName(parPlanName))
				.Add( _
					TableDBParameter. _
						subsidy_y(parSubsidy_y))
				.Add( _
					TableDBParameter. _
						subsidy_n(parSubsidy_n))
				' CDbl on an omitted (Nothing) string gives 0, so missing PayMoney, KeepMoney,
				' TotalMoney and ReturnMoney values are stored as 0. Text that is not a number
				' throws InvalidCastException here, before CheckConnection is reached.
				.Add( _
					TableDBParameter. _
						PayMoney(CDbl(parPayMoney)))
				.Add( _
					TableDBParameter. _
						KeepMoney(CDbl(parKeepMoney)))
				.Add( _
					TableDBParameter. _
						TotalMoney(CDbl(parTotalMoney)))
				.Add( _
					TableDBParameter. _
						finish_y(parFinish_y))
				.Add( _
					TableDBParameter. _
						finish_n(parFinish_n))
				.Add( _
					TableDBParameter. _
						bgt_y(parBgt_y))
				.Add( _
					TableDBParameter. _
						bgt_n(parBgt_n))
				.Add( _
					TableDBParameter. _
						unfinishmemo(parUnfinishmemo))
				.Add( _
					TableDBParameter. _
						ReturnMoney(CDbl(parReturnMoney)))
				.Add( _
					TableDBParameter. _
						markdate(parMarkdate))
				.Add( _
					TableDBParameter. _
						check_y(parCheck_y))
				.Add( _
					TableDBParameter. _
						check_n(parCheck_n))
				.Add( _
					TableDBParameter. _
						memo1(parMemo1))
				.Add( _
					TableDBParameter. _
						subsidykind(parSubsidykind))
				.Add( _
					TableDBParameter. _
						CreateDTime(parCreateDTime))
				.Add( _
					TableDBParameter. _
						CreateUser(parCreateUser))
				.Add( _
					TableDBParameter. _
						ModifyDTime(parModifyDTime))
				.Add( _
					TableDBParameter. _
						ModifyUser(parModifyUser))
				.Add( _
					TableDBParameter. _
						PassFlag(parPassFlag))
				.Add( _
					TableDBParameter. _
						PassDate(parPassDate))
				.Add( _
					TableDBParameter. _
						PassDTime(parPassDTime))
				.Add( _
					TableDBParameter. _
						attachFilesCode(parAttachFilesCode))
				.Add( _
					TableDBParameter. _
						AutoSaveFlag(parAutoSaveFlag))
			End With

			' CheckConnection receives the ByRef command, transaction and connection together with
			' the parameters and the edit SQL. Its True result is what the rest of this method
			' treats as owning the connection and transaction. After it returns, parSqlCm is the
			' command that GetDBVal executes.
			myIsCreateConn = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParameterCollection, GetEditSql)

			Try

				' GetDBVal executes the update. Its returned value is not used; only whether it
				' throws decides between commit and rollback.
				DBSQLTool.GetDBVal(parSqlCm)

				'--如果是自己獨立Connection,則要Commit.
				If myIsCreateConn = True Then
					parSqlTrans.Commit()
				End If

				Return "Y"

			Catch ex As Exception
				'--如果是自己獨立Connection,則要Rollback.
				If myIsCreateConn = True Then
					parSqlTrans.Rollback()
				End If

				Throw ex
			Finally

				'--如果是Create的Connection才要Close..
				If myIsCreateConn = True Then
					' A command and connection supplied by the caller stay open, so further calls
					' can keep working in the caller's transaction.
					parSqlCm.Dispose()
					parSqlCn.Close()
					parSqlCn.Dispose()
				End If
			End Try

		End Function

		''' <summary>
		''' Follows the same flow as UpdateData but binds only the new key and the data columns,
		''' matching GetInsertSql. prjYear and prjCaseNo are required and taken as given;
		''' GetMaxPKCode can supply a next value beforehand.
		''' </summary>
		Public Shared Function InsertData(ByVal parPrjYear As Integer _
																			, ByVal parPrjCaseNo As Integer _
																			, Optional ByVal parPrjCaseNum As String = Nothing _
																			, Optional ByVal parOulName As String = Nothing _
																			, Optional ByVal parAcmMemo As String = Nothing _
																			, Optional ByVal parPlanName As String = Nothing _
																			, Optional ByVal parSubsidy_y As String = Nothing _
																			, Optional ByVal parSubsidy_n As String = Nothing _
																			, Optional ByVal parPayMoney As String = Nothing _
																			, Optional ByVal parKeepMoney As String = Nothing _
																			, Optional ByVal parTotalMoney As String = Nothing _
																			, Optional ByVal parFinish_y As String = Nothing _
																			, Optional ByVal parFinish_n As String = Nothing _
																			, Optional ByVal parBgt_y As String = Nothing _
																			, Optional ByVal parBgt_n As String = Nothing _
																			, Optional ByVal parUnfinishmemo As String = Nothing _
																			, Optional ByVal parReturnMoney As String = Nothing _
																			, Optional ByVal parMarkdate As String = Nothing _
																			, Optional ByVal parCheck_y As String = Nothing _
																			, Optional ByVal parCheck_n As String = Nothing _
																			, Optional ByVal parMemo1 As String = Nothing _
																			, Optional ByVal parSubsidykind As String = Nothing _
																			, Optional ByVal parCreateDTime As String = Nothing _
																			, Optional ByVal parCreateUser As String = Nothing _
																			, Optional ByVal parModifyDTime As String = Nothing _
																			, Optional ByVal parModifyUser As String = Nothing _
																			, Optional ByVal parPassFlag As String = Nothing _
																			, Optional ByVal parPassDate As String = Nothing _
																			, Optional ByVal parPassDTime As String = Nothing _
																			, Optional ByVal parAttachFilesCode As String = Nothing _
																			, Optional ByVal parAutoSaveFlag As String = Nothing _
												, Optional ByRef parSqlCm As SqlCommand = Nothing _
												, Optional ByRef parSqlCn As SqlConnection = Nothing _
												, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
										) As String

			'==================================================
			'功能說明：新增資料
			'傳回值  ："Y"

			Dim myParameterCollection As New ParameterCollection
			Dim myIsCreateConn As Boolean

			'--設定Table的參數()
			With myParameterCollection
				.Add( _
					TableDBParameter. _
						prjYear(parPrjYear))
				.Add( _
					TableDBParameter. _
						prjCaseNo(parPrjCaseNo))
				.Add( _
					TableDBParameter. _
						prjCaseNum(parPrjCaseNum))
				.Add( _
					TableDBParameter. _
						OulName(parOulName))
				.Add( _
					TableDBParameter. _
						acmMemo(parAcmMemo))
				.Add( _
					TableDBParameter. _
						PlanName(parPlanName))
				.Add( _
					TableDBParameter. _
						subsidy_y(parSubsidy_y))
				.Add( _
					TableDBParameter. _
						subsidy_n(parSubsidy_n))
				' As in UpdateData, an omitted money string becomes 0, and non-numeric text throws
				' before the insert runs.
				.Add( _
					TableDBParameter. _
						PayMoney(CDbl(parPayMoney)))
				.Add( _
					TableDBParameter. _
						KeepMoney(CDbl(parKeepMoney)))
				.Add( _
					TableDBParameter. _
						TotalMoney(CDbl(parTotalMoney)))
				.Add( _
					TableDBParameter. _
						finish_y(parFinish_y))
				.Add( _
					TableDBParameter. _
						finish_n(parFinish_n))
				.Add( _
					TableDBParameter. _
						bgt_y(parBgt_y))
				.Add( _
					TableDBParameter. _
						bgt_n(parBgt_n))
				.Add( _
					TableDBParameter. _
						unfinishmemo(parUnfinishmemo))
				.Add( _
					TableDBParameter. _
						ReturnMoney(CDbl(parReturnMoney)))
				.Add( _
					TableDBParameter. _
						markdate(parMarkdate))
				.Add( _
					TableDBParameter. _
						check_y(parCheck_y))
				.Add( _
					TableDBParameter. _
						check_n(parCheck_n))
				.Add( _
					TableDBParameter. _
						memo1(parMemo1))
				.Add( _
					TableDBParameter. _
						subsidykind(parSubsidykind))
				.Add( _
					TableDBParameter. _
						CreateDTime(parCreateDTime))
				.Add( _
					TableDBParameter. _
						CreateUser(parCreateUser))
				.Add( _
					TableDBParameter. _
						ModifyDTime(parModifyDTime))
				.Add( _
					TableDBParameter. _
						ModifyUser(parModifyUser))
				.Add( _
					TableDBParameter. _
						PassFlag(parPassFlag))
				.Add( _
					TableDBParameter. _
						PassDate(parPassDate))
				.Add( _
					TableDBParameter. _
						PassDTime(parPassDTime))
				.Add( _
					TableDBParameter. _
						attachFilesCode(parAttachFilesCode))
				.Add( _
					TableDBParameter. _
						AutoSaveFlag(parAutoSaveFlag))
			End With

			' The SQL passed here is GetInsertSql, so the parameter set above must stay aligned
			' with its Values list.
			myIsCreateConn = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParameterCollection, GetInsertSql)

			Try

				DBSQLTool.GetDBVal(parSqlCm)

				'--如果是自己獨立Connection,則要Commit.
				If myIsCreateConn = True Then
					parSqlTrans.Commit()
				End If

				Return "Y"

			Catch ex As Exception
				'--如果是自己獨立Connection,則要Rollback.
				If myIsCreateConn = True Then
					parSqlTrans.Rollback()
				End If

				Throw ex
			Finally

				'--如果是Create的Connection才要Close..
				If myIsCreateConn = True Then
					parSqlCm.Dispose()
					parSqlCn.Close()
					parSqlCn.Dispose()
				End If

			End Try

		End Function

		''' <summary>
		''' Runs GetDeleteSql for one key, either within the caller's transaction or within one of
		''' its own. The stamp and the delete are in one command, so when this call owns the
		''' transaction they commit or roll back together.
		''' </summary>
		Public Shared Function DeleteData(ByVal parPrjYear As Integer _
																			, ByVal parPrjCaseNo As Integer _
												, Optional ByRef parSqlCm As SqlCommand = Nothing _
												, Optional ByRef parSqlCn As SqlConnection = Nothing _
												, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
										)

			'==================================================
			'功能說明：刪除資料
			'傳回值  ："Y"

			Dim myParameterCollection As New ParameterCollection
			Dim myIsCreateConn As Boolean

			'--設定Table的參數()
			With myParameterCollection
				.Add( _
					TableDBParameter. _
						prjYear(parPrjYear))
				.Add( _
					TableDBParameter. _
						prjCaseNo(parPrjCaseNo))
				' The delete batch stamps ModifyDTime and ModifyUser before removing the row, so
				' these two placeholders need parameters. Here they are bound from Nothing.
				.Add(TableDBParameter.ModifyDTime(Nothing))
				.Add(TableDBParameter.ModifyUser(Nothing))
			End With

			myIsCreateConn = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParameterCollection, GetDeleteSql)

			Try

				DBSQLTool.GetDBVal(parSqlCm)

				'--如果是自己獨立Connection,則要Commit.
				If myIsCreateConn = True Then
					parSqlTrans.Commit()
				End If

				Return "Y"

			Catch ex As Exception
				'--如果是自己獨立Connection,則要Rollback.
				If myIsCreateConn = True Then
					parSqlTrans.Rollback()
				End If

				Throw ex
			Finally

				'--如果是Create的Connection才要Close..
				If myIsCreateConn = True Then
					parSqlCm.Dispose()
					parSqlCn.Close()
					parSqlCn.Dispose()
				End If

			End Try

		End Function

		''' <summary>
		''' Passes every argument straight to GetSelectDT. The ByRef connection objects are passed
		''' on ByRef, so whatever GetSelectDT assigns to them reaches the caller's variables.
		''' </summary>
		Public Shared Function GetSelectData(Optional ByVal parPrjYear As Integer = 0 _
						, Optional ByVal parPrjCaseNo As Integer = 0 _
						, Optional ByVal parSelectTxt As String = Nothing _
						, Optional ByVal parWhereTxt As String = Nothing _
						, Optional ByVal parOrderTxt As String = Nothing _
						, Optional ByRef parSqlCm As SqlCommand = Nothing _
						, Optional ByRef parSqlCn As SqlConnection = Nothing _
						, Optional ByRef parTrans As SqlTransaction = Nothing _
		 ) As DataTable

			'==================================================
			'功能說明：取得相關資料集
			'傳回值  ：資料集
			'==================================================

			GetSelectData = GetSelectDT(parPrjYear _
																	, parPrjCaseNo _
																	, parSelectTxt _
																	, parWhereTxt _
																	, parOrderTxt _
																	, parSqlCm _
																	, parSqlCn _
																	, parTrans _
																	)

		End Function

		''' <summary>
		''' Runs GetSelectSql and returns the rows as a DataTable named ficSubsidyData. GetSelectSql
		''' adds a placeholder only for a key above 0, and the parameter tests below add a value for
		''' a non-zero key, so a positive key both filters and binds.
		''' </summary>
		Public Shared Function GetSelectDT(Optional ByVal parPrjYear As Integer = 0 _
						, Optional ByVal parPrjCaseNo As Integer = 0 _
						, Optional ByVal parSelectTxt As String = Nothing _
						, Optional ByVal parWhereTxt As String = Nothing _
						, Optional ByVal parOrderTxt As String = Nothing _
						, Optional ByRef parSqlCm As SqlCommand = Nothing _
						, Optional ByRef parSqlCn As SqlConnection = Nothing _
						, Optional ByRef parTrans As SqlTransaction = Nothing _
		 ) As DataTable

			'==================================================
			'功能說明：取得相關資料集
			'傳回值  ：資料集
			'==================================================

			Dim mySqlCmd As SqlCommand
			Dim myIsCreateConn As Boolean
			Dim myParameterCollection As New ParameterCollection
			Dim myDT As DataTable


			' Called before any command exists and without SQL text. The command is built
			' afterwards by CreateSqlCommand, from the select text and the parameters.
			myIsCreateConn = DBSQLTool.CheckConnection(parSqlCm, parTrans, parSqlCn)

			'--設定Table的參數

			If (parPrjYear <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjYear(parPrjYear))
			End If
			If (parPrjCaseNo <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjCaseNo(parPrjCaseNo))
			End If


			Try
				' CreateSqlCommand receives the caller's or the newly opened command, connection
				' and transaction, so the select runs inside that transaction.
				mySqlCmd = DBSQLTool.CreateSqlCommand( _
																							GetSelectSql(parPrjYear, parPrjCaseNo, parSelectTxt, parWhereTxt, parOrderTxt), _
																									myParameterCollection, _
																										parSqlCm, _
																										parSqlCn, _
																										parTrans)
				' GetDBTable fills the DataTable from the command. An exception from it goes to
				' the Catch, which rolls back only a transaction this call owns before rethrowing.
				myDT = DBSQLTool.GetDBTable(mySqlCmd)
				' Naming the result after the table lets AutoUpdateDataToDBSrv write edited rows
				' back without setting the name again.
				myDT.TableName = TableName
				If myIsCreateConn = True Then
					' A read changes nothing, but a transaction this call opened is still ended
					' here, before the Finally closes its connection.
					parTrans.Commit()
				End If
				Return myDT
			Catch ex As Exception
				If myIsCreateConn = True Then
					parTrans.Rollback()
				End If
				Throw ex
			Finally
				If myIsCreateConn = True Then
					DBSQLTool.CloseCn(parSqlCn)
					parSqlCm.Dispose()
					parTrans.Dispose()
				End If
			End Try

		End Function

		''' <summary>
		''' Returns the table's real column set with no rows. The extra condition And 1=2 never
		''' holds, so the query runs against the database but matches nothing. No connection is
		''' passed, so GetSelectDT opens and closes one of its own.
		''' </summary>
		Public Shared Function GetEmptyDT() As DataTable

			'==================================================
			'功能說明：回傳相關資料同樣結構的空資料集
			'傳回值  ：資料集
			'==================================================
			Dim myWhereTxt As String

			myWhereTxt = " And 1=2 "
			Return GetSelectDT(,,, myWhereTxt)

		End Function

		''' <summary>
		''' Builds a row-less table by hand in which every column, keys and money included, is typed
		''' String, matching UpdateData's String arguments. OldprjYear and OldprjCaseNo are not
		''' table columns. They let a row carry its original key next to an edited one, as
		''' UpdateData's parOldPrjYear and parOldPrjCaseNo expect. Each Old column sits right after
		''' its key.
		''' </summary>
		Public Shared Function GetEmptyDTByStringType() As DataTable
			'==================================================
			'功能說明：回傳相關資料同樣結構的空資料集
			'傳回值  ：資料集
			'==================================================
			Dim myResult As New DataTable
			Dim newColumn As DataColumn

			' GetNewDataColumnObj is asked for String columns, so a value such as PayMoney stays
			' as entered text until UpdateData or InsertData converts it with CDbl.
			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("prjYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldprjYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("prjCaseNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldprjCaseNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("prjCaseNum", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OulName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PlanName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("subsidy_y", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("subsidy_n", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PayMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("KeepMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("TotalMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("finish_y", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("finish_n", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("bgt_y", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("bgt_n", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("unfinishmemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ReturnMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("markdate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("check_y", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("check_n", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("memo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("subsidykind", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("CreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("CreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("ModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("PassDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("attachFilesCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			newColumn = MyDataTableTool.DataColumnTool.GetNewDataColumnObj("AutoSaveFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString)
			myResult.Columns.Add(newColumn)


			' Named after the table, as the query-based tables are.
			myResult.TableName = TableName
			Return myResult

		End Function

		''' <summary>
		''' Returns only prjYear and prjCaseNo for the matching rows; the select list is fixed to
		''' the two key columns. Unlike GetSelectDT, it never commits or rolls back; the only
		''' cleanup is closing the connection.
		''' </summary>
		Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parPrjYear As Integer = 0 _
								, Optional ByVal parPrjCaseNo As Integer = 0 _
								, Optional ByVal parSelectTxt As String = Nothing _
								, Optional ByVal parWhereTxt As String = Nothing _
								, Optional ByVal parOrderTxt As String = Nothing _
								, Optional ByRef parSqlCm As SqlCommand = Nothing _
								, Optional ByRef parSqlCn As SqlConnection = Nothing _
								, Optional ByRef parTrans As SqlTransaction = Nothing _
				) As DataTable
			'==================================================
			'功能說明：取得相關資料集
			'傳回值  ：資料集
			'==================================================
			Dim mySqlCmd As SqlCommand
			Dim mySelectTxt As String
			Dim myIsCreateConn As Boolean
			Dim myParameterCollection As New ParameterCollection
			Dim myDT As DataTable

			'--設定Table的參數
			If (parPrjYear <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjYear(parPrjYear))
			End If
			If (parPrjCaseNo <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjCaseNo(parPrjCaseNo))
			End If
			mySelectTxt = " Select prjYear, prjCaseNo"
			' Ownership is decided here from the arguments, not through CheckConnection. No
			' connection and no transaction means the connection is treated as this call's own.
			myIsCreateConn = parSqlCn Is Nothing AndAlso parTrans Is Nothing


			Try
				' The command runs on the caller's command, connection and transaction when given,
				' so this read takes part in a transaction the caller has open.
				mySqlCmd = DBSQLTool.CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, mySelectTxt, parWhereTxt, parOrderTxt), myParameterCollection, parSqlCm, parSqlCn, parTrans)
				myDT = DBSQLTool.GetDBTable(mySqlCmd)
				myDT.TableName = TableName
				Return myDT
			Catch ex As Exception
				Throw ex
			Finally
				' parSqlCn is closed here only when the caller passed neither it nor a transaction.
				If myIsCreateConn = True Then
					DBSQLTool.CloseCn(parSqlCn)
				End If
			End Try

		End Function

		Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
			'==================================================
			'功能說明：傳回主碼欄位之空DataTable
			'傳回值  ：資料集
			'==================================================
			Dim myResult As New DataTable
			Dim newColumn As DataColumn

			'--prjYear
			newColumn = New DataColumn
			newColumn.ColumnName = TablePKColName.prjYear
			' Type.GetType("System.Int32") gives the Integer type, which matches the Integer key
			' arguments used throughout this class and differs from the String key columns of
			' GetEmptyDTByStringType.
			newColumn.DataType = Type.GetType("System.Int32")
			myResult.Columns.Add(newColumn)

			'--prjCaseNo
			newColumn = New DataColumn
			newColumn.ColumnName = TablePKColName.prjCaseNo
			newColumn.DataType = Type.GetType("System.Int32")
			myResult.Columns.Add(newColumn)

			Return myResult

		End Function

		Public Shared Function GetMaxPKCode(Optional ByVal parPrjYear As Integer = 0 _
								, Optional ByVal parPrjCaseNo As Integer = 0 _
								, Optional ByRef parSqlCm As SqlCommand = Nothing _
								, Optional ByRef parSqlCn As SqlConnection = Nothing _
								, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
				) As String
			'==================================================
			'功能說明：取得主碼的下一個值
			'傳回值  ：主碼值
			'==================================================

			Dim myMaxPKCode As String
			Dim mySqlCmd As SqlCommand
			Dim mySelectTxt As String
			Dim myParameterCollection As New ParameterCollection

			'--設定Table的參數
			If (parPrjYear <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjYear(parPrjYear))
			End If
			If (parPrjCaseNo <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjCaseNo(parPrjCaseNo))
			End If


			'--select欄位清單
			If (parPrjYear = 0) Then
				If (mySelectTxt <> Nothing) Then
					mySelectTxt += ", "
				End If
				mySelectTxt += "Max(prjYear) As prjYear"
			End If

			'--select欄位清單
			If (parPrjCaseNo = 0) Then
				If (mySelectTxt <> Nothing) Then
					mySelectTxt += ", "
				End If
				mySelectTxt += "Max(prjCaseNo) As prjCaseNo"
			End If

			'--select處理
			mySelectTxt = " Select " & mySelectTxt

			Try
				mySqlCmd = DBSQLTool.CreateSqlCommand(GetSelectSql(parPrjYear, parPrjCaseNo, mySelectTxt, Nothing, Nothing), myParameterCollection, parSqlCm, parSqlCn, parSqlTrans)
				' Max over no matching rows is NULL. Appending "" turns that into "", so the first
				' key in an empty range comes out as "1".
				myMaxPKCode = DBSQLTool.GetDBVal(mySqlCmd) & ""

				If (myMaxPKCode = "") Then
					myMaxPKCode = "1"
				ElseIf (IsNumeric(myMaxPKCode)) Then
					' The value is converted with CDbl, increased by 1 and turned back into text,
					' so "7" becomes "8". The method always returns a String.
					myMaxPKCode = CDbl(myMaxPKCode) + 1 & ""
				Else
					myMaxPKCode = CDbl(myMaxPKCode) + 1 & ""
				End If

				Return myMaxPKCode
			Catch ex As Exception
				Throw ex
			End Try

		End Function

		''' <summary>
		''' Returns prjYear, prjCaseNo and prjCaseNum. No order is passed, so GetSelectSql's default
		''' Order By 1 sorts the rows by prjYear.
		''' </summary>
		Public Shared Function GetSelectDataForDDL(Optional ByVal parPrjYear As Integer = 0 _
						, Optional ByVal parPrjCaseNo As Integer = 0 _
						, Optional ByRef parSqlCm As SqlCommand = Nothing _
						, Optional ByRef parSqlCn As SqlConnection = Nothing _
						, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
		 ) As DataTable

			'==================================================
			'功能說明：取得相關資料集
			'傳回值  ：資料集
			'==================================================
			Dim myParameterCollection As New ParameterCollection
			Dim mySelectTxt As String

			'--設定Table的參數
			If (parPrjYear <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjYear(parPrjYear))
			End If
			If (parPrjCaseNo <> 0) Then
				myParameterCollection.Add( _
						TableDBParameter. _
							prjCaseNo(parPrjCaseNo))
			End If


			'--Select的欄位處理
			mySelectTxt = " Select prjYear, prjCaseNo, prjCaseNum"
			Try
				' The caller's command, connection and transaction are passed on, so GetSelectDT
				' opens its own only when none is given. The select list limits the result to the
				' key and prjCaseNum for a dropdown list.
				Return GetSelectDT(parPrjYear _
																		, parPrjCaseNo _
																		, mySelectTxt _
																		, Nothing _
																		, Nothing _
																		, parSqlCm _
																		, parSqlCn _
																		, parSqlTrans _
																		)
			Catch ex As Exception
				Throw ex
			End Try

		End Function

		''' <summary>
		''' Hands a whole DataTable to SqlDmlPreparation, which writes it with the DML type given.
		''' The target table comes from parDT.TableName, so tables from GetSelectDT and GetEmptyDT,
		''' which set that name, can be passed straight in.
		''' </summary>
		Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
																						Optional ByRef parSqlCm As SqlCommand = Nothing _
																					, Optional ByRef parSqlCn As SqlConnection = Nothing _
																					, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
																					)

			'==================================================
			'功能說明：直接批次執行對DBServer存入資料的動作
			'參數說明：參變數ByRef parDT As DataTable
			'傳回值  ：無
			'==================================================
			Dim myIsCreateConn As Boolean
			Dim mySqlDmlPreparation As MyAutoUpdateDBData.SqlDmlPreparation
			Dim mySqlTxt As String

			mySqlTxt = MyAutoUpdateDBData.AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType, Nothing, Nothing, Nothing)

			'--檢查Connection的狀態
			myIsCreateConn = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

			Try

				'--處理更新的工作
				mySqlDmlPreparation = New MyAutoUpdateDBData.SqlDmlPreparation
				With mySqlDmlPreparation
					' SqlCn and SqlTrans are set from the variables that CheckConnection may have
					' filled, so the write joins either the caller's transaction or the one just
					' opened.
					.DataSource = parDT
					.SqlCn = parSqlCn
					.SqlTrans = parSqlTrans
					.SetSqlDMLType = parSqlDMLType
					.TableName = parDT.TableName
					.UpdateData()
				End With


				'--如果是自己獨立Connection,則要Commit.
				If myIsCreateConn = True Then
					parSqlTrans.Commit()
				End If


			Catch ex As Exception

				'--如果是自己獨立Connection,則要Rollback.
				If myIsCreateConn = True Then
					parSqlTrans.Rollback()
				End If
				Throw ex


			Finally

				If myIsCreateConn = True Then
					' Cleanup closes the connection through CloseCn and disposes the transaction,
					' not a command as the single-row methods do.
					DBSQLTool.CloseCn(parSqlCn)
					parSqlTrans.Dispose()
				End If

			End Try

		End Sub

		''' <summary>
		''' Writes each table of the DataSet in turn with the DataTable overload, passing one
		''' connection and one transaction, so all tables commit or roll back together. The same DML
		''' type applies to every table.
		''' </summary>
		Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
					, Optional ByRef parSqlCm As SqlCommand = Nothing _
					, Optional ByRef parSqlCn As SqlConnection = Nothing _
					, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
			)

			'==================================================
			'功能說明：直接執行批次對DBServer存入資料的動作
			'傳回值  ：無
			'==================================================
			Dim myIsCreateConn As Boolean

			myIsCreateConn = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

			Try

				' Tables are written in the DataSet's Tables order. An error in any table stops
				' the loop and, when this call owns the transaction, rolls back the tables already
				' written.
				For Each iDT As DataTable In parDS.Tables
					' Nothing is passed for the command, and parSqlCn and parSqlTrans are already
					' set by this point, so the inner call receives this method's connection and
					' transaction.
					AutoUpdateDataToDBSrv(iDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
				Next

				'--如果是自己獨立Connection,則要Commit.
				If myIsCreateConn = True Then
					parSqlTrans.Commit()
				End If


			Catch ex As Exception

				'--如果是自己獨立Connection,則要Rollback.
				If myIsCreateConn = True Then
					parSqlTrans.Rollback()
				End If
				Throw ex

			Finally

				If myIsCreateConn = True Then
					DBSQLTool.CloseCn(parSqlCn)
					parSqlTrans.Dispose()
				End If

			End Try

		End Sub

	End Class

End Namespace
