' Maps each actMain1Ass column to the SqlDbType that TableDBParameter hands to
' DBSQLTool.GetSqlParameter, with each property named after its column. The key parts acmYear,
' acmNo1 and assNo are SmallInt while acmNo is Int. Both money columns are Money, assWorkUnitNo is
' VarChar while the other text columns are NVarChar, and assModifyDTime is DateTime. Changing a
' type here changes both the plain and the Old parameter of a key column at once.
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient

Namespace actMain1Ass
    Public Class TableDataType
        ''' <summary>
        ''' SmallInt holds -32768 to 32767, a narrower range than the Integer that the matching
        ''' parameter properties accept.
        ''' </summary>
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

        Public Shared ReadOnly Property assNo() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmMoney() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property assMoney() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.Money
            End Get
        End Property

        ''' <summary>
        ''' VarChar, unlike the NVarChar used for the other text columns of this table.
        ''' </summary>
        Public Shared ReadOnly Property assWorkUnitNo() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property assWorkUserNo() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property assMemo() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property assModifyDTime() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property assModifyUser() As System.Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property

    End Class
End Namespace
