' Supplies the message-template table's column names as shared read-only strings, each equal to
' its property name, so code can name columns through compiled members. mmtNo is also returned by
' TableIdentityColName and TablePKColName in this namespace, which makes it both the identity
' column and the key column. Any caller that builds parameters or SQL from these names depends on
' their exact spelling, so renaming a returned string renames the column as the code sees it.
Namespace DataModule.mmsMsgTemplate
    Public Class TableColName
        Public Shared ReadOnly Property mmtNo() As String
            Get
                Return "mmtNo"
            End Get
        End Property

        Public Shared ReadOnly Property mmtSubject() As String
            Get
                Return "mmtSubject"
            End Get
        End Property

        Public Shared ReadOnly Property mmtContent() As String
            Get
                Return "mmtContent"
            End Get
        End Property

        Public Shared ReadOnly Property mmtCateCode() As String
            Get
                Return "mmtCateCode"
            End Get
        End Property

        Public Shared ReadOnly Property mmtMode() As String
            Get
                Return "mmtMode"
            End Get
        End Property

        Public Shared ReadOnly Property mmtCreateUser() As String
            Get
                Return "mmtCreateUser"
            End Get
        End Property

        Public Shared ReadOnly Property mmtCreateDTime() As String
            Get
                Return "mmtCreateDTime"
            End Get
        End Property

        Public Shared ReadOnly Property mmtModifyUser() As String
            Get
                Return "mmtModifyUser"
            End Get
        End Property

        Public Shared ReadOnly Property mmtModifyDTime() As String
            Get
                Return "mmtModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property mmtAliasName() As String
            Get
                Return "mmtAliasName"
            End Get
        End Property

    End Class
End Namespace
