' Holds fixed column names and SQL Server types for the two key columns, PrjCaseKeys and MemoKeys,
' plus "Old" names that stand for each key's earlier value. TableDBParameter ties these together:
' each of its properties passes a name from TableColName or TablePKColNameOld, the caller's value
' and a type from TableDataType to MyDBTools.DBSQLTool.GetSqlParameter. Every member is Shared and
' read-only, so callers never create an instance.
Imports System.Data.SqlDbType
Namespace DataModule.RelEntrustMemoFinal
    ''' <summary>
    ''' These names differ from the current column names, so one statement can carry both the old
    ''' and the new value of a key as separately named parameters.
    ''' </summary>
    <Serializable()> Public Class TablePKColNameOld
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

    <Serializable()> Public Class TableIdentityColName
    End Class

    ''' <summary>
    ''' Returns the same strings as TableColName, so a key name is identical whichever class a
    ''' caller reads it from.
    ''' </summary>
    <Serializable()> Public Class TablePKColName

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

    <Serializable()> Public Class TableColName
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

    <Serializable()> Public Class TableDBParameter

        ''' <summary>
        ''' The old key takes its type from the current column's entry in TableDataType, so old and
        ''' new values are always bound with the same type, and changing that entry changes both.
        ''' </summary>
        Public Shared ReadOnly Property OldPrjCaseKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldPrjCaseKeys, parValue, _
                               TableDataType.PrjCaseKeys)
            End Get
        End Property

        Public Shared ReadOnly Property PrjCaseKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PrjCaseKeys, parValue, _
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
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.MemoKeys, parValue, _
                               TableDataType.MemoKeys)
            End Get
        End Property

    End Class

    <Serializable()> Public Class TableDataType

        ''' <summary>
        ''' VarChar resolves to SqlDbType.VarChar through the Imports at the top of the file. The
        ''' key parameters built in TableDBParameter all take their type from these two properties.
        ''' </summary>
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
