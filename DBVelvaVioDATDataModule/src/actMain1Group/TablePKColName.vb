' Returns the three key column names of actMain1Group; TablePKColNameOld holds the same names with
' an Old prefix.
Namespace actMain1Group
    Public Class TablePKColName
        Public Shared ReadOnly Property acmYear() As String
            Get
                Return "acmYear"
            End Get
        End Property

        Public Shared ReadOnly Property acmNo() As String
            Get
                Return "acmNo"
            End Get
        End Property

        Public Shared ReadOnly Property acmNo1() As String
            Get
                Return "acmNo1"
            End Get
        End Property
    End Class
End Namespace
