' Gives the SqlDbType of each attachment-table column under the same member names as TableColName,
' so TableDBParameter can pair name and type member by member. Editing a type here changes every
' parameter built for that column.
Imports System.Data.SqlDbType

Namespace DataModule.mmsDraftsBoxAttachment
    Public Class TableDataType
        Public Shared ReadOnly Property draftsNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        ''' <summary>
        ''' SmallInt is narrower than the Integer arguments that TableDBParameter.attNo and OldattNo
        ''' accept.
        ''' </summary>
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
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' VarBinary carries the bytes passed to TableDBParameter.attContent as a Byte() array.
        ''' </summary>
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
        ''' Int, matching the Integer argument of TableDBParameter.attLength.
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
