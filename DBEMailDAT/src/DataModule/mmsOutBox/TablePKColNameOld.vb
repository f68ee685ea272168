' Gives Old-prefixed names for the two mmsOutBox key columns, distinct from the plain names so
' that both can appear in one statement.
Namespace DataModule.mmsOutBox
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
#End Region
End Class
End Namespace
