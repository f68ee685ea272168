' Builds SqlParameter objects for the outbox attachment table, one shared read-only property per
' column. Each property passes MyDBTools.DBSQLTool.GetSqlParameter a column name, the caller's
' value and the SqlDbType from the TableDataType property of the same name, so a parameter's name,
' value and type stay in step. The Old-prefixed properties take their names from TablePKColNameOld
' instead of TableColName, which gives a second parameter for each key column so a statement can
' match a row by its previous key while it sets new values. Optional columns turn missing values
' into typed SQL NULLs before the call.
Imports MyDBTools
Namespace DataModule.mmsOutBoxAttachment
Public Class TableDBParameter
    ''' <summary>
    ''' Key parameters pass the value as given and have no NULL branch, so 0 is sent as 0.
    ''' </summary>
    Public Shared ReadOnly Property OldmailYear(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmailYear, parValue, TableDataType.mailYear)
        End Get
    End Property

    Public Shared ReadOnly Property mailYear(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailYear, parValue, TableDataType.mailYear)
        End Get
    End Property

    Public Shared ReadOnly Property OldmailNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmailNo, parValue, TableDataType.mailNo)
        End Get
    End Property

    Public Shared ReadOnly Property mailNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailNo, parValue, TableDataType.mailNo)
        End Get
    End Property

    Public Shared ReadOnly Property OldattNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldattNo, parValue, TableDataType.attNo)
        End Get
    End Property

    Public Shared ReadOnly Property attNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attNo, parValue, TableDataType.attNo)
        End Get
    End Property

    Public Shared ReadOnly Property attFileName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' In Visual Basic, comparing a string with Nothing by <> treats an empty string as
            ' equal to Nothing, so both Nothing and "" take the NULL branch, while " " is not
            ' empty and is passed through.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attFileName, parValue, TableDataType.attFileName)
            Else
                ' Both branches use the same column name and SqlDbType; only the value changes, to
                ' SqlString.Null.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attFileName, Data.SqlTypes.SqlString.Null, TableDataType.attFileName)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property attExtension(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attExtension, parValue, TableDataType.attExtension)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attExtension, Data.SqlTypes.SqlString.Null, TableDataType.attExtension)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property attContent(ByVal parValue As Byte()) As SqlClient.SqlParameter
        Get
            ' A missing array and a zero-length array both become SqlBinary.Null, so an empty file
            ' is stored as NULL rather than zero bytes; AndAlso keeps Length from being read on
            ' Nothing.
            If parValue IsNot Nothing AndAlso (parValue.Length > 0) Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attContent, parValue, TableDataType.attContent)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attContent, Data.SqlTypes.SqlBinary.Null, TableDataType.attContent)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property attContentType(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attContentType, parValue, TableDataType.attContentType)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attContentType, Data.SqlTypes.SqlString.Null, TableDataType.attContentType)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property attLength(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' For an Integer, <> Nothing means <> 0, so a length of 0 is sent as NULL and every
            ' other value, negatives included, passes through; for example, 0 gives NULL and 2048
            ' gives 2048.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attLength, parValue, TableDataType.attLength)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attLength, Data.SqlTypes.SqlInt16.Null, TableDataType.attLength)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property attMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attMemo, parValue, TableDataType.attMemo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attMemo, Data.SqlTypes.SqlString.Null, TableDataType.attMemo)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property attDesc(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attDesc, parValue, TableDataType.attDesc)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attDesc, Data.SqlTypes.SqlString.Null, TableDataType.attDesc)
            End If
        End Get
    End Property

End Class
End Namespace
