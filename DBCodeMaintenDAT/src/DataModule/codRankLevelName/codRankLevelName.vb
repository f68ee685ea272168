' Supplies the column names, SQL Server types and ready-made SqlParameter objects for the rank
' level name table, with one shared read-only property per column. TableColName and
' TablePKColNameOld give the names and TableDataType gives the SqlDbType. Each TableDBParameter
' property joins a name, a value and its type through the GetSqlParameter helper reached through
' the MyDBTools.DBSQLTool import. Nothing is stored between calls and every property builds its
' answer afresh, so the properties can be called in any order. The two code parameters pass their
' value through as given, while the other eight columns turn an empty value into a typed SQL NULL.
Imports MyDBTools.DBSQLTool

Namespace DataModule.codRankLevelName
''' <summary>
''' 資料表Key
''' </summary>
Public Class TablePKColNameOld
    ''' <summary>
    ''' This name is distinct from ralCode, so an old code and a new code can both appear in one
    ''' statement without a parameter name clash.
    ''' </summary>
    Public Shared ReadOnly Property OldralCode() As String
        Get
            Return "OldralCode"
        End Get
    End Property
End Class

''' <summary>
''' 資料表自動遞增的欄位
''' </summary>
Public Class TableIdentityColName
    ''' <summary>
    ''' Returns the same column name as TablePKColName.ralCode.
    ''' </summary>
    Public Shared ReadOnly Property ralCode() As String
        Get
            Return "ralCode"
        End Get
    End Property
End Class

''' <summary>
''' 資料表主鍵欄位
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property ralCode() As String
        Get
            Return "ralCode"
        End Get
    End Property
End Class

''' <summary>
''' 資料表欄位
''' </summary>
Public Class TableColName
    ''' <summary>
    ''' Each name here equals the matching property name on DataModels.codRankLevelName.
    ''' </summary>
    Public Shared ReadOnly Property ralCode() As String
        Get
            Return "ralCode"
        End Get
    End Property
    Public Shared ReadOnly Property ralName() As String
        Get
            Return "ralName"
        End Get
    End Property
    Public Shared ReadOnly Property ralAliasNo() As String
        Get
            Return "ralAliasNo"
        End Get
    End Property
    Public Shared ReadOnly Property ralAliasName() As String
        Get
            Return "ralAliasName"
        End Get
    End Property
    Public Shared ReadOnly Property ralLevel() As String
        Get
            Return "ralLevel"
        End Get
    End Property
    Public Shared ReadOnly Property ralCreateDate() As String
        Get
            Return "ralCreateDate"
        End Get
    End Property
    Public Shared ReadOnly Property ralStopFlag() As String
        Get
            Return "ralStopFlag"
        End Get
    End Property
    Public Shared ReadOnly Property ralStopDate() As String
        Get
            Return "ralStopDate"
        End Get
    End Property
    Public Shared ReadOnly Property ralOrderNo() As String
        Get
            Return "ralOrderNo"
        End Get
    End Property
End Class

''' <summary>
''' 資料表欄位參數
''' </summary>
Public Class TableDBParameter

    ''' <summary>
    ''' Pairs the old-key name with the VarChar type of ralCode. Like ralCode below, it has no empty
    ''' check, so Nothing or "" reaches GetSqlParameter unchanged.
    ''' </summary>
    Public Shared ReadOnly Property OldralCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            Return GetSqlParameter(TablePKColNameOld.OldralCode _
                                        , parValue _
                                        , TableDataType.ralCode)
        End Get
    End Property

    Public Shared ReadOnly Property ralCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            Return GetSqlParameter(TableColName.ralCode _
                                        , parValue _
                                        , TableDataType.ralCode)
        End Get
    End Property

    Public Shared ReadOnly Property ralName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' In Visual Basic a String compared with Nothing treats Nothing as "", so both Nothing
            ' and "" fail this test and fall through to SqlString.Null. For example, ralName("")
            ' and ralName(Nothing) both give a null parameter, while ralName("A") passes "A".
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralName _
                                    , parValue _
                                    , TableDataType.ralName)
            End If

            Return GetSqlParameter(TableColName.ralName _
                                    , SqlTypes.SqlString.Null _
                                    , TableDataType.ralName)
        End Get
    End Property

    Public Shared ReadOnly Property ralAliasNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Uses the same empty-to-null rule as ralName, here for the VarChar alias code.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralAliasNo _
                                        , parValue _
                                        , TableDataType.ralAliasNo)
            End If

            Return GetSqlParameter(TableColName.ralAliasNo _
                                    , SqlTypes.SqlString.Null _
                                    , TableDataType.ralAliasNo)
        End Get
    End Property

    Public Shared ReadOnly Property ralAliasName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralAliasName _
                                        , parValue _
                                        , TableDataType.ralAliasName)
            End If

            Return GetSqlParameter(TableColName.ralAliasName _
                                    , SqlTypes.SqlString.Null _
                                    , TableDataType.ralAliasName)
        End Get
    End Property

    Public Shared ReadOnly Property ralLevel(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Nothing for an Integer is 0, so this is a zero test. ralLevel(0) gives SqlInt16.Null
            ' and ralLevel(3) passes 3, so a real level of 0 cannot be written through this
            ' property.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralLevel _
                                        , parValue _
                                        , TableDataType.ralLevel)
            End If

            ' SqlInt16.Null matches the SmallInt type from TableDataType.ralLevel.
            Return GetSqlParameter(TableColName.ralLevel _
                                    , SqlTypes.SqlInt16.Null _
                                    , TableDataType.ralLevel)
        End Get
    End Property

    Public Shared ReadOnly Property ralCreateDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' The date arrives as text and is passed as text together with the DateTime type. An
            ' empty or Nothing date becomes SqlString.Null rather than a date-typed null.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralCreateDate _
                                        , parValue _
                                        , TableDataType.ralCreateDate)
            End If

            Return GetSqlParameter(TableColName.ralCreateDate _
                                    , SqlTypes.SqlString.Null _
                                    , TableDataType.ralCreateDate)
        End Get
    End Property

    Public Shared ReadOnly Property ralStopFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' An empty stop flag becomes NULL instead of an empty VarChar.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralStopFlag _
                                        , parValue _
                                        , TableDataType.ralStopFlag)
            End If

            Return GetSqlParameter(TableColName.ralStopFlag _
                                    , SqlTypes.SqlString.Null _
                                    , TableDataType.ralStopFlag)
        End Get
    End Property

    Public Shared ReadOnly Property ralStopDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralStopDate _
                                        , parValue _
                                        , TableDataType.ralStopDate)
            End If

            Return GetSqlParameter(TableColName.ralStopDate _
                                    , SqlTypes.SqlString.Null _
                                    , TableDataType.ralStopDate)
        End Get
    End Property

    Public Shared ReadOnly Property ralOrderNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Uses the same zero-to-null rule as ralLevel: ralOrderNo(0) sends NULL and
            ' ralOrderNo(5) sends 5.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ralOrderNo _
                                        , parValue _
                                        , TableDataType.ralOrderNo)
            End If

            Return GetSqlParameter(TableColName.ralOrderNo _
                                    , SqlTypes.SqlInt16.Null _
                                    , TableDataType.ralOrderNo)
        End Get
    End Property

End Class

''' <summary>
''' 資料表欄位型別
''' </summary>
Public Class TableDataType

    ''' <summary>
    ''' Each type here pairs with the value its TableDBParameter property passes. VarChar and
    ''' NVarChar get strings, SmallInt gets Integer values or SqlInt16.Null, and DateTime gets
    ''' strings or SqlString.Null.
    ''' </summary>
    Public Shared ReadOnly Property ralCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property ralName() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property ralAliasNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property ralAliasName() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' SmallInt holds -32768 to 32767, which is narrower than the Integer fields in the model, so a
    ''' larger level or order number does not fit this column.
    ''' </summary>
    Public Shared ReadOnly Property ralLevel() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property ralCreateDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property ralStopFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property ralStopDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property ralOrderNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property

End Class
End Namespace
