' Builds SqlClient parameters for the columns of one table, with one shared read-only property per
' column that takes the value and returns what GetSqlParameter produces from a column name, that
' value and a type entry. Column names come from TableColName, or from TablePKColNameOld for the
' three Old properties, and every type entry comes from TableDataType. The three columns that have
' an Old counterpart pass their value through unchanged. Every other property turns an empty input
' into a typed SQL null: zero for Integer and Double, Nothing or an empty string for String. The
' class keeps no state, so the properties can be called in any order and any number of times.
Imports MyDBTools.DataAccess
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools.DBTableEntity

Namespace DataModule.actPayTrl
    ''' <summary>
    ''' The class has no fields, and each member is a Shared ReadOnly property with an argument,
    ''' used as TableDBParameter.acpTrlNo(5), so nothing needs to be created or set up before a
    ''' call.
    ''' </summary>
    Public Class TableDBParameter

        ''' <summary>
        ''' Binds the year under the name from TablePKColNameOld but with the same TableDataType
        ''' entry as acmYear, so one command can carry a prior year and a new year side by side with
        ''' matching types.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' This is the current-name counterpart of OldacmYear, and it has no null branch:
        ''' acmYear(0) hands the number 0 to GetSqlParameter, where acpPayYear(0) would give a null.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' Follows the same pattern as OldacmYear. TablePKColNameOld supplies the name and
        ''' TableDataType.acpTrlNo supplies the type, which is the same type the current-name
        ''' property below uses.
        ''' </summary>
        Public Shared ReadOnly Property OldacpTrlNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpTrlNo, parValue, TableDataType.acpTrlNo)
            End Get
        End Property

        ''' <summary>
        ''' Always binds parValue as given, including 0 and negative numbers, so this property never
        ''' yields a SQL null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acpTrlNo, parValue, TableDataType.acpTrlNo)
            End Get
        End Property

        ''' <summary>
        ''' Old-name parameter for acmTrlNo. It shares TableDataType.acmTrlNo with the property
        ''' below, and it has no zero check either.
        ''' </summary>
        Public Shared ReadOnly Property OldacmTrlNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmTrlNo, parValue, TableDataType.acmTrlNo)
            End Get
        End Property

        ''' <summary>
        ''' Passes the value straight through like acmYear and acpTrlNo. These are the only non-Old
        ''' properties without a null branch.
        ''' </summary>
        Public Shared ReadOnly Property acmTrlNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmTrlNo, parValue, TableDataType.acmTrlNo)
            End Get
        End Property

        ''' <summary>
        ''' Here zero means no value: acpTrlMonth(3) binds 3, while acpTrlMonth(0) binds
        ''' SqlInt16.Null. Any other Integer, including a negative one, is passed on unchanged,
        ''' because no range check is done here.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlMonth(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpTrlMonth, parValue, TableDataType.acpTrlMonth)
                Else
                    ' The null is typed SqlInt16 even though parValue is an Integer. The
                    ' parameter's column type still comes from TableDataType.acpTrlMonth in the
                    ' same call.
                    Return GetSqlParameter(TableColName.acpTrlMonth, SqlInt16.Null, TableDataType.acpTrlMonth)
                End If
            End Get
        End Property

        ''' <summary>
        ''' In VB the &lt;&gt; operator on strings treats Nothing and an empty string as equal, so
        ''' both acpTrlKind(Nothing) and acpTrlKind("") take the null branch. A string holding only
        ''' spaces is not empty and is bound as given.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlKind(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlKind, parValue, TableDataType.acpTrlKind)
                Else
                    ' SqlString.Null gives GetSqlParameter a typed null in place of the missing
                    ' text, so the column receives a SQL null rather than an empty string.
                    Return GetSqlParameter(TableColName.acpTrlKind, SqlString.Null, TableDataType.acpTrlKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same string rule as acpTrlKind. Nothing in this property trims the value or
        ''' checks its length before it is handed on.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlType(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlType, parValue, TableDataType.acpTrlType)
                Else
                    Return GetSqlParameter(TableColName.acpTrlType, SqlString.Null, TableDataType.acpTrlType)
                End If
            End Get
        End Property

        ''' <summary>
        ''' A memo of "" is stored as null rather than as an empty string, so empty text written
        ''' through here and a missing memo cannot be told apart afterwards.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlMemo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlMemo, parValue, TableDataType.acpTrlMemo)
                Else
                    Return GetSqlParameter(TableColName.acpTrlMemo, SqlString.Null, TableDataType.acpTrlMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The Double input is compared with exact zero. acpTrlMoney(0) binds SqlMoney.Null, so a
        ''' zero amount cannot be written as 0 through this property, while acpTrlMoney(0.01) or
        ''' acpTrlMoney(-5) binds the number itself.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlMoney(ByVal parValue As Double) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpTrlMoney, parValue, TableDataType.acpTrlMoney)
                Else
                    ' SqlMoney.Null is the typed null used here, unlike the SqlInt16.Null that
                    ' every Integer property in this class uses.
                    Return GetSqlParameter(TableColName.acpTrlMoney, SqlMoney.Null, TableDataType.acpTrlMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The user text is bound as given, and only an empty or Nothing string becomes
        ''' SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlCreateUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlCreateUser, parValue, TableDataType.acpTrlCreateUser)
                Else
                    Return GetSqlParameter(TableColName.acpTrlCreateUser, SqlString.Null, TableDataType.acpTrlCreateUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The date-time arrives as a string, and nothing here parses or checks its format. The
        ''' text goes to GetSqlParameter unchanged with TableDataType.acpTrlCreateDTime, and only an
        ''' empty or Nothing string is replaced by SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlCreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlCreateDTime, parValue, TableDataType.acpTrlCreateDTime)
                Else
                    Return GetSqlParameter(TableColName.acpTrlCreateDTime, SqlString.Null, TableDataType.acpTrlCreateDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The flag is carried as a string, so an empty flag becomes a SQL null rather than any
        ''' default value chosen in this class.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlPassFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlPassFlag, parValue, TableDataType.acpTrlPassFlag)
                Else
                    Return GetSqlParameter(TableColName.acpTrlPassFlag, SqlString.Null, TableDataType.acpTrlPassFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same empty-to-null rule as the other string columns. There is no link to
        ''' acpTrlPassFlag here, so each of the pass fields is bound on its own.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlPassUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlPassUser, parValue, TableDataType.acpTrlPassUser)
                Else
                    Return GetSqlParameter(TableColName.acpTrlPassUser, SqlString.Null, TableDataType.acpTrlPassUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The date is passed as text without conversion. acpTrlPassDate("") and
        ''' acpTrlPassDate(Nothing) both bind SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlPassDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlPassDate, parValue, TableDataType.acpTrlPassDate)
                Else
                    Return GetSqlParameter(TableColName.acpTrlPassDate, SqlString.Null, TableDataType.acpTrlPassDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' This is a separate date-time string from acpTrlPassDate. The two are not checked against
        ''' each other, so a caller may set one and leave the other null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlPassDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlPassDTime, parValue, TableDataType.acpTrlPassDTime)
                Else
                    Return GetSqlParameter(TableColName.acpTrlPassDTime, SqlString.Null, TableDataType.acpTrlPassDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Works like acpTrlCreateDTime. Nothing here fills in a current time, so the caller must
        ''' supply the text or the column gets null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlModifyDTime, parValue, TableDataType.acpTrlModifyDTime)
                Else
                    Return GetSqlParameter(TableColName.acpTrlModifyDTime, SqlString.Null, TableDataType.acpTrlModifyDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The user name string is bound as given, and an empty or Nothing string becomes
        ''' SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlModifyUser, parValue, TableDataType.acpTrlModifyUser)
                Else
                    Return GetSqlParameter(TableColName.acpTrlModifyUser, SqlString.Null, TableDataType.acpTrlModifyUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The address string is not trimmed, so a value of " " is bound as a single space rather
        ''' than as null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlAddr(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlAddr, parValue, TableDataType.acpTrlAddr)
                Else
                    Return GetSqlParameter(TableColName.acpTrlAddr, SqlString.Null, TableDataType.acpTrlAddr)
                End If
            End Get
        End Property

        ''' <summary>
        ''' A count of 0 is bound as null, not as 0. acpTrlBillCnt(2) binds 2, while
        ''' acpTrlBillCnt(0) binds SqlInt16.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlBillCnt(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpTrlBillCnt, parValue, TableDataType.acpTrlBillCnt)
                Else
                    Return GetSqlParameter(TableColName.acpTrlBillCnt, SqlInt16.Null, TableDataType.acpTrlBillCnt)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same empty-to-null rule as acpTrlMemo, applied to the separate
        ''' acpTrlDateMemo column.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlDateMemo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlDateMemo, parValue, TableDataType.acpTrlDateMemo)
                Else
                    Return GetSqlParameter(TableColName.acpTrlDateMemo, SqlString.Null, TableDataType.acpTrlDateMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the zero-to-null rule: acpTrlDateCount(4) binds 4 and acpTrlDateCount(0) binds
        ''' SqlInt16.Null. The count is not compared with the stay or start dates here.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlDateCount(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpTrlDateCount, parValue, TableDataType.acpTrlDateCount)
                Else
                    Return GetSqlParameter(TableColName.acpTrlDateCount, SqlInt16.Null, TableDataType.acpTrlDateCount)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Although the name suggests a number, the order number is a String here, so leading zeros
        ''' in the text reach GetSqlParameter unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlOrderNo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlOrderNo, parValue, TableDataType.acpTrlOrderNo)
                Else
                    Return GetSqlParameter(TableColName.acpTrlOrderNo, SqlString.Null, TableDataType.acpTrlOrderNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The stay start date is passed as text, and its order against acpTrlStayEDate is not
        ''' checked.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlStaySDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlStaySDate, parValue, TableDataType.acpTrlStaySDate)
                Else
                    Return GetSqlParameter(TableColName.acpTrlStaySDate, SqlString.Null, TableDataType.acpTrlStaySDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Works like acpTrlStaySDate. If either date string is empty, only that parameter becomes
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlStayEDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlStayEDate, parValue, TableDataType.acpTrlStayEDate)
                Else
                    Return GetSqlParameter(TableColName.acpTrlStayEDate, SqlString.Null, TableDataType.acpTrlStayEDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The zero check applies here even though acmNo is an Integer field, so acmNo(0) binds
        ''' SqlInt16.Null, unlike acmTrlNo(0), which binds 0.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
                Else
                    Return GetSqlParameter(TableColName.acmNo, SqlInt16.Null, TableDataType.acmNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same rule as acmNo, with its own TableColName and TableDataType entries, so the two
        ''' fields can be null independently.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
                Else
                    Return GetSqlParameter(TableColName.acmNo1, SqlInt16.Null, TableDataType.acmNo1)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unlike acmYear, a zero year here becomes SqlInt16.Null, so acpPayYear(0) leaves the
        ''' column null.
        ''' </summary>
        Public Shared ReadOnly Property acpPayYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpPayYear, parValue, TableDataType.acpPayYear)
                Else
                    Return GetSqlParameter(TableColName.acpPayYear, SqlInt16.Null, TableDataType.acpPayYear)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the zero-to-null rule. acpPayNo(12) binds 12.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpPayNo, parValue, TableDataType.acpPayNo)
                Else
                    Return GetSqlParameter(TableColName.acpPayNo, SqlInt16.Null, TableDataType.acpPayNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Bound independently of acpPayNo, so a caller can set the current number and leave this
        ''' one null by passing 0.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpPayNoPrv, parValue, TableDataType.acpPayNoPrv)
                Else
                    Return GetSqlParameter(TableColName.acpPayNoPrv, SqlInt16.Null, TableDataType.acpPayNoPrv)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The date and the time are separate string parameters. Passing "" for either one makes
        ''' only that column null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlStartDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlStartDate, parValue, TableDataType.acpTrlStartDate)
                Else
                    Return GetSqlParameter(TableColName.acpTrlStartDate, SqlString.Null, TableDataType.acpTrlStartDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The time text is passed unchanged, and no check pairs it with acpTrlStartDate.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlStartTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlStartTime, parValue, TableDataType.acpTrlStartTime)
                Else
                    Return GetSqlParameter(TableColName.acpTrlStartTime, SqlString.Null, TableDataType.acpTrlStartTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The back date follows the same string rule as acpTrlStartDate, applied to its own column
        ''' and type entry.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlBackDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlBackDate, parValue, TableDataType.acpTrlBackDate)
                Else
                    Return GetSqlParameter(TableColName.acpTrlBackDate, SqlString.Null, TableDataType.acpTrlBackDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' An empty or Nothing back time becomes SqlString.Null, and any other text is bound as
        ''' given.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlBackTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlBackTime, parValue, TableDataType.acpTrlBackTime)
                Else
                    Return GetSqlParameter(TableColName.acpTrlBackTime, SqlString.Null, TableDataType.acpTrlBackTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The department code is bound as text. It is not looked up against acpTrlDepName, so the
        ''' code and the name may disagree.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlDepCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlDepCode, parValue, TableDataType.acpTrlDepCode)
                Else
                    Return GetSqlParameter(TableColName.acpTrlDepCode, SqlString.Null, TableDataType.acpTrlDepCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The name is stored alongside the code as its own column, and an empty or Nothing name
        ''' gives a SQL null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlDepName(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlDepName, parValue, TableDataType.acpTrlDepName)
                Else
                    Return GetSqlParameter(TableColName.acpTrlDepName, SqlString.Null, TableDataType.acpTrlDepName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The rank code is text with the usual empty-to-null rule, and it is independent of
        ''' acpTrlRankName.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlRankCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlRankCode, parValue, TableDataType.acpTrlRankCode)
                Else
                    Return GetSqlParameter(TableColName.acpTrlRankCode, SqlString.Null, TableDataType.acpTrlRankCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the empty-to-null rule. The name is not derived from acpTrlRankCode in this
        ''' property.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlRankName(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlRankName, parValue, TableDataType.acpTrlRankName)
                Else
                    Return GetSqlParameter(TableColName.acpTrlRankName, SqlString.Null, TableDataType.acpTrlRankName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The level code gets the same treatment as the rank code, under its own TableColName and
        ''' TableDataType entries.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlRankLevelCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlRankLevelCode, parValue, TableDataType.acpTrlRankLevelCode)
                Else
                    Return GetSqlParameter(TableColName.acpTrlRankLevelCode, SqlString.Null, TableDataType.acpTrlRankLevelCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The level name is bound as given, and empty or Nothing becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlRankLevelName(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlRankLevelName, parValue, TableDataType.acpTrlRankLevelName)
                Else
                    Return GetSqlParameter(TableColName.acpTrlRankLevelName, SqlString.Null, TableDataType.acpTrlRankLevelName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Another code column with the usual string rule. No mapping from the other rank codes
        ''' happens here.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlArmyRankCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlArmyRankCode, parValue, TableDataType.acpTrlArmyRankCode)
                Else
                    Return GetSqlParameter(TableColName.acpTrlArmyRankCode, SqlString.Null, TableDataType.acpTrlArmyRankCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The employee code is a String, so leading zeros are kept, and "" binds SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlEmpCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlEmpCode, parValue, TableDataType.acpTrlEmpCode)
                Else
                    Return GetSqlParameter(TableColName.acpTrlEmpCode, SqlString.Null, TableDataType.acpTrlEmpCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The employee name is bound unchanged, with no trimming or case change.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlEmpName(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlEmpName, parValue, TableDataType.acpTrlEmpName)
                Else
                    Return GetSqlParameter(TableColName.acpTrlEmpName, SqlString.Null, TableDataType.acpTrlEmpName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The ID is carried as text. Its format is not checked here, so any non-empty string is
        ''' bound as given.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlEmpID(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlEmpID, parValue, TableDataType.acpTrlEmpID)
                Else
                    Return GetSqlParameter(TableColName.acpTrlEmpID, SqlString.Null, TableDataType.acpTrlEmpID)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unlike its neighbours, this column name lacks the Trl segment, but it follows the same
        ''' empty-to-null string rule.
        ''' </summary>
        Public Shared ReadOnly Property acpTransportation(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTransportation, parValue, TableDataType.acpTransportation)
                Else
                    Return GetSqlParameter(TableColName.acpTransportation, SqlString.Null, TableDataType.acpTransportation)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The proxy name follows the usual rule: an empty or Nothing string becomes
        ''' SqlString.Null, and any other text is bound unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlProxyName(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlProxyName, parValue, TableDataType.acpTrlProxyName)
                Else
                    Return GetSqlParameter(TableColName.acpTrlProxyName, SqlString.Null, TableDataType.acpTrlProxyName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The extension is a String, so leading zeros are kept. Like every string property here,
        ''' an empty or Nothing value binds SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpTrlProxyExt(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> vbNullString Then
                    Return GetSqlParameter(TableColName.acpTrlProxyExt, parValue, TableDataType.acpTrlProxyExt)
                Else
                    Return GetSqlParameter(TableColName.acpTrlProxyExt, SqlString.Null, TableDataType.acpTrlProxyExt)
                End If
            End Get
        End Property

    End Class
End Namespace
