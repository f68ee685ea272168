' Lists key names for the attachment table. The Old-prefixed names are the ones TableDBParameter
' uses for prior-key parameters. draftsNo and attNo appear as both identity columns and
' primary-key columns, which makes the key two columns wide.
Namespace DataModule.mmsDraftsBoxAttachment
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OlddraftsNo() As String
            Get
                Return "OlddraftsNo"
            End Get
        End Property

        ''' <summary>
        ''' TableDBParameter.OldattNo uses this name and pairs it with attNo's SmallInt type.
        ''' </summary>
        Public Shared ReadOnly Property OldattNo() As String
            Get
                Return "OldattNo"
            End Get
        End Property
    End Class

    Public Class TableIdentityColName
        Public Shared ReadOnly Property draftsNo() As String
            Get
                Return "draftsNo"
            End Get
        End Property

        Public Shared ReadOnly Property attNo() As String
            Get
                Return "attNo"
            End Get
        End Property
    End Class

    Public Class TablePKColName
        Public Shared ReadOnly Property draftsNo() As String
            Get
                Return "draftsNo"
            End Get
        End Property

        Public Shared ReadOnly Property attNo() As String
            Get
                Return "attNo"
            End Get
        End Property
    End Class
End Namespace
