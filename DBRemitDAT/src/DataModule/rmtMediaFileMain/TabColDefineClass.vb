' Gives every column of the rmtMediaFileMain table three matching lookups. TableColName returns
' each column's name as text, and TableDataType returns its SqlDbType. TableDBParameter joins
' those two with a caller's value through DBSQLTool.GetSqlParameter to build a SqlParameter. A
' caller picks a column by the same property name in all three classes, so a parameter's name and
' declared type always come from one place. Most builders turn an empty string or a zero integer
' into a database null. Nothing here holds state, because every member is a Shared read-only
' property computed on each read.
Imports System
Imports MyDBTools
Imports System.Data
Imports System.Data.SqlClient

Namespace DataModule.rmtMediaFileMain

    ''' <summary>
    ''' Every property here returns exactly its own name as a string. A misspelled column at a call
    ''' site therefore fails to compile instead of producing bad SQL text. When adding or renaming a
    ''' column, change the matching members of TableDBParameter and TableDataType as well, because
    ''' all three classes list the same column set.
    ''' </summary>
    Public Class TableColName
        Public Shared ReadOnly Property rmfNo() As String
            Get
                ' The key column. TableDBParameter.rmfNo takes its parameter name from here, while
                ' TableDBParameter.OldrmfNo takes its name from TablePKColNameOld instead.
                Return "rmfNo"
            End Get
        End Property

        Public Shared ReadOnly Property rmfBankCode() As String
            Get
                Return "rmfBankCode"
            End Get
        End Property

        Public Shared ReadOnly Property rmfBankName() As String
            Get
                Return "rmfBankName"
            End Get
        End Property

        Public Shared ReadOnly Property rmfBranchCode() As String
            Get
                Return "rmfBranchCode"
            End Get
        End Property

        Public Shared ReadOnly Property rmfBankAccount() As String
            Get
                Return "rmfBankAccount"
            End Get
        End Property

        Public Shared ReadOnly Property rmfOrgTaxID() As String
            Get
                Return "rmfOrgTaxID"
            End Get
        End Property

        Public Shared ReadOnly Property rmfYearFormat() As String
            Get
                Return "rmfYearFormat"
            End Get
        End Property

        Public Shared ReadOnly Property rmfRecordLength() As String
            Get
                Return "rmfRecordLength"
            End Get
        End Property

        Public Shared ReadOnly Property rmfBytesFlag() As String
            Get
                Return "rmfBytesFlag"
            End Get
        End Property

        ''' <summary>
        ''' GetSelectSql in rmtMediaFileFun selects this column with the same spelling. The string
        ''' must match the table's column name exactly.
        ''' </summary>
        Public Shared ReadOnly Property rmkCode() As String
            Get
                Return "rmkCode"
            End Get
        End Property

        Public Shared ReadOnly Property rmfFileExtension() As String
            Get
                Return "rmfFileExtension"
            End Get
        End Property

        Public Shared ReadOnly Property rmfMemo() As String
            Get
                Return "rmfMemo"
            End Get
        End Property

        Public Shared ReadOnly Property rmfDesc() As String
            Get
                Return "rmfDesc"
            End Get
        End Property

        Public Shared ReadOnly Property rmfStopFlag() As String
            Get
                Return "rmfStopFlag"
            End Get
        End Property

        Public Shared ReadOnly Property rmfStopDate() As String
            Get
                Return "rmfStopDate"
            End Get
        End Property

        Public Shared ReadOnly Property rmfCreateUser() As String
            Get
                Return "rmfCreateUser"
            End Get
        End Property

        Public Shared ReadOnly Property rmfCreateDTime() As String
            Get
                Return "rmfCreateDTime"
            End Get
        End Property

        Public Shared ReadOnly Property rmfModifyUser() As String
            Get
                Return "rmfModifyUser"
            End Get
        End Property

        Public Shared ReadOnly Property rmfModifyDTime() As String
            Get
                Return "rmfModifyDTime"
            End Get
        End Property

        Public Shared ReadOnly Property rmfOrderNo() As String
            Get
                Return "rmfOrderNo"
            End Get
        End Property

        Public Shared ReadOnly Property rmfSourNo() As String
            Get
                Return "rmfSourNo"
            End Get
        End Property

        Public Shared ReadOnly Property rmfTopNo() As String
            Get
                Return "rmfTopNo"
            End Get
        End Property

        ''' <summary>
        ''' An integer column. Together with rmfOrderNo it is one of only two columns that
        ''' TableDataType declares as SmallInt.
        ''' </summary>
        Public Shared ReadOnly Property mfnNo() As String
            Get
                Return "mfnNo"
            End Get
        End Property

        ''' <summary>
        ''' GetSelectSql does not select these four flag columns, but it does select rmfCateCode and
        ''' rmfFileName, which have no entry here. The set of names in this class is not the same as
        ''' the column list of that query.
        ''' </summary>
        Public Shared ReadOnly Property tmtRptHeaderFlag() As String
            Get
                Return "tmtRptHeaderFlag"
            End Get
        End Property

        Public Shared ReadOnly Property rmtRptFooterFlag() As String
            Get
                Return "rmtRptFooterFlag"
            End Get
        End Property

        Public Shared ReadOnly Property rmtPageHeaderFlag() As String
            Get
                Return "rmtPageHeaderFlag"
            End Get
        End Property

        Public Shared ReadOnly Property rmtPageFooterFlag() As String
            Get
                Return "rmtPageFooterFlag"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each builder passes three things to DBSQLTool.GetSqlParameter: the column name from
    ''' TableColName, the caller's value and the SqlDbType from TableDataType. Apart from OldrmfNo
    ''' and rmfNo, every builder first turns an empty or zero value into a typed null. A caller can
    ''' therefore pass whatever default it holds and get NULL, without branching itself.
    ''' </summary>
    Public Class TableDBParameter

        ''' <summary>
        ''' Pairs with rmfNo: both use the Int type from TableDataType.rmfNo, but the name comes
        ''' from TablePKColNameOld.OldrmfNo. This lets one command carry an old and a new rmfNo
        ''' value as two separate parameters. There is no null branch, so 0 is passed as the value
        ''' 0.
        ''' </summary>
        Public Shared ReadOnly Property OldrmfNo(ByVal parValue As Int32) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldrmfNo, parValue, TableDataType.rmfNo)

            End Get
        End Property

        ''' <summary>
        ''' No null branch here: 0 is sent as the value 0. The other Int32 builders below send 0 as
        ''' NULL.
        ''' </summary>
        Public Shared ReadOnly Property rmfNo(ByVal parValue As Int32) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.rmfNo, parValue, TableDataType.rmfNo)

            End Get
        End Property

        Public Shared ReadOnly Property rmfBankCode(ByVal parValue As String) As SqlParameter
            Get
                ' Visual Basic compares a String with Nothing as if Nothing were an empty string,
                ' so this test is False for both Nothing and "". For example, Nothing and "" both
                ' produce a SqlString.Null parameter, while " " (one space) is sent as it is.
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBankCode, parValue, TableDataType.rmfBankCode)
                Else
                    ' SqlString.Null makes the parameter carry a database NULL rather than an
                    ' empty string, so the column receives NULL.
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBankCode, SqlTypes.SqlString.Null, TableDataType.rmfBankCode)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Follows the same empty-to-null rule as rmfBankCode. TableDataType declares this column
        ''' NVarChar, unlike the VarChar bank code.
        ''' </summary>
        Public Shared ReadOnly Property rmfBankName(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBankName, parValue, TableDataType.rmfBankName)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBankName, SqlTypes.SqlString.Null, TableDataType.rmfBankName)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfBranchCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBranchCode, parValue, TableDataType.rmfBranchCode)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBranchCode, SqlTypes.SqlString.Null, TableDataType.rmfBranchCode)
                End If

            End Get
        End Property

        ''' <summary>
        ''' An account number is handled as text, so leading zeros in the string are passed
        ''' unchanged. An empty account becomes NULL, not "".
        ''' </summary>
        Public Shared ReadOnly Property rmfBankAccount(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBankAccount, parValue, TableDataType.rmfBankAccount)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBankAccount, SqlTypes.SqlString.Null, TableDataType.rmfBankAccount)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfOrgTaxID(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfOrgTaxID, parValue, TableDataType.rmfOrgTaxID)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfOrgTaxID, SqlTypes.SqlString.Null, TableDataType.rmfOrgTaxID)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfYearFormat(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfYearFormat, parValue, TableDataType.rmfYearFormat)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfYearFormat, SqlTypes.SqlString.Null, TableDataType.rmfYearFormat)
                End If

            End Get
        End Property

        ''' <summary>
        ''' For an Int32, Nothing means 0, so this test passes any non-zero value and turns 0 into
        ''' NULL. For example, a record length of 80 is sent as 80, while a length of 0 arrives as
        ''' NULL. Negative values count as non-zero and are passed through.
        ''' </summary>
        Public Shared ReadOnly Property rmfRecordLength(ByVal parValue As Int32) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfRecordLength, parValue, TableDataType.rmfRecordLength)
                Else
                    ' The null sent is SqlInt16.Null. The declared SqlDbType still comes from
                    ' TableDataType, which here is Int.
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfRecordLength, SqlTypes.SqlInt16.Null, TableDataType.rmfRecordLength)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfBytesFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBytesFlag, parValue, TableDataType.rmfBytesFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfBytesFlag, SqlTypes.SqlString.Null, TableDataType.rmfBytesFlag)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmkCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmkCode, parValue, TableDataType.rmkCode)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmkCode, SqlTypes.SqlString.Null, TableDataType.rmkCode)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfFileExtension(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfFileExtension, parValue, TableDataType.rmfFileExtension)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfFileExtension, SqlTypes.SqlString.Null, TableDataType.rmfFileExtension)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Memo text may hold Unicode because TableDataType declares NVarChar. An empty memo is
        ''' stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property rmfMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfMemo, parValue, TableDataType.rmfMemo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfMemo, SqlTypes.SqlString.Null, TableDataType.rmfMemo)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfDesc(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfDesc, parValue, TableDataType.rmfDesc)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfDesc, SqlTypes.SqlString.Null, TableDataType.rmfDesc)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfStopFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfStopFlag, parValue, TableDataType.rmfStopFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfStopFlag, SqlTypes.SqlString.Null, TableDataType.rmfStopFlag)
                End If

            End Get
        End Property

        ''' <summary>
        ''' The value arrives as a String although TableDataType declares DateTime, so the caller
        ''' supplies the date as text. Nothing or "" becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property rmfStopDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfStopDate, parValue, TableDataType.rmfStopDate)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfStopDate, SqlTypes.SqlString.Null, TableDataType.rmfStopDate)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfCreateUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfCreateUser, parValue, TableDataType.rmfCreateUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfCreateUser, SqlTypes.SqlString.Null, TableDataType.rmfCreateUser)
                End If

            End Get
        End Property

        ''' <summary>
        ''' The same pairing applies here and to rmfModifyDTime: text in, DateTime declared, and
        ''' NULL for an empty string.
        ''' </summary>
        Public Shared ReadOnly Property rmfCreateDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfCreateDTime, parValue, TableDataType.rmfCreateDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfCreateDTime, SqlTypes.SqlString.Null, TableDataType.rmfCreateDTime)
                End If

            End Get
        End Property

        ''' <summary>
        ''' User names are NVarChar like rmfCreateUser. An empty user becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property rmfModifyUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfModifyUser, parValue, TableDataType.rmfModifyUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfModifyUser, SqlTypes.SqlString.Null, TableDataType.rmfModifyUser)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfModifyDTime, parValue, TableDataType.rmfModifyDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfModifyDTime, SqlTypes.SqlString.Null, TableDataType.rmfModifyDTime)
                End If

            End Get
        End Property

        ''' <summary>
        ''' TableDataType declares SmallInt, so a non-zero value must fit from -32768 to 32767. Zero
        ''' is sent as NULL.
        ''' </summary>
        Public Shared ReadOnly Property rmfOrderNo(ByVal parValue As Int32) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfOrderNo, parValue, TableDataType.rmfOrderNo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfOrderNo, SqlTypes.SqlInt16.Null, TableDataType.rmfOrderNo)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Zero counts as absent here, so this builder cannot store 0 in rmfSourNo; 0 becomes NULL.
        ''' The same holds for rmfTopNo and mfnNo.
        ''' </summary>
        Public Shared ReadOnly Property rmfSourNo(ByVal parValue As Int32) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfSourNo, parValue, TableDataType.rmfSourNo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfSourNo, SqlTypes.SqlInt16.Null, TableDataType.rmfSourNo)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmfTopNo(ByVal parValue As Int32) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfTopNo, parValue, TableDataType.rmfTopNo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmfTopNo, SqlTypes.SqlInt16.Null, TableDataType.rmfTopNo)
                End If

            End Get
        End Property

        ''' <summary>
        ''' mfnNo is declared SmallInt, so its non-zero values must fit the 16-bit range.
        ''' </summary>
        Public Shared ReadOnly Property mfnNo(ByVal parValue As Int32) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mfnNo, parValue, TableDataType.mfnNo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mfnNo, SqlTypes.SqlInt16.Null, TableDataType.mfnNo)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Uses TableColName.tmtRptHeaderFlag, so the parameter name carries that exact spelling.
        ''' All four flag builders follow the same empty-to-null rule as the other string builders.
        ''' </summary>
        Public Shared ReadOnly Property tmtRptHeaderFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.tmtRptHeaderFlag, parValue, TableDataType.tmtRptHeaderFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.tmtRptHeaderFlag, SqlTypes.SqlString.Null, TableDataType.tmtRptHeaderFlag)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmtRptFooterFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmtRptFooterFlag, parValue, TableDataType.rmtRptFooterFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmtRptFooterFlag, SqlTypes.SqlString.Null, TableDataType.rmtRptFooterFlag)
                End If

            End Get
        End Property

        Public Shared ReadOnly Property rmtPageHeaderFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmtPageHeaderFlag, parValue, TableDataType.rmtPageHeaderFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmtPageHeaderFlag, SqlTypes.SqlString.Null, TableDataType.rmtPageHeaderFlag)
                End If

            End Get
        End Property

        ''' <summary>
        ''' The last builder. Like the other three flags, it sends Nothing or "" as SqlString.Null
        ''' with a VarChar type.
        ''' </summary>
        Public Shared ReadOnly Property rmtPageFooterFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return DBSQLTool.GetSqlParameter(TableColName.rmtPageFooterFlag, parValue, TableDataType.rmtPageFooterFlag)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.rmtPageFooterFlag, SqlTypes.SqlString.Null, TableDataType.rmtPageFooterFlag)
                End If

            End Get
        End Property
    End Class

    ''' <summary>
    ''' TableDBParameter reads this class for every parameter it builds, so changing a type here
    ''' changes the parameter type for every caller of the matching builder. Text columns split
    ''' between VarChar and NVarChar, whole numbers between Int and SmallInt, and three columns are
    ''' DateTime.
    ''' </summary>
    Public Class TableDataType
        ''' <summary>
        ''' Int matches the Int32 that the rmfNo and OldrmfNo builders accept.
        ''' </summary>
        Public Shared ReadOnly Property rmfNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property rmfBankCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' The NVarChar columns are bank name, memo, description, create user and modify user, and
        ''' they hold Unicode text. The VarChar columns hold non-Unicode text.
        ''' </summary>
        Public Shared ReadOnly Property rmfBankName() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfBranchCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfBankAccount() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfOrgTaxID() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfYearFormat() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' Int, so a record length may use the full 32-bit range. The builder still sends 0 as
        ''' NULL.
        ''' </summary>
        Public Shared ReadOnly Property rmfRecordLength() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property rmfBytesFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmkCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfFileExtension() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfMemo() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfDesc() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfStopFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' One of three DateTime columns, along with rmfCreateDTime and rmfModifyDTime.
        ''' </summary>
        Public Shared ReadOnly Property rmfStopDate() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property rmfCreateUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfCreateDTime() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property rmfModifyUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmfModifyDTime() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        ''' <summary>
        ''' SmallInt has a 16-bit range, so an Int32 above 32767 passed to the rmfOrderNo builder is
        ''' out of range for this type.
        ''' </summary>
        Public Shared ReadOnly Property rmfOrderNo() As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property rmfSourNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property rmfTopNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property mfnNo() As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        ''' <summary>
        ''' All four flag columns are VarChar, like rmfBytesFlag and rmfStopFlag.
        ''' </summary>
        Public Shared ReadOnly Property tmtRptHeaderFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmtRptFooterFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmtPageHeaderFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property rmtPageFooterFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

    End Class

End Namespace
