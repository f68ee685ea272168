Namespace DataModule.mmsOutBox
''' <summary>
''' Column names of mmsOutBox. TableDBParameter also passes these strings as parameter names, so
''' each must match its database column exactly and stay unique within this class.
''' </summary>
Public Class TableColName
#Region " "
    ''' <summary>
    ''' mailYear and mailNo together form the key. mmsOutBoxAttachment repeats both names alongside
    ''' attNo.
    ''' </summary>
    Public Shared ReadOnly Property mailYear() As String
        Get
            Return "mailYear"
        End Get
    End Property

    ''' <summary>
    ''' Being Shared and ReadOnly with no setter, each name is fixed for the life of the program and
    ''' can be read without creating an instance.
    ''' </summary>
    Public Shared ReadOnly Property mailNo() As String
        Get
            ' The literal returned here, not the property name, is what reaches the SQL text and
            ' the parameter names. In every property of this class the two are spelled alike, so
            ' renaming the property changes only callers, while changing the literal changes the
            ' column used.
            Return "mailNo"
        End Get
    End Property

    Public Shared ReadOnly Property mailFrom() As String
        Get
            ' mailFrom, mailTo, mailCC, mailBCC and mailAddrReply are all filled from strings in
            ' TableDBParameter, where a blank value becomes a database null.
            Return "mailFrom"
        End Get
    End Property

    Public Shared ReadOnly Property mailTo() As String
        Get
            Return "mailTo"
        End Get
    End Property

    Public Shared ReadOnly Property mailCC() As String
        Get
            Return "mailCC"
        End Get
    End Property

    Public Shared ReadOnly Property mailBCC() As String
        Get
            Return "mailBCC"
        End Get
    End Property

    Public Shared ReadOnly Property mailSubject() As String
        Get
            Return "mailSubject"
        End Get
    End Property

    Public Shared ReadOnly Property mailContent() As String
        Get
            Return "mailContent"
        End Get
    End Property

    Public Shared ReadOnly Property mailAddrReply() As String
        Get
            Return "mailAddrReply"
        End Get
    End Property

    Public Shared ReadOnly Property mailContentFormat() As String
        Get
            Return "mailContentFormat"
        End Get
    End Property

    Public Shared ReadOnly Property mailContentEncoding() As String
        Get
            Return "mailContentEncoding"
        End Get
    End Property

    Public Shared ReadOnly Property mailSubjectEncoding() As String
        Get
            Return "mailSubjectEncoding"
        End Get
    End Property

    Public Shared ReadOnly Property mailReadNotification() As String
        Get
            ' mailReadNotification and mailDeliveryNotification name separate columns, and
            ' TableDBParameter builds each from its own string, so one can be set while the other
            ' stays null.
            Return "mailReadNotification"
        End Get
    End Property

    Public Shared ReadOnly Property mailAttachmentCode() As String
        Get
            Return "mailAttachmentCode"
        End Get
    End Property

    Public Shared ReadOnly Property mailPriority() As String
        Get
            Return "mailPriority"
        End Get
    End Property

    Public Shared ReadOnly Property mailDeliveryNotification() As String
        Get
            Return "mailDeliveryNotification"
        End Get
    End Property

    Public Shared ReadOnly Property mailGroupCode() As String
        Get
            Return "mailGroupCode"
        End Get
    End Property

    Public Shared ReadOnly Property mailDataSourCode() As String
        Get
            ' The literal repeats the property's spelling exactly, and any SQL written by hand
            ' must use this same spelling to match the parameter that TableDBParameter names after
            ' it.
            Return "mailDataSourCode"
        End Get
    End Property

    Public Shared ReadOnly Property mailSentIP() As String
        Get
            Return "mailSentIP"
        End Get
    End Property

    Public Shared ReadOnly Property mailSentUser() As String
        Get
            Return "mailSentUser"
        End Get
    End Property

    ''' <summary>
    ''' The DTime columns are DateTime in TableDataType, yet TableDBParameter builds their
    ''' parameters from strings.
    ''' </summary>
    Public Shared ReadOnly Property mailSentDTime() As String
        Get
            ' Only the name is held here; the kind of value the column takes is set separately by
            ' the matching entry in TableDataType.
            Return "mailSentDTime"
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateUser() As String
        Get
            Return "mailCreateUser"
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateDTime() As String
        Get
            Return "mailCreateDTime"
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyUser() As String
        Get
            Return "mailModifyUser"
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyDTime() As String
        Get
            Return "mailModifyDTime"
        End Get
    End Property

    Public Shared ReadOnly Property mailAppointmentDTime() As String
        Get
            ' Adding a column means a new property here, a matching entry in TableDataType and a
            ' builder in TableDBParameter, because each builder reads both by the same member
            ' name.
            Return "mailAppointmentDTime"
        End Get
    End Property
#End Region
End Class
End Namespace
