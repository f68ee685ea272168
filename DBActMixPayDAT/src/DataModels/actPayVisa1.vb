' Holds one record as a serializable set of values. Each private field is read and written only by
' its own public property, and that property just copies the value in or out, with no checks,
' defaults or derived results. Nothing ties one field to another, so callers may set properties in
' any order and must fill whatever combination they need. Until assigned, Integer and Double
' members read 0 and String members read Nothing. The properties acmYear, acmNo, acpPayYear,
' acpPayNo, acmNo1 and acpPayNoPrv have the same names as strings returned by the column-name
' classes in TableColName.vb.
Option Strict Off
Option Explicit On

Namespace DataModels
''' <summary>
''' The Serializable attribute lets the runtime's binary serializer copy the object through its
''' private fields, not its properties. Renaming, retyping or removing a field below therefore
''' changes what a serialized copy contains, and can stop copies written earlier from being read
''' back.
''' </summary>
<Serializable()> Public Class actPayVisa1


    ''' <summary>
    ''' Integer fields start at 0, so reading a property cannot tell an unset value from an explicit
    ''' 0. With Option Strict Off, a line such as acmYear = "12" compiles and is converted when it
    ''' runs. A non-numeric string instead throws InvalidCastException at that assignment.
    ''' </summary>
    Private intAddAcmYear As Integer
    Private intAddAcmNo As Integer
    Private intAddAcpPayYear As Integer
    Private intAddAcpPayNo As Integer
    Private intAddAcvNo As Integer
    ''' <summary>
    ''' Fields ending in 1, 2 or Prv are separate slots beside the unsuffixed ones. The class never
    ''' copies between them, so setting acmNo leaves acmNo1, acmNo2 and acmNoPrv unchanged.
    ''' </summary>
    Private intAddAcmNo1 As Integer
    Private intAddAcvNo1 As Integer
    Private intAddAcmNo2 As Integer
    Private intAddAcvNo2 As Integer
    Private intAddAcvSubNo As Integer
    Private intAddAcpPayNo1 As Integer
    Private intAddAcvSubNo1 As Integer
    ''' <summary>
    ''' String fields start as Nothing, not as an empty string. In VB, Nothing = "" compares True,
    ''' but calling a member such as Length on an unset value throws NullReferenceException.
    ''' </summary>
    Private strAddAcvPlanCode As String
    Private intAddAcvOutlayYear As Integer
    Private strAddAcvOutlayCode As String
    Private strAddAcvBgtSourceCode As String
    Private strAddAcvAccKind As String
    Private strAddAcvBizCode As String
    Private strAddAcvPrePayFlag As String
    ''' <summary>
    ''' Double fields accept any value, including negatives, NaN and infinity. No property rounds or
    ''' limits them. The money fields further down are stored independently of this one, and no sum
    ''' or difference between them is kept.
    ''' </summary>
    Private dblAddAcvVisaMoney As Double
    Private dblAddAcvMoney As Double
    Private strAddAcvMemo As String
    Private strAddAcvFinalKind As String
    ''' <summary>
    ''' Dates and date-times are kept as String, so no format is checked. Whatever text is assigned
    ''' here, or to the Tran and WTran date-time fields, is returned unchanged.
    ''' </summary>
    Private strAddAcvFinalDate As String
    Private dblAddAcvAdjustMoney As Double
    Private strAddAcvRePayNo As String
    Private strAddAcvTranID As String
    Private strAddAcvTranBNo As String
    Private strAddAcvTranDTime As String
    Private strAddAcvTranUser As String
    Private strAddAcvExchNo As String
    Private strAddAcvTranID1 As String
    Private strAddAcvExchNo1 As String
    ''' <summary>
    ''' Backs the property inspect, the only property here without an acv, acm or acp prefix. It
    ''' follows the same plain get/set pattern.
    ''' </summary>
    Private strAddInspect As String
    Private dblAddAcvPassAdjustMoney As Double
    ''' <summary>
    ''' Integer slot placed among String and Double fields; its property is acmNoPrv.
    ''' </summary>
    Private intAddAcmNoPrv As Integer
    Private dblAddAcvPassMoney As Double
    Private intAddAcpPayNoPrv As Integer
    Private strAddAcvMemo1 As String
    Private strAddAcvBgtDepCode As String
    Private strAddAcvCostKind As String
    Private strAddAcvPlanCateCode As String
    ''' <summary>
    ''' The acvW fields mirror the names acvTranID through acvExchNo1. They are stored separately
    ''' and are never filled from that first set.
    ''' </summary>
    Private strAddAcvWTranID As String
    Private strAddAcvWTranBNo As String
    Private strAddAcvWTranDTime As String
    Private strAddAcvWTranUser As String
    Private strAddAcvWExchNo As String
    Private strAddAcvWTranID1 As String
    Private strAddAcvWExchNo1 As String
    Private strAddAcvBgtKindSet As String
    Private strAddAcvAutoTRFlag As String
    Private strAddAcvDesc As String
    ''' <summary>
    ''' The PN fields sit apart from acvPlanCode and acvOutlayCode, and assigning one does not alter
    ''' the other.
    ''' </summary>
    Private strAddAcvPlanCodePN As String
    Private strAddAcvOutlayCodePN As String
    Private strAddAcvPrePayKind As String
    Private intAddAcvMixPayGrpNo As Integer

    ''' <summary>
    ''' Every property below has this shape: Get returns its field, and Set stores Value unchecked.
    ''' A negative number, zero or Nothing is kept as given and read back unchanged.
    ''' </summary>
    Public Property acmYear() As Integer
        Get
            Return intAddAcmYear
        End Get
        Set(ByVal Value As Integer)
            intAddAcmYear = Value
        End Set
    End Property

    Public Property acmNo() As Integer
        Get
            Return intAddAcmNo
        End Get
        Set(ByVal Value As Integer)
            intAddAcmNo = Value
        End Set
    End Property

    Public Property acpPayYear() As Integer
        Get
            Return intAddAcpPayYear
        End Get
        Set(ByVal Value As Integer)
            intAddAcpPayYear = Value
        End Set
    End Property

    Public Property acpPayNo() As Integer
        Get
            Return intAddAcpPayNo
        End Get
        Set(ByVal Value As Integer)
            intAddAcpPayNo = Value
        End Set
    End Property

    Public Property acvNo() As Integer
        Get
            Return intAddAcvNo
        End Get
        Set(ByVal Value As Integer)
            intAddAcvNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of acmNo; see the note on suffixed fields.
    ''' </summary>
    Public Property acmNo1() As Integer
        Get
            Return intAddAcmNo1
        End Get
        Set(ByVal Value As Integer)
            intAddAcmNo1 = Value
        End Set
    End Property

    Public Property acvNo1() As Integer
        Get
            Return intAddAcvNo1
        End Get
        Set(ByVal Value As Integer)
            intAddAcvNo1 = Value
        End Set
    End Property

    Public Property acmNo2() As Integer
        Get
            Return intAddAcmNo2
        End Get
        Set(ByVal Value As Integer)
            intAddAcmNo2 = Value
        End Set
    End Property

    Public Property acvNo2() As Integer
        Get
            Return intAddAcvNo2
        End Get
        Set(ByVal Value As Integer)
            intAddAcvNo2 = Value
        End Set
    End Property

    Public Property acvSubNo() As Integer
        Get
            Return intAddAcvSubNo
        End Get
        Set(ByVal Value As Integer)
            intAddAcvSubNo = Value
        End Set
    End Property

    Public Property acpPayNo1() As Integer
        Get
            Return intAddAcpPayNo1
        End Get
        Set(ByVal Value As Integer)
            intAddAcpPayNo1 = Value
        End Set
    End Property

    Public Property acvSubNo1() As Integer
        Get
            Return intAddAcvSubNo1
        End Get
        Set(ByVal Value As Integer)
            intAddAcvSubNo1 = Value
        End Set
    End Property

    Public Property acvPlanCode() As String
        Get
            Return strAddAcvPlanCode
        End Get
        Set(ByVal Value As String)
            strAddAcvPlanCode = Value
        End Set
    End Property

    ''' <summary>
    ''' An Integer, although its neighbours are Strings. A string assigned here is converted as
    ''' described for the Integer fields, or throws if it is not numeric.
    ''' </summary>
    Public Property acvOutlayYear() As Integer
        Get
            Return intAddAcvOutlayYear
        End Get
        Set(ByVal Value As Integer)
            intAddAcvOutlayYear = Value
        End Set
    End Property

    Public Property acvOutlayCode() As String
        Get
            Return strAddAcvOutlayCode
        End Get
        Set(ByVal Value As String)
            strAddAcvOutlayCode = Value
        End Set
    End Property

    Public Property acvBgtSourceCode() As String
        Get
            Return strAddAcvBgtSourceCode
        End Get
        Set(ByVal Value As String)
            strAddAcvBgtSourceCode = Value
        End Set
    End Property

    Public Property acvAccKind() As String
        Get
            Return strAddAcvAccKind
        End Get
        Set(ByVal Value As String)
            strAddAcvAccKind = Value
        End Set
    End Property

    Public Property acvBizCode() As String
        Get
            Return strAddAcvBizCode
        End Get
        Set(ByVal Value As String)
            strAddAcvBizCode = Value
        End Set
    End Property

    Public Property acvPrePayFlag() As String
        Get
            Return strAddAcvPrePayFlag
        End Get
        Set(ByVal Value As String)
            strAddAcvPrePayFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not change acvMoney, acvAdjustMoney, acvPassMoney or acvPassAdjustMoney.
    ''' Any relation between them must be kept by the caller.
    ''' </summary>
    Public Property acvVisaMoney() As Double
        Get
            Return dblAddAcvVisaMoney
        End Get
        Set(ByVal Value As Double)
            dblAddAcvVisaMoney = Value
        End Set
    End Property

    Public Property acvMoney() As Double
        Get
            Return dblAddAcvMoney
        End Get
        Set(ByVal Value As Double)
            dblAddAcvMoney = Value
        End Set
    End Property

    Public Property acvMemo() As String
        Get
            Return strAddAcvMemo
        End Get
        Set(ByVal Value As String)
            strAddAcvMemo = Value
        End Set
    End Property

    Public Property acvFinalKind() As String
        Get
            Return strAddAcvFinalKind
        End Get
        Set(ByVal Value As String)
            strAddAcvFinalKind = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns exactly the text stored, so callers that need a date must parse it themselves and
    ''' handle Nothing.
    ''' </summary>
    Public Property acvFinalDate() As String
        Get
            Return strAddAcvFinalDate
        End Get
        Set(ByVal Value As String)
            strAddAcvFinalDate = Value
        End Set
    End Property

    Public Property acvAdjustMoney() As Double
        Get
            Return dblAddAcvAdjustMoney
        End Get
        Set(ByVal Value As Double)
            dblAddAcvAdjustMoney = Value
        End Set
    End Property

    Public Property acvRePayNo() As String
        Get
            Return strAddAcvRePayNo
        End Get
        Set(ByVal Value As String)
            strAddAcvRePayNo = Value
        End Set
    End Property

    Public Property acvTranID() As String
        Get
            Return strAddAcvTranID
        End Get
        Set(ByVal Value As String)
            strAddAcvTranID = Value
        End Set
    End Property

    Public Property acvTranBNo() As String
        Get
            Return strAddAcvTranBNo
        End Get
        Set(ByVal Value As String)
            strAddAcvTranBNo = Value
        End Set
    End Property

    Public Property acvTranDTime() As String
        Get
            Return strAddAcvTranDTime
        End Get
        Set(ByVal Value As String)
            strAddAcvTranDTime = Value
        End Set
    End Property

    Public Property acvTranUser() As String
        Get
            Return strAddAcvTranUser
        End Get
        Set(ByVal Value As String)
            strAddAcvTranUser = Value
        End Set
    End Property

    Public Property acvExchNo() As String
        Get
            Return strAddAcvExchNo
        End Get
        Set(ByVal Value As String)
            strAddAcvExchNo = Value
        End Set
    End Property

    Public Property acvTranID1() As String
        Get
            Return strAddAcvTranID1
        End Get
        Set(ByVal Value As String)
            strAddAcvTranID1 = Value
        End Set
    End Property

    Public Property acvExchNo1() As String
        Get
            Return strAddAcvExchNo1
        End Get
        Set(ByVal Value As String)
            strAddAcvExchNo1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Lower-case name, unlike the other properties. Code that looks members up by name with a
    ''' case-sensitive comparison must use this exact spelling.
    ''' </summary>
    Public Property inspect() As String
        Get
            Return strAddInspect
        End Get
        Set(ByVal Value As String)
            strAddInspect = Value
        End Set
    End Property

    Public Property acvPassAdjustMoney() As Double
        Get
            Return dblAddAcvPassAdjustMoney
        End Get
        Set(ByVal Value As Double)
            dblAddAcvPassAdjustMoney = Value
        End Set
    End Property

    ''' <summary>
    ''' Separate from acmNo and acmNo1; it is changed only when assigned directly.
    ''' </summary>
    Public Property acmNoPrv() As Integer
        Get
            Return intAddAcmNoPrv
        End Get
        Set(ByVal Value As Integer)
            intAddAcmNoPrv = Value
        End Set
    End Property

    Public Property acvPassMoney() As Double
        Get
            Return dblAddAcvPassMoney
        End Get
        Set(ByVal Value As Double)
            dblAddAcvPassMoney = Value
        End Set
    End Property

    ''' <summary>
    ''' Same name as the string TableColName.acpPayNoPrv returns.
    ''' </summary>
    Public Property acpPayNoPrv() As Integer
        Get
            Return intAddAcpPayNoPrv
        End Get
        Set(ByVal Value As Integer)
            intAddAcpPayNoPrv = Value
        End Set
    End Property

    Public Property acvMemo1() As String
        Get
            Return strAddAcvMemo1
        End Get
        Set(ByVal Value As String)
            strAddAcvMemo1 = Value
        End Set
    End Property

    Public Property acvBgtDepCode() As String
        Get
            Return strAddAcvBgtDepCode
        End Get
        Set(ByVal Value As String)
            strAddAcvBgtDepCode = Value
        End Set
    End Property

    Public Property acvCostKind() As String
        Get
            Return strAddAcvCostKind
        End Get
        Set(ByVal Value As String)
            strAddAcvCostKind = Value
        End Set
    End Property

    Public Property acvPlanCateCode() As String
        Get
            Return strAddAcvPlanCateCode
        End Get
        Set(ByVal Value As String)
            strAddAcvPlanCateCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes only strAddAcvWTranID and never falls back to acvTranID.
    ''' </summary>
    Public Property acvWTranID() As String
        Get
            Return strAddAcvWTranID
        End Get
        Set(ByVal Value As String)
            strAddAcvWTranID = Value
        End Set
    End Property

    Public Property acvWTranBNo() As String
        Get
            Return strAddAcvWTranBNo
        End Get
        Set(ByVal Value As String)
            strAddAcvWTranBNo = Value
        End Set
    End Property

    Public Property acvWTranDTime() As String
        Get
            Return strAddAcvWTranDTime
        End Get
        Set(ByVal Value As String)
            strAddAcvWTranDTime = Value
        End Set
    End Property

    Public Property acvWTranUser() As String
        Get
            Return strAddAcvWTranUser
        End Get
        Set(ByVal Value As String)
            strAddAcvWTranUser = Value
        End Set
    End Property

    Public Property acvWExchNo() As String
        Get
            Return strAddAcvWExchNo
        End Get
        Set(ByVal Value As String)
            strAddAcvWExchNo = Value
        End Set
    End Property

    Public Property acvWTranID1() As String
        Get
            Return strAddAcvWTranID1
        End Get
        Set(ByVal Value As String)
            strAddAcvWTranID1 = Value
        End Set
    End Property

    Public Property acvWExchNo1() As String
        Get
            Return strAddAcvWExchNo1
        End Get
        Set(ByVal Value As String)
            strAddAcvWExchNo1 = Value
        End Set
    End Property

    Public Property acvBgtKindSet() As String
        Get
            Return strAddAcvBgtKindSet
        End Get
        Set(ByVal Value As String)
            strAddAcvBgtKindSet = Value
        End Set
    End Property

    Public Property acvAutoTRFlag() As String
        Get
            Return strAddAcvAutoTRFlag
        End Get
        Set(ByVal Value As String)
            strAddAcvAutoTRFlag = Value
        End Set
    End Property

    Public Property acvDesc() As String
        Get
            Return strAddAcvDesc
        End Get
        Set(ByVal Value As String)
            strAddAcvDesc = Value
        End Set
    End Property

    Public Property acvPlanCodePN() As String
        Get
            Return strAddAcvPlanCodePN
        End Get
        Set(ByVal Value As String)
            strAddAcvPlanCodePN = Value
        End Set
    End Property

    Public Property acvOutlayCodePN() As String
        Get
            Return strAddAcvOutlayCodePN
        End Get
        Set(ByVal Value As String)
            strAddAcvOutlayCodePN = Value
        End Set
    End Property

    Public Property acvPrePayKind() As String
        Get
            Return strAddAcvPrePayKind
        End Get
        Set(ByVal Value As String)
            strAddAcvPrePayKind = Value
        End Set
    End Property

    ''' <summary>
    ''' The last property, following the same unchecked pattern. An unset group number reads 0.
    ''' </summary>
    Public Property acvMixPayGrpNo() As Integer
        Get
            Return intAddAcvMixPayGrpNo
        End Get
        Set(ByVal Value As Integer)
            intAddAcvMixPayGrpNo = Value
        End Set
    End Property


End Class
End Namespace
