Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool

Namespace DataModule.RelActTrlData
    ''' <summary>
    ''' Builds one typed SqlParameter per column of RelActTrlData. GetSqlParameter puts "@par" in
    ''' front of each name, so the names match the placeholders in the DAL's SQL. The Old* keys carry
    ''' the key name with "Old" in front and the type of that key.
    ''' </summary>
    Public Class TableDBParameter

        ''' <summary>
        ''' Key properties pass the value through unchanged, with no empty check.
        ''' </summary>
        Public Shared ReadOnly Property OldAbsence_No(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter("Old" & TablePKColName.Absence_No, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property Absence_No(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColName.Absence_No, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property OldActKeys(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter("Old" & TablePKColName.ActKeys, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property ActKeys(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColName.ActKeys, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property OldacvOutlayCode(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter("Old" & TablePKColName.acvOutlayCode, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColName.acvOutlayCode, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property OldacvPlanCode(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter("Old" & TablePKColName.acvPlanCode, parValue, SqlDbType.VarChar)
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColName.acvPlanCode, parValue, SqlDbType.VarChar)
            End Get
        End Property

        ''' <summary>
        ''' The only non-key column. A year of 0 means "not given" and is sent as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter("acvOutlayYear", parValue, SqlDbType.SmallInt)
                Else
                    Return GetSqlParameter("acvOutlayYear", SqlInt16.Null, SqlDbType.SmallInt)
                End If
            End Get
        End Property

    End Class
End Namespace
