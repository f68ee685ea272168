' Gives OldtrashNo, the trashNo key name with an Old prefix.
Namespace DataModule.mmsTrashBox
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldtrashNo() As String
            Get
                Return "OldtrashNo"
            End Get
        End Property
    End Class
End Namespace
