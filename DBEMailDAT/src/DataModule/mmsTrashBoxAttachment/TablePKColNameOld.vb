' Gives OldtrashNo and OldattNo, the two key column names of mmsTrashBoxAttachment each with an
' Old prefix, matching TablePKColName one for one.
Namespace DataModule.mmsTrashBoxAttachment
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldtrashNo() As String
            Get
                Return "OldtrashNo"
            End Get
        End Property
        Public Shared ReadOnly Property OldattNo() As String
            Get
                Return "OldattNo"
            End Get
        End Property
    End Class
End Namespace
