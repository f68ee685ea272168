' Supplies column names as strings through four classes of Shared read-only properties, each
' returning a literal equal to its own name. Callers can therefore name a column through a
' compiled member instead of typing the string by hand. TablePKColNameOld gives four key names
' with an "Old" prefix, TableIdentityColName and TablePKColName give the same four names without
' it, and TableColName gives those four plus many more. No state is kept and no call has to come
' first: each getter just returns its literal.
Option Strict Off
Option Explicit On

#Region "查詢條件設定相關nameSpace"
Namespace DataModule.actPay
    ''' <summary>
    ''' The four strings here differ from TablePKColName's only by the "Old" prefix. Both sets can
    ''' therefore sit in one keyed collection without clashing, and they pair one to one in the same
    ''' order.
    ''' </summary>
    Public Class TablePKColNameOld
        ''' <summary>
        ''' Only Get is defined, so these cannot be assigned. Because they are properties rather
        ''' than Const, an edited string reaches compiled callers in other assemblies without those
        ''' being rebuilt.
        ''' </summary>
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

        ''' <summary>
        ''' Last of the four prefixed key names; its unprefixed partner is TablePKColName.acpPayNo.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayNo() As String
            Get
                Return "OldacpPayNo"
            End Get
        End Property
        
    End Class
    ''' <summary>
    ''' Returns strings identical to TablePKColName. The two classes do not share code, so editing a
    ''' literal in one leaves the other unchanged and the names then differ.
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

        ''' <summary>
        ''' Together with the three above, the full identity set; it matches TablePKColName's four
        ''' entries one for one.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo() As String
            Get
                Return "acpPayNo"
            End Get
        End Property
        
    End Class
    ''' <summary>
    ''' Same four key strings as TableIdentityColName, and TablePKColNameOld carries them again with
    ''' the prefix.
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
        
    End Class
    ''' <summary>
    ''' Its first four members repeat the key strings, so a caller can take every name here, keys
    ''' included, from this one class.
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
        
        ''' <summary>
        ''' From here on the names are not in the key classes. Each returns its own name as a
        ''' literal, case included.
        ''' </summary>
        Public Shared ReadOnly Property acpPayMonth() As String
            Get
                Return "acpPayMonth"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayDay() As String
            Get
                Return "acpPayDay"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayKind() As String
            Get
                Return "acpPayKind"
            End Get
        End Property

        Public Shared ReadOnly Property acpBgtUnitNo() As String
            Get
                Return "acpBgtUnitNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkDate() As String
            Get
                Return "acpMarkDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpTeaCode() As String
            Get
                Return "acpTeaCode"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkUnitNo() As String
            Get
                Return "acpMarkUnitNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkUnitSubNo() As String
            Get
                Return "acpMarkUnitSubNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkUserNo() As String
            Get
                Return "acpMarkUserNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpMoney() As String
            Get
                Return "acpMoney"
            End Get
        End Property

        Public Shared ReadOnly Property acpMemo() As String
            Get
                Return "acpMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpDtlMoney() As String
            Get
                Return "acpDtlMoney"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayCnt() As String
            Get
                Return "acpPayCnt"
            End Get
        End Property

        Public Shared ReadOnly Property acpProdVisaKind() As String
            Get
                Return "acpProdVisaKind"
            End Get
        End Property
        ''' <summary>
        ''' Declared without the blank line used elsewhere; it behaves the same as every other
        ''' member.
        ''' </summary>
        Public Shared ReadOnly Property acpGroupNo() As String
            Get
                Return "acpGroupNo"
            End Get
        End Property

        ''' <summary>
        ''' The create, modify, pass and unit-pass names form separate parallel members. Editing one
        ''' group's string leaves the others untouched.
        ''' </summary>
        Public Shared ReadOnly Property acpCreateDTime() As String
            Get
                Return "acpCreateDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpCreateUser() As String
            Get
                Return "acpCreateUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpModifyDTime() As String
            Get
                Return "acpModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpModifyUser() As String
            Get
                Return "acpModifyUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassFlag() As String
            Get
                Return "acpPassFlag"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassDate() As String
            Get
                Return "acpPassDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassMoney() As String
            Get
                Return "acpPassMoney"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassBat() As String
            Get
                Return "acpPassBat"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassMemo() As String
            Get
                Return "acpPassMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassDTime() As String
            Get
                Return "acpPassDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassUser() As String
            Get
                Return "acpPassUser"
            End Get
        End Property
        Public Shared ReadOnly Property acpBasePrice() As String
            Get
                Return "acpBasePrice"
            End Get
        End Property

        ''' <summary>
        ''' acmNo1 and acmDate use the acm prefix rather than acp. acmNo1 matches the actPayVisa1
        ''' property of the same name.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1() As String
            Get
                Return "acmNo1"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayName() As String
            Get
                Return "acpPayName"
            End Get
        End Property

        Public Shared ReadOnly Property acmDate() As String
            Get
                Return "acmDate"
            End Get
        End Property

        ''' <summary>
        ''' Parallel to acpPassFlag through acpPassUser above, but each is its own separate string.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassFlag() As String
            Get
                Return "acpUnitPassFlag"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassDate() As String
            Get
                Return "acpUnitPassDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassDTime() As String
            Get
                Return "acpUnitPassDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassUser() As String
            Get
                Return "acpUnitPassUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassMoney() As String
            Get
                Return "acpUnitPassMoney"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassMemo() As String
            Get
                Return "acpUnitPassMemo"
            End Get
        End Property

        ''' <summary>
        ''' Breaks the acp/acm prefix pattern. Like the rest it is returned exactly as written, so a
        ''' case-sensitive lookup needs this spelling.
        ''' </summary>
        Public Shared ReadOnly Property FK_VisaNo() As String
            Get
                Return "FK_VisaNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpAutoPrePayFlag() As String
            Get
                Return "acpAutoPrePayFlag"
            End Get
        End Property

        Public Shared ReadOnly Property acpEtcPayment() As String
            Get
                Return "acpEtcPayment"
            End Get
        End Property

        Public Shared ReadOnly Property acpSubMemo() As String
            Get
                Return "acpSubMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpReadyFlag() As String
            Get
                Return "acpReadyFlag"
            End Get
        End Property

        ''' <summary>
        ''' A separate name from acpModifyDTime; the two strings are not interchangeable.
        ''' </summary>
        Public Shared ReadOnly Property acpUserModifyDTime() As String
            Get
                Return "acpUserModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayHour() As String
            Get
                Return "acpPayHour"
            End Get
        End Property

        Public Shared ReadOnly Property acpReturnDate() As String
            Get
                Return "acpReturnDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpPrePayDate() As String
            Get
                Return "acpPrePayDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpEtcPayWordNum() As String
            Get
                Return "acpEtcPayWordNum"
            End Get
        End Property

        ''' <summary>
        ''' A different string from TablePKColNameOld.OldacpPayNo, so the two cannot stand in for
        ''' each other.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo_Old() As String
            Get
                Return "acpPayNo_Old"
            End Get
        End Property

        Public Shared ReadOnly Property acpBatchMemo() As String
            Get
                Return "acpBatchMemo"
            End Get
        End Property

        ''' <summary>
        ''' Same text as the actPayVisa1 property acpPayNoPrv, and the last name this class
        ''' provides.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv() As String
            Get
                Return "acpPayNoPrv"
            End Get
        End Property

    End Class

#End Region


End Namespace
