' Maps each mmsMsgTemplate column to the SqlDbType that TableDBParameter passes along with the
' column's value, using one shared read-only property named after each column. These types decide
' how values are sent: Int for the key, NVarChar (Unicode) or VarChar (non-Unicode) for text, and
' DateTime for the two time stamps.
Namespace DataModule.mmsMsgTemplate
Public Class TableDataType
#Region " "
    Public Shared ReadOnly Property mmtNo() As SqlDbType
        Get
            Return SqlDbType.Int
        End Get
    End Property

    Public Shared ReadOnly Property mmtSubject() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    ''' <summary>
    ''' Uses VarChar, unlike the NVarChar subject, so content is sent as non-Unicode text.
    ''' </summary>
    Public Shared ReadOnly Property mmtContent() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mmtCateCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property mmtMode() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mmtCreateUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mmtCreateDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property mmtModifyUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property mmtModifyDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property mmtAliasName() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
#End Region
End Class
End Namespace
