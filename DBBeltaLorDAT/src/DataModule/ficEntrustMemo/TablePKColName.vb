' Supplies the memo table's two key column names, memoYear and memoNo, as shared read-only
' strings.
Namespace DataModule.ficEntrustMemo
Public Class TablePKColName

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

End Class
End Namespace
