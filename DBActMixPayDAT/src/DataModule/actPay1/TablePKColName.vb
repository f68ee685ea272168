' Provides three fixed sets of key names for the pay records. TablePKColName and
' TableIdentityColName return the same five strings as the matching entries of TableDBColName.
' TablePKColNameOld returns each of them prefixed with Old, giving a second name per key that
' cannot collide with a column name, for example OldacpPayNo beside acpPayNo. Because the strings
' are duplicated across these three classes and TableDBColName, a change to a key has to be
' applied in each.
Namespace DataModule.actPay1
    ''' <summary>
    ''' The Old names have no matching entry in TableDBColName or TableDataType, so no SQL type can
    ''' be looked up under them.
    ''' </summary>
    Public Class TablePKColNameOld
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
        Public Shared ReadOnly Property OldacpPayNo1 As String
            Get
                Return "OldacpPayNo1"
            End Get
        End Property
    End Class
End Namespace

Namespace DataModule.actPay1
    ''' <summary>
    ''' Lists the same five names as TablePKColName, string for string, under a separate class.
    ''' </summary>
    Public Class TableIdentityColName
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
        Public Shared ReadOnly Property acpPayNo1 As String
            Get
                Return "acpPayNo1"
            End Get
        End Property
    End Class

    Public Class TablePKColName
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
        Public Shared ReadOnly Property acpPayNo1 As String
            Get
                Return "acpPayNo1"
            End Get
        End Property
    End Class
End Namespace
