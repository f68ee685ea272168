' Holds two serializable record shapes, actMain and actVisa, each a flat set of private backing
' fields exposed through public read/write properties with no logic in any getter or setter.
' Values go in and come out unchanged: nothing is validated, converted, defaulted or computed
' here, so any rule on ranges, formats or consistency between fields must be kept by the code that
' fills or reads these objects. Both classes carry Integer properties named acmYear and acmNo, but
' neither class holds a reference to the other, so any pairing of the two is done by callers. No
' call order is required; every property can be set or read at any time, in any sequence.
Option Strict Off
Option Explicit On

Namespace DataModels
''' <summary>
''' Serializable marks the class for runtime formatter serialization, which writes the private
''' fields by name rather than the properties, so renaming or retyping a field such as intAddAcmYear
''' stops older serialized data from reading back into it. No constructor is declared, so the
''' compiler's public parameterless one applies and every field starts at its type default. The
''' class overrides no Equals, so two instances with identical values still compare unequal.
''' Assigning an instance to another variable shares the same object rather than copying it.
''' </summary>
<Serializable()>
Public Class actMain

    ''' <summary>
    ''' Each field backs one property below, and the prefix matches the declared type (int for
    ''' Integer, str for String, dbl for Double). The property name drops that prefix and the Add
    ''' part, so acmYear reads and writes intAddAcmYear.
    ''' </summary>
    Private intAddAcmYear As Integer
    ''' <summary>
    ''' Integer fields left unset read back as 0, so an instance that was never assigned a number
    ''' cannot be told apart from one explicitly given 0.
    ''' </summary>
    Private intAddAcmNo As Integer
    ''' <summary>
    ''' String fields left unset read back as Nothing, not as an empty string, so callers that call
    ''' string methods on them must allow for Nothing.
    ''' </summary>
    Private strAddAcmKidNum As String
    Private intAddAcmMonth As Integer
    ''' <summary>
    ''' Day, month and year sit in separate Integer fields and are never combined or checked against
    ''' each other.
    ''' </summary>
    Private intAddAcmDay As Integer
    Private strAddAcmBgtKind As String
    ''' <summary>
    ''' The Bgt year, month and number fields are independent of acmYear, acmMonth and acmNo;
    ''' setting one never changes the other.
    ''' </summary>
    Private intAddAcmBgtYear As Integer
    Private intAddAcmBgtMonth As Integer
    Private intAddAcmBgtAcmNo As Integer
    Private strAddAcmBgtUnitNo As String
    Private strAddAcmBgtUnitSubNo As String
    Private strAddAcmWord As String
    Private strAddAcmWordNum As String
    ''' <summary>
    ''' Integer companion to the String in strAddAcmWordNum; nothing here keeps the two in step.
    ''' </summary>
    Private intAddAcmWordNumSubNo As Integer
    Private strAddAcmSourWordNum As String
    Private strAddAcmTopWordNum As String
    ''' <summary>
    ''' Date-like values here and in the DTime fields are plain String, so no parsing or format
    ''' check happens in this class. Sorting them as stored compares text, not dates.
    ''' </summary>
    Private strAddAcmMarkDate As String
    Private strAddAcmTeaCode As String
    Private strAddAcmMarkUnitNo As String
    Private strAddAcmMarkUnitSubNo As String
    Private strAddAcmMarkUserNo As String
    Private strAddAcmWorkUnitNo As String
    Private strAddAcmWorkUnitSubNo As String
    Private strAddAcmWorkUserNo As String
    Private strAddAcmWorkRankNo As String
    Private strAddAcmWorkLevelNo As String
    Private strAddAcmWorkLevelName As String
    Private strAddAcmWorkRankKind As String
    Private strAddAcmWorkLevelKind As String
    Private strAddAcmWorkMapNo As String
    ''' <summary>
    ''' Money amounts here and in the other dbl fields are Double, a binary floating type. A value
    ''' such as 0.1 is held only approximately, so a total built by adding several amounts can
    ''' differ from the decimal sum in the last digits.
    ''' </summary>
    Private dblAddAcmMoney As Double
    Private strAddAcmMemo As String
    Private strAddAcmSubMemo As String
    ''' <summary>
    ''' A count kept as Integer; negative values are accepted because the setter does no range
    ''' check.
    ''' </summary>
    Private intAddAcmBillCnt As Integer
    Private strAddAcmRepayKind As String
    Private dblAddAcmDtlMoney As Double
    Private strAddAcmProdLevelKind As String
    Private strAddAcmProdVisaKind As String
    Private strAddAcmProdKind As String
    Private strAddAcmPayName As String
    Private dblAddAcmPayReMoney As Double
    Private strAddAcmPayReMemo As String
    ''' <summary>
    ''' The create and modify fields are only stored; nothing in the class stamps them when a
    ''' property changes, so callers must set them.
    ''' </summary>
    Private strAddAcmCreateDTime As String
    Private strAddAcmCreateUser As String
    Private strAddAcmModifyDTime As String
    Private strAddAcmModifyUser As String
    ''' <summary>
    ''' Flag fields are String rather than Boolean, so any text is accepted and the class does not
    ''' restrict them to a fixed set of values.
    ''' </summary>
    Private strAddAcmPassFlag As String
    Private strAddAcmPassDate As String
    Private strAddAcmPassDTime As String
    Private strAddAcmPassUser As String
    Private strAddAcmFinalKind As String
    Private strAddAcmFinalDate As String
    Private strAddAcmSubsidyCode As String
    Private dblAddAcmPassMoney As Double
    Private strAddAcmPassMemo As String
    Private strAddAcmEmpNo As String
    Private strAddAcmAutoBidFlag As String
    Private strAddAcmDate As String
    ''' <summary>
    ''' The UnitPass fields form a second set parallel to the Pass fields, and the two sets are
    ''' stored and changed independently.
    ''' </summary>
    Private strAddAcmUnitPassFlag As String
    Private strAddAcmUnitPassDate As String
    Private strAddAcmUnitPassDTime As String
    Private strAddAcmUnitPassUser As String
    Private dblAddAcmUnitPassMoney As Double
    Private strAddAcmUnitPassMemo As String
    Private strAddAcmBgtKindSet As String
    ''' <summary>
    ''' The same name and type appear in actVisa, but the two are separate fields that never copy
    ''' each other.
    ''' </summary>
    Private strAddInspect As String
    Private intAddFK_VisaNo As Integer
    Private strAddAcmEtcPayment As String
    Private strAddAcmAutoPrePayFlag As String
    Private strAddAcmReadyFlag As String
    Private strAddAcmProdDepCode As String
    Private strAddAcmVisaKindCode As String
    Private strAddAcmProdMethodCode As String
    Private strAddAcmUserModifyDTime As String
    Private strAddAcmBaseItemsKindCode As String
    Private intAddAcmPayHour As Integer
    Private strAddAcmReturnDate As String
    Private strAddAcmPrePayDate As String
    Private strAddAcmRequireDepCode As String
    Private strAddAcmRequireUserName As String
    Private strAddAcmCateGrpFlag As String
    Private strAddAcmRequireDate As String
    Private strAddAcmSelfProdFlag As String
    Private strAddAcmReserveWordNum As String
    Private strAddAcmReserveFlag As String
    Private strAddAcmBatchMemo As String

    ''' <summary>
    ''' Option Strict is Off at the top of the file, so callers may assign other types to this
    ''' Integer property and VB converts them at run time. The Double 2024.5 stores 2024, because
    ''' halves round to even. The String "2024" stores 2024, Nothing stores 0, and a non-numeric
    ''' String throws InvalidCastException at the assignment.
    ''' </summary>
    Public Property acmYear() As Integer
        Get
            Return intAddAcmYear
        End Get
        Set(ByVal value As Integer)
            intAddAcmYear = value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted, including 0 and negative numbers. A Long above 2,147,483,647
    ''' assigned under Option Strict Off throws OverflowException during the implicit conversion,
    ''' before the setter runs.
    ''' </summary>
    Public Property acmNo() As Integer
        Get
            Return intAddAcmNo
        End Get
        Set(ByVal value As Integer)
            intAddAcmNo = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the same String reference the setter received. No trimming or case change
    ''' is applied, so leading spaces, trailing spaces and Nothing pass through unchanged.
    ''' </summary>
    Public Property acmKidNum() As String
        Get
            Return strAddAcmKidNum
        End Get
        Set(ByVal value As String)
            strAddAcmKidNum = value
        End Set
    End Property
    ''' <summary>
    ''' No range check applies: 0, 13 or -1 are all stored as given.
    ''' </summary>
    Public Property acmMonth() As Integer
        Get
            Return intAddAcmMonth
        End Get
        Set(ByVal value As Integer)
            intAddAcmMonth = value
        End Set
    End Property
    ''' <summary>
    ''' Because day, month and year are never combined, an impossible date such as month 2 with day
    ''' 30 is stored without complaint.
    ''' </summary>
    Public Property acmDay() As Integer
        Get
            Return intAddAcmDay
        End Get
        Set(ByVal value As Integer)
            intAddAcmDay = value
        End Set
    End Property
    ''' <summary>
    ''' Free text, compared against nothing in this class.
    ''' </summary>
    Public Property acmBgtKind() As String
        Get
            Return strAddAcmBgtKind
        End Get
        Set(ByVal value As String)
            strAddAcmBgtKind = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of acmYear, so any agreement between the two years is up to the caller.
    ''' </summary>
    Public Property acmBgtYear() As Integer
        Get
            Return intAddAcmBgtYear
        End Get
        Set(ByVal value As Integer)
            intAddAcmBgtYear = value
        End Set
    End Property
    Public Property acmBgtMonth() As Integer
        Get
            Return intAddAcmBgtMonth
        End Get
        Set(ByVal value As Integer)
            intAddAcmBgtMonth = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of acmNo; assigning either leaves the other untouched.
    ''' </summary>
    Public Property acmBgtAcmNo() As Integer
        Get
            Return intAddAcmBgtAcmNo
        End Get
        Set(ByVal value As Integer)
            intAddAcmBgtAcmNo = value
        End Set
    End Property
    Public Property acmBgtUnitNo() As String
        Get
            Return strAddAcmBgtUnitNo
        End Get
        Set(ByVal value As String)
            strAddAcmBgtUnitNo = value
        End Set
    End Property
    Public Property acmBgtUnitSubNo() As String
        Get
            Return strAddAcmBgtUnitSubNo
        End Get
        Set(ByVal value As String)
            strAddAcmBgtUnitSubNo = value
        End Set
    End Property
    Public Property acmWord() As String
        Get
            Return strAddAcmWord
        End Get
        Set(ByVal value As String)
            strAddAcmWord = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as String even though the name pairs it with the Integer acmWordNumSubNo. A
    ''' numeric-looking value such as "007" keeps its leading zeros here, which an Integer would
    ''' lose.
    ''' </summary>
    Public Property acmWordNum() As String
        Get
            Return strAddAcmWordNum
        End Get
        Set(ByVal value As String)
            strAddAcmWordNum = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 0 when never set; no link to acmWordNum is enforced.
    ''' </summary>
    Public Property acmWordNumSubNo() As Integer
        Get
            Return intAddAcmWordNumSubNo
        End Get
        Set(ByVal value As Integer)
            intAddAcmWordNumSubNo = value
        End Set
    End Property
    Public Property acmSourWordNum() As String
        Get
            Return strAddAcmSourWordNum
        End Get
        Set(ByVal value As String)
            strAddAcmSourWordNum = value
        End Set
    End Property
    Public Property acmTopWordNum() As String
        Get
            Return strAddAcmTopWordNum
        End Get
        Set(ByVal value As String)
            strAddAcmTopWordNum = value
        End Set
    End Property
    ''' <summary>
    ''' Under Option Strict Off, assigning a Date value here converts it to text using the current
    ''' culture's date format. The stored string therefore depends on the culture of the thread that
    ''' made the assignment.
    ''' </summary>
    Public Property acmMarkDate() As String
        Get
            Return strAddAcmMarkDate
        End Get
        Set(ByVal value As String)
            strAddAcmMarkDate = value
        End Set
    End Property
    Public Property acmTeaCode() As String
        Get
            Return strAddAcmTeaCode
        End Get
        Set(ByVal value As String)
            strAddAcmTeaCode = value
        End Set
    End Property
    Public Property acmMarkUnitNo() As String
        Get
            Return strAddAcmMarkUnitNo
        End Get
        Set(ByVal value As String)
            strAddAcmMarkUnitNo = value
        End Set
    End Property
    Public Property acmMarkUnitSubNo() As String
        Get
            Return strAddAcmMarkUnitSubNo
        End Get
        Set(ByVal value As String)
            strAddAcmMarkUnitSubNo = value
        End Set
    End Property
    Public Property acmMarkUserNo() As String
        Get
            Return strAddAcmMarkUserNo
        End Get
        Set(ByVal value As String)
            strAddAcmMarkUserNo = value
        End Set
    End Property
    Public Property acmWorkUnitNo() As String
        Get
            Return strAddAcmWorkUnitNo
        End Get
        Set(ByVal value As String)
            strAddAcmWorkUnitNo = value
        End Set
    End Property
    Public Property acmWorkUnitSubNo() As String
        Get
            Return strAddAcmWorkUnitSubNo
        End Get
        Set(ByVal value As String)
            strAddAcmWorkUnitSubNo = value
        End Set
    End Property
    Public Property acmWorkUserNo() As String
        Get
            Return strAddAcmWorkUserNo
        End Get
        Set(ByVal value As String)
            strAddAcmWorkUserNo = value
        End Set
    End Property
    Public Property acmWorkRankNo() As String
        Get
            Return strAddAcmWorkRankNo
        End Get
        Set(ByVal value As String)
            strAddAcmWorkRankNo = value
        End Set
    End Property
    Public Property acmWorkLevelNo() As String
        Get
            Return strAddAcmWorkLevelNo
        End Get
        Set(ByVal value As String)
            strAddAcmWorkLevelNo = value
        End Set
    End Property
    Public Property acmWorkLevelName() As String
        Get
            Return strAddAcmWorkLevelName
        End Get
        Set(ByVal value As String)
            strAddAcmWorkLevelName = value
        End Set
    End Property
    Public Property acmWorkRankKind() As String
        Get
            Return strAddAcmWorkRankKind
        End Get
        Set(ByVal value As String)
            strAddAcmWorkRankKind = value
        End Set
    End Property
    Public Property acmWorkLevelKind() As String
        Get
            Return strAddAcmWorkLevelKind
        End Get
        Set(ByVal value As String)
            strAddAcmWorkLevelKind = value
        End Set
    End Property
    Public Property acmWorkMapNo() As String
        Get
            Return strAddAcmWorkMapNo
        End Get
        Set(ByVal value As String)
            strAddAcmWorkMapNo = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a Decimal or a numeric String converts it to Double under Option Strict Off. A
    ''' non-numeric String throws InvalidCastException.
    ''' </summary>
    Public Property acmMoney() As Double
        Get
            Return dblAddAcmMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcmMoney = value
        End Set
    End Property
    Public Property acmMemo() As String
        Get
            Return strAddAcmMemo
        End Get
        Set(ByVal value As String)
            strAddAcmMemo = value
        End Set
    End Property
    Public Property acmSubMemo() As String
        Get
            Return strAddAcmSubMemo
        End Get
        Set(ByVal value As String)
            strAddAcmSubMemo = value
        End Set
    End Property
    Public Property acmBillCnt() As Integer
        Get
            Return intAddAcmBillCnt
        End Get
        Set(ByVal value As Integer)
            intAddAcmBillCnt = value
        End Set
    End Property
    Public Property acmRepayKind() As String
        Get
            Return strAddAcmRepayKind
        End Get
        Set(ByVal value As String)
            strAddAcmRepayKind = value
        End Set
    End Property
    ''' <summary>
    ''' No relation to acmMoney is enforced; nothing recomputes one amount from the other.
    ''' </summary>
    Public Property acmDtlMoney() As Double
        Get
            Return dblAddAcmDtlMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcmDtlMoney = value
        End Set
    End Property
    Public Property acmProdLevelKind() As String
        Get
            Return strAddAcmProdLevelKind
        End Get
        Set(ByVal value As String)
            strAddAcmProdLevelKind = value
        End Set
    End Property
    Public Property acmProdVisaKind() As String
        Get
            Return strAddAcmProdVisaKind
        End Get
        Set(ByVal value As String)
            strAddAcmProdVisaKind = value
        End Set
    End Property
    Public Property acmProdKind() As String
        Get
            Return strAddAcmProdKind
        End Get
        Set(ByVal value As String)
            strAddAcmProdKind = value
        End Set
    End Property
    Public Property acmPayName() As String
        Get
            Return strAddAcmPayName
        End Get
        Set(ByVal value As String)
            strAddAcmPayName = value
        End Set
    End Property
    ''' <summary>
    ''' Negative and zero values are stored as given; the setter applies no sign check.
    ''' </summary>
    Public Property acmPayReMoney() As Double
        Get
            Return dblAddAcmPayReMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcmPayReMoney = value
        End Set
    End Property
    Public Property acmPayReMemo() As String
        Get
            Return strAddAcmPayReMemo
        End Get
        Set(ByVal value As String)
            strAddAcmPayReMemo = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing in this class fills this value; it keeps whatever text the caller assigns, or
    ''' Nothing.
    ''' </summary>
    Public Property acmCreateDTime() As String
        Get
            Return strAddAcmCreateDTime
        End Get
        Set(ByVal value As String)
            strAddAcmCreateDTime = value
        End Set
    End Property
    Public Property acmCreateUser() As String
        Get
            Return strAddAcmCreateUser
        End Get
        Set(ByVal value As String)
            strAddAcmCreateUser = value
        End Set
    End Property
    ''' <summary>
    ''' Setting any other property does not touch this value, so modification tracking depends
    ''' entirely on callers.
    ''' </summary>
    Public Property acmModifyDTime() As String
        Get
            Return strAddAcmModifyDTime
        End Get
        Set(ByVal value As String)
            strAddAcmModifyDTime = value
        End Set
    End Property
    Public Property acmModifyUser() As String
        Get
            Return strAddAcmModifyUser
        End Get
        Set(ByVal value As String)
            strAddAcmModifyUser = value
        End Set
    End Property
    ''' <summary>
    ''' Any string, including Nothing, is kept. The class does not tie this flag to acmPassDate,
    ''' acmPassUser or acmPassMoney.
    ''' </summary>
    Public Property acmPassFlag() As String
        Get
            Return strAddAcmPassFlag
        End Get
        Set(ByVal value As String)
            strAddAcmPassFlag = value
        End Set
    End Property
    Public Property acmPassDate() As String
        Get
            Return strAddAcmPassDate
        End Get
        Set(ByVal value As String)
            strAddAcmPassDate = value
        End Set
    End Property
    Public Property acmPassDTime() As String
        Get
            Return strAddAcmPassDTime
        End Get
        Set(ByVal value As String)
            strAddAcmPassDTime = value
        End Set
    End Property
    Public Property acmPassUser() As String
        Get
            Return strAddAcmPassUser
        End Get
        Set(ByVal value As String)
            strAddAcmPassUser = value
        End Set
    End Property
    Public Property acmFinalKind() As String
        Get
            Return strAddAcmFinalKind
        End Get
        Set(ByVal value As String)
            strAddAcmFinalKind = value
        End Set
    End Property
    Public Property acmFinalDate() As String
        Get
            Return strAddAcmFinalDate
        End Get
        Set(ByVal value As String)
            strAddAcmFinalDate = value
        End Set
    End Property
    Public Property acmSubsidyCode() As String
        Get
            Return strAddAcmSubsidyCode
        End Get
        Set(ByVal value As String)
            strAddAcmSubsidyCode = value
        End Set
    End Property
    ''' <summary>
    ''' May hold a different value from acmMoney; no check compares the two.
    ''' </summary>
    Public Property acmPassMoney() As Double
        Get
            Return dblAddAcmPassMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcmPassMoney = value
        End Set
    End Property
    Public Property acmPassMemo() As String
        Get
            Return strAddAcmPassMemo
        End Get
        Set(ByVal value As String)
            strAddAcmPassMemo = value
        End Set
    End Property
    Public Property acmEmpNo() As String
        Get
            Return strAddAcmEmpNo
        End Get
        Set(ByVal value As String)
            strAddAcmEmpNo = value
        End Set
    End Property
    Public Property acmAutoBidFlag() As String
        Get
            Return strAddAcmAutoBidFlag
        End Get
        Set(ByVal value As String)
            strAddAcmAutoBidFlag = value
        End Set
    End Property
    Public Property acmDate() As String
        Get
            Return strAddAcmDate
        End Get
        Set(ByVal value As String)
            strAddAcmDate = value
        End Set
    End Property
    ''' <summary>
    ''' Changing this flag does not change acmPassFlag, and changing acmPassFlag does not change
    ''' this one.
    ''' </summary>
    Public Property acmUnitPassFlag() As String
        Get
            Return strAddAcmUnitPassFlag
        End Get
        Set(ByVal value As String)
            strAddAcmUnitPassFlag = value
        End Set
    End Property
    Public Property acmUnitPassDate() As String
        Get
            Return strAddAcmUnitPassDate
        End Get
        Set(ByVal value As String)
            strAddAcmUnitPassDate = value
        End Set
    End Property
    Public Property acmUnitPassDTime() As String
        Get
            Return strAddAcmUnitPassDTime
        End Get
        Set(ByVal value As String)
            strAddAcmUnitPassDTime = value
        End Set
    End Property
    Public Property acmUnitPassUser() As String
        Get
            Return strAddAcmUnitPassUser
        End Get
        Set(ByVal value As String)
            strAddAcmUnitPassUser = value
        End Set
    End Property
    ''' <summary>
    ''' Double like the other amounts, so the rounding caveat on dblAddAcmMoney applies here too.
    ''' </summary>
    Public Property acmUnitPassMoney() As Double
        Get
            Return dblAddAcmUnitPassMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcmUnitPassMoney = value
        End Set
    End Property
    Public Property acmUnitPassMemo() As String
        Get
            Return strAddAcmUnitPassMemo
        End Get
        Set(ByVal value As String)
            strAddAcmUnitPassMemo = value
        End Set
    End Property
    Public Property acmBgtKindSet() As String
        Get
            Return strAddAcmBgtKindSet
        End Get
        Set(ByVal value As String)
            strAddAcmBgtKindSet = value
        End Set
    End Property
    ''' <summary>
    ''' Lowercase name kept as it stands. It backs strAddInspect and behaves like every other String
    ''' property.
    ''' </summary>
    Public Property inspect() As String
        Get
            Return strAddInspect
        End Get
        Set(ByVal value As String)
            strAddInspect = value
        End Set
    End Property
    ''' <summary>
    ''' Stores a number only; the class does not check it against any other record, and it reads 0
    ''' when unset.
    ''' </summary>
    Public Property FK_VisaNo() As Integer
        Get
            Return intAddFK_VisaNo
        End Get
        Set(ByVal value As Integer)
            intAddFK_VisaNo = value
        End Set
    End Property
    Public Property acmEtcPayment() As String
        Get
            Return strAddAcmEtcPayment
        End Get
        Set(ByVal value As String)
            strAddAcmEtcPayment = value
        End Set
    End Property
    Public Property acmAutoPrePayFlag() As String
        Get
            Return strAddAcmAutoPrePayFlag
        End Get
        Set(ByVal value As String)
            strAddAcmAutoPrePayFlag = value
        End Set
    End Property
    Public Property acmReadyFlag() As String
        Get
            Return strAddAcmReadyFlag
        End Get
        Set(ByVal value As String)
            strAddAcmReadyFlag = value
        End Set
    End Property
    Public Property acmProdDepCode() As String
        Get
            Return strAddAcmProdDepCode
        End Get
        Set(ByVal value As String)
            strAddAcmProdDepCode = value
        End Set
    End Property
    Public Property acmVisaKindCode() As String
        Get
            Return strAddAcmVisaKindCode
        End Get
        Set(ByVal value As String)
            strAddAcmVisaKindCode = value
        End Set
    End Property
    Public Property acmProdMethodCode() As String
        Get
            Return strAddAcmProdMethodCode
        End Get
        Set(ByVal value As String)
            strAddAcmProdMethodCode = value
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from acmModifyDTime; setting one does not update the other.
    ''' </summary>
    Public Property acmUserModifyDTime() As String
        Get
            Return strAddAcmUserModifyDTime
        End Get
        Set(ByVal value As String)
            strAddAcmUserModifyDTime = value
        End Set
    End Property
    Public Property acmBaseItemsKindCode() As String
        Get
            Return strAddAcmBaseItemsKindCode
        End Get
        Set(ByVal value As String)
            strAddAcmBaseItemsKindCode = value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is stored; no range is applied.
    ''' </summary>
    Public Property acmPayHour() As Integer
        Get
            Return intAddAcmPayHour
        End Get
        Set(ByVal value As Integer)
            intAddAcmPayHour = value
        End Set
    End Property
    Public Property acmReturnDate() As String
        Get
            Return strAddAcmReturnDate
        End Get
        Set(ByVal value As String)
            strAddAcmReturnDate = value
        End Set
    End Property
    Public Property acmPrePayDate() As String
        Get
            Return strAddAcmPrePayDate
        End Get
        Set(ByVal value As String)
            strAddAcmPrePayDate = value
        End Set
    End Property
    Public Property acmRequireDepCode() As String
        Get
            Return strAddAcmRequireDepCode
        End Get
        Set(ByVal value As String)
            strAddAcmRequireDepCode = value
        End Set
    End Property
    Public Property acmRequireUserName() As String
        Get
            Return strAddAcmRequireUserName
        End Get
        Set(ByVal value As String)
            strAddAcmRequireUserName = value
        End Set
    End Property
    Public Property acmCateGrpFlag() As String
        Get
            Return strAddAcmCateGrpFlag
        End Get
        Set(ByVal value As String)
            strAddAcmCateGrpFlag = value
        End Set
    End Property
    Public Property acmRequireDate() As String
        Get
            Return strAddAcmRequireDate
        End Get
        Set(ByVal value As String)
            strAddAcmRequireDate = value
        End Set
    End Property
    ''' <summary>
    ''' String flag like the others; no fixed set of values is enforced.
    ''' </summary>
    Public Property acmSelfProdFlag() As String
        Get
            Return strAddAcmSelfProdFlag
        End Get
        Set(ByVal value As String)
            strAddAcmSelfProdFlag = value
        End Set
    End Property
    Public Property acmReserveWordNum() As String
        Get
            Return strAddAcmReserveWordNum
        End Get
        Set(ByVal value As String)
            strAddAcmReserveWordNum = value
        End Set
    End Property
    Public Property acmReserveFlag() As String
        Get
            Return strAddAcmReserveFlag
        End Get
        Set(ByVal value As String)
            strAddAcmReserveFlag = value
        End Set
    End Property
    ''' <summary>
    ''' Last property of actMain and, like the rest, a direct pass-through of its backing field.
    ''' </summary>
    Public Property acmBatchMemo() As String
        Get
            Return strAddAcmBatchMemo
        End Get
        Set(ByVal value As String)
            strAddAcmBatchMemo = value
        End Set
    End Property
End Class
''' <summary>
''' Follows the same pattern as actMain: serializable by its private field names, an implicit
''' parameterless constructor, and fields at type defaults until set. Its acmYear, acmNo and inspect
''' properties match actMain's names and types but live in this class's own fields, so changing one
''' object never changes the other.
''' </summary>
<Serializable()>
Public Class actVisa

    ''' <summary>
    ''' These two fields hold this record's own copy of the acmYear and acmNo values, assigned
    ''' independently of any actMain instance.
    ''' </summary>
    Private intAddAcmYear As Integer
    Private intAddAcmNo As Integer
    ''' <summary>
    ''' Integer defaulting to 0; no uniqueness among several actVisa instances is checked here.
    ''' </summary>
    Private intAddAcvNo As Integer
    Private intAddAcvBgtYear As Integer
    Private intAddAcvBgtMonth As Integer
    Private strAddAcvPlanCode As String
    Private intAddAcvOutlayYear As Integer
    Private strAddAcvOutlayCode As String
    Private strAddAcvBgtSourceCode As String
    Private strAddAcvAccKind As String
    Private strAddAcvBizCode As String
    Private strAddAcvPrePayFlag As String
    ''' <summary>
    ''' Double amount; the binary rounding caveat described for actMain's money fields holds here as
    ''' well.
    ''' </summary>
    Private dblAddAcvMoney As Double
    Private strAddAcvMemo As String
    ''' <summary>
    ''' A second Integer beside intAddAcmNo; neither is derived from the other.
    ''' </summary>
    Private intAddAcmNoPrv As Integer
    Private strAddInspect As String
    Private strAddAcvBgtDepCode As String
    ''' <summary>
    ''' Stored separately from dblAddAcvPassMoney and dblAddAcvMoney, and nothing here derives one
    ''' from the others.
    ''' </summary>
    Private dblAddAcvPassAdjustMoney As Double
    Private strAddAcvNextYearFlag As String
    Private dblAddAcvPassMoney As Double
    Private strAddAcvBgtKind As String
    Private strAddAcvBgtKindSet As String
    Private strAddAcvPlanCateCode As String
    Private strAddAcvCostKind As String
    Private strAddAcvDesc As String
    ''' <summary>
    ''' The PN strings are independent of strAddAcvPlanCode and strAddAcvOutlayCode; updating a code
    ''' does not update its PN counterpart.
    ''' </summary>
    Private strAddAcvPlanCodePN As String
    Private strAddAcvOutlayCodePN As String
    Private strAddAcvPrePayKind As String
    Private dblAddAcvPrePayMoney As Double
    Private strAddAcvGroupPay As String

    ''' <summary>
    ''' The same Option Strict Off conversion rules noted for actMain.acmYear apply, for example the
    ''' String "2024" stores 2024 and Nothing stores 0.
    ''' </summary>
    Public Property acmYear() As Integer
        Get
            Return intAddAcmYear
        End Get
        Set(ByVal value As Integer)
            intAddAcmYear = value
        End Set
    End Property
    Public Property acmNo() As Integer
        Get
            Return intAddAcmNo
        End Get
        Set(ByVal value As Integer)
            intAddAcmNo = value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer, including 0 or a repeated value, is accepted.
    ''' </summary>
    Public Property acvNo() As Integer
        Get
            Return intAddAcvNo
        End Get
        Set(ByVal value As Integer)
            intAddAcvNo = value
        End Set
    End Property
    Public Property acvBgtYear() As Integer
        Get
            Return intAddAcvBgtYear
        End Get
        Set(ByVal value As Integer)
            intAddAcvBgtYear = value
        End Set
    End Property
    Public Property acvBgtMonth() As Integer
        Get
            Return intAddAcvBgtMonth
        End Get
        Set(ByVal value As Integer)
            intAddAcvBgtMonth = value
        End Set
    End Property
    Public Property acvPlanCode() As String
        Get
            Return strAddAcvPlanCode
        End Get
        Set(ByVal value As String)
            strAddAcvPlanCode = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of acvBgtYear; the two years may differ.
    ''' </summary>
    Public Property acvOutlayYear() As Integer
        Get
            Return intAddAcvOutlayYear
        End Get
        Set(ByVal value As Integer)
            intAddAcvOutlayYear = value
        End Set
    End Property
    Public Property acvOutlayCode() As String
        Get
            Return strAddAcvOutlayCode
        End Get
        Set(ByVal value As String)
            strAddAcvOutlayCode = value
        End Set
    End Property
    Public Property acvBgtSourceCode() As String
        Get
            Return strAddAcvBgtSourceCode
        End Get
        Set(ByVal value As String)
            strAddAcvBgtSourceCode = value
        End Set
    End Property
    Public Property acvAccKind() As String
        Get
            Return strAddAcvAccKind
        End Get
        Set(ByVal value As String)
            strAddAcvAccKind = value
        End Set
    End Property
    Public Property acvBizCode() As String
        Get
            Return strAddAcvBizCode
        End Get
        Set(ByVal value As String)
            strAddAcvBizCode = value
        End Set
    End Property
    ''' <summary>
    ''' String flag with no fixed value set, and not tied to acvPrePayKind or acvPrePayMoney.
    ''' </summary>
    Public Property acvPrePayFlag() As String
        Get
            Return strAddAcvPrePayFlag
        End Get
        Set(ByVal value As String)
            strAddAcvPrePayFlag = value
        End Set
    End Property
    ''' <summary>
    ''' Stores whatever Double is assigned, including negatives; no total across several actVisa
    ''' records is kept here.
    ''' </summary>
    Public Property acvMoney() As Double
        Get
            Return dblAddAcvMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcvMoney = value
        End Set
    End Property
    Public Property acvMemo() As String
        Get
            Return strAddAcvMemo
        End Get
        Set(ByVal value As String)
            strAddAcvMemo = value
        End Set
    End Property
    ''' <summary>
    ''' Reads 0 when unset, the same as an explicit 0.
    ''' </summary>
    Public Property acmNoPrv() As Integer
        Get
            Return intAddAcmNoPrv
        End Get
        Set(ByVal value As Integer)
            intAddAcmNoPrv = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from actMain.inspect even though the name and type match.
    ''' </summary>
    Public Property inspect() As String
        Get
            Return strAddInspect
        End Get
        Set(ByVal value As String)
            strAddInspect = value
        End Set
    End Property
    Public Property acvBgtDepCode() As String
        Get
            Return strAddAcvBgtDepCode
        End Get
        Set(ByVal value As String)
            strAddAcvBgtDepCode = value
        End Set
    End Property
    ''' <summary>
    ''' Double accepts negative adjustments as readily as positive ones, and the setter does not
    ''' combine this value with acvPassMoney.
    ''' </summary>
    Public Property acvPassAdjustMoney() As Double
        Get
            Return dblAddAcvPassAdjustMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcvPassAdjustMoney = value
        End Set
    End Property
    Public Property acvNextYearFlag() As String
        Get
            Return strAddAcvNextYearFlag
        End Get
        Set(ByVal value As String)
            strAddAcvNextYearFlag = value
        End Set
    End Property
    Public Property acvPassMoney() As Double
        Get
            Return dblAddAcvPassMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcvPassMoney = value
        End Set
    End Property
    Public Property acvBgtKind() As String
        Get
            Return strAddAcvBgtKind
        End Get
        Set(ByVal value As String)
            strAddAcvBgtKind = value
        End Set
    End Property
    Public Property acvBgtKindSet() As String
        Get
            Return strAddAcvBgtKindSet
        End Get
        Set(ByVal value As String)
            strAddAcvBgtKindSet = value
        End Set
    End Property
    Public Property acvPlanCateCode() As String
        Get
            Return strAddAcvPlanCateCode
        End Get
        Set(ByVal value As String)
            strAddAcvPlanCateCode = value
        End Set
    End Property
    Public Property acvCostKind() As String
        Get
            Return strAddAcvCostKind
        End Get
        Set(ByVal value As String)
            strAddAcvCostKind = value
        End Set
    End Property
    Public Property acvDesc() As String
        Get
            Return strAddAcvDesc
        End Get
        Set(ByVal value As String)
            strAddAcvDesc = value
        End Set
    End Property
    ''' <summary>
    ''' Pass-through string, never computed from acvPlanCode.
    ''' </summary>
    Public Property acvPlanCodePN() As String
        Get
            Return strAddAcvPlanCodePN
        End Get
        Set(ByVal value As String)
            strAddAcvPlanCodePN = value
        End Set
    End Property
    Public Property acvOutlayCodePN() As String
        Get
            Return strAddAcvOutlayCodePN
        End Get
        Set(ByVal value As String)
            strAddAcvOutlayCodePN = value
        End Set
    End Property
    Public Property acvPrePayKind() As String
        Get
            Return strAddAcvPrePayKind
        End Get
        Set(ByVal value As String)
            strAddAcvPrePayKind = value
        End Set
    End Property
    ''' <summary>
    ''' Not checked against acvMoney; a prepay amount larger than the main amount is stored as
    ''' given.
    ''' </summary>
    Public Property acvPrePayMoney() As Double
        Get
            Return dblAddAcvPrePayMoney
        End Get
        Set(ByVal value As Double)
            dblAddAcvPrePayMoney = value
        End Set
    End Property
    ''' <summary>
    ''' Last property of actVisa. Like every other property in the file, it stores and returns its
    ''' field unchanged.
    ''' </summary>
    Public Property acvGroupPay() As String
        Get
            Return strAddAcvGroupPay
        End Get
        Set(ByVal value As String)
            strAddAcvGroupPay = value
        End Set
    End Property
End Class
End Namespace
