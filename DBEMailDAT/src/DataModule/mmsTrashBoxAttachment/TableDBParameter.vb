' Builds typed SQL Server parameters for the trash-box attachment table, one shared read-only
' property per column, each handing GetSqlParameter the column name, the value and that column's
' SqlDbType from TableDataType. Key properties pass their value straight through. The other
' properties turn VB's default value into a database null: 0 for Integer inputs, and Nothing or
' the empty string for String inputs. The Old-prefixed properties take their names from
' TablePKColNameOld instead of TableColName, so a previous key value can be bound beside the
' current one. TableDataType is the one place each column's database type is set.
Imports DB.EMail.DAT.DataModule.mmsTrashBoxAttachment
Imports MyDBTools.DBSQLTool

Namespace DataModule
#Region "mmsTrashBoxAttachment"
Namespace mmsTrashBoxAttachment
    Public Class TableDBParameter
        ''' <summary>
        ''' Uses the same data type as trashNo but takes its name from TablePKColNameOld rather than
        ''' TableColName.
        ''' </summary>
        Public Shared ReadOnly Property OldtrashNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldtrashNo, parValue, TableDataType.trashNo)
            End Get
        End Property
        ''' <summary>
        ''' Key column with no zero check, so 0 is sent as a real value, unlike the non-key Integer
        ''' columns below.
        ''' </summary>
        Public Shared ReadOnly Property trashNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.trashNo, parValue, TableDataType.trashNo)
            End Get
        End Property
        Public Shared ReadOnly Property OldattNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' Pairs with attNo the way OldtrashNo pairs with trashNo: same data type, name
                ' taken from the old primary-key name set.
                Return GetSqlParameter(TablePKColNameOld.OldattNo, parValue, TableDataType.attNo)
            End Get
        End Property
        ''' <summary>
        ''' TableDataType declares this column SmallInt although the property accepts an Integer, so
        ''' values belong in the range -32768 to 32767.
        ''' </summary>
        Public Shared ReadOnly Property attNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.attNo, parValue, TableDataType.attNo)
            End Get
        End Property
        Public Shared ReadOnly Property mailYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' For an Integer, Nothing means 0, so a mailYear of 0 becomes a database null
                ' while any other value, such as 5, is sent as given.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.mailYear, parValue, TableDataType.mailYear)
                Else
                    Return GetSqlParameter(TableColName.mailYear, SqlTypes.SqlInt16.Null, TableDataType.mailYear)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' Same rule as mailYear: 0 is sent as null, and any non-zero number is passed
                ' through unchanged.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.mailNo, parValue, TableDataType.mailNo)
                Else
                    Return GetSqlParameter(TableColName.mailNo, SqlTypes.SqlInt16.Null, TableDataType.mailNo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attFileName(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                ' VB string comparison treats Nothing and "" as equal, so both a missing and an
                ' empty file name end up as a database null.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.attFileName, parValue, TableDataType.attFileName)
                Else
                    Return GetSqlParameter(TableColName.attFileName, SqlTypes.SqlString.Null, TableDataType.attFileName)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attExtension(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.attExtension, parValue, TableDataType.attExtension)
                Else
                    Return GetSqlParameter(TableColName.attExtension, SqlTypes.SqlString.Null, TableDataType.attExtension)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attContent(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    ' The text is encoded as UTF-8 bytes to match the VarBinary type. For example,
                    ' "abc" becomes three bytes, while each non-ASCII character takes two or more
                    ' bytes.
                    Return GetSqlParameter(TableColName.attContent, System.Text.Encoding.UTF8.GetBytes(parValue), TableDataType.attContent)
                Else
                    Return GetSqlParameter(TableColName.attContent, SqlTypes.SqlString.Null, TableDataType.attContent)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attContentType(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.attContentType, parValue, TableDataType.attContentType)
                Else
                    Return GetSqlParameter(TableColName.attContentType, SqlTypes.SqlString.Null, TableDataType.attContentType)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attLength(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' A length of 0 is sent as null, so a zero-length attachment is stored the same
                ' way as one with no length at all.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.attLength, parValue, TableDataType.attLength)
                Else
                    Return GetSqlParameter(TableColName.attLength, SqlTypes.SqlInt16.Null, TableDataType.attLength)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attMemo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.attMemo, parValue, TableDataType.attMemo)
                Else
                    Return GetSqlParameter(TableColName.attMemo, SqlTypes.SqlString.Null, TableDataType.attMemo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attDesc(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                ' The same null rule as the other String columns applies here: Nothing or ""
                ' becomes a database null.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.attDesc, parValue, TableDataType.attDesc)
                Else
                    Return GetSqlParameter(TableColName.attDesc, SqlTypes.SqlString.Null, TableDataType.attDesc)
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Maps each column to its SqlDbType, and every TableDBParameter property reads its type from
    ''' here. Changing an entry changes every parameter built for that column, including the Old key
    ''' variant.
    ''' </summary>
    Public Class TableDataType
        Public Shared ReadOnly Property trashNo As Data.SqlDbType
            Get
                Return Data.SqlDbType.Int
            End Get
        End Property
        Public Shared ReadOnly Property attNo As Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property
        Public Shared ReadOnly Property mailYear As Data.SqlDbType
            Get
                Return Data.SqlDbType.SmallInt
            End Get
        End Property
        Public Shared ReadOnly Property mailNo As Data.SqlDbType
            Get
                Return Data.SqlDbType.Int
            End Get
        End Property
        Public Shared ReadOnly Property attFileName As Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property attExtension As Data.SqlDbType
            Get
                Return Data.SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' VarBinary matches the byte array that attContent builds from the string.
        ''' </summary>
        Public Shared ReadOnly Property attContent As Data.SqlDbType
            Get
                Return Data.SqlDbType.VarBinary
            End Get
        End Property
        Public Shared ReadOnly Property attContentType As Data.SqlDbType
            Get
                Return Data.SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property attLength As Data.SqlDbType
            Get
                Return Data.SqlDbType.Int
            End Get
        End Property
        Public Shared ReadOnly Property attMemo As Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property attDesc As Data.SqlDbType
            Get
                Return Data.SqlDbType.NVarChar
            End Get
        End Property
    End Class

End Namespace
#End Region

End Namespace
