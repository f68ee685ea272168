Namespace DataModule.ficEntrustMemo
''' <summary>
''' Names for the earlier key values of a memo row. Each is the key column name with an Old
''' prefix, so the old and the new key can be bound in one statement without a clash.
''' </summary>
Public Class TablePKColNameOld

    '舊值PK
    Public Shared ReadOnly Property [OldmemoYear]() As String
        Get
            Return "OldmemoYear"
        End Get
    End Property
    Public Shared ReadOnly Property [OldmemoNo]() As String
        Get
            Return "OldmemoNo"
        End Get
    End Property

End Class
End Namespace
