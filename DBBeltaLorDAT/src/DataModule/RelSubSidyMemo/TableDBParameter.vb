' Creates SqlClient parameters for the three RelSubSidyMemo key columns through
' DBSQLTool.GetSqlParameter, taking names from TableColName or TablePKColNameOld and types from
' TableDataType. Values pass through untouched, with no substitution of SqlString.Null, so how
' null is handled is decided inside GetSqlParameter.
Imports MyDBTools

Namespace DataModule.RelSubSidyMemo
    Public Class TableDBParameter
        ''' <summary>
        ''' Each Old parameter borrows the current key's type but gets its own name, so one command
        ''' can carry the old and the new value of the same key.
        ''' </summary>
        Public Shared ReadOnly Property OldActKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldActKeys, parValue, TableDataType.ActKeys)
            End Get
        End Property

        Public Shared ReadOnly Property ActKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.ActKeys, parValue, TableDataType.ActKeys)
            End Get
        End Property

        Public Shared ReadOnly Property OldPrjCaseKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldPrjCaseKeys, parValue, TableDataType.PrjCaseKeys)
            End Get
        End Property

        Public Shared ReadOnly Property PrjCaseKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.PrjCaseKeys, parValue, TableDataType.PrjCaseKeys)
            End Get
        End Property

        Public Shared ReadOnly Property OldMemoKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldMemoKeys, parValue, TableDataType.MemoKeys)
            End Get
        End Property

        Public Shared ReadOnly Property MemoKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.MemoKeys, parValue, TableDataType.MemoKeys)
            End Get
        End Property


    End Class
End Namespace
