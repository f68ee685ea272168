' Gives Old-prefixed names for the three mmsOutBoxAttachment key columns, kept apart from the
' plain names so current and Old key values can be passed as separate parameters in one statement.
Namespace DataModule.mmsOutBoxAttachment
Public Class TablePKColNameOld
#Region " "
    Public Shared ReadOnly Property OldmailYear() As String
        Get
            Return "OldmailYear"
        End Get
    End Property

    Public Shared ReadOnly Property OldmailNo() As String
        Get
            Return "OldmailNo"
        End Get
    End Property

    Public Shared ReadOnly Property OldattNo() As String
        Get
            Return "OldattNo"
        End Get
    End Property
#End Region
End Class
End Namespace
