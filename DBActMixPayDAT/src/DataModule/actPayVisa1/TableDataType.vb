Namespace DataModule.actPayVisa1
''' <summary>
''' SqlDbType of each column of actPayVisa1, used by TableDBParameter. The types follow actPayVisa's
''' TableDataType for the columns the two tables share.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' SqlDbType is written without its System.Data prefix, so this file compiles only while
    ''' System.Data is imported at project or file level. Each getter returns one fixed constant and
    ''' the class keeps no state, so the properties can be read in any order.
    ''' </summary>
    Public Shared ReadOnly Property acmYear() As SqlDbType
        Get
            ' SmallInt is signed 16-bit, so the year value must lie within -32768 to 32767.
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmNo() As SqlDbType
        Get
            ' acmNo is Int, a signed 32-bit type reaching 2,147,483,647.
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' acpPayNo is SmallInt, so a payment number above 32767 cannot be bound to it.
    ''' </summary>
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
    ''' <summary>
    ''' acmNo1 and acmNo2 are SmallInt while acmNo is Int, so a value bound to either must stay
    ''' within -32768 to 32767. For example, 40000 fits the acmNo type but not this one.
    ''' </summary>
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
    ''' <summary>
    ''' acvNo, acvNo1, acvNo2, acvSubNo and acvSubNo1 are all SmallInt, so each value must fit in 16
    ''' signed bits.
    ''' </summary>
    Public Shared ReadOnly Property acvSubNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo1() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo1() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' acvPlanCode, acvOutlayCode and the other code columns are bound as non-Unicode VarChar, so
    ''' characters outside the server code page may not survive the trip.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acvOutlayYear uses SmallInt like acmYear and acpPayYear, so the same 16-bit range applies.
    ''' </summary>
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
    ''' <summary>
    ''' The flag and kind columns are VarChar strings, so a flag is bound as text and not as a bit.
    ''' </summary>
    Public Shared ReadOnly Property acvPrePayFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' Money keeps only four decimal places, so an amount such as 100.12345 cannot be stored
    ''' exactly.
    ''' </summary>
    Public Shared ReadOnly Property acvVisaMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' acvMoney, acvAdjustMoney, acvPassMoney and acvPassAdjustMoney all use the same Money type,
    ''' so values moved between them need no change of scale.
    ''' </summary>
    Public Shared ReadOnly Property acvMoney() As SqlDbType
        Get
            Return SqlDbType.Money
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
    ''' DateTime sends SQL Server datetime, which rejects DateTime.MinValue and stores time in steps
    ''' of about 3.33 ms. An unset .NET date therefore cannot be bound as it is, and 08:15:00.001
    ''' reads back as 08:15:00.000.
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
    Public Shared ReadOnly Property acvRePayNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acvTranID, acvTranBNo, acvExchNo and their W and 1 variants are VarChar text, so a value
    ''' such as 00123 keeps its leading zeros.
    ''' </summary>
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
    ''' acvTranUser and acvWTranUser are NVarChar, so user names keep any Unicode characters in the
    ''' parameter.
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
    Public Shared ReadOnly Property acvTranID1() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvExchNo1() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' inspect is the only property here whose name lacks the acm, acp or acv prefix; it is still
    ''' bound as VarChar.
    ''' </summary>
    Public Shared ReadOnly Property inspect() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPassAdjustMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' acmNoPrv is Int like acmNo, so any acmNo value fits, while acpPayNoPrv is SmallInt like
    ''' acpPayNo.
    ''' </summary>
    Public Shared ReadOnly Property acmNoPrv() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acvPassMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNoPrv() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' acvMemo, acvMemo1 and acvDesc are NVarChar Unicode text, unlike the VarChar code columns.
    ''' </summary>
    Public Shared ReadOnly Property acvMemo1() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtDepCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvCostKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCateCode() As SqlDbType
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
    Public Shared ReadOnly Property acvWTranID1() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvWExchNo1() As SqlDbType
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
    Public Shared ReadOnly Property acvPrePayKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acvMixPayGrpNo is SmallInt, so its values must lie within -32768 to 32767; the type itself
    ''' accepts zero and negative values.
    ''' </summary>
    Public Shared ReadOnly Property acvMixPayGrpNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
End Class
End Namespace
