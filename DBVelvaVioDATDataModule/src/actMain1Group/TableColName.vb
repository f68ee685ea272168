' Supplies the literal column names for the actMain1Group table, each returned string equal to its
' property name. TableDBParameter uses them as parameter names, and acmYear, acmNo and acmNo1 are
' repeated in TablePKColName and TableIdentityColName. According to TableDataType, acmTopNo1 and
' acmSourNo1 hold SmallInt values, so renaming any column means editing every class that repeats
' it.
Namespace actMain1Group
    Public Class TableColName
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

        Public Shared ReadOnly Property acmTopNo1() As String
            Get
                Return "acmTopNo1"
            End Get
        End Property

        Public Shared ReadOnly Property acmSourNo1() As String
            Get
                Return "acmSourNo1"
            End Get
        End Property

        Public Shared ReadOnly Property acmModifyUser() As String
            Get
                Return "acmModifyUser"
            End Get
        End Property

        Public Shared ReadOnly Property acmModifyDTime() As String
            Get
                Return "acmModifyDTime"
            End Get
        End Property
    End Class
End Namespace
