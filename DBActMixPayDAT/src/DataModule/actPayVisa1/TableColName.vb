' Supplies the column names of the actPayVisa1 record as string-returning shared properties,
' grouped into four classes: key names with an "Old" prefix, identity names, primary-key names and
' the full column list. The identity and primary-key classes return the same twelve names, and
' those twelve are also the first twelve members declared in TableColName. Each getter returns a
' fixed literal with no computation or caching. Callers receive the string, not the property name,
' so renaming a property leaves its value unchanged, while editing a literal changes every use at
' once.
Namespace DataModule.actPayVisa1
''' <summary>
''' Each value is the matching TablePKColName string with "Old" put in front; for example, acvSubNo1
''' becomes OldacvSubNo1. This gives the earlier key value a name that cannot collide with the
''' current value of the same column. Keep these twelve entries in step with TablePKColName whenever
''' a key column is added or removed.
''' </summary>
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldacmYear() As String
        Get
            Return "OldacmYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo() As String
        Get
            Return "OldacmNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacpPayYear() As String
        Get
            Return "OldacpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldacpPayNo() As String
        Get
            Return "OldacpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvNo() As String
        Get
            Return "OldacvNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo1() As String
        Get
            Return "OldacmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvNo1() As String
        Get
            Return "OldacvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo2() As String
        Get
            Return "OldacmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvNo2() As String
        Get
            Return "OldacvNo2"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvSubNo() As String
        Get
            Return "OldacvSubNo"
        End Get
    End Property
    ''' <summary>
    ''' acpPayNo1 and acvSubNo1 are key names in all three key classes, yet actPayVisa.TableDataType
    ''' above has no property for either, so no SqlDbType for them can be found there.
    ''' </summary>
    Public Shared ReadOnly Property OldacpPayNo1() As String
        Get
            Return "OldacpPayNo1"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvSubNo1() As String
        Get
            Return "OldacvSubNo1"
        End Get
    End Property
End Class
''' <summary>
''' Returns the same twelve names, in the same order, as TablePKColName, so every name here is also
''' a key name. A change to either class needs the same change in the other to keep them equal.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property acmYear() As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo() As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear() As String
        Get
            Return "acpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo() As String
        Get
            Return "acpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo() As String
        Get
            Return "acvNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1() As String
        Get
            Return "acmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1() As String
        Get
            Return "acvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo2() As String
        Get
            Return "acmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo2() As String
        Get
            Return "acvNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo() As String
        Get
            Return "acvSubNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo1() As String
        Get
            Return "acpPayNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo1() As String
        Get
            Return "acvSubNo1"
        End Get
    End Property
End Class
''' <summary>
''' The twelve key names are the pairs acmYear/acmNo and acpPayYear/acpPayNo, followed by acvNo and
''' the numbered acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1 and acvSubNo1. They match the
''' first twelve members declared in TableColName exactly.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property acmYear() As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo() As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear() As String
        Get
            Return "acpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo() As String
        Get
            Return "acpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo() As String
        Get
            Return "acvNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1() As String
        Get
            Return "acmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1() As String
        Get
            Return "acvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo2() As String
        Get
            Return "acmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo2() As String
        Get
            Return "acvNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo() As String
        Get
            Return "acvSubNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo1() As String
        Get
            Return "acpPayNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo1() As String
        Get
            Return "acvSubNo1"
        End Get
    End Property
End Class
''' <summary>
''' Holds the full column list: the twelve key names, then the data columns. acvRePayNo, acvTranID1,
''' acvExchNo1, acvMemo1, acvWTranID1 and acvWExchNo1 have no entry in actPayVisa.TableDataType.
''' That class in turn has acvDateMemo, FK_VisaNo, FK_DetailNo, acvAccPayFlag, acvAccPayDate and
''' acvNextYearFlag, which do not appear here. The two classes therefore cannot be paired one-to-one
''' by name.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property acmYear() As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo() As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear() As String
        Get
            Return "acpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo() As String
        Get
            Return "acpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo() As String
        Get
            Return "acvNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1() As String
        Get
            Return "acmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1() As String
        Get
            Return "acvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo2() As String
        Get
            Return "acmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo2() As String
        Get
            Return "acvNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo() As String
        Get
            Return "acvSubNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo1() As String
        Get
            Return "acpPayNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo1() As String
        Get
            Return "acvSubNo1"
        End Get
    End Property
    ''' <summary>
    ''' The non-key columns start here. Each literal is returned verbatim with no mapping, so its
    ''' spelling is the only link to whatever consumes it.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCode() As String
        Get
            Return "acvPlanCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayYear() As String
        Get
            Return "acvOutlayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCode() As String
        Get
            Return "acvOutlayCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtSourceCode() As String
        Get
            Return "acvBgtSourceCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvAccKind() As String
        Get
            Return "acvAccKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvBizCode() As String
        Get
            Return "acvBizCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayFlag() As String
        Get
            Return "acvPrePayFlag"
        End Get
    End Property
    ''' <summary>
    ''' acvVisaMoney, acvMoney, acvAdjustMoney, acvPassMoney and acvPassAdjustMoney correspond to
    ''' Money (Decimal) in actPayVisa.TableDataType.
    ''' </summary>
    Public Shared ReadOnly Property acvVisaMoney() As String
        Get
            Return "acvVisaMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvMoney() As String
        Get
            Return "acvMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvMemo() As String
        Get
            Return "acvMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acvFinalKind() As String
        Get
            Return "acvFinalKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvFinalDate() As String
        Get
            Return "acvFinalDate"
        End Get
    End Property
    Public Shared ReadOnly Property acvAdjustMoney() As String
        Get
            Return "acvAdjustMoney"
        End Get
    End Property
    ''' <summary>
    ''' acvRePayNo appears only in this class and has no type in actPayVisa.TableDataType.
    ''' </summary>
    Public Shared ReadOnly Property acvRePayNo() As String
        Get
            Return "acvRePayNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranID() As String
        Get
            Return "acvTranID"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranBNo() As String
        Get
            Return "acvTranBNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranDTime() As String
        Get
            Return "acvTranDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranUser() As String
        Get
            Return "acvTranUser"
        End Get
    End Property
    Public Shared ReadOnly Property acvExchNo() As String
        Get
            Return "acvExchNo"
        End Get
    End Property
    ''' <summary>
    ''' acvTranID1 and acvExchNo1 repeat acvTranID and acvExchNo with a "1" suffix, as acvWTranID1
    ''' and acvWExchNo1 do for the W columns further down. They are separate strings, so a lookup by
    ''' one name never matches the other.
    ''' </summary>
    Public Shared ReadOnly Property acvTranID1() As String
        Get
            Return "acvTranID1"
        End Get
    End Property
    Public Shared ReadOnly Property acvExchNo1() As String
        Get
            Return "acvExchNo1"
        End Get
    End Property
    Public Shared ReadOnly Property inspect() As String
        Get
            Return "inspect"
        End Get
    End Property
    Public Shared ReadOnly Property acvPassAdjustMoney() As String
        Get
            Return "acvPassAdjustMoney"
        End Get
    End Property
    ''' <summary>
    ''' acmNoPrv is listed among the data columns, not in the key classes, even though acmNo is a
    ''' key. Its position differs from actPayVisa.TableDataType, which places it directly after
    ''' acvSubNo.
    ''' </summary>
    Public Shared ReadOnly Property acmNoPrv() As String
        Get
            Return "acmNoPrv"
        End Get
    End Property
    Public Shared ReadOnly Property acvPassMoney() As String
        Get
            Return "acvPassMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNoPrv() As String
        Get
            Return "acpPayNoPrv"
        End Get
    End Property
    ''' <summary>
    ''' acvMemo1 has no matching type entry, unlike acvMemo, which is NVarChar in
    ''' actPayVisa.TableDataType.
    ''' </summary>
    Public Shared ReadOnly Property acvMemo1() As String
        Get
            Return "acvMemo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtDepCode() As String
        Get
            Return "acvBgtDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvCostKind() As String
        Get
            Return "acvCostKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCateCode() As String
        Get
            Return "acvPlanCateCode"
        End Get
    End Property
    ''' <summary>
    ''' acvWTranID through acvWExchNo mirror acvTranID through acvExchNo with a "W" inserted.
    ''' actPayVisa.TableDataType gives each pair the same types in order: VarChar, VarChar,
    ''' DateTime, NVarChar, VarChar.
    ''' </summary>
    Public Shared ReadOnly Property acvWTranID() As String
        Get
            Return "acvWTranID"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranBNo() As String
        Get
            Return "acvWTranBNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranDTime() As String
        Get
            Return "acvWTranDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranUser() As String
        Get
            Return "acvWTranUser"
        End Get
    End Property
    Public Shared ReadOnly Property acvWExchNo() As String
        Get
            Return "acvWExchNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranID1() As String
        Get
            Return "acvWTranID1"
        End Get
    End Property
    Public Shared ReadOnly Property acvWExchNo1() As String
        Get
            Return "acvWExchNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKindSet() As String
        Get
            Return "acvBgtKindSet"
        End Get
    End Property
    Public Shared ReadOnly Property acvAutoTRFlag() As String
        Get
            Return "acvAutoTRFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acvDesc() As String
        Get
            Return "acvDesc"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCodePN() As String
        Get
            Return "acvPlanCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCodePN() As String
        Get
            Return "acvOutlayCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayKind() As String
        Get
            Return "acvPrePayKind"
        End Get
    End Property
    ''' <summary>
    ''' acvMixPayGrpNo is the last entry and maps to SmallInt in actPayVisa.TableDataType, so values
    ''' above 32767 cannot be stored under it.
    ''' </summary>
    Public Shared ReadOnly Property acvMixPayGrpNo() As String
        Get
            Return "acvMixPayGrpNo"
        End Get
    End Property
End Class
End Namespace
