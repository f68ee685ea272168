' Maps every sent box column to the SqlDbType used when a value for it is sent to SQL Server. Each
' property mirrors the member of the same name in mmsSentBox TableColName, so a new column needs
' an entry in both classes under the same name. The types follow one pattern: numeric keys are Int
' or SmallInt, address and code columns are VarChar, free text and user names are NVarChar, and
' times are DateTime.
Imports System.Data
Imports System.Data.SqlClient

Namespace DataModule.mmsSentBox
Public Class TableDataType

    ''' <summary>
    ''' mailSentNo, the identity and key column, is Int like mailNo, while mailYear is SmallInt.
    ''' </summary>
    Public Shared ReadOnly Property mailSentNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property

    Public Shared ReadOnly Property mailYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property

    Public Shared ReadOnly Property mailNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property

    ''' <summary>
    ''' The address columns (from, to, CC, BCC and reply) are VarChar, which is non-Unicode, unlike
    ''' the NVarChar subject and content.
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
    ''' Subject and content are NVarChar, so Unicode text in a message is kept.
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
    ''' The notification, priority, encoding and format settings are stored as VarChar text rather
    ''' than as numeric or bit types.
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

    ''' <summary>
    ''' User name columns are NVarChar, unlike the VarChar IP column before them.
    ''' </summary>
    Public Shared ReadOnly Property mailSentUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    ''' <summary>
    ''' DateTime has about 3 ms precision, so sent times are rounded when they are stored.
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

End Class
End Namespace
