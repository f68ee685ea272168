' Gives trashNo as the single primary-key column name of mmsTrashBox.
Namespace DataModule.mmsTrashBox
    Public Class TablePKColName
        Public Shared ReadOnly Property trashNo() As String
            Get
                Return "trashNo"
            End Get
        End Property
    End Class
End Namespace
