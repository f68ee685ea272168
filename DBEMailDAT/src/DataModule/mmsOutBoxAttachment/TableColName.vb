' Names every mmsOutBoxAttachment column with a string equal to the property's own name, so
' callers look up column text in one place instead of writing literals. The first three, mailYear,
' mailNo and attNo, are the key columns that TablePKColName and TableIdentityColName repeat.
' Renaming any of them must be mirrored in those classes.
Namespace DataModule.mmsOutBoxAttachment
Public Class TableColName
#Region " "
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

    ''' <summary>
    ''' attNo completes the three-column key, so two rows may share mailYear and mailNo only when
    ''' their attNo values differ.
    ''' </summary>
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
#End Region
End Class
End Namespace
