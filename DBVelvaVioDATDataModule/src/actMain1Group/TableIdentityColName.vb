' Returns the three names acmYear, acmNo and acmNo1, each equal to its property name and identical
' to the values in TablePKColName.
Namespace actMain1Group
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
    End Class
End Namespace
