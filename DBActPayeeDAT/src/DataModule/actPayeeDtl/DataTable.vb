' Supplies column names, SQL Server parameter types and ready-made SqlParameter objects for three
' tables, each in its own namespace: actPayeeDtl (types only), actPayeeMain and codActPayeeKind.
' In the last two namespaces, TableDBParameter ties the pieces together. Each of its properties
' takes the column's name from TableColName or TablePKColNameOld and its SqlDbType from
' TableDataType. It then hands both, with the value, to GetSqlParameter from the imported
' DBSQLTool module. Key columns are bound with the value as given, while other columns swap a
' default value for the matching SqlTypes null. Every member is shared and read-only and holds no
' state, so the properties can be called in any order.
Imports MyDBTools.DBSQLTool

Namespace DataModule.actPayeeDtl
	''' <summary>
	''' Only SqlDbType values are given for actPayeeDtl. Each property returns the SQL Server type
	''' that a parameter for the column of the same name should carry.
	''' </summary>
	Public Class TableDataType
		''' <summary>
		''' aceYear and aceNo have the same types here as in actPayeeMain.TableDataType (SmallInt
		''' and Int), so a key value bound for one table fits the other. Change both together.
		''' </summary>
		Public Shared ReadOnly Property aceYear() As SqlDbType
			Get
				Return SqlDbType.SmallInt
			End Get
		End Property

		Public Shared ReadOnly Property aceNo() As SqlDbType
			Get
				Return SqlDbType.Int
			End Get
		End Property

		''' <summary>
		''' acdNo is Int, the full 32-bit range, unlike the SmallInt year and sort columns, which
		''' stop at 32767.
		''' </summary>
		Public Shared ReadOnly Property acdNo() As SqlDbType
			Get
				Return SqlDbType.Int
			End Get
		End Property

		''' <summary>
		''' Free text such as names, bank names, addresses and memos is NVarChar because that type
		''' stores Unicode. Codes, numbers and flags use VarChar, which is non-Unicode, so
		''' characters outside the database code page are not kept in those columns.
		''' </summary>
		Public Shared ReadOnly Property acnDepositor() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnDepositorNo() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnBankName() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnBankCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnBranchCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnPayName() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		''' <summary>
		''' All four amount columns (acnMoney, acnTransferMoney, acnPayFeeMoney, acnPayTaxMoney) are
		''' Money, SQL Server's fixed-point type, which keeps four decimal places.
		''' </summary>
		Public Shared ReadOnly Property acnMoney() As SqlDbType
			Get
				Return SqlDbType.Money
			End Get
		End Property

		Public Shared ReadOnly Property acnTransferMoney() As SqlDbType
			Get
				Return SqlDbType.Money
			End Get
		End Property

		Public Shared ReadOnly Property acnPayFeeFlag() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnPayFeeMoney() As SqlDbType
			Get
				Return SqlDbType.Money
			End Get
		End Property

		Public Shared ReadOnly Property acnPayTaxMoney() As SqlDbType
			Get
				Return SqlDbType.Money
			End Get
		End Property

		Public Shared ReadOnly Property acnDepositorType() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnPayCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnPayMethod() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnPayID() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnPayKind() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnInvoiceNo() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' acnEMail is VarChar, not NVarChar, so an address is bound as non-Unicode text.
		''' </summary>
		Public Shared ReadOnly Property acnEMail() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnAddress() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnAreaCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnTel() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnDepCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnDepName() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnEmpCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnEmpName() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnMemo() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnDesc() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		''' <summary>
		''' The plan and outlay code columns, including their PN variants, are all VarChar, so each
		''' variant shares the type of its base column.
		''' </summary>
		Public Shared ReadOnly Property acvPlanCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acvOutlayCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acvPlanCodePN() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acvOutlayCodePN() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' acvOutlayYear uses SmallInt like aceYear, so both years are bound with the same type and
		''' range.
		''' </summary>
		Public Shared ReadOnly Property acvOutlayYear() As SqlDbType
			Get
				Return SqlDbType.SmallInt
			End Get
		End Property

		Public Shared ReadOnly Property acnCateCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property mmsMailCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acnSourKeys() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' acnSortNo is SmallInt, so only values from -32768 through 32767 fit.
		''' </summary>
		Public Shared ReadOnly Property acnSortNo() As SqlDbType
			Get
				Return SqlDbType.SmallInt
			End Get
		End Property

		Public Shared ReadOnly Property acnRejectFlag() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' The reject pair follows the usual split: the flag is VarChar and the memo text is
		''' NVarChar.
		''' </summary>
		Public Shared ReadOnly Property acnRejectMemo() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		''' <summary>
		''' acnSubKind is the last detail column. A new column needs its own property here with the
		''' type the table declares.
		''' </summary>
		Public Shared ReadOnly Property acnSubKind() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property
	End Class

End Namespace

Namespace DataModule.actPayeeMain
	''' <summary>
	''' Parameter names with an Old prefix for the two key columns. They differ from the names in
	''' TablePKColName, so a command can carry a parameter built from each without a name clash.
	''' </summary>
	Public Class TablePKColNameOld
		Public Shared ReadOnly Property OldaceYear() As String
			Get
				Return "OldaceYear"
			End Get
		End Property

		Public Shared ReadOnly Property OldaceNo() As String
			Get
				Return "OldaceNo"
			End Get
		End Property
	End Class

	''' <summary>
	''' Returns the key names by reading TablePKColName instead of repeating the literals, so a
	''' change there also changes these.
	''' </summary>
	Public Class TableIdentityColName
		Public Shared ReadOnly Property aceYear() As String
			Get
				Return TablePKColName.aceYear
			End Get
		End Property

		Public Shared ReadOnly Property aceNo() As String
			Get
				Return TablePKColName.aceNo
			End Get
		End Property
	End Class

	''' <summary>
	''' The key of actPayeeMain is the pair aceYear and aceNo. Both literals equal the ones in
	''' TableColName.
	''' </summary>
	Public Class TablePKColName
		Public Shared ReadOnly Property aceYear() As String
			Get
				Return "aceYear"
			End Get
		End Property

		Public Shared ReadOnly Property aceNo() As String
			Get
				Return "aceNo"
			End Get
		End Property
	End Class

	''' <summary>
	''' Each property returns a string identical to its own name. The key columns appear here too,
	''' with the same text as in TablePKColName, so either class gives the same name.
	''' </summary>
	Public Class TableColName
		Public Shared ReadOnly Property aceYear() As String
			Get
				Return "aceYear"
			End Get
		End Property

		Public Shared ReadOnly Property aceNo() As String
			Get
				Return "aceNo"
			End Get
		End Property

		Public Shared ReadOnly Property aceWordNum() As String
			Get
				Return "aceWordNum"
			End Get
		End Property

		Public Shared ReadOnly Property aceKind() As String
			Get
				Return "aceKind"
			End Get
		End Property

		Public Shared ReadOnly Property aceSDate() As String
			Get
				Return "aceSDate"
			End Get
		End Property

		Public Shared ReadOnly Property aceEDate() As String
			Get
				Return "aceEDate"
			End Get
		End Property

		Public Shared ReadOnly Property aceDataCnt() As String
			Get
				Return "aceDataCnt"
			End Get
		End Property

		Public Shared ReadOnly Property aceMoney() As String
			Get
				Return "aceMoney"
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferMoney() As String
			Get
				Return "aceTransferMoney"
			End Get
		End Property

		Public Shared ReadOnly Property aceMemo() As String
			Get
				Return "aceMemo"
			End Get
		End Property

		Public Shared ReadOnly Property aceDesc() As String
			Get
				Return "aceDesc"
			End Get
		End Property

		Public Shared ReadOnly Property aceDataSourCode() As String
			Get
				Return "aceDataSourCode"
			End Get
		End Property

		Public Shared ReadOnly Property aceDataSourKind() As String
			Get
				Return "aceDataSourKind"
			End Get
		End Property

		Public Shared ReadOnly Property aceCreateUser() As String
			Get
				Return "aceCreateUser"
			End Get
		End Property

		Public Shared ReadOnly Property aceCreateDTime() As String
			Get
				Return "aceCreateDTime"
			End Get
		End Property

		Public Shared ReadOnly Property aceModifyUser() As String
			Get
				Return "aceModifyUser"
			End Get
		End Property

		Public Shared ReadOnly Property aceModifyDTime() As String
			Get
				Return "aceModifyDTime"
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferFlag() As String
			Get
				Return "aceTransferFlag"
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferDate() As String
			Get
				Return "aceTransferDate"
			End Get
		End Property

		Public Shared ReadOnly Property acePassFlag() As String
			Get
				Return "acePassFlag"
			End Get
		End Property

		Public Shared ReadOnly Property acePassDate() As String
			Get
				Return "acePassDate"
			End Get
		End Property

		Public Shared ReadOnly Property acePassUser() As String
			Get
				Return "acePassUser"
			End Get
		End Property

		Public Shared ReadOnly Property acePassDTime() As String
			Get
				Return "acePassDTime"
			End Get
		End Property

		Public Shared ReadOnly Property acePassMemo() As String
			Get
				Return "acePassMemo"
			End Get
		End Property
	End Class

	''' <summary>
	''' Each property builds a SqlParameter named after a column and typed from the TableDataType
	''' class of this namespace. VB resolves the unqualified TableColName and TableDataType in the
	''' enclosing namespace first, so moving this class elsewhere would change which classes those
	''' names reach.
	''' </summary>
	Public Class TableDBParameter
		''' <summary>
		''' Key parameters skip the default check: OldaceYear(0) is bound as 0, never as null. The
		''' Integer value is typed SmallInt, so only years from -32768 to 32767 fit.
		''' </summary>
		Public Shared ReadOnly Property OldaceYear(parValue As Integer) As SqlClient.SqlParameter
			Get
				Return GetSqlParameter(TablePKColNameOld.OldaceYear, parValue, TableDataType.aceYear)
			End Get
		End Property

		Public Shared ReadOnly Property aceYear(parValue As Integer) As SqlClient.SqlParameter
			Get
				Return GetSqlParameter(TableColName.aceYear, parValue, TableDataType.aceYear)
			End Get
		End Property

		''' <summary>
		''' OldaceNo pairs the Old name with aceNo's Int type, so it stays in step with the key
		''' column's type.
		''' </summary>
		Public Shared ReadOnly Property OldaceNo(parValue As Int32) As SqlClient.SqlParameter
			Get
				Return GetSqlParameter(TablePKColNameOld.OldaceNo, parValue, TableDataType.aceNo)
			End Get
		End Property

		Public Shared ReadOnly Property aceNo(parValue As Int32) As SqlClient.SqlParameter
			Get
				Return GetSqlParameter(TableColName.aceNo, parValue, TableDataType.aceNo)
			End Get
		End Property

		''' <summary>
		''' For a String, the test against Nothing is False both for Nothing and for a zero-length
		''' string, because VB string comparison treats them alike. So aceWordNum(Nothing) and
		''' aceWordNum(String.Empty) both give SqlString.Null, while aceWordNum("A12") gives "A12".
		''' </summary>
		Public Shared ReadOnly Property aceWordNum(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceWordNum, parValue, TableDataType.aceWordNum)
				Else
					Return GetSqlParameter(TableColName.aceWordNum, SqlTypes.SqlString.Null, TableDataType.aceWordNum)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceKind(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceKind, parValue, TableDataType.aceKind)
				Else
					Return GetSqlParameter(TableColName.aceKind, SqlTypes.SqlString.Null, TableDataType.aceKind)
				End If
			End Get
		End Property

		''' <summary>
		''' aceSDate takes a String while TableDataType.aceSDate is DateTime, so the date reaches
		''' GetSqlParameter as text under a DateTime type. Nothing or empty gives SqlString.Null.
		''' </summary>
		Public Shared ReadOnly Property aceSDate(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceSDate, parValue, TableDataType.aceSDate)
				Else
					Return GetSqlParameter(TableColName.aceSDate, SqlTypes.SqlString.Null, TableDataType.aceSDate)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceEDate(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceEDate, parValue, TableDataType.aceEDate)
				Else
					Return GetSqlParameter(TableColName.aceEDate, SqlTypes.SqlString.Null, TableDataType.aceEDate)
				End If
			End Get
		End Property

		''' <summary>
		''' Integer has no null, and Nothing converts to 0. So aceDataCnt(0) is bound as
		''' SqlInt16.Null while aceDataCnt(12) is bound as 12, and a count of zero is thus written
		''' as null.
		''' </summary>
		Public Shared ReadOnly Property aceDataCnt(parValue As Integer) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceDataCnt, parValue, TableDataType.aceDataCnt)
				Else
					Return GetSqlParameter(TableColName.aceDataCnt, SqlTypes.SqlInt16.Null, TableDataType.aceDataCnt)
				End If
			End Get
		End Property

		''' <summary>
		''' Nothing as a Double is 0.0, so aceMoney(0) gives SqlMoney.Null and aceMoney(250.75)
		''' gives 250.75. Negative amounts are not zero and pass through unchanged.
		''' </summary>
		Public Shared ReadOnly Property aceMoney(parValue As Double) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceMoney, parValue, TableDataType.aceMoney)
				Else
					Return GetSqlParameter(TableColName.aceMoney, SqlTypes.SqlMoney.Null, TableDataType.aceMoney)
				End If
			End Get
		End Property

		''' <summary>
		''' aceTransferMoney follows the same rule, so a zero transfer amount is sent as
		''' SqlMoney.Null rather than 0.
		''' </summary>
		Public Shared ReadOnly Property aceTransferMoney(parValue As Double) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceTransferMoney, parValue, TableDataType.aceTransferMoney)
				Else
					Return GetSqlParameter(TableColName.aceTransferMoney, SqlTypes.SqlMoney.Null, TableDataType.aceTransferMoney)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceMemo(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceMemo, parValue, TableDataType.aceMemo)
				Else
					Return GetSqlParameter(TableColName.aceMemo, SqlTypes.SqlString.Null, TableDataType.aceMemo)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceDesc(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceDesc, parValue, TableDataType.aceDesc)
				Else
					Return GetSqlParameter(TableColName.aceDesc, SqlTypes.SqlString.Null, TableDataType.aceDesc)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceDataSourCode(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceDataSourCode, parValue, TableDataType.aceDataSourCode)
				Else
					Return GetSqlParameter(TableColName.aceDataSourCode, SqlTypes.SqlString.Null, TableDataType.aceDataSourCode)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceDataSourKind(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceDataSourKind, parValue, TableDataType.aceDataSourKind)
				Else
					Return GetSqlParameter(TableColName.aceDataSourKind, SqlTypes.SqlString.Null, TableDataType.aceDataSourKind)
				End If
			End Get
		End Property

		''' <summary>
		''' aceCreateUser is bound as NVarChar, so user names keep Unicode characters. An empty name
		''' becomes SqlString.Null.
		''' </summary>
		Public Shared ReadOnly Property aceCreateUser(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceCreateUser, parValue, TableDataType.aceCreateUser)
				Else
					Return GetSqlParameter(TableColName.aceCreateUser, SqlTypes.SqlString.Null, TableDataType.aceCreateUser)
				End If
			End Get
		End Property

		''' <summary>
		''' aceCreateDTime, like the other Date and DTime properties here, takes text but is typed
		''' DateTime, with the same Nothing-or-empty to null rule.
		''' </summary>
		Public Shared ReadOnly Property aceCreateDTime(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceCreateDTime, parValue, TableDataType.aceCreateDTime)
				Else
					Return GetSqlParameter(TableColName.aceCreateDTime, SqlTypes.SqlString.Null, TableDataType.aceCreateDTime)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceModifyUser(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceModifyUser, parValue, TableDataType.aceModifyUser)
				Else
					Return GetSqlParameter(TableColName.aceModifyUser, SqlTypes.SqlString.Null, TableDataType.aceModifyUser)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceModifyDTime(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceModifyDTime, parValue, TableDataType.aceModifyDTime)
				Else
					Return GetSqlParameter(TableColName.aceModifyDTime, SqlTypes.SqlString.Null, TableDataType.aceModifyDTime)
				End If
			End Get
		End Property

		''' <summary>
		''' Flags go through the string rule as well, so an empty flag is sent as null, not as an
		''' empty string.
		''' </summary>
		Public Shared ReadOnly Property aceTransferFlag(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceTransferFlag, parValue, TableDataType.aceTransferFlag)
				Else
					Return GetSqlParameter(TableColName.aceTransferFlag, SqlTypes.SqlString.Null, TableDataType.aceTransferFlag)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferDate(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.aceTransferDate, parValue, TableDataType.aceTransferDate)
				Else
					Return GetSqlParameter(TableColName.aceTransferDate, SqlTypes.SqlString.Null, TableDataType.aceTransferDate)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property acePassFlag(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.acePassFlag, parValue, TableDataType.acePassFlag)
				Else
					Return GetSqlParameter(TableColName.acePassFlag, SqlTypes.SqlString.Null, TableDataType.acePassFlag)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property acePassDate(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.acePassDate, parValue, TableDataType.acePassDate)
				Else
					Return GetSqlParameter(TableColName.acePassDate, SqlTypes.SqlString.Null, TableDataType.acePassDate)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property acePassUser(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.acePassUser, parValue, TableDataType.acePassUser)
				Else
					Return GetSqlParameter(TableColName.acePassUser, SqlTypes.SqlString.Null, TableDataType.acePassUser)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property acePassDTime(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.acePassDTime, parValue, TableDataType.acePassDTime)
				Else
					Return GetSqlParameter(TableColName.acePassDTime, SqlTypes.SqlString.Null, TableDataType.acePassDTime)
				End If
			End Get
		End Property

		''' <summary>
		''' acePassMemo is the last parameter. A new column needs a name in TableColName, a type in
		''' TableDataType and a property here following the same null rule.
		''' </summary>
		Public Shared ReadOnly Property acePassMemo(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.acePassMemo, parValue, TableDataType.acePassMemo)
				Else
					Return GetSqlParameter(TableColName.acePassMemo, SqlTypes.SqlString.Null, TableDataType.acePassMemo)
				End If
			End Get
		End Property
	End Class

	''' <summary>
	''' SQL Server types for the actPayeeMain columns, read by TableDBParameter in this namespace.
	''' Each must match the column's declared type.
	''' </summary>
	Public Class TableDataType
		Public Shared ReadOnly Property aceYear() As SqlDbType
			Get
				Return SqlDbType.SmallInt
			End Get
		End Property

		Public Shared ReadOnly Property aceNo() As SqlDbType
			Get
				Return SqlDbType.Int
			End Get
		End Property


		Public Shared ReadOnly Property aceWordNum() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceKind() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' aceSDate and aceEDate are DateTime, even though their parameter properties take strings.
		''' </summary>
		Public Shared ReadOnly Property aceSDate() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property aceEDate() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		''' <summary>
		''' aceDataCnt is Int, which covers the full range of the VB Integer passed to the
		''' aceDataCnt parameter property.
		''' </summary>
		Public Shared ReadOnly Property aceDataCnt() As SqlDbType
			Get
				Return SqlDbType.Int
			End Get
		End Property

		''' <summary>
		''' Both amount columns are Money, and the Double passed to their parameter properties is
		''' bound under this type.
		''' </summary>
		Public Shared ReadOnly Property aceMoney() As SqlDbType
			Get
				Return SqlDbType.Money
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferMoney() As SqlDbType
			Get
				Return SqlDbType.Money
			End Get
		End Property

		Public Shared ReadOnly Property aceMemo() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceDesc() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceDataSourCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceDataSourKind() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' User columns are NVarChar, unlike the VarChar codes and flags.
		''' </summary>
		Public Shared ReadOnly Property aceCreateUser() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceCreateDTime() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property aceModifyUser() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceModifyDTime() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferFlag() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property aceTransferDate() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property acePassFlag() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property acePassDate() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property acePassUser() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property acePassDTime() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		''' <summary>
		''' acePassMemo is NVarChar like the other memo and description columns.
		''' </summary>
		Public Shared ReadOnly Property acePassMemo() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

	End Class

End Namespace

Namespace DataModule.codActPayeeKind
	''' <summary>
	''' Old-prefixed parameter name for the single key pekCode, kept distinct from the column name
	''' so both can sit in one command.
	''' </summary>
	Public Class TablePKColNameOld
		Public Shared ReadOnly Property OldpekCode() As String
			Get
				Return "OldpekCode"
			End Get
		End Property
	End Class

	''' <summary>
	''' Reads TablePKColName.pekCode, so the identity name always equals the key name.
	''' </summary>
	Public Class TableIdentityColName
		Public Shared ReadOnly Property pekCode() As String
			Get
				Return TablePKColName.pekCode
			End Get
		End Property
	End Class

	''' <summary>
	''' codActPayeeKind has a one-column key, pekCode, typed VarChar in TableDataType.
	''' </summary>
	Public Class TablePKColName
		Public Shared ReadOnly Property pekCode() As String
			Get
				Return "pekCode"
			End Get
		End Property
	End Class

	''' <summary>
	''' Column names for codActPayeeKind, where each string equals its property name.
	''' </summary>
	Public Class TableColName
		Public Shared ReadOnly Property pekCode() As String
			Get
				Return "pekCode"
			End Get
		End Property

		Public Shared ReadOnly Property pekName() As String
			Get
				Return "pekName"
			End Get
		End Property

		Public Shared ReadOnly Property pekLevel() As String
			Get
				Return "pekLevel"
			End Get
		End Property

		Public Shared ReadOnly Property pekAliasNo() As String
			Get
				Return "pekAliasNo"
			End Get
		End Property

		Public Shared ReadOnly Property pekAliasName() As String
			Get
				Return "pekAliasName"
			End Get
		End Property

		Public Shared ReadOnly Property pekStopFlag() As String
			Get
				Return "pekStopFlag"
			End Get
		End Property

		Public Shared ReadOnly Property pekStopDate() As String
			Get
				Return "pekStopDate"
			End Get
		End Property

		Public Shared ReadOnly Property pekCreateUser() As String
			Get
				Return "pekCreateUser"
			End Get
		End Property

		Public Shared ReadOnly Property pekCreateDTime() As String
			Get
				Return "pekCreateDTime"
			End Get
		End Property

		Public Shared ReadOnly Property pekModifyUser() As String
			Get
				Return "pekModifyUser"
			End Get
		End Property

		Public Shared ReadOnly Property pekModifyDTime() As String
			Get
				Return "pekModifyDTime"
			End Get
		End Property
	End Class

	''' <summary>
	''' Builds one SqlParameter per payee-kind column, named from TableColName (or TablePKColNameOld)
	''' and typed from TableDataType. The key parameters pass their value as given; every other
	''' column is sent as database null when its value equals the default of its Visual Basic type.
	''' </summary>
	Public Class TableDBParameter
		''' <summary>
		''' Neither key property tests for Nothing, so a Nothing or empty code reaches
		''' GetSqlParameter unchanged.
		''' </summary>
		Public Shared ReadOnly Property OldpekCode(parValue As String) As SqlClient.SqlParameter
			Get
				Return GetSqlParameter(TablePKColNameOld.OldpekCode, parValue, TableDataType.pekCode)
			End Get
		End Property

		Public Shared ReadOnly Property pekCode(parValue As String) As SqlClient.SqlParameter
			Get
				Return GetSqlParameter(TableColName.pekCode, parValue, TableDataType.pekCode)
			End Get
		End Property

		''' <summary>
		''' pekName is typed NVarChar, so Unicode names are kept. Nothing or empty gives
		''' SqlString.Null.
		''' </summary>
		Public Shared ReadOnly Property pekName(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekName, parValue, TableDataType.pekName)
				Else
					Return GetSqlParameter(TableColName.pekName, SqlTypes.SqlString.Null, TableDataType.pekName)
				End If
			End Get
		End Property

		''' <summary>
		''' pekLevel(0) gives SqlInt16.Null, matching the SmallInt type, and pekLevel(3) gives 3.
		''' Values past 32767 fit the Integer but not SmallInt.
		''' </summary>
		Public Shared ReadOnly Property pekLevel(parValue As Integer) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekLevel, parValue, TableDataType.pekLevel)
				Else
					Return GetSqlParameter(TableColName.pekLevel, SqlTypes.SqlInt16.Null, TableDataType.pekLevel)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property pekAliasNo(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekAliasNo, parValue, TableDataType.pekAliasNo)
				Else
					Return GetSqlParameter(TableColName.pekAliasNo, SqlTypes.SqlString.Null, TableDataType.pekAliasNo)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property pekAliasName(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekAliasName, parValue, TableDataType.pekAliasName)
				Else
					Return GetSqlParameter(TableColName.pekAliasName, SqlTypes.SqlString.Null, TableDataType.pekAliasName)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property pekStopFlag(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekStopFlag, parValue, TableDataType.pekStopFlag)
				Else
					Return GetSqlParameter(TableColName.pekStopFlag, SqlTypes.SqlString.Null, TableDataType.pekStopFlag)
				End If
			End Get
		End Property

		''' <summary>
		''' pekStopDate passes text under a DateTime type. An unset stop date, whether Nothing or
		''' empty, goes as null.
		''' </summary>
		Public Shared ReadOnly Property pekStopDate(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekStopDate, parValue, TableDataType.pekStopDate)
				Else
					Return GetSqlParameter(TableColName.pekStopDate, SqlTypes.SqlString.Null, TableDataType.pekStopDate)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property pekCreateUser(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekCreateUser, parValue, TableDataType.pekCreateUser)
				Else
					Return GetSqlParameter(TableColName.pekCreateUser, SqlTypes.SqlString.Null, TableDataType.pekCreateUser)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property pekCreateDTime(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekCreateDTime, parValue, TableDataType.pekCreateDTime)
				Else
					Return GetSqlParameter(TableColName.pekCreateDTime, SqlTypes.SqlString.Null, TableDataType.pekCreateDTime)
				End If
			End Get
		End Property

		Public Shared ReadOnly Property pekModifyUser(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekModifyUser, parValue, TableDataType.pekModifyUser)
				Else
					Return GetSqlParameter(TableColName.pekModifyUser, SqlTypes.SqlString.Null, TableDataType.pekModifyUser)
				End If
			End Get
		End Property

		''' <summary>
		''' pekModifyDTime is the last property here, and a new column follows the same shape.
		''' </summary>
		Public Shared ReadOnly Property pekModifyDTime(parValue As String) As SqlClient.SqlParameter
			Get
				If parValue <> Nothing Then
					Return GetSqlParameter(TableColName.pekModifyDTime, parValue, TableDataType.pekModifyDTime)
				Else
					Return GetSqlParameter(TableColName.pekModifyDTime, SqlTypes.SqlString.Null, TableDataType.pekModifyDTime)
				End If
			End Get
		End Property
	End Class

	''' <summary>
	''' Types for the codActPayeeKind columns. TableDBParameter in this namespace reads these, not
	''' the same-named classes of the other namespaces.
	''' </summary>
	Public Class TableDataType
		Public Shared ReadOnly Property pekCode() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property pekName() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		''' <summary>
		''' pekLevel is SmallInt, which is why the pekLevel parameter property uses SqlInt16.Null.
		''' </summary>
		Public Shared ReadOnly Property pekLevel() As SqlDbType
			Get
				Return SqlDbType.SmallInt
			End Get
		End Property

		Public Shared ReadOnly Property pekAliasNo() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		Public Shared ReadOnly Property pekAliasName() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property pekStopFlag() As SqlDbType
			Get
				Return SqlDbType.VarChar
			End Get
		End Property

		''' <summary>
		''' pekStopDate and the two DTime columns are DateTime.
		''' </summary>
		Public Shared ReadOnly Property pekStopDate() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property pekCreateUser() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		Public Shared ReadOnly Property pekCreateDTime() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property

		Public Shared ReadOnly Property pekModifyUser() As SqlDbType
			Get
				Return SqlDbType.NVarChar
			End Get
		End Property

		''' <summary>
		''' pekModifyDTime is DateTime, matching pekCreateDTime.
		''' </summary>
		Public Shared ReadOnly Property pekModifyDTime() As SqlDbType
			Get
				Return SqlDbType.DateTime
			End Get
		End Property
	End Class
End Namespace
