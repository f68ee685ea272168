' Maps each mmsSentBoxAttachment column to its SqlDbType, and TableDBParameter reads the type for
' every parameter it builds from here, so changing a type here changes it for both the current and
' the Old parameters of that column.
Imports System.Data.SqlClient

Namespace DataModule.mmsSentBoxAttachment
    '檔案內容：資料表【mmsSentBoxAttachment】之欄位的 SQL Server 資料型別
    Public Class TableDataType

'********************************************************************************************
'欄位定義SqlDbType.
'********************************************************************************************

        Public Shared ReadOnly Property mailSentNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property attNo() As SqlDbType
            Get
                ' SmallInt holds -32,768 to 32,767, while TableDBParameter takes attNo as Integer,
                ' so larger numbers do not fit this type.
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property mailYear() As SqlDbType
            Get
                ' Also SmallInt, so mailYear has the same range limit as attNo, unlike mailNo,
                ' which is Int.
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property mailNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property attFileName() As SqlDbType
            Get
                ' NVarChar holds Unicode text, while attExtension and attContentType below use
                ' VarChar, which does not.
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property attExtension() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property attContent() As SqlDbType
            Get
                ' VarBinary is why TableDBParameter.attContent encodes its text as UTF-8 bytes
                ' before passing it on.
                Return SqlDbType.VarBinary
            End Get
        End Property

        Public Shared ReadOnly Property attContentType() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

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
