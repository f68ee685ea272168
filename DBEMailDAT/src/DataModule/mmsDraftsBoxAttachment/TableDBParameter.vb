' Builds SqlParameter objects for the drafts-box attachment table. Each property takes the column
' name from TableColName or TablePKColNameOld and the type from TableDataType, and hands both with
' the value to DBSQLTool.GetSqlParameter. Each key column gets two properties, a plain one and an
' Old one, so a command can refer to a key's earlier and current values under different names.
' Text columns turn Nothing or "" into SqlString.Null. The binary content and the length column
' have their own null rules, described at those properties.
Imports System.Data.SqlClient
Imports MyDBTools

Namespace DataModule.mmsDraftsBoxAttachment
    Public Class TableDBParameter
        ''' <summary>
        ''' The parameter is named OlddraftsNo but typed Int like draftsNo; an argument of 0 is sent
        ''' as 0, not as null.
        ''' </summary>
        Public Shared ReadOnly Property OlddraftsNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OlddraftsNo, parValue, TableDataType.draftsNo)
            End Get
        End Property

        Public Shared ReadOnly Property draftsNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.draftsNo, parValue, TableDataType.draftsNo)
            End Get
        End Property

        ''' <summary>
        ''' attNo is typed SmallInt, so although the argument is an Integer, the value needs to stay
        ''' within -32768 to 32767; the same holds for attNo below.
        ''' </summary>
        Public Shared ReadOnly Property OldattNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldattNo, parValue, TableDataType.attNo)
            End Get
        End Property

        Public Shared ReadOnly Property attNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.attNo, parValue, TableDataType.attNo)
            End Get
        End Property


        ''' <summary>
        ''' The file name is NVarChar, which keeps Unicode names; "" or Nothing gives null.
        ''' </summary>
        Public Shared ReadOnly Property attFileName(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attFileName, System.Data.SqlTypes.SqlString.Null, TableDataType.attFileName)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attFileName, parValue, TableDataType.attFileName)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The extension is VarChar and follows the same empty-to-null rule.
        ''' </summary>
        Public Shared ReadOnly Property attExtension(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attExtension, System.Data.SqlTypes.SqlString.Null, TableDataType.attExtension)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attExtension, parValue, TableDataType.attExtension)
                End If
            End Get
        End Property


        ''' <summary>
        ''' An empty array such as New Byte() {} is sent as a database null under the VarBinary
        ''' type, and a non-empty array is passed through. The argument must not be Nothing, because
        ''' its Length is read before anything else.
        ''' </summary>
        Public Shared ReadOnly Property attContent(ByVal parValue As Byte()) As SqlParameter
            Get
                If (parValue.Length > 0) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attContent, parValue, TableDataType.attContent)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attContent, System.Data.SqlTypes.SqlString.Null, TableDataType.attContent)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The content type is plain VarChar text, and "" or Nothing becomes null.
        ''' </summary>
        Public Shared ReadOnly Property attContentType(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attContentType, System.Data.SqlTypes.SqlString.Null, TableDataType.attContentType)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attContentType, parValue, TableDataType.attContentType)
                End If
            End Get
        End Property


        ''' <summary>
        ''' A length of 0 is sent as a database null instead of 0, so a zero-byte attachment and an
        ''' unset length both arrive as null. Any other Integer, negative values included, is passed
        ''' through as Int.
        ''' </summary>
        Public Shared ReadOnly Property attLength(ByVal parValue As Integer) As SqlParameter
            Get
                If (parValue = 0) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attLength, System.Data.SqlTypes.SqlInt16.Null, TableDataType.attLength)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attLength, parValue, TableDataType.attLength)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Memo and description both use NVarChar and the empty-to-null rule.
        ''' </summary>
        Public Shared ReadOnly Property attMemo(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.attMemo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attMemo, parValue, TableDataType.attMemo)
                End If
            End Get
        End Property


        Public Shared ReadOnly Property attDesc(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attDesc, System.Data.SqlTypes.SqlString.Null, TableDataType.attDesc)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attDesc, parValue, TableDataType.attDesc)
                End If
            End Get
        End Property

    End Class
End Namespace
