' Provides ten Shared ReadOnly properties whose names and returned strings are the ten names of
' TablePKColName, each prefixed with Old and kept in the same order.
Namespace DataModule.actPayVisa
Public Class TablePKColNameOld
    ''' <summary>
    ''' Both the identifier and the literal carry the prefix, so the rule that a property returns
    ''' exactly its own name still holds, and this class offers no way to get the unprefixed string.
    ''' </summary>
    Public Shared ReadOnly Property OldacmYear As String
        Get
            Return "OldacmYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo As String
        Get
            Return "OldacmNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacpPayYear As String
        Get
            Return "OldacpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldacpPayNo As String
        Get
            Return "OldacpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvNo As String
        Get
            Return "OldacvNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo1 As String
        Get
            Return "OldacmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvNo1 As String
        Get
            Return "OldacvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmNo2 As String
        Get
            Return "OldacmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property OldacvNo2 As String
        Get
            Return "OldacvNo2"
        End Get
    End Property
    ''' <summary>
    ''' OldacvSubNo ends the list, pairing with acvSubNo as the last member of TablePKColName and
    ''' TableIdentityColName.
    ''' </summary>
    Public Shared ReadOnly Property OldacvSubNo As String
        Get
            Return "OldacvSubNo"
        End Get
    End Property
End Class
End Namespace
