' Names the primary key column of the sent box table, mailSentNo.
Namespace DataModule.mmsSentBox
Public Class TablePKColName
    Public Shared ReadOnly Property mailSentNo() As String
        Get
            Return "mailSentNo"
        End Get
    End Property


End Class

End Namespace
