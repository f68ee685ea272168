' Describes the RelSubSidyMemoFinal table for SQL that is built elsewhere: its name, its two key
' columns, the names for their previous values, the placeholder text used in SQL statements, and
' the SQL Server type of each key. TableDBParameter builds a parameter by passing a column name,
' the caller's string unchanged and a TableDataType entry to MyDBTools.DBSQLTool.GetSqlParameter.
' TableDBPara supplies the matching placeholder strings that go into the command text. A renamed
' column therefore has to change in the name classes and in TableDBPara together.
Imports System.Data.SqlDbType

Namespace DataModule.RelSubSidyMemoFinal
    ''' <summary>
    ''' Previous-value names for the two keys, kept apart from the current names so an update can
    ''' bind a key's old value and its new value at the same time.
    ''' </summary>
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldPrjCaseKeys() As String
            Get
                Return "OldPrjCaseKeys"
            End Get
        End Property

        Public Shared ReadOnly Property OldMemoKeys() As String
            Get
                Return "OldMemoKeys"
            End Get
        End Property
    End Class

    Public Class TableIdentityColName
    End Class

    Public Class TablePKColName

        Public Shared ReadOnly Property PrjCaseKeys() As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property

        Public Shared ReadOnly Property MemoKeys() As String
            Get
                Return "MemoKeys"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns the same strings as TablePKColName. However, TableDBParameter reads its names from
    ''' this class, so a change made here is the one that reaches the built parameters.
    ''' </summary>
    Public Class TableDBColName
        Public Shared ReadOnly Property PrjCaseKeys() As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property

        Public Shared ReadOnly Property MemoKeys() As String
            Get
                Return "MemoKeys"
            End Get
        End Property
    End Class

    Public Class TableDBParameter

        ''' <summary>
        ''' Old-key parameters use names from TablePKColNameOld but the current columns' types from
        ''' TableDataType, so both values of a key are bound as VarChar. Each read calls
        ''' GetSqlParameter again with the value given.
        ''' </summary>
        Public Shared ReadOnly Property OldPrjCaseKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldPrjCaseKeys, parValue, _
                               TableDataType.PrjCaseKeys)
            End Get
        End Property

        Public Shared ReadOnly Property PrjCaseKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableDBColName.PrjCaseKeys, parValue, _
                               TableDataType.PrjCaseKeys)
            End Get
        End Property

        Public Shared ReadOnly Property OldMemoKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldMemoKeys, parValue, _
                               TableDataType.MemoKeys)
            End Get
        End Property

        Public Shared ReadOnly Property MemoKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableDBColName.MemoKeys, parValue, _
                               TableDataType.MemoKeys)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The name is returned as a bare string for building SQL text, with no brackets or schema
    ''' prefix added here.
    ''' </summary>
    Public Class TableDBName
        Public Shared ReadOnly Property RelSubSidyMemoFinal() As String
            Get
                Return "RelSubSidyMemoFinal"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Placeholders as they appear in the SQL text; they match the names TableDBParameter gives its
    ''' parameters ("@par" before the column name).
    ''' </summary>
    Public Class TableDBPara
        Public Shared ReadOnly Property PrjCaseKeys() As String
            Get
                Return "@parPrjCaseKeys"
            End Get
        End Property

        Public Shared ReadOnly Property MemoKeys() As String
            Get
                Return "@parMemoKeys"
            End Get
        End Property

        ''' <summary>
        ''' These placeholders belong to the names in TablePKColNameOld. A statement that binds the
        ''' OldPrjCaseKeys or OldMemoKeys parameters must use these strings in its text.
        ''' </summary>
        Public Shared ReadOnly Property OldPrjCaseKeys() As String
            Get
                Return "@parOldPrjCaseKeys"
            End Get
        End Property

        Public Shared ReadOnly Property OldMemoKeys() As String
            Get
                Return "@parOldMemoKeys"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Both keys map to SqlDbType.VarChar through the Imports at the top of the file. Every
    ''' parameter in TableDBParameter reads its type from here.
    ''' </summary>
    Public Class TableDataType

        Public Shared ReadOnly Property PrjCaseKeys() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property MemoKeys() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

    End Class
End Namespace
