' Supplies the SqlDbType for each outbox attachment column. TableDBParameter reads the property of
' the same name when it builds a parameter, so changing a type here changes how every value for
' that column is sent.
Imports System.Data
Imports System.Data.SqlClient

Namespace DataModule.mmsOutBoxAttachment
Public Class TableDataType

    Public Shared ReadOnly Property mailYear() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property

    Public Shared ReadOnly Property mailNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property

    Public Shared ReadOnly Property attNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property

    Public Shared ReadOnly Property attFileName() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property attExtension() As SqlDbType
        Get
            ' Extension and content type are VarChar, which is non-Unicode, while file name, memo
            ' and description are NVarChar and keep Unicode text.
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property attContent() As SqlDbType
        Get
            Return SqlDbType.VarBinary
        End Get
    End Property

    Public Shared ReadOnly Property attContentType() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    ''' <summary>
    ''' attLength is Int, wider than the SmallInt used for attNo and mailYear.
    ''' </summary>
    Public Shared ReadOnly Property attLength() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property

    Public Shared ReadOnly Property attMemo() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property attDesc() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property


End Class
End Namespace
