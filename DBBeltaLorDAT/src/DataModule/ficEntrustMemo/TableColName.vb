' Holds the memo table's column names as shared read-only properties, each returning text equal to
' its own property name. TableDBParameter in the same namespace passes these strings as the
' parameter name to GetSqlParameter, so a column is renamed here once rather than at every use.
Imports MyDBTools.DBSQLTool

Namespace DataModule.ficEntrustMemo
''' <summary>
''' The brackets around the property names only escape the identifiers; the returned text carries no
''' brackets, and no getter keeps any state.
''' </summary>
Public Class TableColName

    '表格columnName定義
    Public Shared ReadOnly Property [memoYear]() As String
        Get
            Return "memoYear"
        End Get
    End Property
    Public Shared ReadOnly Property [memoNo]() As String
        Get
            Return "memoNo"
        End Get
    End Property
    Public Shared ReadOnly Property [Memo]() As String
        Get
            Return "Memo"
        End Get
    End Property
    Public Shared ReadOnly Property [memoAliasNo]() As String
        Get
            Return "memoAliasNo"
        End Get
    End Property
    Public Shared ReadOnly Property [memoShareFlag]() As String
        Get
            Return "memoShareFlag"
        End Get
    End Property
    Public Shared ReadOnly Property [memoDelFlag]() As String
        Get
            Return "memoDelFlag"
        End Get
    End Property
    Public Shared ReadOnly Property [memoEditFlag]() As String
        Get
            Return "memoEditFlag"
        End Get
    End Property
    Public Shared ReadOnly Property [memoShowFlag]() As String
        Get
            Return "memoShowFlag"
        End Get
    End Property
End Class
End Namespace
