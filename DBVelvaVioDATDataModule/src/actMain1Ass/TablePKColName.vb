' Returns the four key column names of the actMain1Ass table: acmYear, acmNo, acmNo1 and assNo.
' TablePKColNameOld holds the same names with an Old prefix for binding earlier key values.
Namespace actMain1Ass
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

        Public Shared ReadOnly Property assNo() As String
            Get
                Return "assNo"
            End Get
        End Property
    End Class
End Namespace
