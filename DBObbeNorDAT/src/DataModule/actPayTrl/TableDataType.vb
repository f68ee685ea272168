Namespace DataModule.actPayTrl
''' <summary>
''' Gives the SqlDbType for each column of the travel payment header table, one read-only property
''' per column, named after that column. The types match the detail table's TableDataType for the
''' columns the two tables share.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' Every getter returns a fixed enum value and reads no state, so callers can use these without
    ''' an instance. SmallInt holds -32768 to 32767: a year such as 2023 fits, but any value above
    ''' 32767 cannot be sent as this type.
    ''' </summary>
    Public Shared ReadOnly Property acmYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' Int is 32-bit, so this number can grow far past the SmallInt limit that the year and month
    ''' columns keep.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    ''' <summary>
    ''' Same Int type as acpTrlNo, so a value can move between the two columns with no conversion.
    ''' </summary>
    Public Shared ReadOnly Property acmTrlNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlMonth As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' VarChar is non-Unicode, so text here is held in the server column's code page; the free-text
    ''' columns below use NVarChar to keep Unicode.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlKind As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlType As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' NVarChar stores Unicode, so memo text in any script round-trips unchanged.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Money keeps four decimal places, so 1234.5678 is stored exactly, while a fifth decimal is
    ''' rounded away.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlMoney As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlCreateUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' DateTime carries both date and time in one value, unlike the start and back times below,
    ''' which are VarChar text.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlCreateDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassFlag As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Both this column and acpTrlPassDTime are DateTime, so the type alone does not say which one
    ''' holds only a date.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlPassDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlModifyDTime As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlModifyUser As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlAddr As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Counts held as SmallInt cannot exceed 32767.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlBillCnt As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDateMemo As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDateCount As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlOrderNo As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlStaySDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlStayEDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1 As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNoPrv As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    ''' <summary>
    ''' The start date is DateTime but its time is the VarChar column acpTrlStartTime, so a full
    ''' start moment needs both values combined.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlStartDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    ''' <summary>
    ''' As VarChar, times are compared as text in SQL, not as clock values.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlStartTime As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlBackDate As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    ''' <summary>
    ''' Same split as the start pair: the date is DateTime in acpTrlBackDate and the time is text
    ''' here.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlBackTime As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDepCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDepName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankLevelCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankLevelName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Code columns are VarChar, while the matching name columns are NVarChar, so names may hold
    ''' Unicode that codes do not.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlArmyRankCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlEmpCode As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlEmpName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Stored as VarChar text, so leading zeros in the value are kept as written.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlEmpID As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' NVarChar, like the other free-text name columns, so it holds Unicode text.
    ''' </summary>
    Public Shared ReadOnly Property acpTransportation As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlProxyName As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' VarChar text, so any leading zeros in the value are kept.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlProxyExt As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
End Class
End Namespace
