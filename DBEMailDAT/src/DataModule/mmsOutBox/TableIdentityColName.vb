' Names the mmsOutBox identity columns, mailYear and mailNo; each property returns its own name as
' the column string.
Namespace DataModule.mmsOutBox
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
#End Region
End Class
End Namespace
