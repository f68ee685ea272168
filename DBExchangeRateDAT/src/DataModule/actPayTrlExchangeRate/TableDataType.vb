' Maps the columns of one exchange-rate table to the names and SQL Server types used to build
' ADO.NET parameters for it. Four classes hold column names as shared read-only string properties:
' one with Old-prefixed copies of the four key columns, two that list those four keys, and one
' that lists all ten columns. TableDataType gives each column its SqlDbType. TableDBParameter
' joins a name, that type and the caller's value through GetSqlParameter, from the imported
' DBSQLTool module, and returns a SqlParameter. Each key column has both a new and an Old
' parameter, and the two share one data type; the six other columns have only a new parameter,
' where a default argument becomes a database null.
Option Strict Off
Option Explicit On

Imports MyDBTools.DBSQLTool

Namespace DataModule.actPayTrlExchangeRate
''' -------------------------------------------------------------------------
''' <summary>
'''     幣別匯率檔 的 修改前 PK 欄位名稱集合
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	
''' </history>
''' -------------------------------------------------------------------------
Public Class TablePKColNameOld
	''' <summary>
	''' Each Old name is the column name with "Old" in front. This lets the value a key had before a
	''' change travel under a name distinct from its new value. TableDBParameter's Old properties
	''' pair these names with the same SqlDbType as the matching new column.
	''' </summary>
	Public Shared ReadOnly Property OldacmYear() As String
		Get
			Return "OldacmYear"
		End Get
	End Property
	Public Shared ReadOnly Property OldacmTrlNo() As String
		Get
			Return "OldacmTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property OldacpTrlNo() As String
		Get
			Return "OldacpTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property OldaceNo() As String
		Get
			Return "OldaceNo"
		End Get
	End Property
End Class
''' -------------------------------------------------------------------------
''' <summary>
'''     幣別匯率檔 的 Identity 欄位名稱集合
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	
''' </history>
''' -------------------------------------------------------------------------
Public Class TableIdentityColName
	''' <summary>
	''' Returns the same four strings as the key properties of TablePKColName and TableColName. The
	''' classes are not linked to each other, so a renamed column has to be changed in each of them.
	''' </summary>
	Public Shared ReadOnly Property acmYear() As String
		Get
			Return "acmYear"
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlNo() As String
		Get
			Return "acmTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property acpTrlNo() As String
		Get
			Return "acpTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property aceNo() As String
		Get
			Return "aceNo"
		End Get
	End Property
End Class
''' -------------------------------------------------------------------------
''' <summary>
'''     幣別匯率檔 的 PK 欄位名稱集合
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	
''' </history>
''' -------------------------------------------------------------------------
Public Class TablePKColName
	''' <summary>
	''' The year, voucher number, voucher detail number and item number together make up the key
	''' named here.
	''' </summary>
	Public Shared ReadOnly Property acmYear() As String
		Get
			Return "acmYear"
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlNo() As String
		Get
			Return "acmTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property acpTrlNo() As String
		Get
			Return "acpTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property aceNo() As String
		Get
			Return "aceNo"
		End Get
	End Property
End Class
''' -------------------------------------------------------------------------
''' <summary>
'''   幣別匯率檔 的 欄位名稱集合
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	
''' </history>
''' -------------------------------------------------------------------------
Public Class TableColName
	''' <summary>
	''' TableDBParameter takes the name of every new parameter from this class, so SQL that uses
	''' those parameters depends on these exact strings. The first four repeat the key names of
	''' TablePKColName.
	''' </summary>
	Public Shared ReadOnly Property acmYear() As String
		Get
			Return "acmYear"
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlNo() As String
		Get
			Return "acmTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property acpTrlNo() As String
		Get
			Return "acpTrlNo"
		End Get
	End Property
	Public Shared ReadOnly Property aceNo() As String
		Get
			Return "aceNo"
		End Get
	End Property
	Public Shared ReadOnly Property crnCode() As String
		Get
			Return "crnCode"
		End Get
	End Property
	Public Shared ReadOnly Property crnCName() As String
		Get
			Return "crnCName"
		End Get
	End Property
	Public Shared ReadOnly Property crnEName() As String
		Get
			Return "crnEName"
		End Get
	End Property
	Public Shared ReadOnly Property crnSign() As String
		Get
			Return "crnSign"
		End Get
	End Property
	''' <summary>
	''' Paired with SqlDbType.Money in TableDataType and filled from a Double in
	''' TableDBParameter.aceMoney.
	''' </summary>
	Public Shared ReadOnly Property aceMoney() As String
		Get
			Return "aceMoney"
		End Get
	End Property
	''' <summary>
	''' Held as text: TableDataType gives VarChar and TableDBParameter takes a String for it.
	''' </summary>
	Public Shared ReadOnly Property acdTrlPayCnt() As String
		Get
			Return "acdTrlPayCnt"
		End Get
	End Property
End Class
''' -------------------------------------------------------------------------
''' <summary>
'''     幣別匯率檔 的 DB參數
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	
''' </history>
''' -------------------------------------------------------------------------
Public Class TableDBParameter

#Region " Old DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票年度 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property OldacmYear(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' Builds the parameter for the year before the change, with its name from
			' TablePKColNameOld and type SmallInt from TableDataType.acmYear. The Int32 value is
			' passed unchanged, so 0 stays 0 and is not turned into null. SmallInt holds only
			' -32768 to 32767, a narrower range than the argument.
			Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
		End Get
	End Property
#End Region
#Region " New DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票年度 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property acmYear(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' New-value counterpart of OldacmYear, with the same SmallInt type and the name
			' "acmYear" from TableColName. Like every key parameter, it has no null branch.
			Return GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
		End Get
	End Property
#End Region
#Region " Old DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票號碼 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property OldacmTrlNo(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' Voucher number before the change. Its type is Int, which covers the full Int32 range
			' of the argument, unlike the SmallInt year and item columns.
			Return GetSqlParameter(TablePKColNameOld.OldacmTrlNo, parValue, TableDataType.acmTrlNo)
		End Get
	End Property
#End Region
#Region " New DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票號碼 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property acmTrlNo(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' The name comes from TableColName, and its string equals TablePKColName.acmTrlNo.
			Return GetSqlParameter(TableColName.acmTrlNo, parValue, TableDataType.acmTrlNo)
		End Get
	End Property
#End Region
#Region " Old DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票明細號碼 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property OldacpTrlNo(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' Voucher detail number before the change, typed Int like the new acpTrlNo.
			Return GetSqlParameter(TablePKColNameOld.OldacpTrlNo, parValue, TableDataType.acpTrlNo)
		End Get
	End Property
#End Region
#Region " New DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票明細號碼 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property acpTrlNo(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			Return GetSqlParameter(TableColName.acpTrlNo, parValue, TableDataType.acpTrlNo)
		End Get
	End Property
#End Region
#Region " Old DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     項次明細號碼 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property OldaceNo(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' Item number before the change. Its type is SmallInt, so the Int32 argument has the
			' same range limit as the year.
			Return GetSqlParameter(TablePKColNameOld.OldaceNo, parValue, TableDataType.aceNo)
		End Get
	End Property
#End Region
#Region " New DB Parameter "
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     項次明細號碼 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property aceNo(ByVal parValue As Int32) As SqlClient.SqlParameter
		Get
			' The new item number, named from TableColName.aceNo and typed SmallInt.
			Return GetSqlParameter(TableColName.aceNo, parValue, TableDataType.aceNo)
		End Get
	End Property
#End Region
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     幣別代號 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property crnCode(ByVal parValue As System.String) As SqlClient.SqlParameter
		Get
			' With String operands, VB compares Nothing as an empty string, so both Nothing and ""
			' take the Else branch and send SqlString.Null. Any other text, spaces included, is
			' passed as given. For example, crnCode("") gives a null parameter, and crnCode(" ")
			' gives a one-space string.
			If parValue <> Nothing Then
				Return GetSqlParameter(TableColName.crnCode, parValue, TableDataType.crnCode)
			Else
				' Both branches pass the same name and type arguments, so a filled parameter and a
				' null one differ only in value.
				Return GetSqlParameter(TableColName.crnCode, System.Data.SqlTypes.SqlString.Null, TableDataType.crnCode)
			End If
		End Get
	End Property
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     幣別中文全名 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property crnCName(ByVal parValue As System.String) As SqlClient.SqlParameter
		Get
			' Same Nothing-or-empty-to-null rule as crnCode. Here the type is NVarChar, from
			' TableDataType.crnCName.
			If parValue <> Nothing Then
				Return GetSqlParameter(TableColName.crnCName, parValue, TableDataType.crnCName)
			Else
				Return GetSqlParameter(TableColName.crnCName, System.Data.SqlTypes.SqlString.Null, TableDataType.crnCName)
			End If
		End Get
	End Property
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     幣別英文全名 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property crnEName(ByVal parValue As System.String) As SqlClient.SqlParameter
		Get
			' Same Nothing-or-empty-to-null rule as the other string columns, typed VarChar.
			If parValue <> Nothing Then
				Return GetSqlParameter(TableColName.crnEName, parValue, TableDataType.crnEName)
			Else
				Return GetSqlParameter(TableColName.crnEName, System.Data.SqlTypes.SqlString.Null, TableDataType.crnEName)
			End If
		End Get
	End Property
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     幣別符號 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property crnSign(ByVal parValue As System.String) As SqlClient.SqlParameter
		Get
			' An empty sign string is sent as null, not as "".
			If parValue <> Nothing Then
				Return GetSqlParameter(TableColName.crnSign, parValue, TableDataType.crnSign)
			Else
				Return GetSqlParameter(TableColName.crnSign, System.Data.SqlTypes.SqlString.Null, TableDataType.crnSign)
			End If
		End Get
	End Property
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     幣別金額(利率 百分比) 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property aceMoney(ByVal parValue As System.Double) As SqlClient.SqlParameter
		Get
			' For a Double, Nothing means 0, so this test is false only for zero. aceMoney(0)
			' yields SqlMoney.Null, and aceMoney(32.5) passes 32.5 with type Money. A zero rate
			' therefore reaches the database as null, not as 0, while negative values are passed
			' through.
			If parValue <> Nothing Then
				Return GetSqlParameter(TableColName.aceMoney, parValue, TableDataType.aceMoney)
			Else
				' The null uses SqlMoney rather than SqlString, which matches the Money type of
				' this column.
				Return GetSqlParameter(TableColName.aceMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.aceMoney)
			End If
		End Get
	End Property
	''' ----------------------------------------------------------------------
	''' <summary>
	'''     傳票付現數 的 DB參數
	''' </summary>
	''' <param name="parValue">參數值</param>
	''' <returns>欄位參數</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	[Administrator]	
	''' </history>
	''' ----------------------------------------------------------------------
	Public Shared ReadOnly Property acdTrlPayCnt(ByVal parValue As System.String) As SqlClient.SqlParameter
		Get
			' Passed as VarChar text under the same Nothing-or-empty-to-null rule as crnCode. A
			' String such as "3" is sent as text, not as a number.
			If parValue <> Nothing Then
				Return GetSqlParameter(TableColName.acdTrlPayCnt, parValue, TableDataType.acdTrlPayCnt)
			Else
				Return GetSqlParameter(TableColName.acdTrlPayCnt, System.Data.SqlTypes.SqlString.Null, TableDataType.acdTrlPayCnt)
			End If
		End Get
	End Property
End Class
''' -------------------------------------------------------------------------
''' <summary>
'''     幣別匯率檔 的 資料行型態
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	
''' </history>
''' -------------------------------------------------------------------------
Public Class TableDataType
	''' <summary>
	''' The year and the item number are SmallInt, and both voucher numbers are Int.
	''' TableDBParameter uses the same entry for a column's Old and new parameter, so changing a
	''' type here changes both.
	''' </summary>
	Public Shared ReadOnly Property acmYear() As SqlDbType
		Get
			Return SqlDbType.SmallInt
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlNo() As SqlDbType
		Get
			Return SqlDbType.Int
		End Get
	End Property
	Public Shared ReadOnly Property acpTrlNo() As SqlDbType
		Get
			Return SqlDbType.Int
		End Get
	End Property
	Public Shared ReadOnly Property aceNo() As SqlDbType
		Get
			Return SqlDbType.SmallInt
		End Get
	End Property
	''' <summary>
	''' crnCode, crnEName, crnSign and acdTrlPayCnt are VarChar, and only crnCName uses NVarChar.
	''' </summary>
	Public Shared ReadOnly Property crnCode() As SqlDbType
		Get
			Return SqlDbType.VarChar
		End Get
	End Property
	Public Shared ReadOnly Property crnCName() As SqlDbType
		Get
			Return SqlDbType.NVarChar	'大五全型字元需用 NVARCHAR
		End Get
	End Property
	Public Shared ReadOnly Property crnEName() As SqlDbType
		Get
			Return SqlDbType.VarChar
		End Get
	End Property
	Public Shared ReadOnly Property crnSign() As SqlDbType
		Get
			Return SqlDbType.VarChar
		End Get
	End Property
	''' <summary>
	''' SQL Server money keeps four decimal places, so a Double from aceMoney with more fractional
	''' digits does not keep them once converted.
	''' </summary>
	Public Shared ReadOnly Property aceMoney() As SqlDbType
		Get
			Return SqlDbType.Money
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlPayCnt() As SqlDbType
		Get
			Return SqlDbType.VarChar
		End Get
	End Property
End Class
End Namespace
