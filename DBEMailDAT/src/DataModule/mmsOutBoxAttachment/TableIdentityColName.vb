' Names the three mmsOutBoxAttachment identity columns, mailYear, mailNo and attNo, using the same
' strings as TablePKColName, so the identity and key sets are the same here.
Namespace DataModule.mmsOutBoxAttachment
Public Class TableIdentityColName
#Region " "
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

    Public Shared ReadOnly Property attNo() As String
        Get
            Return "attNo"
        End Get
    End Property
#End Region
End Class
End Namespace
