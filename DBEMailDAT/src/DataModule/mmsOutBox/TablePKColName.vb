' Names the two mmsOutBox key columns using the same strings as TableIdentityColName, so renaming
' a key column means changing both classes.
Namespace DataModule.mmsOutBox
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
#End Region
End Class
End Namespace
