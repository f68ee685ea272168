' Maps each drafts-box column to the SqlDbType it is sent as, with one shared property per column.
' The member names match TableColName, so TableDBParameter can pair a column's name and type by
' using the same member name on both classes. Changing a type here changes every parameter
' TableDBParameter builds for that column, and its callers need no change. The result mixes
' non-Unicode VarChar for addresses and codes, Unicode NVarChar for subject, body and user names,
' Int for the key, and DateTime for the time stamps.
Imports System.Data.SqlDbType

Namespace DataModule.mmsDraftsBox
    Public Class TableDataType
        ''' <summary>
        ''' Int, matching the Integer argument of TableDBParameter.draftsNo and OlddraftsNo, which
        ''' both read this member.
        ''' </summary>
        Public Shared ReadOnly Property draftsNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        ''' <summary>
        ''' The address columns use VarChar, so characters outside the database code page are not
        ''' preserved in them.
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
        ''' NVarChar keeps Unicode subject text intact; mailContent uses the same type for the body.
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

        ''' <summary>
        ''' Format and encoding descriptors are short codes kept as VarChar.
        ''' </summary>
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
        ''' The notification and priority settings are typed VarChar, consistent with the String
        ''' arguments TableDBParameter takes for them.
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
        ''' User columns use NVarChar so that names with Unicode characters survive.
        ''' </summary>
        Public Shared ReadOnly Property mailSentUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        ''' <summary>
        ''' The four DTime members return DateTime while their TableDBParameter counterparts take
        ''' strings, so string values are carried under a date type.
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

    End Class
End Namespace
