' Builds a SqlParameter per actMain1Group column by passing DBSQLTool.GetSqlParameter a name from
' TableColName or TablePKColNameOld, the caller's value and the SqlDbType from TableDataType. The
' three key columns come in plain and Old-prefixed forms that share one type, so a statement can
' locate a row by its earlier key while setting new values. Non-key columns swap in a typed SQL
' null when the value equals Nothing.
Imports System.Data.SqlTypes
Imports MyDBTools
Imports System.Data.SqlClient

Namespace actMain1Group
    Public Class TableDBParameter
        ''' <summary>
        ''' Key parameters bind 0 as 0; only the non-key properties below map a default value to
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        Public Shared ReadOnly Property OldacmNo1(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldacmNo1, parValue, TableDataType.acmNo1)
            End Get
        End Property

        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
            End Get
        End Property

        ''' <summary>
        ''' For an Integer, Nothing is 0, so acmTopNo1(0) binds SqlInt16.Null and acmTopNo1(5) binds
        ''' 5. The null is SqlInt16 to match the SmallInt type, though the property accepts any
        ''' Integer, beyond that type's -32768 to 32767 range.
        ''' </summary>
        Public Shared ReadOnly Property acmTopNo1(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.acmTopNo1, parValue, TableDataType.acmTopNo1)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.acmTopNo1, SqlInt16.Null, TableDataType.acmTopNo1)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same zero-to-null rule as acmTopNo1, binding SqlInt16.Null for an argument
        ''' of 0.
        ''' </summary>
        Public Shared ReadOnly Property acmSourNo1(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.acmSourNo1, parValue, TableDataType.acmSourNo1)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.acmSourNo1, SqlInt16.Null, TableDataType.acmSourNo1)
                End If
            End Get
        End Property

        ''' <summary>
        ''' In VB a Nothing or empty string compares equal to Nothing, so either one is bound as
        ''' SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmModifyUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.acmModifyUser, parValue, TableDataType.acmModifyUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.acmModifyUser, SqlString.Null, TableDataType.acmModifyUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' A text value paired with the DateTime type from TableDataType; the null case is
        ''' SqlString.Null, not a date null.
        ''' </summary>
        Public Shared ReadOnly Property acmModifyDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.acmModifyDTime, parValue, TableDataType.acmModifyDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.acmModifyDTime, SqlString.Null, TableDataType.acmModifyDTime)
                End If
            End Get
        End Property

    End Class
End Namespace
