' Gives trashNo and attNo as the identity column names of mmsTrashBoxAttachment, the same two
' names that TablePKColName lists as its key.
Namespace DataModule.mmsTrashBoxAttachment
    Public Class TableIdentityColName
        Public Shared ReadOnly Property trashNo() As String
            Get
                Return "trashNo"
            End Get
        End Property
        Public Shared ReadOnly Property attNo() As String
            Get
                Return "attNo"
            End Get
        End Property
    End Class
End Namespace
