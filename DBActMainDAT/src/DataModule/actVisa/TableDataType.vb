Namespace DataModule.actVisa
''' <summary>
''' Maps each column of the allocation table (actVisa) to the SqlDbType its parameters are built
''' with. Keep it in step with TableColName and with the column types in the database.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' Every property is Shared and returns a fixed SqlDbType, so callers read it from the class
    ''' without an instance, and changing a return value changes the type of every parameter built
    ''' for that column.
    ''' </summary>
    Public Shared ReadOnly Property acmYear As SqlDbType
        Get
            ' SmallInt holds -32,768 to 32,767, so a year such as 2024 fits, but a value outside
            ' that range cannot be carried by this type.
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As SqlDbType
        Get
            ' acmNo, acvNo and acmNoPrv all use Int, so a value copied between them needs no
            ' conversion.
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    ''' <summary>
    ''' acvBgtYear, acvBgtMonth and acvOutlayYear share the SmallInt range, and a month from 1 to 12
    ''' fits easily.
    ''' </summary>
    Public Shared ReadOnly Property acvBgtYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtMonth As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCode As SqlDbType
        Get
            ' VarChar carries non-Unicode text, and most code and flag columns here use it.
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtSourceCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvAccKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBizCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvMoney As SqlDbType
        Get
            ' Money has a fixed scale of four decimal places, so an amount such as 12.5 is kept
            ' exactly, while further digits do not fit that scale.
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acvMemo As SqlDbType
        Get
            ' acvMemo and acvDesc are the only NVarChar columns, which carry Unicode text where
            ' the VarChar ones do not.
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmNoPrv As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property inspect As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtDepCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPassAdjustMoney As SqlDbType
        Get
            ' acvMoney, acvPassAdjustMoney, acvPassMoney and acvPrePayMoney share the Money type,
            ' so amounts combined across them keep the same four-place scale.
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acvNextYearFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPassMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKindSet As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCateCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvCostKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvDesc As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCodePN As SqlDbType
        Get
            ' acvPlanCodePN and acvOutlayCodePN return the same VarChar type as acvPlanCode and
            ' acvOutlayCode.
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCodePN As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    ''' <summary>
    ''' acvGroupPay is VarChar, like the flag columns acvPrePayFlag and acvNextYearFlag.
    ''' </summary>
    Public Shared ReadOnly Property acvGroupPay As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

End Class
End Namespace
