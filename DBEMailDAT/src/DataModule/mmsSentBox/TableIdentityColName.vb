' Names the identity column of the sent box table, mailSentNo.
Namespace DataModule.mmsSentBox
Public Class TableIdentityColName
    Public Shared ReadOnly Property mailSentNo() As String
        Get
            Return "mailSentNo"
        End Get
    End Property


End Class

End Namespace
