' Holds the column names of the sent box attachment table as shared read-only strings. Rows are
' identified by mailSentNo and attNo, the pair listed in this table's key classes, while mailYear
' and mailNo repeat the key columns of the outbox attachment table.
Namespace DataModule.mmsSentBoxAttachment
Public Class TableColName
    Public Shared ReadOnly Property mailSentNo() As String
        Get
            Return "mailSentNo"
        End Get
    End Property

    Public Shared ReadOnly Property attNo() As String
        Get
            Return "attNo"
        End Get
    End Property

    Public Shared ReadOnly Property mailYear() As String
        Get
            Return "mailYear"
        End Get
    End Property

    Public Shared ReadOnly Property mailNo() As String
        Get
            Return "mailNo"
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
    ''' attContent holds the file bytes, and attLength is a separate column stored independently of
    ''' the content.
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
