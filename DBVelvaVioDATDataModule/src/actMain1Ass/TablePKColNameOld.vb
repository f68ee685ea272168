' Gives the Old-prefixed names of the four key columns. TableDBParameter uses them as parameter
' names for the earlier key values, so those stay distinct from the new values bound under the
' plain names.
Namespace actMain1Ass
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

        Public Shared ReadOnly Property OldassNo() As String
            Get
                Return "OldassNo"
            End Get
        End Property
    End Class
End Namespace
