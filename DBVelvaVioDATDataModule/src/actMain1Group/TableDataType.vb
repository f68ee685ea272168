' Maps each actMain1Group column to the SqlDbType used when TableDBParameter builds its
' parameters. acmNo is Int while acmYear, acmNo1, acmTopNo1 and acmSourNo1 are SmallInt;
' acmModifyUser is NVarChar and acmModifyDTime is DateTime. Both the plain and Old key parameters
' read their type here, so a change applies to both at once.
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient

Namespace actMain1Group
    Public Class TableDataType
        Public Shared ReadOnly Property acmYear() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmNo() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property acmNo1() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property

        ''' <summary>
        ''' Matches the SqlInt16.Null that TableDBParameter binds for a value of 0.
        ''' </summary>
        Public Shared ReadOnly Property acmTopNo1() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmSourNo1() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmModifyUser() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmModifyDTime() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.DateTime
            End Get
        End Property

    End Class
End Namespace
