' Builds SqlParameter objects for the memo table by handing GetSqlParameter a name from
' TableColName, or from TablePKColNameOld for the old key, together with a value and the SqlDbType
' from TableDataType. The year and number keys, old and new, pass their value straight through.
' Every other property first compares the value with VB's Nothing and sends a SQL null in its
' place when they match. Nothing is cached, so each read calls GetSqlParameter again.
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool

Namespace DataModule.ficEntrustMemo
Public Class TableDBParameter

    '舊值PK
    Public Shared ReadOnly Property OldmemoYear(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            ' The old-key variants take their name from TablePKColNameOld but the type of the
            ' current key column. A year of 0 is sent as 0, since key properties have no null
            ' check.
            Return GetSqlParameter(TablePKColNameOld.OldmemoYear, parValue, TableDataType.memoYear)
        End Get
    End Property
    Public Shared ReadOnly Property OldmemoNo(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            Return GetSqlParameter(TablePKColNameOld.OldmemoNo, parValue, TableDataType.memoNo)
        End Get
    End Property

    ''' <summary>
    ''' An Integer value goes to a SmallInt column, whose range is -32768 to 32767; nothing in this
    ''' getter checks that range before calling GetSqlParameter.
    ''' </summary>
    Public Shared ReadOnly Property [memoYear](ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            Return GetSqlParameter(TableColName.memoYear, parValue, TableDataType.memoYear)
        End Get
    End Property
    Public Shared ReadOnly Property [memoNo](ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            Return GetSqlParameter(TableColName.memoNo, parValue, TableDataType.memoNo)
        End Get
    End Property
    Public Shared ReadOnly Property [Memo](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' In VB, comparing a String with Nothing by <> treats Nothing and an empty string
            ' alike, so both take the Else branch and are sent as SqlString.Null; any non-empty
            ' memo is passed unchanged.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.Memo, parValue, TableDataType.Memo)
            Else
                Return GetSqlParameter(TableColName.Memo, SqlString.Null, TableDataType.Memo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [memoAliasNo](ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            ' For an Integer, Nothing means 0: an alias number of 0 is sent as SqlInt16.Null,
            ' matching its SmallInt type, while 5 is passed as 5, so an explicit zero cannot be
            ' stored this way.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.memoAliasNo, parValue, TableDataType.memoAliasNo)
            Else
                Return GetSqlParameter(TableColName.memoAliasNo, SqlInt16.Null, TableDataType.memoAliasNo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [memoShareFlag](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' The four flag properties follow the Memo rule: non-empty text is passed through, and
            ' Nothing or an empty string becomes a null VarChar value.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.memoShareFlag, parValue, TableDataType.memoShareFlag)
            Else
                Return GetSqlParameter(TableColName.memoShareFlag, SqlString.Null, TableDataType.memoShareFlag)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [memoDelFlag](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.memoDelFlag, parValue, TableDataType.memoDelFlag)
            Else
                Return GetSqlParameter(TableColName.memoDelFlag, SqlString.Null, TableDataType.memoDelFlag)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [memoEditFlag](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.memoEditFlag, parValue, TableDataType.memoEditFlag)
            Else
                Return GetSqlParameter(TableColName.memoEditFlag, SqlString.Null, TableDataType.memoEditFlag)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [memoShowFlag](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.memoShowFlag, parValue, TableDataType.memoShowFlag)
            Else
                Return GetSqlParameter(TableColName.memoShowFlag, SqlString.Null, TableDataType.memoShowFlag)
            End If
        End Get
    End Property
End Class
End Namespace
