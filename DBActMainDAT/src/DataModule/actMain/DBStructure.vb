' Supplies fixed database metadata as shared read-only properties: in DataModule.actMain, the
' SqlDbType of each acm-prefixed column, and in DataModule.actVisa, column names as text, split
' into key, identity, old-key and full column lists. Nothing is stored and no instance is needed,
' because every getter returns a literal. The classes therefore hold no state and impose no call
' order. A caller reads a property wherever it needs a column's type or name, so a change made
' here reaches every caller that reads it.
Namespace DataModule.actMain
''' <summary>
''' Each property is named after a column and returns the SqlDbType for it. Only six types occur:
''' SmallInt, Int, VarChar, NVarChar, DateTime and Money. Because these are properties rather than
''' Const values, callers in other assemblies pick up a changed type without being recompiled.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' SmallInt is a 16-bit signed type covering -32768 to 32767. A four-digit year fits, but any
    ''' number above 32767 overflows when it is converted for this column.
    ''' </summary>
    Public Shared ReadOnly Property acmYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' Int is 32-bit, so numbers up to 2,147,483,647 fit. This is wider than the SmallInt used for
    ''' the year, so the two key parts have different limits.
    ''' </summary>
    Public Shared ReadOnly Property acmNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    ''' <summary>
    ''' VarChar holds non-Unicode text. Characters outside the database code page can be replaced
    ''' when stored, unlike the NVarChar columns in this class.
    ''' </summary>
    Public Shared ReadOnly Property acmKidNum As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' The type alone accepts 0 or 13 as a month, so nothing here limits the value to a calendar
    ''' range.
    ''' </summary>
    Public Shared ReadOnly Property acmMonth As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' acmDay likewise accepts any SmallInt; a value such as 31 in a 30-day month passes this
    ''' mapping unchanged.
    ''' </summary>
    Public Shared ReadOnly Property acmDay As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' These budget year and month columns reuse the SmallInt of acmYear and acmMonth, so values
    ''' can be copied between the pairs without narrowing.
    ''' </summary>
    Public Shared ReadOnly Property acmBgtYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtMonth As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' Int matches acmNo, so a value read as acmNo can be passed here with no risk of overflow.
    ''' </summary>
    Public Shared ReadOnly Property acmBgtAcmNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    ''' <summary>
    ''' Unit numbers are kept as text, so a value such as "007" keeps its leading zeros, where an
    ''' integer type would turn it into 7.
    ''' </summary>
    Public Shared ReadOnly Property acmBgtUnitNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtUnitSubNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' NVarChar stores Unicode, so text in any script survives here. The related acmWordNum and
    ''' acmSourWordNum columns are VarChar.
    ''' </summary>
    Public Shared ReadOnly Property acmWord As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWordNum As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' This sub-number is numeric while acmWordNum is text, so a caller must pass an integer here
    ''' even though its companion takes a string.
    ''' </summary>
    Public Shared ReadOnly Property acmWordNumSubNo As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmSourWordNum As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmTopWordNum As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' SQL Server datetime has a narrower range than .NET DateTime, so DateTime.MinValue cannot be
    ''' sent in such a parameter. It also rounds times to about one three-hundredth of a second, so
    ''' a time read back can differ by a few milliseconds.
    ''' </summary>
    Public Shared ReadOnly Property acmMarkDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmTeaCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmMarkUnitNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmMarkUnitSubNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' User columns here are NVarChar, while the matching unit-number columns beside them are
    ''' VarChar.
    ''' </summary>
    Public Shared ReadOnly Property acmMarkUserNo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkUnitNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkUnitSubNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkUserNo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Rank, level and map numbers are text, so they compare as strings: "10" sorts before "9".
    ''' </summary>
    Public Shared ReadOnly Property acmWorkRankNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkLevelNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkLevelName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkRankKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkLevelKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkMapNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' Money is fixed-point with four decimal places, so 12.34567 is stored as 12.3457 and whole
    ''' currency amounts keep their exact value.
    ''' </summary>
    Public Shared ReadOnly Property acmMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acmMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmSubMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' A SmallInt count caps this column at 32767.
    ''' </summary>
    Public Shared ReadOnly Property acmBillCnt As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmRepayKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acmDtlMoney shares the Money type of acmMoney, so sums of detail amounts keep the same
    ''' four-decimal scale.
    ''' </summary>
    Public Shared ReadOnly Property acmDtlMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acmProdLevelKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmProdVisaKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmProdKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmPayName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmPayReMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acmPayReMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Creation and modification are each described by a DateTime paired with an NVarChar user
    ''' column; the same pattern repeats for the pass and unit-pass columns.
    ''' </summary>
    Public Shared ReadOnly Property acmCreateDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmCreateUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmModifyDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmModifyUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Flag columns are VarChar text rather than a bit type, so their values are compared as
    ''' strings, not as True or False.
    ''' </summary>
    Public Shared ReadOnly Property acmPassFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmPassDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    ''' <summary>
    ''' acmPassDate and acmPassDTime both map to DateTime; the type does not make one date-only, so
    ''' any time part is whatever the caller supplies.
    ''' </summary>
    Public Shared ReadOnly Property acmPassDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmPassUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmFinalKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmFinalDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmSubsidyCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acmPassMoney uses Money like acmMoney, so both amounts can be compared without scale
    ''' conversion.
    ''' </summary>
    Public Shared ReadOnly Property acmPassMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acmPassMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmEmpNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmAutoBidFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassMemo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtKindSet As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' This name has no acm prefix and is used exactly as written; TableColName in
    ''' DataModule.actVisa also has an inspect entry.
    ''' </summary>
    Public Shared ReadOnly Property inspect As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' FK_VisaNo is a 32-bit Int, the same type as acmNo.
    ''' </summary>
    Public Shared ReadOnly Property FK_VisaNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acmEtcPayment As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmAutoPrePayFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmReadyFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmProdDepCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmVisaKindCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmProdMethodCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmUserModifyDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmBaseItemsKindCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' An hour count stored as SmallInt is capped at 32767.
    ''' </summary>
    Public Shared ReadOnly Property acmPayHour As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acmReturnDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmPrePayDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmRequireDepCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmRequireUserName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmCateGrpFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' acmRequireDate is a DateTime, so it is subject to the same range and rounding limits as
    ''' acmMarkDate.
    ''' </summary>
    Public Shared ReadOnly Property acmRequireDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmSelfProdFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmReserveWordNum As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmReserveFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acmBatchMemo As SqlDbType
        Get
            ' acmBatchMemo is NVarChar like acmMemo, so it keeps Unicode text.
            Return SqlDbType.NVarChar
        End Get
    End Property

End Class
End Namespace
Namespace DataModule.actVisa

''' <summary>
''' Each name is the key column name with "Old" in front, so these names stay distinct from those in
''' TablePKColName and both sets can sit together in one parameter collection without a clash.
''' </summary>
Public Class TablePKColNameOld
    ''' <summary>
    ''' Returns "OldacmYear", which pairs with acmYear in TablePKColName.
    ''' </summary>
    Public Shared ReadOnly Property OldacmYear As String
        Get
            Return "OldacmYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo As String
        Get
            Return "OldacmNo"
        End Get
    End Property
    ''' <summary>
    ''' Returns "OldacvNo", which pairs with acvNo; with the two entries above, every key column in
    ''' TablePKColName has a counterpart here.
    ''' </summary>
    Public Shared ReadOnly Property OldacvNo As String
        Get
            Return "OldacvNo"
        End Get
    End Property


End Class
''' <summary>
''' Lists the same three names with identical text as TablePKColName, so a caller gets the same
''' string from either class.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As String
        Get
            Return "acvNo"
        End Get
    End Property


End Class
''' <summary>
''' The three key columns are acmYear, acmNo and acvNo; the first two share their names with
''' properties of DataModule.actMain.TableDataType.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As String
        Get
            Return "acvNo"
        End Get
    End Property


End Class
''' <summary>
''' Every getter returns text equal to its own property name. The returned text, not the property
''' name, is what reaches SQL, so keep the two identical when renaming. The first three entries
''' repeat the key columns.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As String
        Get
            Return "acvNo"
        End Get
    End Property
    ''' <summary>
    ''' Columns from here on carry the acv prefix, except acmNoPrv and inspect.
    ''' </summary>
    Public Shared ReadOnly Property acvBgtYear As String
        Get
            Return "acvBgtYear"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtMonth As String
        Get
            Return "acvBgtMonth"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCode As String
        Get
            Return "acvPlanCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayYear As String
        Get
            Return "acvOutlayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCode As String
        Get
            Return "acvOutlayCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtSourceCode As String
        Get
            Return "acvBgtSourceCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvAccKind As String
        Get
            Return "acvAccKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvBizCode As String
        Get
            Return "acvBizCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayFlag As String
        Get
            Return "acvPrePayFlag"
        End Get
    End Property
    ''' <summary>
    ''' acvMoney, acvPassMoney, acvPassAdjustMoney and acvPrePayMoney each have a separate name
    ''' here; each amount is addressed by its own string.
    ''' </summary>
    Public Shared ReadOnly Property acvMoney As String
        Get
            Return "acvMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvMemo As String
        Get
            Return "acvMemo"
        End Get
    End Property
    ''' <summary>
    ''' One of only two names in this class without the acv prefix and outside the key, alongside
    ''' inspect.
    ''' </summary>
    Public Shared ReadOnly Property acmNoPrv As String
        Get
            Return "acmNoPrv"
        End Get
    End Property
    ''' <summary>
    ''' Same text as the inspect property in TableDataType, so both classes refer to a column by
    ''' this one spelling.
    ''' </summary>
    Public Shared ReadOnly Property inspect As String
        Get
            Return "inspect"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtDepCode As String
        Get
            Return "acvBgtDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvPassAdjustMoney As String
        Get
            Return "acvPassAdjustMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvNextYearFlag As String
        Get
            Return "acvNextYearFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acvPassMoney As String
        Get
            Return "acvPassMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKind As String
        Get
            Return "acvBgtKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKindSet As String
        Get
            Return "acvBgtKindSet"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCateCode As String
        Get
            Return "acvPlanCateCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvCostKind As String
        Get
            Return "acvCostKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvDesc As String
        Get
            Return "acvDesc"
        End Get
    End Property
    ''' <summary>
    ''' The PN names are separate columns from acvPlanCode and acvOutlayCode, so each needs its own
    ''' entry.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCodePN As String
        Get
            Return "acvPlanCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCodePN As String
        Get
            Return "acvOutlayCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayKind As String
        Get
            Return "acvPrePayKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayMoney As String
        Get
            Return "acvPrePayMoney"
        End Get
    End Property
    ''' <summary>
    ''' acvGroupPay is the last name in the list; a new column needs its own property, because
    ''' nothing here builds names dynamically.
    ''' </summary>
    Public Shared ReadOnly Property acvGroupPay As String
        Get
            Return "acvGroupPay"
        End Get
    End Property


End Class
End Namespace
