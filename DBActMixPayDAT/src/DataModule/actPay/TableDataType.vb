' Maps each named column of the pay records to a fixed System.Data.SqlDbType, exposed as Shared
' ReadOnly properties so callers read values such as TableDataType.acpMoney without creating an
' instance. Every getter returns a constant enum value and holds no state, so reads can happen in
' any order and from any thread. For the columns both classes list, the property names match the
' strings in actPay1.TableDBColName, so a column name and its SQL type can be looked up under the
' same identifier. Some names exist in only one of the two classes, such as acpPayNo1 in
' TableDBColName or acpBgtUnitNo here.
Namespace DataModule.actPay
	''' <summary>
	''' The values are hard-coded, so a change to a column's SQL type takes effect for callers only
	''' after the matching property here is edited.
	''' </summary>
	Public Class TableDataType
		''' <summary>
		''' SmallInt holds -32768 to 32767, which is enough for any four-digit year; a larger value
		''' fails when the parameter value is converted.
		''' </summary>
		Public Shared ReadOnly Property acmYear As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		''' <summary>
		''' Int is 32-bit, so acmNo can reach 2147483647, unlike the SmallInt pay numbers below.
		''' </summary>
		Public Shared ReadOnly Property acmNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Int
			End Get
		End Property
		Public Shared ReadOnly Property acpPayYear As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		''' <summary>
		''' acpPayNo is SmallInt, so a pay number of 40000 exceeds the 32767 limit and cannot be
		''' bound; the same limit applies to acpPayNo_Old and acpPayNoPrv.
		''' </summary>
		Public Shared ReadOnly Property acpPayNo As System.Data.SqlDbType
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
		''' VarChar binds text as non-Unicode in the column's code page, so characters outside that
		''' page may be altered, whereas NVarChar entries such as acpMarkUserNo keep Unicode text.
		''' </summary>
		Public Shared ReadOnly Property acpPayKind As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpBgtUnitNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		''' <summary>
		''' SQL datetime stores time in steps of about 1/300 second, and its range starts well after
		''' DateTime.MinValue, so an unset .NET date cannot be stored; every DateTime entry in this
		''' class shares these limits.
		''' </summary>
		Public Shared ReadOnly Property acpMarkDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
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
		Public Shared ReadOnly Property acpMarkUserNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		''' <summary>
		''' Money keeps four decimal places, so 12.34567 is stored as 12.3457; the same rounding
		''' applies to acpDtlMoney, acpPassMoney and acpUnitPassMoney.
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
		Public Shared ReadOnly Property acpDtlMoney As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Money
			End Get
		End Property
		Public Shared ReadOnly Property acpPayCnt As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpProdVisaKind As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpGroupNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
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
		Public Shared ReadOnly Property acpPassMoney As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Money
			End Get
		End Property
		Public Shared ReadOnly Property acpPassBat As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpPassMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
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
		''' <summary>
		''' Float is an 8-byte binary floating value matching .NET Double, unlike the Money entries,
		''' so a price such as 0.1 is held as the nearest binary value rather than exactly.
		''' </summary>
		Public Shared ReadOnly Property acpBasePrice As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Float
			End Get
		End Property
		''' <summary>
		''' acmNo1 is Int like acmNo, so values copied between the two keep the same range.
		''' </summary>
		Public Shared ReadOnly Property acmNo1 As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Int
			End Get
		End Property
		Public Shared ReadOnly Property acpPayName As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acmDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassFlag As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpUnitPassDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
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
		Public Shared ReadOnly Property acpUnitPassMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property FK_VisaNo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.Int
			End Get
		End Property
		Public Shared ReadOnly Property acpAutoPrePayFlag As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpEtcPayment As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpSubMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.NVarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpReadyFlag As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpUserModifyDTime As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		''' <summary>
		''' acpPayHour is SmallInt like the month and day entries, so each part of the pay time is a
		''' separate small number rather than part of a DateTime value.
		''' </summary>
		Public Shared ReadOnly Property acpPayHour As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpReturnDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpPrePayDate As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.DateTime
			End Get
		End Property
		Public Shared ReadOnly Property acpEtcPayWordNum As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpPayNo_Old As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
		Public Shared ReadOnly Property acpBatchMemo As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.VarChar
			End Get
		End Property
		Public Shared ReadOnly Property acpPayNoPrv As System.Data.SqlDbType
			Get
				Return System.Data.SqlDbType.SmallInt
			End Get
		End Property
	End Class
End Namespace
