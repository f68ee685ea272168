' Holds the column names of the sent box table as shared read-only string properties, one per
' column. Each name is returned exactly as written and matches a property of the same name in the
' mmsSentBox TableDataType, so a column's name and its SQL type are looked up through the same
' member. The strings must match the database columns letter for letter, because they are passed
' on as text.
Namespace DataModule.mmsSentBox
Public Class TableColName
    ''' <summary>
    ''' mailSentNo is also the only column listed in this table's TableIdentityColName and
    ''' TablePKColName.
    ''' </summary>
    Public Shared ReadOnly Property mailSentNo() As String
        Get
            Return "mailSentNo"
        End Get
    End Property

    ''' <summary>
    ''' mailYear and mailNo use the same names as the key columns of the outbox attachment table.
    ''' </summary>
    Public Shared ReadOnly Property mailYear() As String
        Get
            Return "mailYear"
        End Get
    End Property

    Public Shared ReadOnly Property mailNo() As String
        Get
            Return "mailNo"
        End Get
    End Property

    Public Shared ReadOnly Property mailFrom() As String
        Get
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

    ''' <summary>
    ''' mailDataSourCode is spelled as it stands, and the returned string must keep that spelling to
    ''' match the column.
    ''' </summary>
    Public Shared ReadOnly Property mailDataSourCode() As String
        Get
            Return "mailDataSourCode"
        End Get
    End Property

    ''' <summary>
    ''' mailSentIP, mailSentUser and mailSentDTime are kept separate from the create and modify
    ''' columns that follow.
    ''' </summary>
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

    Public Shared ReadOnly Property mailSentDTime() As String
        Get
            Return "mailSentDTime"
        End Get
    End Property

    ''' <summary>
    ''' The create and modify pairs each hold a user name and a time, typed NVarChar and DateTime in
    ''' TableDataType.
    ''' </summary>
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

End Class

End Namespace
