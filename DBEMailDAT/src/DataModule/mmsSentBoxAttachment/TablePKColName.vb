' Names the two-column primary key of the sent box attachment table, mailSentNo plus attNo.
Namespace DataModule.mmsSentBoxAttachment
Public Class TablePKColName
    Public Shared ReadOnly Property mailSentNo() As String
        Get
            Return "mailSentNo"
        End Get
    End Property

    Public Shared ReadOnly Property attNo() As String
        Get
            Return "attNo"
        End Get
    End Property


End Class

End Namespace
