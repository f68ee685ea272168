' Gives the Old-prefixed names for both key columns, used to match a row by its previous key.
Namespace DataModule.mmsSentBoxAttachment
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldmailSentNo() As String
        Get
            Return "OldmailSentNo"
        End Get
    End Property

    Public Shared ReadOnly Property OldattNo() As String
        Get
            Return "OldattNo"
        End Get
    End Property

End Class

End Namespace
