' Maps each mmsOutBox column to its SqlDbType, using one shared read-only property named after
' each column. Text columns split into VarChar for addresses, codes and flags, and NVarChar for
' subject, content and user names. mailYear and mailNo are the numeric key columns that
' TablePKColName and TableIdentityColName also list. Four columns use DateTime: the sent, create,
' modify and appointment times.
Namespace DataModule.mmsOutBox
Public Class TableDataType
#Region " "
    ''' <summary>
    ''' SmallInt holds -32768 to 32767, so a four-digit year fits, but a value such as 40000 would
    ''' overflow.
    ''' </summary>
    Public Shared ReadOnly Property mailYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property

    ''' <summary>
    ''' mailNo is an Int and, together with mailYear, forms the two-column key listed in
    ''' TablePKColName.
    ''' </summary>
    Public Shared ReadOnly Property mailNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property

    ''' <summary>
    ''' Address fields use VarChar and are sent as non-Unicode text; mailTo, mailCC, mailBCC and
    ''' mailAddrReply are typed the same way.
    ''' </summary>
    Public Shared ReadOnly Property mailFrom() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailTo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailCC() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailBCC() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    ''' <summary>
    ''' Subject and content use NVarChar, so they keep Unicode characters that the VarChar columns
    ''' around them would not.
    ''' </summary>
    Public Shared ReadOnly Property mailSubject() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailContent() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailAddrReply() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailContentFormat() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailContentEncoding() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailSubjectEncoding() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    ''' <summary>
    ''' Notification, priority and code settings are typed as VarChar rather than bit or integer
    ''' types, so callers pass them as strings.
    ''' </summary>
    Public Shared ReadOnly Property mailReadNotification() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailAttachmentCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailPriority() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailDeliveryNotification() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailGroupCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailDataSourCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailSentIP() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailSentUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    ''' <summary>
    ''' SQL Server DateTime rounds to about one three-hundredth of a second, so times read back may
    ''' differ slightly from the values sent. The same applies to every DateTime property in this
    ''' class.
    ''' </summary>
    Public Shared ReadOnly Property mailSentDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property mailAppointmentDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
#End Region
End Class
End Namespace
