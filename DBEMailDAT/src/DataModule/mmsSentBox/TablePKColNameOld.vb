' Gives the parameter name for the previous value of the sent box key.
Namespace DataModule.mmsSentBox
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldmailSentNo() As String
        Get
            Return "OldmailSentNo"
        End Get
    End Property

End Class

End Namespace
