' Key names for the message-template table: OldmmtNo for a prior-key parameter, and mmtNo as both
' identity and primary-key column, matching TableColName.mmtNo.
Namespace DataModule.mmsMsgTemplate
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldmmtNo() As String
            Get
                Return "OldmmtNo"
            End Get
        End Property
    End Class

    Public Class TableIdentityColName
        Public Shared ReadOnly Property mmtNo() As String
            Get
                Return "mmtNo"
            End Get
        End Property
    End Class

    Public Class TablePKColName
        Public Shared ReadOnly Property mmtNo() As String
            Get
                Return "mmtNo"
            End Get
        End Property
    End Class
End Namespace
