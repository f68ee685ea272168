' Gives the exact column names of the mmsTrashBox table as read-only string properties, so code
' that builds SQL text or parameters refers to a column through a property instead of a repeated
' literal. Each property returns the same fixed string on every call and keeps no state. trashNo
' is also listed by TableIdentityColName and TablePKColName, and TablePKColNameOld supplies the
' matching OldtrashNo name.
Namespace DataModule.mmsTrashBox
    Public Class TableColName
        ''' <summary>
        ''' trashNo is the identity and key column of this table; the literal "trashNo" appears
        ''' separately in three classes, and nothing here ties them together, so a rename must be
        ''' made in each one.
        ''' </summary>
        Public Shared ReadOnly Property trashNo() As String
            Get
                Return "trashNo"
            End Get
        End Property
        ''' <summary>
        ''' mailYear and mailNo have the same names as columns in mmsTrashBoxAttachment and
        ''' mmsSentBoxAttachment, but each class holds its own copy of the string, so a change here
        ''' does not carry over to them.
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
        ''' Returns mailDataSourCode exactly as spelled, because the string has to match the column
        ''' name in the table, not the name a reader might expect.
        ''' </summary>
        Public Shared ReadOnly Property mailDataSourCode() As String
            Get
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
        Public Shared ReadOnly Property mailSentDTime() As String
            Get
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
        ''' <summary>
        ''' No property here lists the columns as a set, so code that needs every column must name
        ''' each property itself, and a new column needs a new property here.
        ''' </summary>
        Public Shared ReadOnly Property mailModifyDTime() As String
            Get
                Return "mailModifyDTime"
            End Get
        End Property
    End Class
End Namespace
