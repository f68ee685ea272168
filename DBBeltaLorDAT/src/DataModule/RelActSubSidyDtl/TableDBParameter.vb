' Builds SqlClient parameters for the RelActSubSidyDtl table. Each property passes a column name
' from TableColName or TablePKColNameOld, a value and the SqlDbType from TableDataType to
' DBSQLTool.GetSqlParameter. The key properties (ActKeys, PrjCaseKeys and their Old variants) pass
' the caller's string straight through. Every non-key property first tests the value and
' substitutes SqlString.Null when it is missing. No state is kept: each call makes a new
' parameter, so callers can add them to a command in any order.
Imports MyDBTools

Namespace DataModule.RelActSubSidyDtl
    Public Class TableDBParameter
        ''' <summary>
        ''' Names the parameter after the old-key column but uses the current ActKeys type, so the
        ''' previous and new key values can sit in one command under distinct names with matching
        ''' types.
        ''' </summary>
        Public Shared ReadOnly Property OldActKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldActKeys, parValue, TableDataType.ActKeys)
            End Get
        End Property

        ''' <summary>
        ''' The key value goes through as given, with no Nothing check, unlike the non-key
        ''' properties below, so a missing key is not turned into SqlString.Null here.
        ''' </summary>
        Public Shared ReadOnly Property ActKeys(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.ActKeys, parValue, TableDataType.ActKeys)
            End Get
        End Property

        ''' <summary>
        ''' Same pairing as OldActKeys: the old-key name with the current PrjCaseKeys type.
        ''' </summary>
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

        ''' <summary>
        ''' In VB, comparing a String with Nothing treats Nothing as an empty string, so both
        ''' Nothing and "" take the Else branch and get a null value. Any other text, including
        ''' whitespace, is sent as is.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    ' The value stays a string even though TableDataType.CreateDTime is DateTime;
                    ' nothing in this class parses it as a date.
                    Return DBSQLTool.GetSqlParameter(TableColName.CreateDTime, parValue, TableDataType.CreateDTime)
                Else
                    ' Hands SqlString.Null instead of the empty or missing string, keeping the
                    ' same name and type as the non-null branch.
                    Return DBSQLTool.GetSqlParameter(TableColName.CreateDTime, SqlTypes.SqlString.Null, TableDataType.CreateDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same Nothing-or-empty test as CreateDTime; the pattern repeats for every remaining
        ''' property, changing only the column name and the type.
        ''' </summary>
        Public Shared ReadOnly Property CreateUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.CreateUser, parValue, TableDataType.CreateUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.CreateUser, SqlTypes.SqlString.Null, TableDataType.CreateUser)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property ModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.ModifyDTime, parValue, TableDataType.ModifyDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.ModifyDTime, SqlTypes.SqlString.Null, TableDataType.ModifyDTime)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property ModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.ModifyUser, parValue, TableDataType.ModifyUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.ModifyUser, SqlTypes.SqlString.Null, TableDataType.ModifyUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' An empty PassFlag string is sent as SqlString.Null rather than as an empty VarChar, so
        ''' through this property a caller cannot tell empty apart from absent.
        ''' </summary>
        Public Shared ReadOnly Property PassFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.PassFlag, parValue, TableDataType.PassFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.PassFlag, SqlTypes.SqlString.Null, TableDataType.PassFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' PassDate and PassDTime both map to DateTime in TableDataType, yet the string given is
        ''' handed on here with no conversion or check.
        ''' </summary>
        Public Shared ReadOnly Property PassDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.PassDate, parValue, TableDataType.PassDate)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.PassDate, SqlTypes.SqlString.Null, TableDataType.PassDate)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property PassDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.PassDTime, parValue, TableDataType.PassDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.PassDTime, SqlTypes.SqlString.Null, TableDataType.PassDTime)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property PassUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.PassUser, parValue, TableDataType.PassUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.PassUser, SqlTypes.SqlString.Null, TableDataType.PassUser)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property attachFilesCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.attachFilesCode, parValue, TableDataType.attachFilesCode)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.attachFilesCode, SqlTypes.SqlString.Null, TableDataType.attachFilesCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property AutoSaveFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.AutoSaveFlag, parValue, TableDataType.AutoSaveFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.AutoSaveFlag, SqlTypes.SqlString.Null, TableDataType.AutoSaveFlag)
                End If
            End Get
        End Property


    End Class
End Namespace
