' Maps each column name of the actPayDtlTrl data module to a System.Data.SqlDbType value. Each
' name is a Shared ReadOnly property whose getter returns one fixed enum member. Nothing is stored
' and no instance is needed: a caller reads TableDataType.<name> whenever it needs the SQL Server
' type for a value of that name. Several property names match strings that
' DataModule.actPayTrl.TableColName returns, such as acmYear, acmNo and acpPayNoPrv. A changed
' type must still suit the column it names, or values may be truncated, rounded or rejected on
' their way to the server.
Namespace DataModule.actPayDtlTrl
''' <summary>
''' The class has only Shared members, so it is used by its name without New, and an instance would
''' add nothing.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' SmallInt is a 16-bit signed SQL Server integer, so only -32768 to 32767 fit. A four-digit
    ''' value fits, but 40000 fails when the parameter value is converted.
    ''' </summary>
    Public Shared ReadOnly Property acmYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' Int is 32-bit signed, from -2147483648 to 2147483647. Values that overflow the SmallInt
    ''' members still fit here.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acdNo As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' SqlDbType.DateTime is the older SQL Server datetime type, which keeps time only to about
    ''' 1/300 of a second. Milliseconds are rounded to steps ending in .000, .003 or .007, so a .NET
    ''' DateTime with .005 seconds does not come back unchanged.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlEDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    ''' <summary>
    ''' VarChar is non-Unicode, so characters outside the column's code page can be replaced on
    ''' storage. The NVarChar members below keep them.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlAM As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlPM As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' The start and end times are typed as text, not DateTime, so the server does no time
    ''' validation or time arithmetic on them, and whatever format is sent is kept as it is.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlSTime As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlETime As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' NVarChar is Unicode and stores two bytes per character, so a declared length counts
    ''' characters, not bytes.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlAddrS As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlAddrE As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlOrgName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlRankCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlArmyRankCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlEmpID As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acmTrlEmpName is NVarChar, while acmTrlEmpID and acmTrlEmpNo beside it are VarChar. Only
    ''' this one of the three keeps non-Unicode-page characters as sent.
    ''' </summary>
    Public Shared ReadOnly Property acmTrlEmpName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlEmpNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdHolidayFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdEmpBankAcc As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlAirFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlStayFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlThsrcFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' From here to acdTrlFOther the properties come in fixed groups: a VarChar ...CrnCode, a Money
    ''' ...CrnMoney, then a Money column with the bare group name. This first code property is
    ''' spelled acdTrlAirCrnCode, without the T that its two Money companions carry.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlAirCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' Money is SQL Server's fixed-point type with four decimal places, so 12.34567 is stored as
    ''' 12.3457. Its range is about plus or minus 922 trillion.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlTAirCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTAir As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTBoatsCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTBoatsCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTBoats As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTRailCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTRailCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTRail As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTCarCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTCarCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTCar As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlThsrcCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlThsrcCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlThsrc As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTrafficCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTrafficCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlTraffic As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlStayCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlStayCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlStay As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFMisceCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFMisceCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFMisce As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlAllowanceCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlAllowanceCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlAllowance As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' The LivingCost group is the only group with a fourth member: acdTrlLivingCostRate sits
    ''' between its CrnMoney and bare Money columns.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlLivingCostCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlLivingCostCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' This is the class's one Float, an 8-byte floating value that maps to a .NET Double. Unlike
    ''' the Money columns around it, a value such as 0.1 is held only approximately.
    ''' </summary>
    Public Shared ReadOnly Property acdTrlLivingCostRate As SqlDbType
        Get
            Return SqlDbType.Float
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlLivingCost As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFAgencyCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFAgencyCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFAgency As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFInsuranceCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFInsuranceCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFInsurance As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFAssignCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFAssignCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFAssign As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFEntertainCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFEntertainCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFEntertain As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFOtherCrnCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFOtherCrnMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFOther As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' acdTrlFmKind through acdTrlPayCnt are VarChar, so even digit-only content is sent and
    ''' compared as text, where "10" sorts before "9".
    ''' </summary>
    Public Shared ReadOnly Property acdTrlFmKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFmMeal As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlFmKm As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlPayCnt As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acdMoney and acdPassMoney use the same four-decimal Money type as the grouped amounts above.
    ''' </summary>
    Public Shared ReadOnly Property acdMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acdPassMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' acdMemo and acdTrlSubMemo are NVarChar, so free text in any script is kept.
    ''' </summary>
    Public Shared ReadOnly Property acdMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlSubMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acdTrlCloseFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acmNo is Int, but acmNo1, acvNo, acvNo1 and every acpPay... and acvSub... member are
    ''' SmallInt. A value such as 40000 fits acmNo yet overflows acmNo1.
    ''' </summary>
    Public Shared ReadOnly Property acmNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1 As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1 As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo1 As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo1 As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' Each ...Prv member has the same type as its counterpart without the suffix: acmNoPrv is Int
    ''' like acmNo, and acpPayNoPrv below is SmallInt like acpPayNo.
    ''' </summary>
    Public Shared ReadOnly Property acmNoPrv As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNoPrv As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
End Class
End Namespace
