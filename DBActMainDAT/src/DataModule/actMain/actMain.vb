Namespace DataModule.actMain

''' <summary>
''' 資料表欄位名稱
''' </summary>
Public Class TablePKColNameOld

    ''' <summary>
    ''' These names are for the previous key values of a row, used next to the current ones. They
    ''' differ from the TablePKColName strings, "OldacmYear" against "acmYear". Keep them distinct,
    ''' or a collection keyed by name that holds both the current and the old key would get
    ''' duplicate entries.
    ''' </summary>
    Public Shared ReadOnly Property OldacmYear() As String
        Get
            ' The literal is "Old" joined to TablePKColName.acmYear: "Old" & "acmYear" gives
            ' "OldacmYear". Code that builds the old name by prefixing the current one agrees with
            ' this property only while both literals keep exactly this spelling.
            Return "OldacmYear"
        End Get
    End Property
    ''' <summary>
    ''' This must stay paired with OldacmYear. The key has two parts, and an old key missing either
    ''' one can't identify the row.
    ''' </summary>
    Public Shared ReadOnly Property OldacmNo() As String
        Get
            ' The same prefix rule holds here: "Old" & "acmNo" gives "OldacmNo". If either literal
            ' is edited alone, the prefixed form and this property stop matching.
            Return "OldacmNo"
        End Get
    End Property

End Class

''' <summary>
''' 資料表欄位名稱-identity
''' </summary>
Public Class TableIdentityColName

    ''' <summary>
    ''' These return exactly the same strings as TablePKColName. A change to a key column name has
    ''' to be made in this class, in TablePKColName and in TableColName together.
    ''' </summary>
    Public Shared ReadOnly Property acmYear() As String
        Get
            ' This text is identical to TablePKColName.acmYear, so a string received from either
            ' class can't show which class it came from. Whether a name is meant as an identity
            ' column or a key column depends only on which class the caller read.
            Return "acmYear"
        End Get
    End Property
    ''' <summary>
    ''' This identity class lists two names, one for each key column, in the same order as
    ''' TablePKColName.
    ''' </summary>
    Public Shared ReadOnly Property acmNo() As String
        Get
            Return "acmNo"
        End Get
    End Property

End Class
''' <summary>
''' 資料表欄位名稱-PrimaryKey
''' </summary>
Public Class TablePKColName

    ''' <summary>
    ''' The key has two columns. Code that builds a key from this class needs both names, because
    ''' acmNo is listed here only together with acmYear.
    ''' </summary>
    Public Shared ReadOnly Property acmYear() As String
        Get
            Return "acmYear"
        End Get
    End Property
    ''' <summary>
    ''' A case-insensitive Contains or EndsWith test for "acmNo" also matches "acmBgtAcmNo" in
    ''' TableColName, whose last five characters are "AcmNo". An exact, case-sensitive equality test
    ''' keeps the two apart.
    ''' </summary>
    Public Shared ReadOnly Property acmNo() As String
        Get
            Return "acmNo"
        End Get
    End Property
End Class
''' <summary>
''' 資料表欄位名稱
''' </summary>
Public Class TableColName
    ''' <summary>
    ''' Each property returns its own name as text. That text must match both the actMain property
    ''' of the same name and the table column. Visual Basic ignores case in identifiers, but these
    ''' strings are compared as written. For example, renaming the acmYear property does not change
    ''' the "acmYear" it returns, so both must be edited together.
    ''' </summary>
    Public Shared ReadOnly Property acmYear() As String
        Get
            ' The key columns also appear in this class with the same text, so a column list built
            ' from TableColName alone already includes both key columns.
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo() As String
        Get
            Return "acmNo"
        End Get
    End Property
    ''' <summary>
    ''' These are Get-only properties, not Const fields. Each access calls a getter that returns the
    ''' literal, so the values can't be used where Visual Basic needs a constant expression, such as
    ''' an attribute argument or a Const declaration.
    ''' </summary>
    Public Shared ReadOnly Property acmKidNum() As String
        Get
            Return "acmKidNum"
        End Get
    End Property
    ''' <summary>
    ''' acmMonth and acmDay have no entry in the key classes. Of these date-like names, only acmYear
    ''' belongs to the key.
    ''' </summary>
    Public Shared ReadOnly Property acmMonth() As String
        Get
            Return "acmMonth"
        End Get
    End Property
    Public Shared ReadOnly Property acmDay() As String
        Get
            Return "acmDay"
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtKind() As String
        Get
            Return "acmBgtKind"
        End Get
    End Property
    ''' <summary>
    ''' This name differs from acmYear only by the inserted "Bgt", and the same holds for
    ''' acmBgtMonth and acmMonth. The key uses acmYear, not this column.
    ''' </summary>
    Public Shared ReadOnly Property acmBgtYear() As String
        Get
            Return "acmBgtYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtMonth() As String
        Get
            Return "acmBgtMonth"
        End Get
    End Property
    ''' <summary>
    ''' An inner capital letter follows the "Bgt" part, "AcmNo" rather than "acmNo". Under a
    ''' case-sensitive comparison "acmBgtacmNo" does not match, so the text has to be copied
    ''' exactly.
    ''' </summary>
    Public Shared ReadOnly Property acmBgtAcmNo() As String
        Get
            Return "acmBgtAcmNo"
        End Get
    End Property
    ''' <summary>
    ''' The UnitNo and UnitSubNo pair repeats for the Bgt, Mark and Work columns. A Contains test
    ''' for "UnitNo" matches acmBgtUnitNo, acmMarkUnitNo and acmWorkUnitNo, but none of the SubNo
    ''' names, because "UnitSubNo" doesn't contain "UnitNo".
    ''' </summary>
    Public Shared ReadOnly Property acmBgtUnitNo() As String
        Get
            Return "acmBgtUnitNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmBgtUnitSubNo() As String
        Get
            Return "acmBgtUnitSubNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmWord() As String
        Get
            Return "acmWord"
        End Get
    End Property
    Public Shared ReadOnly Property acmWordNum() As String
        Get
            Return "acmWordNum"
        End Get
    End Property
    ''' <summary>
    ''' acmWordNum is a prefix of this name, so a StartsWith test for "acmWordNum" returns both
    ''' columns.
    ''' </summary>
    Public Shared ReadOnly Property acmWordNumSubNo() As String
        Get
            Return "acmWordNumSubNo"
        End Get
    End Property
    ''' <summary>
    ''' Four names end in "WordNum": acmWordNum, acmSourWordNum, acmTopWordNum and
    ''' acmReserveWordNum. A suffix test on "WordNum" therefore returns four columns, and
    ''' acmWordNumSubNo is not among them.
    ''' </summary>
    Public Shared ReadOnly Property acmSourWordNum() As String
        Get
            Return "acmSourWordNum"
        End Get
    End Property
    Public Shared ReadOnly Property acmTopWordNum() As String
        Get
            Return "acmTopWordNum"
        End Get
    End Property
    Public Shared ReadOnly Property acmMarkDate() As String
        Get
            Return "acmMarkDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmTeaCode() As String
        Get
            Return "acmTeaCode"
        End Get
    End Property
    Public Shared ReadOnly Property acmMarkUnitNo() As String
        Get
            Return "acmMarkUnitNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmMarkUnitSubNo() As String
        Get
            Return "acmMarkUnitSubNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmMarkUserNo() As String
        Get
            Return "acmMarkUserNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkUnitNo() As String
        Get
            Return "acmWorkUnitNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkUnitSubNo() As String
        Get
            Return "acmWorkUnitSubNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkUserNo() As String
        Get
            Return "acmWorkUserNo"
        End Get
    End Property
    ''' <summary>
    ''' acmWorkRankNo and acmWorkRankKind share the "acmWorkRank" stem, and acmWorkLevelNo,
    ''' acmWorkLevelName and acmWorkLevelKind share "acmWorkLevel". A prefix match on either stem
    ''' returns more than one column.
    ''' </summary>
    Public Shared ReadOnly Property acmWorkRankNo() As String
        Get
            Return "acmWorkRankNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkLevelNo() As String
        Get
            Return "acmWorkLevelNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkLevelName() As String
        Get
            Return "acmWorkLevelName"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkRankKind() As String
        Get
            Return "acmWorkRankKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkLevelKind() As String
        Get
            Return "acmWorkLevelKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmWorkMapNo() As String
        Get
            Return "acmWorkMapNo"
        End Get
    End Property
    ''' <summary>
    ''' Five names end in "Money": acmMoney, acmDtlMoney, acmPayReMoney, acmPassMoney and
    ''' acmUnitPassMoney. A suffix test on "Money" returns all five, while equality with "acmMoney"
    ''' returns only this one.
    ''' </summary>
    Public Shared ReadOnly Property acmMoney() As String
        Get
            Return "acmMoney"
        End Get
    End Property
    ''' <summary>
    ''' Six names end in "Memo": acmMemo, acmSubMemo, acmPayReMemo, acmPassMemo, acmUnitPassMemo and
    ''' acmBatchMemo, so the same care applies to suffix tests here.
    ''' </summary>
    Public Shared ReadOnly Property acmMemo() As String
        Get
            Return "acmMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acmSubMemo() As String
        Get
            Return "acmSubMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acmBillCnt() As String
        Get
            Return "acmBillCnt"
        End Get
    End Property
    Public Shared ReadOnly Property acmRepayKind() As String
        Get
            Return "acmRepayKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmDtlMoney() As String
        Get
            Return "acmDtlMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acmProdLevelKind() As String
        Get
            Return "acmProdLevelKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmProdVisaKind() As String
        Get
            Return "acmProdVisaKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmProdKind() As String
        Get
            Return "acmProdKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmPayName() As String
        Get
            Return "acmPayName"
        End Get
    End Property
    Public Shared ReadOnly Property acmPayReMoney() As String
        Get
            Return "acmPayReMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acmPayReMemo() As String
        Get
            Return "acmPayReMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acmCreateDTime() As String
        Get
            Return "acmCreateDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acmCreateUser() As String
        Get
            Return "acmCreateUser"
        End Get
    End Property
    ''' <summary>
    ''' A Contains test for "ModifyDTime" matches this column and acmUserModifyDTime further down.
    ''' Only an equality test separates them.
    ''' </summary>
    Public Shared ReadOnly Property acmModifyDTime() As String
        Get
            Return "acmModifyDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acmModifyUser() As String
        Get
            Return "acmModifyUser"
        End Get
    End Property
    Public Shared ReadOnly Property acmPassFlag() As String
        Get
            Return "acmPassFlag"
        End Get
    End Property
    ''' <summary>
    ''' acmPassDate and acmPassDTime share the first eight characters, "acmPassD", and differ only
    ''' in the rest, "ate" against "Time". They are separate columns, and a StartsWith test on
    ''' "acmPassD" returns both.
    ''' </summary>
    Public Shared ReadOnly Property acmPassDate() As String
        Get
            Return "acmPassDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmPassDTime() As String
        Get
            Return "acmPassDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acmPassUser() As String
        Get
            Return "acmPassUser"
        End Get
    End Property
    Public Shared ReadOnly Property acmFinalKind() As String
        Get
            Return "acmFinalKind"
        End Get
    End Property
    Public Shared ReadOnly Property acmFinalDate() As String
        Get
            Return "acmFinalDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmSubsidyCode() As String
        Get
            Return "acmSubsidyCode"
        End Get
    End Property
    Public Shared ReadOnly Property acmPassMoney() As String
        Get
            Return "acmPassMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acmPassMemo() As String
        Get
            Return "acmPassMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acmEmpNo() As String
        Get
            Return "acmEmpNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmAutoBidFlag() As String
        Get
            Return "acmAutoBidFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acmDate() As String
        Get
            Return "acmDate"
        End Get
    End Property
    ''' <summary>
    ''' The acmUnitPass names (Flag, Date, DTime, User, Money, Memo) repeat the six acmPass names
    ''' with "Unit" inserted. A Contains test for "PassFlag", for example, matches both acmPassFlag
    ''' and acmUnitPassFlag.
    ''' </summary>
    Public Shared ReadOnly Property acmUnitPassFlag() As String
        Get
            Return "acmUnitPassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassDate() As String
        Get
            Return "acmUnitPassDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassDTime() As String
        Get
            Return "acmUnitPassDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassUser() As String
        Get
            Return "acmUnitPassUser"
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassMoney() As String
        Get
            Return "acmUnitPassMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acmUnitPassMemo() As String
        Get
            Return "acmUnitPassMemo"
        End Get
    End Property
    ''' <summary>
    ''' acmBgtKind is a prefix of this name, so a StartsWith test for "acmBgtKind" returns both
    ''' columns.
    ''' </summary>
    Public Shared ReadOnly Property acmBgtKindSet() As String
        Get
            Return "acmBgtKindSet"
        End Get
    End Property
    ''' <summary>
    ''' "inspect" and "FK_VisaNo" don't follow the acm prefix used by the other columns. They still
    ''' have to match the actMain properties of the same name character for character.
    ''' </summary>
    Public Shared ReadOnly Property inspect() As String
        Get
            ' Because this name lacks the "acm" prefix, a filter that picks columns by that prefix
            ' leaves out inspect and FK_VisaNo.
            Return "inspect"
        End Get
    End Property
    Public Shared ReadOnly Property FK_VisaNo() As String
        Get
            ' This is the only name here with an underscore and with a capital first letter. Under
            ' a case-sensitive comparison "fk_VisaNo" or "FKVisaNo" does not match.
            Return "FK_VisaNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmEtcPayment() As String
        Get
            Return "acmEtcPayment"
        End Get
    End Property
    Public Shared ReadOnly Property acmAutoPrePayFlag() As String
        Get
            Return "acmAutoPrePayFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acmReadyFlag() As String
        Get
            Return "acmReadyFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acmProdDepCode() As String
        Get
            Return "acmProdDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acmVisaKindCode() As String
        Get
            Return "acmVisaKindCode"
        End Get
    End Property
    Public Shared ReadOnly Property acmProdMethodCode() As String
        Get
            Return "acmProdMethodCode"
        End Get
    End Property
    ''' <summary>
    ''' The text places "User" before "ModifyDTime", so it is not acmModifyDTime with a suffix
    ''' added. Neither name is a prefix of the other.
    ''' </summary>
    Public Shared ReadOnly Property acmUserModifyDTime() As String
        Get
            Return "acmUserModifyDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acmBaseItemsKindCode() As String
        Get
            Return "acmBaseItemsKindCode"
        End Get
    End Property
    Public Shared ReadOnly Property acmPayHour() As String
        Get
            Return "acmPayHour"
        End Get
    End Property
    Public Shared ReadOnly Property acmReturnDate() As String
        Get
            Return "acmReturnDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmPrePayDate() As String
        Get
            Return "acmPrePayDate"
        End Get
    End Property
    ''' <summary>
    ''' acmRequireDepCode, acmRequireUserName and acmRequireDate share the "acmRequire" stem. A
    ''' StartsWith test on it returns three columns.
    ''' </summary>
    Public Shared ReadOnly Property acmRequireDepCode() As String
        Get
            Return "acmRequireDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acmRequireUserName() As String
        Get
            Return "acmRequireUserName"
        End Get
    End Property
    Public Shared ReadOnly Property acmCateGrpFlag() As String
        Get
            Return "acmCateGrpFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acmRequireDate() As String
        Get
            Return "acmRequireDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmSelfProdFlag() As String
        Get
            Return "acmSelfProdFlag"
        End Get
    End Property
    ''' <summary>
    ''' acmReserveWordNum and acmReserveFlag share the "acmReserve" stem, and acmReserveWordNum also
    ''' ends in "WordNum", so it is caught by either kind of partial match.
    ''' </summary>
    Public Shared ReadOnly Property acmReserveWordNum() As String
        Get
            Return "acmReserveWordNum"
        End Get
    End Property
    Public Shared ReadOnly Property acmReserveFlag() As String
        Get
            Return "acmReserveFlag"
        End Get
    End Property
    ''' <summary>
    ''' This class lists one name for every actMain property. A property added to actMain needs a
    ''' matching entry here, with the same text, wherever column names are looked up through this
    ''' class.
    ''' </summary>
    Public Shared ReadOnly Property acmBatchMemo() As String
        Get
            ' With this entry, the memo names are complete at six. None of the names in this class
            ' repeats, so each string identifies one column under equality.
            Return "acmBatchMemo"
        End Get
    End Property
End Class

End Namespace
