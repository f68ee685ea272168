' Builds SqlClient.SqlParameter objects for the mmsMsgTemplate columns, with one shared read-only
' property per column that takes the value as its argument. Each getter pairs a column name from
' TableColName, or from TablePKColNameOld for the Old key, with the matching SqlDbType from
' TableDataType. It passes both, along with the value, to MyDBTools.DBSQLTool.GetSqlParameter.
' String properties turn Nothing or empty input into SqlString.Null, while the two Int32 key
' properties pass their value through unchanged. Every read of a property makes a new call to
' GetSqlParameter.
Namespace DataModule.mmsMsgTemplate
Public Class TableDBParameter
#Region " "
    ''' <summary>
    ''' Uses the Old-prefixed name from TablePKColNameOld but the same Int type as mmtNo. A
    ''' statement can therefore carry the key's current and Old values as two separately named
    ''' parameters. Zero and negative values are passed unchanged.
    ''' </summary>
    Public Shared ReadOnly Property OldmmtNo(ByVal parValue As Int32) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmmtNo, parValue, TableDataType.mmtNo)
        End Get
    End Property

    ''' <summary>
    ''' Int32 cannot be Nothing, so this property has no null branch, and a key of 0 is sent as 0
    ''' rather than as a database null.
    ''' </summary>
    Public Shared ReadOnly Property mmtNo(ByVal parValue As Int32) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtNo, parValue, TableDataType.mmtNo)
        End Get
    End Property

    Public Shared ReadOnly Property mmtSubject(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' In Visual Basic, comparing a String with Nothing using <> treats Nothing as an empty
            ' string, so both Nothing and "" take the Else branch. For example, mmtSubject("")
            ' yields SqlString.Null, while mmtSubject(" ") with one space is not equal to Nothing
            ' and is passed through as text.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtSubject, parValue, TableDataType.mmtSubject)
            Else
                ' SqlString.Null stands for a database null rather than an empty string, so the
                ' column must accept nulls before an empty subject can be stored.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtSubject, SqlTypes.SqlString.Null, TableDataType.mmtSubject)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Content is sent with TableDataType.mmtContent, which is VarChar, not the NVarChar used for
    ''' the subject.
    ''' </summary>
    Public Shared ReadOnly Property mmtContent(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtContent, parValue, TableDataType.mmtContent)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtContent, SqlTypes.SqlString.Null, TableDataType.mmtContent)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mmtCateCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtCateCode, parValue, TableDataType.mmtCateCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtCateCode, SqlTypes.SqlString.Null, TableDataType.mmtCateCode)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mmtMode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtMode, parValue, TableDataType.mmtMode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtMode, SqlTypes.SqlString.Null, TableDataType.mmtMode)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mmtCreateUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtCreateUser, parValue, TableDataType.mmtCreateUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtCreateUser, SqlTypes.SqlString.Null, TableDataType.mmtCreateUser)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The time value arrives as a String and is handed over together with
    ''' TableDataType.mmtCreateDTime, which is DateTime. An empty string becomes null here, as in
    ''' the other string properties.
    ''' </summary>
    Public Shared ReadOnly Property mmtCreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtCreateDTime, parValue, TableDataType.mmtCreateDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtCreateDTime, SqlTypes.SqlString.Null, TableDataType.mmtCreateDTime)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mmtModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtModifyUser, parValue, TableDataType.mmtModifyUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtModifyUser, SqlTypes.SqlString.Null, TableDataType.mmtModifyUser)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mmtModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtModifyDTime, parValue, TableDataType.mmtModifyDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtModifyDTime, SqlTypes.SqlString.Null, TableDataType.mmtModifyDTime)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mmtAliasName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtAliasName, parValue, TableDataType.mmtAliasName)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mmtAliasName, SqlTypes.SqlString.Null, TableDataType.mmtAliasName)
            End If
        End Get
    End Property
#End Region
End Class
End Namespace
