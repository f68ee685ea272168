' Builds one SqlParameter per column of the actMain1Ass table by handing DBSQLTool.GetSqlParameter
' a name from TableColName or TablePKColNameOld, the caller's value and the SqlDbType from
' TableDataType. Key columns come in two forms: the plain one binds the new value, and the Old one
' binds the earlier key value under an Old-prefixed name with the same type. This lets a statement
' find the stored row by its old key while writing new key values. Non-key columns test the value
' against Nothing and substitute a typed SQL null when it matches. No state is kept in this class,
' so every call goes back to GetSqlParameter.
Imports System.Data.SqlTypes
Imports MyDBTools
Imports System.Data.SqlClient

Namespace actMain1Ass
    Public Class TableDBParameter
        ''' <summary>
        ''' Pairs the Old-prefixed name with TableDataType.acmYear, so the old and new acmYear
        ''' parameters share the SmallInt type.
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

        ''' <summary>
        ''' OldacmNo and acmNo use Int, while the other key parts use SmallInt; the Integer argument
        ''' is passed on as given either way.
        ''' </summary>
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
        ''' Key parameters have no null branch, so a key value of 0 is bound as 0 rather than as a
        ''' SQL null.
        ''' </summary>
        Public Shared ReadOnly Property OldassNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldassNo, parValue, TableDataType.assNo)
            End Get
        End Property

        Public Shared ReadOnly Property assNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.assNo, parValue, TableDataType.assNo)
            End Get
        End Property

        ''' <summary>
        ''' For a Double, Nothing converts to 0.0, so the test fails only for zero: acmMoney(0)
        ''' yields SqlMoney.Null, while acmMoney(12.5) binds 12.5 as Money.
        ''' </summary>
        Public Shared ReadOnly Property acmMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.acmMoney, parValue, TableDataType.acmMoney)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.acmMoney, SqlMoney.Null, TableDataType.acmMoney)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property assMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.assMoney, parValue, TableDataType.assMoney)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.assMoney, SqlMoney.Null, TableDataType.assMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' In string comparison VB treats Nothing as a zero-length string. So both a Nothing
        ''' argument and an empty string take the else branch and bind SqlString.Null, while any
        ''' non-empty text is bound as given.
        ''' </summary>
        Public Shared ReadOnly Property assWorkUnitNo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.assWorkUnitNo, parValue, TableDataType.assWorkUnitNo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.assWorkUnitNo, SqlString.Null, TableDataType.assWorkUnitNo)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property assWorkUserNo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.assWorkUserNo, parValue, TableDataType.assWorkUserNo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.assWorkUserNo, SqlString.Null, TableDataType.assWorkUserNo)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property assMemo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.assMemo, parValue, TableDataType.assMemo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.assMemo, SqlString.Null, TableDataType.assMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The value is taken as text although TableDataType pairs this column with DateTime; a
        ''' Nothing or empty string still becomes SqlString.Null rather than a date null.
        ''' </summary>
        Public Shared ReadOnly Property assModifyDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.assModifyDTime, parValue, TableDataType.assModifyDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.assModifyDTime, SqlString.Null, TableDataType.assModifyDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same null rule as the other string columns and is typed NVarChar through
        ''' TableDataType.
        ''' </summary>
        Public Shared ReadOnly Property assModifyUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.assModifyUser, parValue, TableDataType.assModifyUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.assModifyUser, SqlString.Null, TableDataType.assModifyUser)
                End If
            End Get
        End Property

    End Class
End Namespace
