' Supplies the literal column names for the actMain1Ass table as shared read-only properties, each
' returning a string equal to its own property name. TableDBParameter passes these strings as the
' parameter name when it builds a SqlParameter for each column, so changing a returned string
' changes the name of the bound parameter.
Namespace actMain1Ass
    Public Class TableColName
        ''' <summary>
        ''' The first four names, acmYear, acmNo, acmNo1 and assNo, are also returned by
        ''' TablePKColName and TableIdentityColName, so a column rename has to be made in all three
        ''' classes.
        ''' </summary>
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

        Public Shared ReadOnly Property acmMoney() As String
            Get
                Return "acmMoney"
            End Get
        End Property

        Public Shared ReadOnly Property assMoney() As String
            Get
                Return "assMoney"
            End Get
        End Property

        Public Shared ReadOnly Property assWorkUnitNo() As String
            Get
                Return "assWorkUnitNo"
            End Get
        End Property

        Public Shared ReadOnly Property assWorkUserNo() As String
            Get
                Return "assWorkUserNo"
            End Get
        End Property

        Public Shared ReadOnly Property assMemo() As String
            Get
                Return "assMemo"
            End Get
        End Property

        Public Shared ReadOnly Property assModifyDTime() As String
            Get
                Return "assModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property assModifyUser() As String
            Get
                Return "assModifyUser"
            End Get
        End Property
    End Class
End Namespace
