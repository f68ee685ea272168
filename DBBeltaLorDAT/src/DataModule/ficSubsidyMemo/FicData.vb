' Supplies, for several database tables, the column names, key names and SQL Server column types
' that data-access code needs to build typed SqlParameter objects. Each table has its own
' namespace of small classes made only of shared read-only properties. The TableDBParameter
' properties take a caller's value, look up the matching name and SqlDbType from the sibling
' classes, and pass all three to GetSqlParameter. The name and type classes hold no state, so
' their properties can be read in any order and from any caller. In the properties that check
' their argument, Nothing or an empty string becomes a typed SQL null, and for memoAliasNo so does
' zero.
Option Explicit On
Option Strict On

Imports MyDBTools.DBSQLTool
Imports ToolsFun.RunTime
Imports MyAutoUpdateDBData.BuildModuleData
Imports DB.BasicData.DAT.DataModule

Namespace DataModule.ficSubsidyMemo

    ''' <summary>
    ''' Names for parameters that carry a key's prior values; because they differ from memoYear and
    ''' memoNo, one command can hold both the old and the new key values without a parameter-name
    ''' clash.
    ''' </summary>
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldmemoYear As String
            Get
                ' TableDBParameter.OldmemoYear uses this string as its parameter name; it is not a
                ' column name in TableColName.
                Return "OldmemoYear"
            End Get
        End Property
        Public Shared ReadOnly Property OldmemoNo As String
            Get
                Return "OldmemoNo"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Returns the same two strings as TablePKColName; each class holds its own literals, so
    ''' renaming a column in one class does not change the other.
    ''' </summary>
    Public Class TableIdentityColName
        Public Shared ReadOnly Property memoYear As String
            Get
                Return "memoYear"
            End Get
        End Property
        Public Shared ReadOnly Property memoNo As String
            Get
                Return "memoNo"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' The key is composite: a row is identified by memoYear and memoNo together.
    ''' </summary>
    Public Class TablePKColName
        Public Shared ReadOnly Property memoYear As String
            Get
                Return "memoYear"
            End Get
        End Property
        Public Shared ReadOnly Property memoNo As String
            Get
                Return "memoNo"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Each property returns its own name as a literal, and TableDBParameter pairs that name with
    ''' the type of the same name in TableDataType, so the three classes must keep matching property
    ''' names.
    ''' </summary>
    Public Class TableColName
        Public Shared ReadOnly Property memoYear As String
            Get
                Return "memoYear"
            End Get
        End Property
        Public Shared ReadOnly Property memoNo As String
            Get
                Return "memoNo"
            End Get
        End Property
        Public Shared ReadOnly Property Memo As String
            Get
                Return "Memo"
            End Get
        End Property
        Public Shared ReadOnly Property memoAliasNo As String
            Get
                Return "memoAliasNo"
            End Get
        End Property
        Public Shared ReadOnly Property memoShareFlag As String
            Get
                Return "memoShareFlag"
            End Get
        End Property
        Public Shared ReadOnly Property memoDelFlag As String
            Get
                Return "memoDelFlag"
            End Get
        End Property
        Public Shared ReadOnly Property memoEditFlag As String
            Get
                Return "memoEditFlag"
            End Get
        End Property
        Public Shared ReadOnly Property memoShowFlag As String
            Get
                Return "memoShowFlag"
            End Get
        End Property


    End Class


    ''' <summary>
    ''' Parameterized read-only properties: every read runs the getter again and calls
    ''' GetSqlParameter with the name, the value passed in and the column's SqlDbType.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' Name comes from TablePKColNameOld, but the type comes from the memoYear entry, so old
        ''' and new key values always carry the same SmallInt type; there is no null check, so 0 is
        ''' sent as 0.
        ''' </summary>
        Public Overloads Shared ReadOnly Property OldmemoYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldmemoYear, parValue, TableDataType.memoYear)
            End Get
        End Property

        ''' <summary>
        ''' The Integer argument is declared as SmallInt, so callers must keep it within -32768 to
        ''' 32767 for the value to fit the declared type.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.memoYear, parValue, TableDataType.memoYear)
            End Get
        End Property
        ''' <summary>
        ''' Int is the declared type here, matching the Integer argument, so any Integer value fits;
        ''' like the other key parameters, zero is passed through rather than turned into null.
        ''' </summary>
        Public Overloads Shared ReadOnly Property OldmemoNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldmemoNo, parValue, TableDataType.memoNo)
            End Get
        End Property

        ''' <summary>
        ''' Current-key counterpart of OldmemoNo; same type, different parameter name.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.memoNo, parValue, TableDataType.memoNo)
            End Get
        End Property
        ''' <summary>
        ''' In Visual Basic, comparing a String to Nothing with = treats Nothing as an empty string,
        ''' so both Nothing and "" take the null branch. For example, Memo("") and Memo(Nothing)
        ''' both give SqlString.Null, while Memo(" ") keeps the single space.
        ''' </summary>
        Public Overloads Shared ReadOnly Property Memo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    ' The null value is typed SqlString to match the VarChar type given for this
                    ' column.
                    Return GetSqlParameter(TableColName.Memo, System.Data.SqlTypes.SqlString.Null, TableDataType.Memo)
                Else
                    Return GetSqlParameter(TableColName.Memo, parValue, TableDataType.Memo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For an Integer, = Nothing means = 0, so memoAliasNo(0) sends SqlInt16.Null and
        ''' memoAliasNo(5) sends 5 as SmallInt; a real alias number of zero cannot be stored through
        ''' this property.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoAliasNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    ' SqlInt16 matches the SmallInt that TableDataType.memoAliasNo declares;
                    ' values above 32767 in the Integer argument do not fit that type.
                    Return GetSqlParameter(TableColName.memoAliasNo, System.Data.SqlTypes.SqlInt16.Null, TableDataType.memoAliasNo)
                Else
                    Return GetSqlParameter(TableColName.memoAliasNo, parValue, TableDataType.memoAliasNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Follows the same string rule as Memo: an empty flag string is sent as NULL, not as ''.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoShareFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.memoShareFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.memoShareFlag)
                Else
                    Return GetSqlParameter(TableColName.memoShareFlag, parValue, TableDataType.memoShareFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same null rule as the other flag parameters; the column is VarChar per
        ''' TableDataType.memoDelFlag.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoDelFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.memoDelFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.memoDelFlag)
                Else
                    Return GetSqlParameter(TableColName.memoDelFlag, parValue, TableDataType.memoDelFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Nothing or "" becomes SqlString.Null; any other string, including one of only spaces, is
        ''' passed unchanged.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoEditFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.memoEditFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.memoEditFlag)
                Else
                    Return GetSqlParameter(TableColName.memoEditFlag, parValue, TableDataType.memoEditFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Like the other three flag properties, this one has no check on length or allowed values;
        ''' what reaches GetSqlParameter is exactly the caller's string or a null.
        ''' </summary>
        Public Overloads Shared ReadOnly Property memoShowFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.memoShowFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.memoShowFlag)
                Else
                    Return GetSqlParameter(TableColName.memoShowFlag, parValue, TableDataType.memoShowFlag)
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Single place that sets each column's SqlDbType; TableDBParameter reads these, so changing
    ''' one here changes every parameter built for that column, the Old variants included.
    ''' </summary>
    Public Class TableDataType

        ''' <summary>
        ''' Also used for OldmemoYear, so this one value types both the old and the new year
        ''' parameter.
        ''' </summary>
        Public Shared ReadOnly Property memoYear As System.Data.SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property
        ''' <summary>
        ''' Int matches the Integer argument of memoNo and OldmemoNo.
        ''' </summary>
        Public Shared ReadOnly Property memoNo As System.Data.SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property
        ''' <summary>
        ''' VarChar is the non-Unicode string type, unlike the NVarChar user columns declared in the
        ''' other namespaces here.
        ''' </summary>
        Public Shared ReadOnly Property Memo As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' SmallInt, matched by the SqlInt16 null that memoAliasNo sends for zero.
        ''' </summary>
        Public Shared ReadOnly Property memoAliasNo As System.Data.SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property
        ''' <summary>
        ''' All four flag columns are declared VarChar, matching the SqlString nulls their parameter
        ''' properties send.
        ''' </summary>
        Public Shared ReadOnly Property memoShareFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property memoDelFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property memoEditFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property memoShowFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

    End Class

End Namespace

Namespace DataModule.ficSubsidyData
    ''' <summary>
    ''' Types only for this table; as a separate namespace, its TableDataType does not clash with
    ''' the class of the same name in ficSubsidyMemo.
    ''' </summary>
    Public Class TableDataType
        ''' <summary>
        ''' SmallInt, the same type as memoYear in ficSubsidyMemo.
        ''' </summary>
        Public Shared ReadOnly Property prjYear As System.Data.SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property
        Public Shared ReadOnly Property prjCaseNo As System.Data.SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property
        ''' <summary>
        ''' String column, distinct from prjCaseNo, which is declared Int.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNum As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property OulName As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property acmMemo As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property PlanName As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' The paired _y and _n columns are each declared VarChar, not as a boolean type.
        ''' </summary>
        Public Shared ReadOnly Property subsidy_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property subsidy_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' SqlDbType.Money corresponds to Decimal on the .NET side, so money values should be
        ''' handled as Decimal rather than Double.
        ''' </summary>
        Public Shared ReadOnly Property PayMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        Public Shared ReadOnly Property KeepMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        ''' <summary>
        ''' Money like PayMoney and KeepMoney; nothing in this class links the three values, so any
        ''' total is set by the caller.
        ''' </summary>
        Public Shared ReadOnly Property TotalMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        Public Shared ReadOnly Property finish_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property finish_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property bgt_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property bgt_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property unfinishmemo As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' Money, the same type as the other amount columns.
        ''' </summary>
        Public Shared ReadOnly Property ReturnMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        ''' <summary>
        ''' DateTime, like the audit time columns below.
        ''' </summary>
        Public Shared ReadOnly Property markdate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property check_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property check_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property memo1 As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property subsidykind As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' The audit and approval columns from here on carry the same names and types as in
        ''' RelActEntrustDtl.TableDataType.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        ''' <summary>
        ''' NVarChar is the Unicode string type, unlike the VarChar used for this table's other text
        ''' columns.
        ''' </summary>
        Public Shared ReadOnly Property CreateUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property ModifyDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property PassFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' PassDate and PassDTime are both DateTime, as in RelActEntrustDtl.
        ''' </summary>
        Public Shared ReadOnly Property PassDate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property PassDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property PassUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property attachFilesCode As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property AutoSaveFlag As System.Data.SqlDbType
            Get
                ' VarChar, like the other flag columns.
                Return SqlDbType.VarChar
            End Get
        End Property
    End Class
End Namespace

Namespace DataModule.RelActSubSidyDtl

    ''' <summary>
    ''' Names for parameters carrying a row's prior key values, kept distinct from ActKeys and
    ''' PrjCaseKeys so both sets can sit in one command.
    ''' </summary>
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldActKeys As String
            Get
                Return "OldActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property OldPrjCaseKeys As String
            Get
                Return "OldPrjCaseKeys"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Returns the same strings as TablePKColName in this namespace.
    ''' </summary>
    Public Class TableIdentityColName
        Public Shared ReadOnly Property ActKeys As String
            Get
                Return "ActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' The key is composite: ActKeys and PrjCaseKeys together.
    ''' </summary>
    Public Class TablePKColName
        Public Shared ReadOnly Property ActKeys As String
            Get
                Return "ActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Same column-name strings as RelActEntrustDtl.TableColName, but in separate classes in a
    ''' separate namespace, so each can be changed without touching the other.
    ''' </summary>
    Public Class TableColName
        Public Shared ReadOnly Property ActKeys As String
            Get
                Return "ActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property
        Public Shared ReadOnly Property CreateDTime As String
            Get
                Return "CreateDTime"
            End Get
        End Property
        Public Shared ReadOnly Property CreateUser As String
            Get
                Return "CreateUser"
            End Get
        End Property
        Public Shared ReadOnly Property ModifyDTime As String
            Get
                Return "ModifyDTime"
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser As String
            Get
                Return "ModifyUser"
            End Get
        End Property
        Public Shared ReadOnly Property PassFlag As String
            Get
                Return "PassFlag"
            End Get
        End Property
        Public Shared ReadOnly Property PassDate As String
            Get
                Return "PassDate"
            End Get
        End Property
        Public Shared ReadOnly Property PassDTime As String
            Get
                Return "PassDTime"
            End Get
        End Property
        Public Shared ReadOnly Property PassUser As String
            Get
                Return "PassUser"
            End Get
        End Property
        Public Shared ReadOnly Property attachFilesCode As String
            Get
                Return "attachFilesCode"
            End Get
        End Property
        Public Shared ReadOnly Property AutoSaveFlag As String
            Get
                Return "AutoSaveFlag"
            End Get
        End Property


    End Class

End Namespace

Namespace DataModule.RelActEntrustDtl

    ''' <summary>
    ''' Names for the prior-key parameters that TableDBParameter.OldActKeys and OldPrjCaseKeys use.
    ''' </summary>
    Public Class TablePKColNameOld
        Public Shared ReadOnly Property OldActKeys As String
            Get
                Return "OldActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property OldPrjCaseKeys As String
            Get
                Return "OldPrjCaseKeys"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Same two strings as TablePKColName below.
    ''' </summary>
    Public Class TableIdentityColName
        Public Shared ReadOnly Property ActKeys As String
            Get
                Return "ActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Composite key of two string columns, both VarChar per TableDataType.
    ''' </summary>
    Public Class TablePKColName
        Public Shared ReadOnly Property ActKeys As String
            Get
                Return "ActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Names that TableDBParameter pairs with the same-named entries of TableDataType.
    ''' </summary>
    Public Class TableColName
        Public Shared ReadOnly Property ActKeys As String
            Get
                Return "ActKeys"
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property
        Public Shared ReadOnly Property CreateDTime As String
            Get
                Return "CreateDTime"
            End Get
        End Property
        Public Shared ReadOnly Property CreateUser As String
            Get
                Return "CreateUser"
            End Get
        End Property
        Public Shared ReadOnly Property ModifyDTime As String
            Get
                Return "ModifyDTime"
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser As String
            Get
                Return "ModifyUser"
            End Get
        End Property
        Public Shared ReadOnly Property PassFlag As String
            Get
                Return "PassFlag"
            End Get
        End Property
        Public Shared ReadOnly Property PassDate As String
            Get
                Return "PassDate"
            End Get
        End Property
        Public Shared ReadOnly Property PassDTime As String
            Get
                Return "PassDTime"
            End Get
        End Property
        Public Shared ReadOnly Property PassUser As String
            Get
                Return "PassUser"
            End Get
        End Property
        Public Shared ReadOnly Property attachFilesCode As String
            Get
                Return "attachFilesCode"
            End Get
        End Property
        Public Shared ReadOnly Property AutoSaveFlag As String
            Get
                Return "AutoSaveFlag"
            End Get
        End Property


    End Class


    ''' <summary>
    ''' Key parameters pass their value straight through; audit and flag parameters turn Nothing or
    ''' "" into SqlString.Null first.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' No null check: an empty string is sent as '' and Nothing goes unchanged to
        ''' GetSqlParameter; the type is taken from the ActKeys entry, so old and new keys match.
        ''' </summary>
        Public Overloads Shared ReadOnly Property OldActKeys(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldActKeys, parValue, TableDataType.ActKeys)
            End Get
        End Property

        ''' <summary>
        ''' Same parameter name as the column, so it is the current key; OldActKeys carries the
        ''' prior value under a separate name.
        ''' </summary>
        Public Overloads Shared ReadOnly Property ActKeys(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.ActKeys, parValue, TableDataType.ActKeys)
            End Get
        End Property
        ''' <summary>
        ''' Typed from PrjCaseKeys, so a change to that column's type applies to this parameter too.
        ''' </summary>
        Public Overloads Shared ReadOnly Property OldPrjCaseKeys(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldPrjCaseKeys, parValue, TableDataType.PrjCaseKeys)
            End Get
        End Property

        Public Overloads Shared ReadOnly Property PrjCaseKeys(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.PrjCaseKeys, parValue, TableDataType.PrjCaseKeys)
            End Get
        End Property
        ''' <summary>
        ''' The time arrives as a String while TableDataType.CreateDTime declares DateTime; Nothing
        ''' or "" becomes SqlString.Null, and any other string is passed unchanged under the
        ''' DateTime type.
        ''' </summary>
        Public Overloads Shared ReadOnly Property CreateDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.CreateDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.CreateDTime)
                Else
                    Return GetSqlParameter(TableColName.CreateDTime, parValue, TableDataType.CreateDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' NVarChar column; an empty user name is stored as NULL rather than ''.
        ''' </summary>
        Public Overloads Shared ReadOnly Property CreateUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.CreateUser, System.Data.SqlTypes.SqlString.Null, TableDataType.CreateUser)
                Else
                    Return GetSqlParameter(TableColName.CreateUser, parValue, TableDataType.CreateUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same string-to-DateTime handling as CreateDTime.
        ''' </summary>
        Public Overloads Shared ReadOnly Property ModifyDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.ModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.ModifyDTime)
                Else
                    Return GetSqlParameter(TableColName.ModifyDTime, parValue, TableDataType.ModifyDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same handling as CreateUser.
        ''' </summary>
        Public Overloads Shared ReadOnly Property ModifyUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.ModifyUser, System.Data.SqlTypes.SqlString.Null, TableDataType.ModifyUser)
                Else
                    Return GetSqlParameter(TableColName.ModifyUser, parValue, TableDataType.ModifyUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' VarChar flag; "" and Nothing both give SqlString.Null.
        ''' </summary>
        Public Overloads Shared ReadOnly Property PassFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.PassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.PassFlag)
                Else
                    Return GetSqlParameter(TableColName.PassFlag, parValue, TableDataType.PassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String argument under a DateTime type, as with CreateDTime; an empty string yields NULL.
        ''' </summary>
        Public Overloads Shared ReadOnly Property PassDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.PassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.PassDate)
                Else
                    Return GetSqlParameter(TableColName.PassDate, parValue, TableDataType.PassDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same handling as PassDate; both columns are declared DateTime.
        ''' </summary>
        Public Overloads Shared ReadOnly Property PassDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.PassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.PassDTime)
                Else
                    Return GetSqlParameter(TableColName.PassDTime, parValue, TableDataType.PassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' NVarChar, like the other user columns.
        ''' </summary>
        Public Overloads Shared ReadOnly Property PassUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.PassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.PassUser)
                Else
                    Return GetSqlParameter(TableColName.PassUser, parValue, TableDataType.PassUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' VarChar column; the null rule matches the other string parameters.
        ''' </summary>
        Public Overloads Shared ReadOnly Property attachFilesCode(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.attachFilesCode, System.Data.SqlTypes.SqlString.Null, TableDataType.attachFilesCode)
                Else
                    Return GetSqlParameter(TableColName.attachFilesCode, parValue, TableDataType.attachFilesCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Flag column; as with PassFlag, an empty string yields NULL.
        ''' </summary>
        Public Overloads Shared ReadOnly Property AutoSaveFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return GetSqlParameter(TableColName.AutoSaveFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.AutoSaveFlag)
                Else
                    Return GetSqlParameter(TableColName.AutoSaveFlag, parValue, TableDataType.AutoSaveFlag)
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Types for RelActEntrustDtl; TableDBParameter above reads every entry here.
    ''' </summary>
    Public Class TableDataType

        ''' <summary>
        ''' Both key columns are VarChar, matching the String arguments of the key parameters.
        ''' </summary>
        Public Shared ReadOnly Property ActKeys As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property PrjCaseKeys As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' Each time column in this table is DateTime, even though its parameter property takes a
        ''' String.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        ''' <summary>
        ''' The three user columns are NVarChar, the Unicode string type, unlike the VarChar flags.
        ''' </summary>
        Public Shared ReadOnly Property CreateUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property ModifyDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        ''' <summary>
        ''' VarChar, matched by the SqlString null that PassFlag sends.
        ''' </summary>
        Public Shared ReadOnly Property PassFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property PassDate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property PassDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property PassUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property attachFilesCode As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' VarChar, as for the other flag columns.
        ''' </summary>
        Public Shared ReadOnly Property AutoSaveFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

    End Class

End Namespace
