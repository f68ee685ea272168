Namespace DataModule.actPay1
	''' <summary>
	''' SqlDbType of each column of actPay1, used by TableDBParameter. The types follow actPay's
	''' TableDataType for the columns the two tables share.
	''' </summary>
	Public Class TableDataType
		''' <summary>
		''' Each property is Shared and ReadOnly, and its getter returns one fixed SqlDbType
		''' constant, so the class holds no state, needs no instance and can be read in any order.
		''' Editing a return value changes the type given to that column everywhere the type is read
		''' from here.
		''' </summary>
		Public Shared ReadOnly Property acmYear As System.Data.SqlDbType
			Get
				' SmallInt is a signed 16-bit type, so a value bound with it must lie between
				' -32768 and 32767; a value such as 40000 cannot be sent in this column.
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acmNo As System.Data.SqlDbType
			Get
				' Int is a signed 32-bit type reaching 2,147,483,647, far wider than the SmallInt
				' used for the payment numbers that follow.
				Return System.Data.SqlDbType.Int
			End Get
		End Property
		Public Shared ReadOnly Property acpPayYear As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		''' <summary>
		''' The payment number is SmallInt, unlike acmNo, so a payment number must stay at or under
		''' 32767 while acmNo can go much higher.
		''' </summary>
		Public Shared ReadOnly Property acpPayNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpPayNo1 As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpPayYear1 As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpPayMonth As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpPayDay As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		''' <summary>
		''' DateTime maps to SQL Server datetime, which rejects DateTime.MinValue, so an unset .NET
		''' date cannot be bound as it is. It also stores time in steps of about 3.33 ms, so
		''' 12:00:00.001 comes back as 12:00:00.000.
		''' </summary>
		Public Shared ReadOnly Property acpMarkDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		''' <summary>
		''' VarChar sends non-Unicode text, so characters outside the database code page can be lost
		''' or replaced on the way in. The code, unit and flag columns in this class use it.
		''' </summary>
		Public Shared ReadOnly Property acpTeaCode As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpMarkUnitNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpMarkUnitSubNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		''' <summary>
		''' NVarChar carries Unicode text, so the parameter itself can hold any character. The user,
		''' memo and name columns here use it.
		''' </summary>
		Public Shared ReadOnly Property acpMarkUserNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		''' <summary>
		''' Money holds a fixed-point amount with four decimal places, so 1234.5 is sent as
		''' 1234.5000 and digits past the fourth are not kept.
		''' </summary>
		Public Shared ReadOnly Property acpMoney As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Money
			End Get
		End Property
		Public Shared ReadOnly Property acpMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpGroupNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		''' <summary>
		''' The create and modify time columns follow the same datetime range and precision rules
		''' described at acpMarkDate.
		''' </summary>
		Public Shared ReadOnly Property acpCreateDTime As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpCreateUser As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpModifyDTime As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpModifyUser As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		''' <summary>
		''' The flag columns are typed as VarChar text rather than as a bit or a number, so a flag
		''' value is bound as a string.
		''' </summary>
		Public Shared ReadOnly Property acpPassFlag As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpPassDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpPassDTime As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpPassUser As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpPassMoney As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Money
			End Get
		End Property
		Public Shared ReadOnly Property acpPassMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		''' <summary>
		''' acpPassBat is SmallInt like the other numbers, so a batch number must fit within -32768
		''' to 32767.
		''' </summary>
		Public Shared ReadOnly Property acpPassBat As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acmDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpUserModifyDTime As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpReadyFlag As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpSubMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassFlag As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassDTime As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassUser As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassMoney As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Money
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		''' <summary>
		''' acpUnitPassMemo is VarChar while acpPassMemo is NVarChar, so Unicode-only characters
		''' pass through the acpPassMemo parameter but may not pass through this one.
		''' </summary>
		Public Shared ReadOnly Property acpUnitPassMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpBatchMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpPayKind As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		''' <summary>
		''' A payment count is bound as SmallInt, which caps it at 32767.
		''' </summary>
		Public Shared ReadOnly Property acpPayCnt As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpPayName As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		''' <summary>
		''' acpPayNoPrv shares acpPayNo's SmallInt type, so any value that fits acpPayNo also fits
		''' here without conversion.
		''' </summary>
		Public Shared ReadOnly Property acpPayNoPrv As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		''' <summary>
		''' acmNo1 is Int like acmNo, so any acmNo value fits here too.
		''' </summary>
		Public Shared ReadOnly Property acmNo1 As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Int
			End Get
		End Property
	End Class
End Namespace
