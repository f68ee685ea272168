' Lists, as Shared ReadOnly properties that each return their own identifier, the same ten names
' in the same order found at the start of TableColName and in TablePKColName.
Namespace DataModule.actPayVisa
Public Class TableIdentityColName
    ''' <summary>
    ''' The members here match TablePKColName name for name; changing one literal here but not there
    ''' would make TableIdentityColName.acmYear and TablePKColName.acmYear return different strings.
    ''' </summary>
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear As String
        Get
            Return "acpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo As String
        Get
            Return "acpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As String
        Get
            Return "acvNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1 As String
        Get
            Return "acmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1 As String
        Get
            Return "acvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo2 As String
        Get
            Return "acmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo2 As String
        Get
            Return "acvNo2"
        End Get
    End Property
    ''' <summary>
    ''' acvSubNo is the last of the ten, matching the end of the key block in TableColName.
    ''' </summary>
    Public Shared ReadOnly Property acvSubNo As String
        Get
            Return "acvSubNo"
        End Get
    End Property
End Class
End Namespace
