' Returns the four names acmYear, acmNo, acmNo1 and assNo as shared read-only strings, each equal
' to its property name and identical to the matching TablePKColName and TableColName values.
Namespace actMain1Ass
    Public Class TableIdentityColName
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
