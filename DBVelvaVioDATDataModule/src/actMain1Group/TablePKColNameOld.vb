' Gives Old-prefixed names for the three key columns, which TableDBParameter uses so earlier key
' values bind apart from new ones.
Namespace actMain1Group
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldacmYear() As String
            Get
                Return "OldacmYear"
            End Get
        End Property

        Public Shared ReadOnly Property OldacmNo() As String
            Get
                Return "OldacmNo"
            End Get
        End Property

        Public Shared ReadOnly Property OldacmNo1() As String
            Get
                Return "OldacmNo1"
            End Get
        End Property
    End Class
End Namespace
