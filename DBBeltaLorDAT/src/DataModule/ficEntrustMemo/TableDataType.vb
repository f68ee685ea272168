' Maps each memo-table column to the SqlDbType that TableDBParameter passes as the third argument
' to GetSqlParameter: the year and alias number are SmallInt, the memo number Int, and the memo
' text and the four flags VarChar.
Imports System.Data

Namespace DataModule.ficEntrustMemo
Public Class TableDataType

    Public Shared ReadOnly Property [memoYear]() As SqlDbType
        Get
            ' SmallInt is narrower than the Integer that TableDBParameter accepts for this column.
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property [memoNo]() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property [Memo]() As SqlDbType
        Get
            ' Only the type is given here; no length accompanies VarChar.
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property [memoAliasNo]() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property [memoShareFlag]() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property [memoDelFlag]() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property [memoEditFlag]() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property [memoShowFlag]() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
End Class
End Namespace
