' Holds the database column names of the pay records as Shared ReadOnly string properties, giving
' one place for each name instead of repeated literals. Each getter returns a string identical to
' its own property name, so renaming a column means editing the literal as well; renaming only the
' property leaves the old column name in use. The class holds no state. The key names acmYear,
' acmNo, acpPayYear, acpPayNo and acpPayNo1 are repeated with the same spelling in the classes of
' TablePKColName.vb and must change together with these.
Namespace DataModule.actPay1
    ''' <summary>
    ''' Declared as TableDBColName although the file is TableColName.vb, and it is separate from
    ''' actPay.TableDataType, which lives in the actPay namespace, so code using both must import or
    ''' qualify both namespaces.
    ''' </summary>
    Public Class TableDBColName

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

        Public Shared ReadOnly Property acpPayYear As String
            Get
                Return "acpPayYear"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayNo As String
            Get
                Return "acpPayNo"
            End Get
        End Property

        ''' <summary>
        ''' acpPayNo1 and acpPayYear1 have no entry in actPay.TableDataType, so their SQL type
        ''' cannot be looked up there; acpPayNo1 is also one of the five key names in
        ''' TablePKColName.vb.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo1 As String
            Get
                Return "acpPayNo1"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayYear1 As String

            Get
                Return "acpPayYear1"
            End Get

        End Property


        ''' <summary>
        ''' Month and day of payment are separate columns, each typed SmallInt in
        ''' actPay.TableDataType.
        ''' </summary>
        Public Shared ReadOnly Property acpPayMonth As String
            Get
                Return "acpPayMonth"
            End Get
        End Property


        Public Shared ReadOnly Property acpPayDay As String
            Get
                Return "acpPayDay"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkDate As String
            Get
                Return "acpMarkDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpTeaCode As String

            Get
                Return "acpTeaCode"
            End Get

        End Property


        Public Shared ReadOnly Property acpMarkUnitNo As String
            Get
                Return "acpMarkUnitNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkUnitSubNo As String
            Get
                Return "acpMarkUnitSubNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpMarkUserNo As String
            Get
                Return "acpMarkUserNo"
            End Get
        End Property

        ''' <summary>
        ''' Names a column typed Money in actPay.TableDataType, so values stored under this name
        ''' keep four decimal places.
        ''' </summary>
        Public Shared ReadOnly Property acpMoney As String
            Get
                Return "acpMoney"
            End Get
        End Property

        Public Shared ReadOnly Property acpMemo As String
            Get
                Return "acpMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpGroupNo As String
            Get
                Return "acpGroupNo"
            End Get
        End Property

        Public Shared ReadOnly Property acpCreateDTime As String
            Get
                Return "acpCreateDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpCreateUser As String
            Get
                Return "acpCreateUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpModifyDTime As String
            Get
                Return "acpModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpModifyUser As String
            Get
                Return "acpModifyUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassFlag As String
            Get
                Return "acpPassFlag"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassDate As String

            Get
                Return "acpPassDate"
            End Get

        End Property

        Public Shared ReadOnly Property acpPassDTime As String
            Get
                Return "acpPassDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassUser As String
            Get
                Return "acpPassUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassMoney As String

            Get
                Return "acpPassMoney"
            End Get

        End Property


        Public Shared ReadOnly Property acpPassMemo As String
            Get
                Return "acpPassMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpPassBat As String
            Get
                Return "acpPassBat"
            End Get

        End Property


        ''' <summary>
        ''' acmDate shares the acm prefix with acmYear and acmNo but is not among the key names in
        ''' TablePKColName.vb.
        ''' </summary>
        Public Shared ReadOnly Property acmDate As String
            Get
                Return "acmDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpUserModifyDTime As String
            Get
                Return "acpUserModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property acpReadyFlag As String
            Get
                Return "acpReadyFlag"
            End Get

        End Property

        Public Shared ReadOnly Property acpSubMemo As String
            Get
                Return "acpSubMemo"
            End Get
        End Property

        ''' <summary>
        ''' The acpUnitPass names form a second set beside the acpPass names, and each pair differs
        ''' only by Unit, so mixing up the two sets selects the other column without any error.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassFlag As String
            Get
                Return "acpUnitPassFlag"
            End Get
        End Property
        Public Shared ReadOnly Property acpUnitPassDTime As String
            Get
                Return "acpUnitPassDTime"

            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassUser As String
            Get
                Return "acpUnitPassUser"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassMoney As String
            Get
                Return "acpUnitPassMoney"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassDate As String
            Get
                Return "acpUnitPassDate"
            End Get
        End Property

        Public Shared ReadOnly Property acpUnitPassMemo As String

            Get
                Return "acpUnitPassMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpBatchMemo As String
            Get
                Return "acpBatchMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayKind As String
            Get
                Return "acpPayKind"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayCnt As String
            Get
                Return "acpPayCnt"

            End Get
        End Property
        Public Shared ReadOnly Property acpPayName As String
            Get
                Return "acpPayName"
            End Get
        End Property

        ''' <summary>
        ''' acpPayNoPrv is SmallInt in actPay.TableDataType, the same width as acpPayNo.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv As String
            Get
                Return "acpPayNoPrv"
            End Get
        End Property
        ''' <summary>
        ''' acmNo1 differs from acmNo only by the trailing 1 and is typed Int in TableDataType;
        ''' unlike acpPayNo1, it is not a key name in TablePKColName.vb.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1 As String
            Get
                Return "acmNo1"
            End Get
        End Property


    End Class
End Namespace
