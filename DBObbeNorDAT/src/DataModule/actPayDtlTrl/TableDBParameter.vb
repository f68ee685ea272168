' Builds ready-made SqlParameter objects for the columns of one table, with one shared read-only
' property per column. Each property passes a column name, the caller's value and a column type to
' GetSqlParameter, which builds the parameter. Names come from TableColName, or from
' TablePKColNameOld for the Old-prefixed key properties. Types always come from TableDataType,
' keyed by the same member name. The integer key properties pass their value through unchanged.
' Every other property first compares its argument with Nothing and, on a match, substitutes a
' typed SQL null for the value.
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool

Namespace DataModule.actPayDtlTrl
''' <summary>
''' The class has no fields and no instances; each member is a property with an argument, used like
''' a function, as in TableDBParameter.acdNo(7). Adding a column means adding same-named entries to
''' TableColName and TableDataType, because each property looks up both by that name.
''' </summary>
Public Class TableDBParameter

	'舊主鍵資料
	Public Shared ReadOnly Property OldacmYear(ByVal parValue As Int32) As SqlParameter
		Get
			' The parameter name comes from TablePKColNameOld, but the type is the current
			' column's TableDataType.acmYear. OldacmYear and acmYear therefore differ only in
			' name, so one command can carry both a prior and a new value for the same key column.
			Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
		End Get
	End Property
	''' <summary>
	''' No Nothing test is made on key values, so acmYear(0) sends the integer 0 rather than SQL
	''' null. The same holds for acpTrlNo, acmTrlNo, acdNo and their Old forms.
	''' </summary>
	Public Shared ReadOnly Property acmYear(ByVal parValue As Int32) As SqlParameter
		Get
			' Because the type entry is shared with OldacmYear, changing TableDataType.acmYear
			' changes the type of both parameters at once.
			Return GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
		End Get
	End Property
	Public Shared ReadOnly Property OldacpTrlNo(ByVal parValue As Int32) As SqlParameter
		Get
			' As with OldacmYear, the type lookup uses TableDataType.acpTrlNo; only the name
			' source differs between the old and current forms.
			Return GetSqlParameter(TablePKColNameOld.OldacpTrlNo, parValue, TableDataType.acpTrlNo)
		End Get
	End Property
	Public Shared ReadOnly Property acpTrlNo(ByVal parValue As Int32) As SqlParameter
		Get
			' Passes 0 through as a value: acpTrlNo(0) gives a parameter holding 0, whereas
			' acpPayNo(0) further down gives SqlInt16.Null.
			Return GetSqlParameter(TableColName.acpTrlNo, parValue, TableDataType.acpTrlNo)
		End Get
	End Property
	Public Shared ReadOnly Property OldacmTrlNo(ByVal parValue As Int32) As SqlParameter
		Get
			' The name comes from TablePKColNameOld.OldacmTrlNo, so that entry must exist
			' alongside TableColName.acmTrlNo for the pair to compile.
			Return GetSqlParameter(TablePKColNameOld.OldacmTrlNo, parValue, TableDataType.acmTrlNo)
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlNo(ByVal parValue As Int32) As SqlParameter
		Get
			' A key value is passed straight through, so negative numbers and 0 reach
			' GetSqlParameter unchanged.
			Return GetSqlParameter(TableColName.acmTrlNo, parValue, TableDataType.acmTrlNo)
		End Get
	End Property
	Public Shared ReadOnly Property OldacdNo(ByVal parValue As Int32) As SqlParameter
		Get
			' OldacdNo completes the set of four old-key properties; each has a matching
			' current-key property with the same type entry.
			Return GetSqlParameter(TablePKColNameOld.OldacdNo, parValue, TableDataType.acdNo)
		End Get
	End Property
	Public Shared ReadOnly Property acdNo(ByVal parValue As Int32) As SqlParameter
		Get
			' acdNo is the last property that skips the Nothing test. Every property after it maps
			' its type's default value to a SQL null.
			Return GetSqlParameter(TableColName.acdNo, parValue, TableDataType.acdNo)
		End Get
	End Property
	''' <summary>
	''' Date and time columns such as this one take a String. No parsing or range check happens
	''' here, and any text given is handed on as is. The conversion is left to
	''' TableDataType.acdTrlDate and GetSqlParameter.
	''' </summary>
	Public Shared ReadOnly Property acdTrlDate(ByVal parValue As String) As SqlParameter
		Get
			' In VB, the <> operator treats a Nothing string as "". So acdTrlDate(Nothing) and
			' acdTrlDate("") both fail the test and take the Else branch, while any other text,
			' even a single space, goes through as given.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlDate, parValue, TableDataType.acdTrlDate)
			Else
				' SqlString.Null marks the value as a database null. The parameter's declared type
				' still comes from TableDataType.acdTrlDate, not from the null's own type.
				Return GetSqlParameter(TableColName.acdTrlDate, SqlTypes.SqlString.Null, TableDataType.acdTrlDate)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlEDate(ByVal parValue As String) As SqlParameter
		Get
			' Uses the same empty-or-Nothing rule as acdTrlDate, so an end date can be cleared by
			' passing "" as well as Nothing.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlEDate, parValue, TableDataType.acdTrlEDate)
			Else
				Return GetSqlParameter(TableColName.acdTrlEDate, SqlTypes.SqlString.Null, TableDataType.acdTrlEDate)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAM(ByVal parValue As String) As SqlParameter
		Get
			' A caller cannot store an empty string in this column through this property: "" is
			' turned into SqlString.Null before GetSqlParameter sees it.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAM, parValue, TableDataType.acdTrlAM)
			Else
				Return GetSqlParameter(TableColName.acdTrlAM, SqlTypes.SqlString.Null, TableDataType.acdTrlAM)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlPM(ByVal parValue As String) As SqlParameter
		Get
			' Follows the same rule as acdTrlAM; each String property in the class repeats this
			' two-branch shape with only the column name changed.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlPM, parValue, TableDataType.acdTrlPM)
			Else
				Return GetSqlParameter(TableColName.acdTrlPM, SqlTypes.SqlString.Null, TableDataType.acdTrlPM)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlSTime(ByVal parValue As String) As SqlParameter
		Get
			' Times are text here as well. For example, acdTrlSTime("0800") sends "0800"
			' unchanged, and acdTrlSTime("") sends null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlSTime, parValue, TableDataType.acdTrlSTime)
			Else
				Return GetSqlParameter(TableColName.acdTrlSTime, SqlTypes.SqlString.Null, TableDataType.acdTrlSTime)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlETime(ByVal parValue As String) As SqlParameter
		Get
			' acdTrlETime is handled independently of acdTrlSTime; no check ties the start and end
			' values together here.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlETime, parValue, TableDataType.acdTrlETime)
			Else
				Return GetSqlParameter(TableColName.acdTrlETime, SqlTypes.SqlString.Null, TableDataType.acdTrlETime)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAddrS(ByVal parValue As String) As SqlParameter
		Get
			' Text is not trimmed: acdTrlAddrS(" ") passes the Nothing test and is sent as one
			' space, not as null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAddrS, parValue, TableDataType.acdTrlAddrS)
			Else
				Return GetSqlParameter(TableColName.acdTrlAddrS, SqlTypes.SqlString.Null, TableDataType.acdTrlAddrS)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAddrE(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAddrE, parValue, TableDataType.acdTrlAddrE)
			Else
				Return GetSqlParameter(TableColName.acdTrlAddrE, SqlTypes.SqlString.Null, TableDataType.acdTrlAddrE)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlOrgName(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' Long free text is passed whole; any length limit is applied by the parameter
				' type that TableDataType.acdTrlOrgName selects, not here.
				Return GetSqlParameter(TableColName.acdTrlOrgName, parValue, TableDataType.acdTrlOrgName)
			Else
				Return GetSqlParameter(TableColName.acdTrlOrgName, SqlTypes.SqlString.Null, TableDataType.acdTrlOrgName)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlRankCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' Codes are sent as text exactly as given, so case and padding are preserved by
				' this code. Only "" and Nothing become null.
				Return GetSqlParameter(TableColName.acmTrlRankCode, parValue, TableDataType.acmTrlRankCode)
			Else
				Return GetSqlParameter(TableColName.acmTrlRankCode, SqlTypes.SqlString.Null, TableDataType.acmTrlRankCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlArmyRankCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' Same rule as acmTrlRankCode, but a separate name and type entry are read, so the
				' two codes can have different types.
				Return GetSqlParameter(TableColName.acmTrlArmyRankCode, parValue, TableDataType.acmTrlArmyRankCode)
			Else
				Return GetSqlParameter(TableColName.acmTrlArmyRankCode, SqlTypes.SqlString.Null, TableDataType.acmTrlArmyRankCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlEmpID(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' acmTrlEmpID, acmTrlEmpName and acmTrlEmpNo all take Strings, so an argument such
				' as "000" is sent as that text, not as the number 0.
				Return GetSqlParameter(TableColName.acmTrlEmpID, parValue, TableDataType.acmTrlEmpID)
			Else
				Return GetSqlParameter(TableColName.acmTrlEmpID, SqlTypes.SqlString.Null, TableDataType.acmTrlEmpID)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlEmpName(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acmTrlEmpName, parValue, TableDataType.acmTrlEmpName)
			Else
				Return GetSqlParameter(TableColName.acmTrlEmpName, SqlTypes.SqlString.Null, TableDataType.acmTrlEmpName)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlEmpNo(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' Because acmTrlEmpNo is a String, "0" is non-empty and passes as "0". This
				' differs from the Int32 properties below, where 0 becomes null.
				Return GetSqlParameter(TableColName.acmTrlEmpNo, parValue, TableDataType.acmTrlEmpNo)
			Else
				Return GetSqlParameter(TableColName.acmTrlEmpNo, SqlTypes.SqlString.Null, TableDataType.acmTrlEmpNo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdHolidayFlag(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' Single-value flags like this go through the String path: "N" is sent as "N",
				' while "" and Nothing both become SqlString.Null.
				Return GetSqlParameter(TableColName.acdHolidayFlag, parValue, TableDataType.acdHolidayFlag)
			Else
				Return GetSqlParameter(TableColName.acdHolidayFlag, SqlTypes.SqlString.Null, TableDataType.acdHolidayFlag)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdEmpBankAcc(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' The text is passed unchanged, with no formatting or masking applied here.
				Return GetSqlParameter(TableColName.acdEmpBankAcc, parValue, TableDataType.acdEmpBankAcc)
			Else
				Return GetSqlParameter(TableColName.acdEmpBankAcc, SqlTypes.SqlString.Null, TableDataType.acdEmpBankAcc)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlAirFlag(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				' acmTrlAirFlag, acpTrlStayFlag and acmTrlThsrcFlag share the same flag handling
				' and differ only in their name and type entries.
				Return GetSqlParameter(TableColName.acmTrlAirFlag, parValue, TableDataType.acmTrlAirFlag)
			Else
				Return GetSqlParameter(TableColName.acmTrlAirFlag, SqlTypes.SqlString.Null, TableDataType.acmTrlAirFlag)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acpTrlStayFlag(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acpTrlStayFlag, parValue, TableDataType.acpTrlStayFlag)
			Else
				Return GetSqlParameter(TableColName.acpTrlStayFlag, SqlTypes.SqlString.Null, TableDataType.acpTrlStayFlag)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmTrlThsrcFlag(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acmTrlThsrcFlag, parValue, TableDataType.acmTrlThsrcFlag)
			Else
				Return GetSqlParameter(TableColName.acmTrlThsrcFlag, SqlTypes.SqlString.Null, TableDataType.acmTrlThsrcFlag)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAirCrnCode(ByVal parValue As String) As SqlParameter
		Get
			' Starts a repeated group: a String ...CrnCode property, a Double ...CrnMoney
			' property, then a Double property with the bare name. The group recurs for Air,
			' Boats, Rail, Car, Thsrc, Traffic, Stay, FMisce, Allowance, LivingCost, FAgency,
			' FInsurance, FAssign, FEntertain and FOther.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAirCrnCode, parValue, TableDataType.acdTrlAirCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlAirCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlAirCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTAirCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' For a Double, Nothing means 0.0, so this test is parValue <> 0. Thus
			' acdTrlTAirCrnMoney(0) sends SqlMoney.Null, while acdTrlTAirCrnMoney(12.5) and
			' acdTrlTAirCrnMoney(-3) pass their values.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTAirCrnMoney, parValue, TableDataType.acdTrlTAirCrnMoney)
			Else
				' A zero amount and a missing amount reach the database the same way, as
				' SqlMoney.Null. A later read cannot tell the two apart.
				Return GetSqlParameter(TableColName.acdTrlTAirCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTAirCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTAir(ByVal parValue As Double) As SqlParameter
		Get
			' The bare-named amount follows the same zero-to-null rule as its ...CrnMoney partner.
			' Each of the pair is tested on its own, so one can be null while the other holds a
			' value.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTAir, parValue, TableDataType.acdTrlTAir)
			Else
				Return GetSqlParameter(TableColName.acdTrlTAir, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTAir)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTBoatsCrnCode(ByVal parValue As String) As SqlParameter
		Get
			' Same String rule as acdTrlAirCrnCode; an empty code becomes SqlString.Null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTBoatsCrnCode, parValue, TableDataType.acdTrlTBoatsCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlTBoatsCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlTBoatsCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTBoatsCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' acdTrlTBoatsCrnMoney(0.0) sends SqlMoney.Null. Any non-zero Double, including tiny
			' fractions such as 0.001, is sent as a value.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTBoatsCrnMoney, parValue, TableDataType.acdTrlTBoatsCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlTBoatsCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTBoatsCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTBoats(ByVal parValue As Double) As SqlParameter
		Get
			' No rounding happens here; the Double reaches GetSqlParameter unchanged, and scale is
			' governed by TableDataType.acdTrlTBoats.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTBoats, parValue, TableDataType.acdTrlTBoats)
			Else
				Return GetSqlParameter(TableColName.acdTrlTBoats, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTBoats)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTRailCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTRailCrnCode, parValue, TableDataType.acdTrlTRailCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlTRailCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlTRailCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTRailCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The Rail pair repeats the money rule: 0 becomes SqlMoney.Null, and anything else is
			' passed on.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTRailCrnMoney, parValue, TableDataType.acdTrlTRailCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlTRailCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTRailCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTRail(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTRail, parValue, TableDataType.acdTrlTRail)
			Else
				Return GetSqlParameter(TableColName.acdTrlTRail, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTRail)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTCarCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTCarCrnCode, parValue, TableDataType.acdTrlTCarCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlTCarCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlTCarCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTCarCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The Car group keeps the same shape. Editing one group's null marker or name source
			' does not affect the others, because each property is written out separately.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTCarCrnMoney, parValue, TableDataType.acdTrlTCarCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlTCarCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTCarCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTCar(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTCar, parValue, TableDataType.acdTrlTCar)
			Else
				Return GetSqlParameter(TableColName.acdTrlTCar, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTCar)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlThsrcCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlThsrcCrnCode, parValue, TableDataType.acdTrlThsrcCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlThsrcCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlThsrcCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlThsrcCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				' The Thsrc money and amount properties each test for zero separately, so
				' acdTrlThsrcCrnMoney(100) with acdTrlThsrc(0) yields one value and one null.
				Return GetSqlParameter(TableColName.acdTrlThsrcCrnMoney, parValue, TableDataType.acdTrlThsrcCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlThsrcCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlThsrcCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlThsrc(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlThsrc, parValue, TableDataType.acdTrlThsrc)
			Else
				Return GetSqlParameter(TableColName.acdTrlThsrc, SqlTypes.SqlMoney.Null, TableDataType.acdTrlThsrc)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTrafficCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTrafficCrnCode, parValue, TableDataType.acdTrlTrafficCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlTrafficCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlTrafficCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTrafficCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The Traffic group repeats the pattern; its null marker is SqlMoney.Null like the
			' other money columns.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTrafficCrnMoney, parValue, TableDataType.acdTrlTrafficCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlTrafficCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTrafficCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlTraffic(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlTraffic, parValue, TableDataType.acdTrlTraffic)
			Else
				Return GetSqlParameter(TableColName.acdTrlTraffic, SqlTypes.SqlMoney.Null, TableDataType.acdTrlTraffic)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlStayCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlStayCrnCode, parValue, TableDataType.acdTrlStayCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlStayCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlStayCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlStayCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				' acdTrlStayCrnMoney(0) sends null. acpTrlStayFlag is a separate String property,
				' and no link between the flag and the amount is enforced here.
				Return GetSqlParameter(TableColName.acdTrlStayCrnMoney, parValue, TableDataType.acdTrlStayCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlStayCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlStayCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlStay(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlStay, parValue, TableDataType.acdTrlStay)
			Else
				Return GetSqlParameter(TableColName.acdTrlStay, SqlTypes.SqlMoney.Null, TableDataType.acdTrlStay)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFMisceCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFMisceCrnCode, parValue, TableDataType.acdTrlFMisceCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlFMisceCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlFMisceCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFMisceCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The FMisce group follows the same money rule as the groups before it.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFMisceCrnMoney, parValue, TableDataType.acdTrlFMisceCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlFMisceCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFMisceCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFMisce(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFMisce, parValue, TableDataType.acdTrlFMisce)
			Else
				Return GetSqlParameter(TableColName.acdTrlFMisce, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFMisce)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAllowanceCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAllowanceCrnCode, parValue, TableDataType.acdTrlAllowanceCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlAllowanceCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlAllowanceCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAllowanceCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' Same zero-to-null money rule as the other ...CrnMoney properties.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAllowanceCrnMoney, parValue, TableDataType.acdTrlAllowanceCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlAllowanceCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlAllowanceCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlAllowance(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlAllowance, parValue, TableDataType.acdTrlAllowance)
			Else
				Return GetSqlParameter(TableColName.acdTrlAllowance, SqlTypes.SqlMoney.Null, TableDataType.acdTrlAllowance)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlLivingCostCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlLivingCostCrnCode, parValue, TableDataType.acdTrlLivingCostCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlLivingCostCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlLivingCostCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlLivingCostCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlLivingCostCrnMoney, parValue, TableDataType.acdTrlLivingCostCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlLivingCostCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlLivingCostCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlLivingCostRate(ByVal parValue As Double) As SqlParameter
		Get
			' The rate is the only Double here whose null marker is SqlDouble.Null rather than
			' SqlMoney.Null. A rate of 0 is still sent as null, and 1.5 is sent as 1.5.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlLivingCostRate, parValue, TableDataType.acdTrlLivingCostRate)
			Else
				Return GetSqlParameter(TableColName.acdTrlLivingCostRate, SqlTypes.SqlDouble.Null, TableDataType.acdTrlLivingCostRate)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlLivingCost(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				' acdTrlLivingCost is tested on its own, so it may hold a value while
				' acdTrlLivingCostRate is null, or the reverse.
				Return GetSqlParameter(TableColName.acdTrlLivingCost, parValue, TableDataType.acdTrlLivingCost)
			Else
				Return GetSqlParameter(TableColName.acdTrlLivingCost, SqlTypes.SqlMoney.Null, TableDataType.acdTrlLivingCost)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFAgencyCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFAgencyCrnCode, parValue, TableDataType.acdTrlFAgencyCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlFAgencyCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlFAgencyCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFAgencyCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The FAgency group applies the same money rule: 0 becomes SqlMoney.Null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFAgencyCrnMoney, parValue, TableDataType.acdTrlFAgencyCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlFAgencyCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFAgencyCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFAgency(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFAgency, parValue, TableDataType.acdTrlFAgency)
			Else
				Return GetSqlParameter(TableColName.acdTrlFAgency, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFAgency)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFInsuranceCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFInsuranceCrnCode, parValue, TableDataType.acdTrlFInsuranceCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlFInsuranceCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlFInsuranceCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFInsuranceCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The FInsurance money follows the same pattern;
			' TableDataType.acdTrlFInsuranceCrnMoney decides the declared type.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFInsuranceCrnMoney, parValue, TableDataType.acdTrlFInsuranceCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlFInsuranceCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFInsuranceCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFInsurance(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFInsurance, parValue, TableDataType.acdTrlFInsurance)
			Else
				Return GetSqlParameter(TableColName.acdTrlFInsurance, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFInsurance)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFAssignCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFAssignCrnCode, parValue, TableDataType.acdTrlFAssignCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlFAssignCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlFAssignCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFAssignCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The FAssign group repeats the pattern unchanged.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFAssignCrnMoney, parValue, TableDataType.acdTrlFAssignCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlFAssignCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFAssignCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFAssign(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFAssign, parValue, TableDataType.acdTrlFAssign)
			Else
				Return GetSqlParameter(TableColName.acdTrlFAssign, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFAssign)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFEntertainCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFEntertainCrnCode, parValue, TableDataType.acdTrlFEntertainCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlFEntertainCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlFEntertainCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFEntertainCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' The FEntertain money is handled like the other ...CrnMoney properties.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFEntertainCrnMoney, parValue, TableDataType.acdTrlFEntertainCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlFEntertainCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFEntertainCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFEntertain(ByVal parValue As Double) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFEntertain, parValue, TableDataType.acdTrlFEntertain)
			Else
				Return GetSqlParameter(TableColName.acdTrlFEntertain, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFEntertain)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFOtherCrnCode(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFOtherCrnCode, parValue, TableDataType.acdTrlFOtherCrnCode)
			Else
				Return GetSqlParameter(TableColName.acdTrlFOtherCrnCode, SqlTypes.SqlString.Null, TableDataType.acdTrlFOtherCrnCode)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFOtherCrnMoney(ByVal parValue As Double) As SqlParameter
		Get
			' FOther is the last group of the code-and-money set.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFOtherCrnMoney, parValue, TableDataType.acdTrlFOtherCrnMoney)
			Else
				Return GetSqlParameter(TableColName.acdTrlFOtherCrnMoney, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFOtherCrnMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFOther(ByVal parValue As Double) As SqlParameter
		Get
			' acdTrlFOther(0) sends SqlMoney.Null, the same as every other Double money property
			' in the class.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFOther, parValue, TableDataType.acdTrlFOther)
			Else
				Return GetSqlParameter(TableColName.acdTrlFOther, SqlTypes.SqlMoney.Null, TableDataType.acdTrlFOther)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFmKind(ByVal parValue As String) As SqlParameter
		Get
			' acdTrlFmKind, acdTrlFmMeal and acdTrlFmKm are plain String columns with the usual
			' rule that "" and Nothing become null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFmKind, parValue, TableDataType.acdTrlFmKind)
			Else
				Return GetSqlParameter(TableColName.acdTrlFmKind, SqlTypes.SqlString.Null, TableDataType.acdTrlFmKind)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFmMeal(ByVal parValue As String) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFmMeal, parValue, TableDataType.acdTrlFmMeal)
			Else
				Return GetSqlParameter(TableColName.acdTrlFmMeal, SqlTypes.SqlString.Null, TableDataType.acdTrlFmMeal)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlFmKm(ByVal parValue As String) As SqlParameter
		Get
			' Although acdTrlFmKm is a String, "0" is non-empty and is sent as "0". A Double money
			' property would send null for 0.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlFmKm, parValue, TableDataType.acdTrlFmKm)
			Else
				Return GetSqlParameter(TableColName.acdTrlFmKm, SqlTypes.SqlString.Null, TableDataType.acdTrlFmKm)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlPayCnt(ByVal parValue As String) As SqlParameter
		Get
			' Same case as acdTrlFmKm: acdTrlPayCnt("0") sends the text "0", and only "" or
			' Nothing becomes SqlString.Null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlPayCnt, parValue, TableDataType.acdTrlPayCnt)
			Else
				Return GetSqlParameter(TableColName.acdTrlPayCnt, SqlTypes.SqlString.Null, TableDataType.acdTrlPayCnt)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdMoney(ByVal parValue As Double) As SqlParameter
		Get
			' acdMoney(0) sends SqlMoney.Null, so a zero total and a missing total are stored
			' alike.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdMoney, parValue, TableDataType.acdMoney)
			Else
				Return GetSqlParameter(TableColName.acdMoney, SqlTypes.SqlMoney.Null, TableDataType.acdMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdPassMoney(ByVal parValue As Double) As SqlParameter
		Get
			' acdPassMoney is tested on its own, separately from acdMoney, so acdMoney(500) with
			' acdPassMoney(0) yields a value and a null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdPassMoney, parValue, TableDataType.acdPassMoney)
			Else
				Return GetSqlParameter(TableColName.acdPassMoney, SqlTypes.SqlMoney.Null, TableDataType.acdPassMoney)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdMemo(ByVal parValue As String) As SqlParameter
		Get
			' The memo text is passed whole. A memo cannot be set to an empty string through this
			' property, because "" becomes null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdMemo, parValue, TableDataType.acdMemo)
			Else
				Return GetSqlParameter(TableColName.acdMemo, SqlTypes.SqlString.Null, TableDataType.acdMemo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlSubMemo(ByVal parValue As String) As SqlParameter
		Get
			' Same String rule as acdMemo.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlSubMemo, parValue, TableDataType.acdTrlSubMemo)
			Else
				Return GetSqlParameter(TableColName.acdTrlSubMemo, SqlTypes.SqlString.Null, TableDataType.acdTrlSubMemo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acdTrlCloseFlag(ByVal parValue As String) As SqlParameter
		Get
			' The flag is text: "Y" is sent as is, and "" becomes SqlString.Null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acdTrlCloseFlag, parValue, TableDataType.acdTrlCloseFlag)
			Else
				Return GetSqlParameter(TableColName.acdTrlCloseFlag, SqlTypes.SqlString.Null, TableDataType.acdTrlCloseFlag)
			End If
		End Get
	End Property
	''' <summary>
	''' From here on, Int32 properties also test against Nothing, which for Int32 is 0, unlike the
	''' key properties at the top.
	''' </summary>
	Public Shared ReadOnly Property acmNo(ByVal parValue As Int32) As SqlParameter
		Get
			' acmNo(5) sends 5, and acmNo(0) takes the Else branch and sends a null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
			Else
				' The null marker is SqlInt16.Null while the argument is Int32. The parameter's
				' declared type still comes from TableDataType.acmNo.
				Return GetSqlParameter(TableColName.acmNo, SqlTypes.SqlInt16.Null, TableDataType.acmNo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acvNo(ByVal parValue As Int32) As SqlParameter
		Get
			' Same zero-to-null rule as acmNo. Negative numbers are non-zero and are passed as
			' values.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acvNo, parValue, TableDataType.acvNo)
			Else
				Return GetSqlParameter(TableColName.acvNo, SqlTypes.SqlInt16.Null, TableDataType.acvNo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmNo1(ByVal parValue As Int32) As SqlParameter
		Get
			' acmNo1 is separate from acmNo; each reads its own name and type entry, and each maps
			' 0 to SqlInt16.Null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
			Else
				Return GetSqlParameter(TableColName.acmNo1, SqlTypes.SqlInt16.Null, TableDataType.acmNo1)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acvNo1(ByVal parValue As Int32) As SqlParameter
		Get
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acvNo1, parValue, TableDataType.acvNo1)
			Else
				Return GetSqlParameter(TableColName.acvNo1, SqlTypes.SqlInt16.Null, TableDataType.acvNo1)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acpPayYear(ByVal parValue As Int32) As SqlParameter
		Get
			' Unlike acmYear, which sends 0 as a value, acpPayYear(0) sends SqlInt16.Null.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acpPayYear, parValue, TableDataType.acpPayYear)
			Else
				Return GetSqlParameter(TableColName.acpPayYear, SqlTypes.SqlInt16.Null, TableDataType.acpPayYear)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acpPayNo(ByVal parValue As Int32) As SqlParameter
		Get
			' acpPayNo(0) sends null, whereas acpTrlNo(0) sends 0.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acpPayNo, parValue, TableDataType.acpPayNo)
			Else
				Return GetSqlParameter(TableColName.acpPayNo, SqlTypes.SqlInt16.Null, TableDataType.acpPayNo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acvSubNo(ByVal parValue As Int32) As SqlParameter
		Get
			' Same Int32 rule: 0 becomes SqlInt16.Null, and any other number is sent as is.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acvSubNo, parValue, TableDataType.acvSubNo)
			Else
				Return GetSqlParameter(TableColName.acvSubNo, SqlTypes.SqlInt16.Null, TableDataType.acvSubNo)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acpPayNo1(ByVal parValue As Int32) As SqlParameter
		Get
			' acpPayNo1 follows acpPayNo's rule and uses its own TableDataType entry.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acpPayNo1, parValue, TableDataType.acpPayNo1)
			Else
				Return GetSqlParameter(TableColName.acpPayNo1, SqlTypes.SqlInt16.Null, TableDataType.acpPayNo1)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acvSubNo1(ByVal parValue As Int32) As SqlParameter
		Get
			' acvSubNo1 applies the same rule as acvSubNo.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acvSubNo1, parValue, TableDataType.acvSubNo1)
			Else
				Return GetSqlParameter(TableColName.acvSubNo1, SqlTypes.SqlInt16.Null, TableDataType.acvSubNo1)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acmNoPrv(ByVal parValue As Int32) As SqlParameter
		Get
			' acmNoPrv is an Int32 column with zero mapped to SqlInt16.Null, like acmNo.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acmNoPrv, parValue, TableDataType.acmNoPrv)
			Else
				Return GetSqlParameter(TableColName.acmNoPrv, SqlTypes.SqlInt16.Null, TableDataType.acmNoPrv)
			End If
		End Get
	End Property
	Public Shared ReadOnly Property acpPayNoPrv(ByVal parValue As Int32) As SqlParameter
		Get
			' acpPayNoPrv ends the class with the same Int32 pattern: 0 becomes SqlInt16.Null, and
			' any other value is passed on.
			If parValue<>Nothing Then
				Return GetSqlParameter(TableColName.acpPayNoPrv, parValue, TableDataType.acpPayNoPrv)
			Else
				Return GetSqlParameter(TableColName.acpPayNoPrv, SqlTypes.SqlInt16.Null, TableDataType.acpPayNoPrv)
			End If
		End Get
	End Property

End Class
End Namespace
