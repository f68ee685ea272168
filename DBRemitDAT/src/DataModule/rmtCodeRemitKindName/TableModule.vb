' Supplies, per database table, the column names, SqlDbType values and SqlParameter objects used
' to build commands, with one namespace per table and the same class names repeated in each, so
' callers pick the table by namespace. Within a namespace, TableDBParameter is the class that ties
' the others together: each of its properties takes a value, names the parameter with a string
' from TableColName or TablePKColNameOld, takes its type from TableDataType, and passes all three
' to DBSQLTool.GetSqlParameter. Key columns are passed through as given, while every other column
' turns a Nothing, empty or zero value into a typed SQL null first. No member holds state; each is
' a shared read-only property returning a constant or the result of a call.
Imports MyDBTools
Imports System.Data.SqlClient

Namespace DataModule.rmtCodeRemitKindName
''' <summary>
''' Holds the Old-prefixed key name for this table, which TableDBParameter.OldrmkCode uses as its
''' parameter name; because "OldrmkCode" differs from "rmkCode", a parameter for each can be added
''' to the same command without a name clash.
''' </summary>
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldrmkCode() As String
        Get
            Return "OldrmkCode"
        End Get
    End Property
End Class
''' <summary>
''' Names the identity column; it returns the same string as TablePKColName.rmkCode, so the key and
''' the identity column are one column in this table.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property rmkCode() As String
        Get
            Return "rmkCode"
        End Get
    End Property
End Class
''' <summary>
''' Names the primary key column; if the key is renamed, this class, TableIdentityColName,
''' TableColName and TablePKColNameOld must change together, since each spells the name out
''' separately.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property rmkCode() As String
        Get
            Return "rmkCode"
        End Get
    End Property
End Class
''' <summary>
''' One property per column, each returning the column name exactly as spelled in the database;
''' TableDBParameter uses these strings as parameter names, so a change here also changes every
''' parameter name built from it.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property rmkCode() As String
        Get
            Return "rmkCode"
        End Get
    End Property
    Public Shared ReadOnly Property rmkName() As String
        Get
            Return "rmkName"
        End Get
    End Property
    ''' <summary>
    ''' Spelled with the rmf prefix, unlike the other rmk columns; TableDBParameter.rmfMemo and
    ''' TableDataType.rmfMemo use the same spelling and must be kept in step with this one.
    ''' </summary>
    Public Shared ReadOnly Property rmfMemo() As String
        Get
            Return "rmfMemo"
        End Get
    End Property
    Public Shared ReadOnly Property rmkDesc() As String
        Get
            Return "rmkDesc"
        End Get
    End Property
    Public Shared ReadOnly Property rmkStopFlag() As String
        Get
            Return "rmkStopFlag"
        End Get
    End Property
    Public Shared ReadOnly Property rmkStopDate() As String
        Get
            Return "rmkStopDate"
        End Get
    End Property
    Public Shared ReadOnly Property rmkCreateUser() As String
        Get
            Return "rmkCreateUser"
        End Get
    End Property
    Public Shared ReadOnly Property rmkCreateDTime() As String
        Get
            Return "rmkCreateDTime"
        End Get
    End Property
    Public Shared ReadOnly Property rmkModifyUser() As String
        Get
            Return "rmkModifyUser"
        End Get
    End Property
    Public Shared ReadOnly Property rmkModifyDTime() As String
        Get
            Return "rmkModifyDTime"
        End Get
    End Property
End Class
''' <summary>
''' Builds one parameter per column by combining the name from TableColName or TablePKColNameOld
''' with the type from TableDataType; the value is the only input the caller supplies.
''' </summary>
Public Class TableDBParameter
    ''' <summary>
    ''' Takes the key value with no Nothing check, so 0 is sent as 0 rather than null; it reuses
    ''' rmkCode's data type, so both key parameters stay the same SQL type.
    ''' </summary>
    Public Shared ReadOnly Property OldrmkCode(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldrmkCode, parValue, TableDataType.rmkCode)
        End Get
    End Property
    ''' <summary>
    ''' Like OldrmkCode, no null mapping is done for the key: any Integer, including 0, goes
    ''' straight to GetSqlParameter.
    ''' </summary>
    Public Shared ReadOnly Property rmkCode(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.rmkCode, parValue, TableDataType.rmkCode)
        End Get
    End Property
    Public Shared ReadOnly Property rmkName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' In Visual Basic a String compared with Nothing treats Nothing as the empty string,
            ' so this test is False both for Nothing and for "". For example rmkName("") and
            ' rmkName(Nothing) both take the Else branch, while rmkName(" ") keeps its single
            ' space.
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkName, parValue, TableDataType.rmkName)
            Else
                ' SqlString.Null gives the parameter an explicit SQL null rather than a .NET
                ' Nothing, so the column is written as NULL when no text is given.
                Return DBSQLTool.GetSqlParameter(TableColName.rmkName, Data.SqlTypes.SqlString.Null, TableDataType.rmkName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmfMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmfMemo, parValue, TableDataType.rmfMemo)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmfMemo, Data.SqlTypes.SqlString.Null, TableDataType.rmfMemo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmkDesc(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkDesc, parValue, TableDataType.rmkDesc)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkDesc, Data.SqlTypes.SqlString.Null, TableDataType.rmkDesc)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same Nothing-or-empty rule as rmkName; the flag's type comes from TableDataType.rmkStopFlag,
    ''' which is VarChar rather than the NVarChar used by the text columns.
    ''' </summary>
    Public Shared ReadOnly Property rmkStopFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkStopFlag, parValue, TableDataType.rmkStopFlag)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkStopFlag, Data.SqlTypes.SqlString.Null, TableDataType.rmkStopFlag)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Takes the stop date as a String; a Nothing or empty string becomes SqlString.Null, and any
    ''' other text is passed to GetSqlParameter as it stands, with the DateTime type from
    ''' TableDataType.
    ''' </summary>
    Public Shared ReadOnly Property rmkStopDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkStopDate, parValue, TableDataType.rmkStopDate)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkStopDate, Data.SqlTypes.SqlString.Null, TableDataType.rmkStopDate)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmkCreateUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkCreateUser, parValue, TableDataType.rmkCreateUser)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkCreateUser, Data.SqlTypes.SqlString.Null, TableDataType.rmkCreateUser)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The create and modify time parameters follow the same pattern as rmkStopDate: String input,
    ''' empty mapped to null, DateTime as the declared type.
    ''' </summary>
    Public Shared ReadOnly Property rmkCreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkCreateDTime, parValue, TableDataType.rmkCreateDTime)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkCreateDTime, Data.SqlTypes.SqlString.Null, TableDataType.rmkCreateDTime)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmkModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkModifyUser, parValue, TableDataType.rmkModifyUser)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkModifyUser, Data.SqlTypes.SqlString.Null, TableDataType.rmkModifyUser)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmkModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmkModifyDTime, parValue, TableDataType.rmkModifyDTime)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmkModifyDTime, Data.SqlTypes.SqlString.Null, TableDataType.rmkModifyDTime)
            End If
        End Get
    End Property
End Class
''' <summary>
''' Maps each column to its SqlDbType; TableDBParameter reads these for every parameter it builds,
''' so changing one here changes the declared type of that column's parameter, including the
''' Old-prefixed key parameter where it shares the type.
''' </summary>
Public Class TableDataType
    ''' <summary>
    ''' Shared by OldrmkCode and rmkCode, whose Integer argument matches this Int type.
    ''' </summary>
    Public Shared ReadOnly Property rmkCode() As Data.SqlDbType
        Get
            Return Data.SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property rmkName() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmfMemo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmkDesc() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' VarChar, so the flag is sent as non-Unicode text, unlike the user and name columns, which
    ''' use NVarChar.
    ''' </summary>
    Public Shared ReadOnly Property rmkStopFlag() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' The stop, create and modify times are all DateTime in this table.
    ''' </summary>
    Public Shared ReadOnly Property rmkStopDate() As Data.SqlDbType
        Get
            Return Data.SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property rmkCreateUser() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmkCreateDTime() As Data.SqlDbType
        Get
            Return Data.SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property rmkModifyUser() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmkModifyDTime() As Data.SqlDbType
        Get
            Return Data.SqlDbType.DateTime
        End Get
    End Property
End Class
End Namespace
Namespace DataModule.rmtCodeRMFColName
''' <summary>
''' Old-prefixed key name for the column-name table; TableDBParameter.OldmdfColNo uses it so the old
''' and current key parameters carry different names.
''' </summary>
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldmdfColNo() As String
        Get
            Return "OldmdfColNo"
        End Get
    End Property
End Class
''' <summary>
''' Returns the same string as TablePKColName.mdfColNo, so the identity column and the key are the
''' same column here.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property mdfColNo() As String
        Get
            Return "mdfColNo"
        End Get
    End Property
End Class
Public Class TablePKColName
    Public Shared ReadOnly Property mdfColNo() As String
        Get
            Return "mdfColNo"
        End Get
    End Property
End Class
''' <summary>
''' Column names of this table, each used as a parameter name by TableDBParameter in this namespace.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property mdfColNo() As String
        Get
            Return "mdfColNo"
        End Get
    End Property
    Public Shared ReadOnly Property mdfColName() As String
        Get
            Return "mdfColName"
        End Get
    End Property
    Public Shared ReadOnly Property mdfDBFieldName() As String
        Get
            Return "mdfDBFieldName"
        End Get
    End Property
    Public Shared ReadOnly Property mdfStopFlag() As String
        Get
            Return "mdfStopFlag"
        End Get
    End Property
    Public Shared ReadOnly Property mdfStopDate() As String
        Get
            Return "mdfStopDate"
        End Get
    End Property
    Public Shared ReadOnly Property mdfMemo() As String
        Get
            Return "mdfMemo"
        End Get
    End Property
    Public Shared ReadOnly Property mdfDesc() As String
        Get
            Return "mdfDesc"
        End Get
    End Property
End Class
''' <summary>
''' Same construction as the first table's TableDBParameter, but the key here takes a String rather
''' than an Integer.
''' </summary>
Public Class TableDBParameter
    ''' <summary>
    ''' The key is a String and has no Nothing check, so Nothing or "" goes to GetSqlParameter
    ''' unchanged, unlike the optional columns below, which map those values to SqlString.Null.
    ''' </summary>
    Public Shared ReadOnly Property OldmdfColNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmdfColNo, parValue, TableDataType.mdfColNo)
        End Get
    End Property
    ''' <summary>
    ''' Passes the current key value straight through, typed by TableDataType.mdfColNo.
    ''' </summary>
    Public Shared ReadOnly Property mdfColNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.mdfColNo, parValue, TableDataType.mdfColNo)
        End Get
    End Property
    Public Shared ReadOnly Property mdfColName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Nothing and "" compare equal here, so both become SqlString.Null; any non-empty text
            ' is passed through.
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mdfColName, parValue, TableDataType.mdfColName)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.mdfColName, Data.SqlTypes.SqlString.Null, TableDataType.mdfColName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property mdfDBFieldName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mdfDBFieldName, parValue, TableDataType.mdfDBFieldName)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.mdfDBFieldName, Data.SqlTypes.SqlString.Null, TableDataType.mdfDBFieldName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property mdfStopFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mdfStopFlag, parValue, TableDataType.mdfStopFlag)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.mdfStopFlag, Data.SqlTypes.SqlString.Null, TableDataType.mdfStopFlag)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The stop date is taken as a String; empty or Nothing becomes SqlString.Null, and other text
    ''' goes to GetSqlParameter with the DateTime type.
    ''' </summary>
    Public Shared ReadOnly Property mdfStopDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mdfStopDate, parValue, TableDataType.mdfStopDate)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.mdfStopDate, Data.SqlTypes.SqlString.Null, TableDataType.mdfStopDate)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property mdfMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mdfMemo, parValue, TableDataType.mdfMemo)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.mdfMemo, Data.SqlTypes.SqlString.Null, TableDataType.mdfMemo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property mdfDesc(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mdfDesc, parValue, TableDataType.mdfDesc)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.mdfDesc, Data.SqlTypes.SqlString.Null, TableDataType.mdfDesc)
            End If
        End Get
    End Property
End Class
''' <summary>
''' Gives the key column VarChar, which is why the key parameters in this namespace take String
''' values.
''' </summary>
Public Class TableDataType
    Public Shared ReadOnly Property mdfColNo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property mdfColName() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property mdfDBFieldName() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' VarChar like the other stop flag, while the descriptive text columns use NVarChar.
    ''' </summary>
    Public Shared ReadOnly Property mdfStopFlag() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property mdfStopDate() As Data.SqlDbType
        Get
            Return Data.SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property mdfMemo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property mdfDesc() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
End Class
End Namespace
Namespace DataModule.rmtMediaFileDtl
''' <summary>
''' This table has a two-column key, so there are two Old-prefixed names, one for each part.
''' </summary>
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldrmfNo() As String
        Get
            Return "OldrmfNo"
        End Get
    End Property
    ''' <summary>
    ''' Paired with OldrmfNo; both are needed to identify a single row by its old key.
    ''' </summary>
    Public Shared ReadOnly Property OldrmdNo() As String
        Get
            Return "OldrmdNo"
        End Get
    End Property
End Class
''' <summary>
''' Both key columns are listed as identity names, matching TablePKColName in this namespace.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property rmfNo() As String
        Get
            Return "rmfNo"
        End Get
    End Property
    Public Shared ReadOnly Property rmdNo() As String
        Get
            Return "rmdNo"
        End Get
    End Property
End Class
''' <summary>
''' The key is rmfNo and rmdNo together; a row is identified only when both values are supplied.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property rmfNo() As String
        Get
            Return "rmfNo"
        End Get
    End Property
    Public Shared ReadOnly Property rmdNo() As String
        Get
            Return "rmdNo"
        End Get
    End Property
End Class
''' <summary>
''' Column names of the detail table; the two key columns come first and reuse the names from the
''' key classes above.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property rmfNo() As String
        Get
            Return "rmfNo"
        End Get
    End Property
    Public Shared ReadOnly Property rmdNo() As String
        Get
            Return "rmdNo"
        End Get
    End Property
    Public Shared ReadOnly Property rmdFieldName() As String
        Get
            Return "rmdFieldName"
        End Get
    End Property
    Public Shared ReadOnly Property rmdDBFieldName() As String
        Get
            Return "rmdDBFieldName"
        End Get
    End Property
    Public Shared ReadOnly Property rmdStartPosition() As String
        Get
            Return "rmdStartPosition"
        End Get
    End Property
    Public Shared ReadOnly Property rmdFieldLength() As String
        Get
            Return "rmdFieldLength"
        End Get
    End Property
    Public Shared ReadOnly Property rmdDecimalDigits() As String
        Get
            Return "rmdDecimalDigits"
        End Get
    End Property
    Public Shared ReadOnly Property rmdAlignment() As String
        Get
            Return "rmdAlignment"
        End Get
    End Property
    Public Shared ReadOnly Property rmdFillContent() As String
        Get
            Return "rmdFillContent"
        End Get
    End Property
    Public Shared ReadOnly Property rmdDefValue() As String
        Get
            Return "rmdDefValue"
        End Get
    End Property
    Public Shared ReadOnly Property rmdVariableName() As String
        Get
            Return "rmdVariableName"
        End Get
    End Property
    Public Shared ReadOnly Property rmdMemo() As String
        Get
            Return "rmdMemo"
        End Get
    End Property
    Public Shared ReadOnly Property rmdOrderNo() As String
        Get
            Return "rmdOrderNo"
        End Get
    End Property
    Public Shared ReadOnly Property rmdRowPosition() As String
        Get
            Return "rmdRowPosition"
        End Get
    End Property
    Public Shared ReadOnly Property rmdMainTableFlag() As String
        Get
            Return "rmdMainTableFlag"
        End Get
    End Property
End Class
''' <summary>
''' Builds parameters for the detail table; the four key properties pass values through, and every
''' other property maps empty text or an Integer 0 to a typed SQL null.
''' </summary>
Public Class TableDBParameter
    ''' <summary>
    ''' The old key parts get separate names from the current ones, so OldrmfNo, OldrmdNo, rmfNo and
    ''' rmdNo can all appear in one command.
    ''' </summary>
    Public Shared ReadOnly Property OldrmfNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldrmfNo, parValue, TableDataType.rmfNo)
        End Get
    End Property
    Public Shared ReadOnly Property rmfNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.rmfNo, parValue, TableDataType.rmfNo)
        End Get
    End Property
    ''' <summary>
    ''' Typed with rmdNo's SmallInt although the argument is Integer; the value goes through to
    ''' GetSqlParameter without any check.
    ''' </summary>
    Public Shared ReadOnly Property OldrmdNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldrmdNo, parValue, TableDataType.rmdNo)
        End Get
    End Property
    Public Shared ReadOnly Property rmdNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.rmdNo, parValue, TableDataType.rmdNo)
        End Get
    End Property
    Public Shared ReadOnly Property rmdFieldName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdFieldName, parValue, TableDataType.rmdFieldName)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdFieldName, Data.SqlTypes.SqlString.Null, TableDataType.rmdFieldName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmdDBFieldName(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdDBFieldName, parValue, TableDataType.rmdDBFieldName)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdDBFieldName, Data.SqlTypes.SqlString.Null, TableDataType.rmdDBFieldName)
            End If
        End Get
    End Property
    ''' <summary>
    ''' An Integer compared with Nothing is compared with 0, so 0 takes the Else branch and becomes
    ''' null. For example rmdStartPosition(0) sends a null, while rmdStartPosition(5) sends 5 typed
    ''' as Int; a real position of 0 therefore cannot be stored through this property.
    ''' </summary>
    Public Shared ReadOnly Property rmdStartPosition(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdStartPosition, parValue, TableDataType.rmdStartPosition)
            Else
                ' The null branch passes SqlInt16.Null while the declared type comes from
                ' TableDataType.rmdStartPosition.
                Return DBSQLTool.GetSqlParameter(TableColName.rmdStartPosition, Data.SqlTypes.SqlInt16.Null, TableDataType.rmdStartPosition)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same zero-to-null rule as rmdStartPosition: a length of 0 is sent as null, and a length of 8
    ''' is sent as 8.
    ''' </summary>
    Public Shared ReadOnly Property rmdFieldLength(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdFieldLength, parValue, TableDataType.rmdFieldLength)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdFieldLength, Data.SqlTypes.SqlInt16.Null, TableDataType.rmdFieldLength)
            End If
        End Get
    End Property
    ''' <summary>
    ''' A value of 0 decimal digits also becomes null, so callers that mean zero digits get a null
    ''' instead.
    ''' </summary>
    Public Shared ReadOnly Property rmdDecimalDigits(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdDecimalDigits, parValue, TableDataType.rmdDecimalDigits)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdDecimalDigits, Data.SqlTypes.SqlInt16.Null, TableDataType.rmdDecimalDigits)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmdAlignment(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdAlignment, parValue, TableDataType.rmdAlignment)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdAlignment, Data.SqlTypes.SqlString.Null, TableDataType.rmdAlignment)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmdFillContent(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdFillContent, parValue, TableDataType.rmdFillContent)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdFillContent, Data.SqlTypes.SqlString.Null, TableDataType.rmdFillContent)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmdDefValue(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdDefValue, parValue, TableDataType.rmdDefValue)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdDefValue, Data.SqlTypes.SqlString.Null, TableDataType.rmdDefValue)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Takes an Integer and applies the zero-to-null rule; the declared type comes from
    ''' TableDataType.rmdVariableName.
    ''' </summary>
    Public Shared ReadOnly Property rmdVariableName(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdVariableName, parValue, TableDataType.rmdVariableName)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdVariableName, Data.SqlTypes.SqlInt16.Null, TableDataType.rmdVariableName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property rmdMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdMemo, parValue, TableDataType.rmdMemo)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdMemo, Data.SqlTypes.SqlString.Null, TableDataType.rmdMemo)
            End If
        End Get
    End Property
    ''' <summary>
    ''' An order number of 0 becomes null, so 1 is the lowest order value that reaches the database
    ''' as a number.
    ''' </summary>
    Public Shared ReadOnly Property rmdOrderNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdOrderNo, parValue, TableDataType.rmdOrderNo)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdOrderNo, Data.SqlTypes.SqlInt16.Null, TableDataType.rmdOrderNo)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Row position is passed as text, so the Nothing-or-empty rule applies rather than the zero
    ''' rule.
    ''' </summary>
    Public Shared ReadOnly Property rmdRowPosition(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdRowPosition, parValue, TableDataType.rmdRowPosition)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdRowPosition, Data.SqlTypes.SqlString.Null, TableDataType.rmdRowPosition)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same text rule: rmdMainTableFlag("") and rmdMainTableFlag(Nothing) both send SqlString.Null.
    ''' </summary>
    Public Shared ReadOnly Property rmdMainTableFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.rmdMainTableFlag, parValue, TableDataType.rmdMainTableFlag)
            Else
                Return DBSQLTool.GetSqlParameter(TableColName.rmdMainTableFlag, Data.SqlTypes.SqlString.Null, TableDataType.rmdMainTableFlag)
            End If
        End Get
    End Property
End Class
''' <summary>
''' SQL types for the detail table; the two key parts differ, with rmfNo as Int and rmdNo as
''' SmallInt.
''' </summary>
Public Class TableDataType
    Public Shared ReadOnly Property rmfNo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.Int
        End Get
    End Property
    ''' <summary>
    ''' SmallInt for the second key part, shared by both OldrmdNo and rmdNo.
    ''' </summary>
    Public Shared ReadOnly Property rmdNo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property rmdFieldName() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmdDBFieldName() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' Start position, field length and decimal digits are all Int.
    ''' </summary>
    Public Shared ReadOnly Property rmdStartPosition() As Data.SqlDbType
        Get
            Return Data.SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property rmdFieldLength() As Data.SqlDbType
        Get
            Return Data.SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property rmdDecimalDigits() As Data.SqlDbType
        Get
            Return Data.SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property rmdAlignment() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmdFillContent() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmdDefValue() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    ''' <summary>
    ''' SmallInt, unlike the other integer columns of this table, which are Int.
    ''' </summary>
    Public Shared ReadOnly Property rmdVariableName() As Data.SqlDbType
        Get
            Return Data.SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property rmdMemo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.NVarChar
        End Get
    End Property
    ''' <summary>
    ''' Int, shared by the order number parameter built in TableDBParameter.rmdOrderNo.
    ''' </summary>
    Public Shared ReadOnly Property rmdOrderNo() As Data.SqlDbType
        Get
            Return Data.SqlDbType.Int
        End Get
    End Property
    Public Shared ReadOnly Property rmdRowPosition() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property rmdMainTableFlag() As Data.SqlDbType
        Get
            Return Data.SqlDbType.VarChar
        End Get
    End Property
End Class
End Namespace
Namespace DataModule.rmtMediaFileMain
''' <summary>
''' The main media-file table is described only by its key names here; no TableColName,
''' TableDBParameter or TableDataType class is declared in this namespace.
''' </summary>
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldrmfNo() As String
        Get
            Return "OldrmfNo"
        End Get
    End Property
End Class
''' <summary>
''' Uses the same column name as the first key part of the detail table, rmtMediaFileDtl.rmfNo.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property rmfNo() As String
        Get
            Return "rmfNo"
        End Get
    End Property
End Class
''' <summary>
''' A single-column key, whereas the detail table's key adds rmdNo to rmfNo.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property rmfNo() As String
        Get
            Return "rmfNo"
        End Get
    End Property
End Class
End Namespace
