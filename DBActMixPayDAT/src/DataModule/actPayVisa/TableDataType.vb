' Maps each column of the actPayVisa record to a fixed System.Data.SqlDbType through shared
' read-only properties, one per column, so a SQL Server type can be looked up by property name
' without creating an instance. The getters take no input and keep no state, and each one returns
' the same enum member on every call. Most property names match the strings in the actPayVisa1
' column-name classes below, but the two sets are not identical, so a column added or retyped in
' one place needs checking against the other.
Namespace DataModule.actPayVisa
''' <summary>
''' All members are Shared, so callers write TableDataType.acmYear directly, and creating an
''' instance adds nothing.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' SmallInt is a 16-bit type that maps to Int16 in .NET, so any value passed under this type
    ''' must stay within -32768 to 32767.
    ''' </summary>
    Public Shared ReadOnly Property acmYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' acmNo is Int (32-bit, Int32), while acmNo1 and acmNo2 below are SmallInt. A value that fits
    ''' acmNo can overflow those narrower columns: 40000 is a valid Int but exceeds the SmallInt
    ''' maximum of 32767.
    ''' </summary>
    Public Shared ReadOnly Property acmNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmNo2() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvNo2() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' acmNoPrv follows acmNo and uses Int, not SmallInt like the numbered acmNo1 and acmNo2.
    ''' </summary>
    Public Shared ReadOnly Property acmNoPrv() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    ''' <summary>
    ''' VarChar holds non-Unicode text, unlike the NVarChar members such as acvMemo. No length is
    ''' given here, so any size limit has to come from the parameter or the table.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtSourceCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvAccKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBizCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' Money corresponds to Decimal in .NET and keeps four decimal places. acvMoney,
    ''' acvAdjustMoney, acvPassMoney and acvPassAdjustMoney share this type.
    ''' </summary>
    Public Shared ReadOnly Property acvVisaMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acvMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' acvDateMemo has a type here but no name in actPayVisa1.TableColName below, so it cannot be
    ''' paired with that list by name.
    ''' </summary>
    Public Shared ReadOnly Property acvDateMemo() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvMemo() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvFinalKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' SQL DateTime is precise only to about 3.33 ms, so a .NET DateTime sent with this type loses
    ''' finer fractions of a second. acvTranDTime, acvAccPayDate and acvWTranDTime behave the same
    ''' way.
    ''' </summary>
    Public Shared ReadOnly Property acvFinalDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acvAdjustMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acvTranID() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvTranBNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvTranDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    ''' <summary>
    ''' acvTranUser and acvWTranUser are NVarChar so that Unicode text in them is kept. The ID,
    ''' batch-number and exchange-number members beside them stay VarChar.
    ''' </summary>
    Public Shared ReadOnly Property acvTranUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvExchNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPassMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acvPassAdjustMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property inspect() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' FK_VisaNo and FK_DetailNo are Int. Like acvAccPayFlag, acvAccPayDate and acvNextYearFlag,
    ''' they have no matching string in actPayVisa1.TableColName.
    ''' </summary>
    Public Shared ReadOnly Property FK_VisaNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property FK_DetailNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtDepCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvAccPayFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvAccPayDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCateCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvCostKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranID() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranBNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvWExchNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKindSet() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvAutoTRFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvDesc() As SqlDbType
        Get
            Return SqlDbType.NVarChar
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
    ''' acpPayNoPrv is SmallInt to match acpPayNo, just as acmNoPrv follows acmNo as Int.
    ''' </summary>
    Public Shared ReadOnly Property acpPayNoPrv() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvNextYearFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acvMixPayGrpNo is SmallInt, so values above 32767 cannot be passed with this type.
    ''' </summary>
    Public Shared ReadOnly Property acvMixPayGrpNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
End Class
End Namespace
