' Names the three-column mmsOutBoxAttachment key: mailYear, mailNo and attNo. The strings match
' TableColName and TableIdentityColName, so renaming a key column means changing all three
' classes.
Namespace DataModule.mmsOutBoxAttachment
Public Class TablePKColName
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
