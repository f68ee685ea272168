' Holds key-related names for the drafts-box table. OlddraftsNo names the prior-key parameter in
' TableDBParameter, and draftsNo appears as both identity column and primary-key column.
Namespace DataModule.mmsDraftsBox
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OlddraftsNo() As String
            Get
                Return "OlddraftsNo"
            End Get
        End Property
    End Class

    Public Class TableIdentityColName
        Public Shared ReadOnly Property draftsNo() As String
            Get
                Return "draftsNo"
            End Get
        End Property
    End Class

    Public Class TablePKColName
        Public Shared ReadOnly Property draftsNo() As String
            Get
                Return "draftsNo"
            End Get
        End Property
    End Class
End Namespace
