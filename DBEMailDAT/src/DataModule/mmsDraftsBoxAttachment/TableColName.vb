' Supplies the attachment table's column names as shared strings equal to their property names.
' TableDBParameter in this namespace uses them as parameter names, alongside the types from
' TableDataType. draftsNo has the same name as the drafts-box table's column, and together with
' attNo it forms the two-column key listed in TablePKColName.
Namespace DataModule.mmsDraftsBoxAttachment
    Public Class TableColName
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

        Public Shared ReadOnly Property attFileName() As String
            Get
                Return "attFileName"
            End Get
        End Property

        Public Shared ReadOnly Property attExtension() As String
            Get
                Return "attExtension"
            End Get
        End Property

        ''' <summary>
        ''' attContent is the table's only binary column: TableDataType types it VarBinary, and
        ''' TableDBParameter takes it as a Byte() array.
        ''' </summary>
        Public Shared ReadOnly Property attContent() As String
            Get
                Return "attContent"
            End Get
        End Property

        Public Shared ReadOnly Property attContentType() As String
            Get
                Return "attContentType"
            End Get
        End Property

        Public Shared ReadOnly Property attLength() As String
            Get
                Return "attLength"
            End Get
        End Property

        Public Shared ReadOnly Property attMemo() As String
            Get
                Return "attMemo"
            End Get
        End Property

        Public Shared ReadOnly Property attDesc() As String
            Get
                Return "attDesc"
            End Get
        End Property

    End Class
End Namespace
