' Gives trashNo as the name of mmsTrashBox's identity column.
Namespace DataModule.mmsTrashBox
    Public Class TableIdentityColName
        Public Shared ReadOnly Property trashNo() As String
            Get
                Return "trashNo"
            End Get
        End Property
    End Class
End Namespace
