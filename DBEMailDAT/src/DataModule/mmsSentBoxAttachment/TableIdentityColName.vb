' Lists both mailSentNo and attNo as identity columns of the sent box attachment table.
Namespace DataModule.mmsSentBoxAttachment
Public Class TableIdentityColName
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
