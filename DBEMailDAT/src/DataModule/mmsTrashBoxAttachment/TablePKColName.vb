' Gives trashNo and attNo as the two primary-key column names of mmsTrashBoxAttachment, so a row
' is identified only by both together.
Namespace DataModule.mmsTrashBoxAttachment
    Public Class TablePKColName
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
