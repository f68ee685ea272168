Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool

Namespace DataModule.actPay1
    ''' <summary>
    ''' Each shared property returns a SqlParameter built by GetSqlParameter from a column name, the
    ''' caller's value and the matching TableDataType entry. Key and Old values are passed through
    ''' unchanged; every other column sends 0, "" or Nothing as null.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' Old key parameters take their name from TablePKColNameOld but their type entry from the
        ''' current key's TableDataType entry, so OldacmYear and acmYear carry the same data type
        ''' and differ only in name. The value is passed to GetSqlParameter with no null test, so
        ''' OldacmYear(0) binds 0, not null.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property
        ''' <summary>
        ''' Key columns have no null branch: acmYear(0) binds 0 as an ordinary value. The non-key
        ''' Integer properties from acpPayYear1 on behave differently, because they turn 0 into
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableDBColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property
        ''' <summary>
        ''' This pairs with acmNo below. Both use TableDataType.acmNo; only the name source differs,
        ''' TablePKColNameOld here and TableDBColName there.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property
        ''' <summary>
        ''' acmNo(0) binds 0, but acmNo1(0) at the end of this class binds null. Choosing between
        ''' these two names therefore also changes how a zero is sent, not just which column is
        ''' written.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableDBColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property
        ''' <summary>
        ''' OldacpPayYear follows the OldacmYear pattern: it passes the value as is and shares
        ''' TableDataType.acpPayYear with the current key property.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property
        ''' <summary>
        ''' This is a key column, so 0 is sent as 0. Only acpPayYear1 further down applies the
        ''' zero-to-null rule to a pay year.
        ''' </summary>
        Public Shared ReadOnly Property acpPayYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableDBColName.acpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property
        ''' <summary>
        ''' The value is passed through unchanged with the acpPayNo type entry. Only the
        ''' TablePKColNameOld name separates it from acpPayNo.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property
        ''' <summary>
        ''' The key pay number has no null handling, so acpPayNo(0) binds 0. acpPayNoPrv, an Integer
        ''' column built later in this class, sends 0 as null instead.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableDBColName.acpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property
        ''' <summary>
        ''' OldacpPayNo1 is the last of the Old key properties. Like the others it has no Nothing
        ''' test and reuses the current key's TableDataType entry.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayNo1, parValue, TableDataType.acpPayNo1)
            End Get
        End Property
        ''' <summary>
        ''' acpPayNo1 is one of the five key columns, so it passes 0 through unchanged, just like
        ''' acmYear, acmNo, acpPayYear and acpPayNo.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableDBColName.acpPayNo1, parValue, TableDataType.acpPayNo1)
            End Get
        End Property
        ''' <summary>
        ''' An Integer can never be Nothing, so the test below compares with 0. acpPayYear1(0) takes
        ''' the Else branch and binds SqlInt16.Null, while acpPayYear1(5) binds 5. A negative value
        ''' is not 0 and passes through, and a real zero cannot be sent through this property.
        ''' </summary>
        Public Shared ReadOnly Property acpPayYear1(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayYear1, parValue, TableDataType.acpPayYear1)
                Else
                    ' Both branches hand GetSqlParameter the same name and the same TableDataType
                    ' entry. They differ only in the value, which is the caller's Integer or
                    ' SqlInt16.Null.
                    Return GetSqlParameter(TableDBColName.acpPayYear1, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayYear1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpPayMonth(12) binds 12 and acpPayMonth(0) binds null. No range check is made, so 13 or
        ''' -1 reach the database as given.
        ''' </summary>
        Public Shared ReadOnly Property acpPayMonth(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayMonth, parValue, TableDataType.acpPayMonth)
                Else
                    Return GetSqlParameter(TableDBColName.acpPayMonth, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayMonth)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpPayDay(31) binds 31 and acpPayDay(0) binds null. Nothing here checks the day against
        ''' acpPayMonth, so any non-zero Integer is sent as is.
        ''' </summary>
        Public Shared ReadOnly Property acpPayDay(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayDay, parValue, TableDataType.acpPayDay)
                Else
                    Return GetSqlParameter(TableDBColName.acpPayDay, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayDay)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For a String, VB's &lt;&gt; Nothing treats Nothing and "" as equal. acpMarkDate(Nothing)
        ''' and acpMarkDate("") both bind SqlString.Null, while any other text, even " ", is passed
        ''' unchanged. No date format is checked here.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpMarkDate, parValue, TableDataType.acpMarkDate)
                Else
                    Return GetSqlParameter(TableDBColName.acpMarkDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpTeaCode("") binds null and acpTeaCode("A1") binds "A1". Surrounding spaces are not
        ''' trimmed, so " A1" is sent with its space.
        ''' </summary>
        Public Shared ReadOnly Property acpTeaCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpTeaCode, parValue, TableDataType.acpTeaCode)
                Else
                    Return GetSqlParameter(TableDBColName.acpTeaCode, System.Data.SqlTypes.SqlString.Null, TableDataType.acpTeaCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This follows the String rule of acpMarkDate: Nothing or "" becomes SqlString.Null and
        ''' all other text goes through untouched.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkUnitNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpMarkUnitNo, parValue, TableDataType.acpMarkUnitNo)
                Else
                    Return GetSqlParameter(TableDBColName.acpMarkUnitNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkUnitNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The sub-number is taken as a String, so "0" is non-empty and is sent as "0". Only "" or
        ''' Nothing become null.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkUnitSubNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpMarkUnitSubNo, parValue, TableDataType.acpMarkUnitSubNo)
                Else
                    Return GetSqlParameter(TableDBColName.acpMarkUnitSubNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkUnitSubNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The user number is also a String, and only Nothing or "" are replaced by SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkUserNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpMarkUserNo, parValue, TableDataType.acpMarkUserNo)
                Else
                    Return GetSqlParameter(TableDBColName.acpMarkUserNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkUserNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For a Double, Nothing is 0.0, so acpMoney(0) binds SqlMoney.Null and an amount of zero
        ''' cannot be stored through this property. acpMoney(-12.5) is not zero and is passed as
        ''' -12.5. Only the null branch uses a Sql type; the non-zero branch passes the Double
        ''' itself.
        ''' </summary>
        Public Shared ReadOnly Property acpMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpMoney, parValue, TableDataType.acpMoney)
                Else
                    Return GetSqlParameter(TableDBColName.acpMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpMemo("") and acpMemo(Nothing) both bind null, so an empty memo is always stored as
        ''' null rather than as empty text. No length limit is applied here.
        ''' </summary>
        Public Shared ReadOnly Property acpMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpMemo, parValue, TableDataType.acpMemo)
                Else
                    Return GetSqlParameter(TableDBColName.acpMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The group number is a String, and an empty value binds SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpGroupNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpGroupNo, parValue, TableDataType.acpGroupNo)
                Else
                    Return GetSqlParameter(TableDBColName.acpGroupNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpGroupNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The creation time arrives as text and goes to GetSqlParameter unchanged. The
        ''' TableDataType.acpCreateDTime entry is passed alongside it, and empty text becomes null
        ''' instead of a default time.
        ''' </summary>
        Public Shared ReadOnly Property acpCreateDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpCreateDTime, parValue, TableDataType.acpCreateDTime)
                Else
                    Return GetSqlParameter(TableDBColName.acpCreateDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpCreateDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This uses the same Nothing-or-empty test as the other String properties. Any non-empty
        ''' user text is bound as given.
        ''' </summary>
        Public Shared ReadOnly Property acpCreateUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpCreateUser, parValue, TableDataType.acpCreateUser)
                Else
                    Return GetSqlParameter(TableDBColName.acpCreateUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpCreateUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The modify time is taken as a String like acpCreateDTime. Passing "" sends null, which
        ''' writes null to the column if the parameter is used in a SET list.
        ''' </summary>
        Public Shared ReadOnly Property acpModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpModifyDTime, parValue, TableDataType.acpModifyDTime)
                Else
                    Return GetSqlParameter(TableDBColName.acpModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpModifyDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An empty modify user binds SqlString.Null, and other text passes through unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpModifyUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpModifyUser, parValue, TableDataType.acpModifyUser)
                Else
                    Return GetSqlParameter(TableDBColName.acpModifyUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpModifyUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The flag is a String, so the zero-to-null rule of the Integer properties does not apply.
        ''' acpPassFlag("0") binds "0", and only "" or Nothing bind null.
        ''' </summary>
        Public Shared ReadOnly Property acpPassFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassFlag, parValue, TableDataType.acpPassFlag)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The pass date is taken as text. An empty string binds SqlString.Null together with
        ''' TableDataType.acpPassDate.
        ''' </summary>
        Public Shared ReadOnly Property acpPassDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassDate, parValue, TableDataType.acpPassDate)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This builds the parameter for acpPassDTime only. Setting a pass date and a pass time
        ''' together needs this property and acpPassDate both.
        ''' </summary>
        Public Shared ReadOnly Property acpPassDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassDTime, parValue, TableDataType.acpPassDTime)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The pass user follows the String rule, so Nothing or "" become null.
        ''' </summary>
        Public Shared ReadOnly Property acpPassUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassUser, parValue, TableDataType.acpPassUser)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This uses the same Double test as acpMoney: acpPassMoney(0) binds SqlMoney.Null and
        ''' acpPassMoney(250.75) binds 250.75.
        ''' </summary>
        Public Shared ReadOnly Property acpPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassMoney, parValue, TableDataType.acpPassMoney)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpPassMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An empty pass memo is sent as null.
        ''' </summary>
        Public Shared ReadOnly Property acpPassMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassMemo, parValue, TableDataType.acpPassMemo)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The batch value is an Integer. acpPassBat(0) binds SqlInt16.Null and acpPassBat(1) binds
        ''' 1, so batch 0 cannot be recorded through this property.
        ''' </summary>
        Public Shared ReadOnly Property acpPassBat(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPassBat, parValue, TableDataType.acpPassBat)
                Else
                    Return GetSqlParameter(TableDBColName.acpPassBat, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPassBat)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acmDate is taken as text, and an empty value binds null. Its name comes from
        ''' TableDBColName.acmDate, the same source as the other non-key columns.
        ''' </summary>
        Public Shared ReadOnly Property acmDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acmDate, parValue, TableDataType.acmDate)
                Else
                    Return GetSqlParameter(TableDBColName.acmDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acmDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This property and acpModifyDTime each produce their own parameter. A statement that
        ''' should stamp both columns must add both, or only one changes.
        ''' </summary>
        Public Shared ReadOnly Property acpUserModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUserModifyDTime, parValue, TableDataType.acpUserModifyDTime)
                Else
                    Return GetSqlParameter(TableDBColName.acpUserModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUserModifyDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The ready flag is a String, so "0" is sent as text and only Nothing or "" become
        ''' SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpReadyFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpReadyFlag, parValue, TableDataType.acpReadyFlag)
                Else
                    Return GetSqlParameter(TableDBColName.acpReadyFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpReadyFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The sub-memo follows the memo rule: empty becomes null and other text passes through as
        ''' given.
        ''' </summary>
        Public Shared ReadOnly Property acpSubMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpSubMemo, parValue, TableDataType.acpSubMemo)
                Else
                    Return GetSqlParameter(TableDBColName.acpSubMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpSubMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit pass properties repeat the String, Double and null rules of the pass
        ''' properties. Each builds its parameter from its own TableDBColName entry.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUnitPassFlag, parValue, TableDataType.acpUnitPassFlag)
                Else
                    Return GetSqlParameter(TableDBColName.acpUnitPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit pass time is taken as text, and an empty value binds SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUnitPassDTime, parValue, TableDataType.acpUnitPassDTime)
                Else
                    Return GetSqlParameter(TableDBColName.acpUnitPassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An empty unit pass user is sent as null.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUnitPassUser, parValue, TableDataType.acpUnitPassUser)
                Else
                    Return GetSqlParameter(TableDBColName.acpUnitPassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpUnitPassMoney(0) binds SqlMoney.Null, while any non-zero Double, positive or
        ''' negative, is passed as given.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUnitPassMoney, parValue, TableDataType.acpUnitPassMoney)
                Else
                    Return GetSqlParameter(TableDBColName.acpUnitPassMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpUnitPassMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit pass date arrives as a String, and "" or Nothing bind null.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUnitPassDate, parValue, TableDataType.acpUnitPassDate)
                Else
                    Return GetSqlParameter(TableDBColName.acpUnitPassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An empty unit pass memo is sent as SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpUnitPassMemo, parValue, TableDataType.acpUnitPassMemo)
                Else
                    Return GetSqlParameter(TableDBColName.acpUnitPassMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The batch memo follows the same empty-to-null String rule.
        ''' </summary>
        Public Shared ReadOnly Property acpBatchMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpBatchMemo, parValue, TableDataType.acpBatchMemo)
                Else
                    Return GetSqlParameter(TableDBColName.acpBatchMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpBatchMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The pay kind is a String, so a kind written as "0" is kept. Only "" or Nothing become
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property acpPayKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayKind, parValue, TableDataType.acpPayKind)
                Else
                    Return GetSqlParameter(TableDBColName.acpPayKind, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPayKind)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpPayCnt(3) binds 3, but acpPayCnt(0) binds SqlInt16.Null. A count of zero is therefore
        ''' written as null and not as 0.
        ''' </summary>
        Public Shared ReadOnly Property acpPayCnt(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayCnt, parValue, TableDataType.acpPayCnt)
                Else
                    Return GetSqlParameter(TableDBColName.acpPayCnt, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayCnt)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An empty pay name binds SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acpPayName(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayName, parValue, TableDataType.acpPayName)
                Else
                    Return GetSqlParameter(TableDBColName.acpPayName, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPayName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpPayNoPrv(0) binds null and acpPayNoPrv(2) binds 2. By contrast, the key acpPayNo
        ''' above sends 0 as 0.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acpPayNoPrv, parValue, TableDataType.acpPayNoPrv)
                Else
                    Return GetSqlParameter(TableDBColName.acpPayNoPrv, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayNoPrv)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acmNo1 gets the zero-to-null rule, but the key acmNo above does not. acmNo1(0) binds
        ''' SqlInt16.Null while acmNo(0) binds 0.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableDBColName.acmNo1, parValue, TableDataType.acmNo1)
                Else
                    Return GetSqlParameter(TableDBColName.acmNo1, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acmNo1)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The placeholder text of each parameter: "@par" plus the name GetSqlParameter is given
        ''' above, so the SQL text and the bound parameters carry the same names.
        ''' </summary>
        Public Class DBParName
            ''' <summary>
            ''' Each placeholder is rebuilt on every read by concatenation, and nothing is cached.
            ''' It uses the same TablePKColNameOld entry as the OldacmYear parameter, so a change
            ''' there moves both together.
            ''' </summary>
            Public Shared ReadOnly Property OldacmYear As String
                Get
                    Return "@par" & TablePKColNameOld.OldacmYear
                End Get
            End Property
            Public Shared ReadOnly Property acmYear As String
                Get
                    Return "@par" & TableDBColName.acmYear
                End Get
            End Property
            ''' <summary>
            ''' This is built from TablePKColNameOld.OldacmNo, the same entry the OldacmNo parameter
            ''' is named with.
            ''' </summary>
            Public Shared ReadOnly Property OldacmNo As String
                Get
                    Return "@par" & TablePKColNameOld.OldacmNo
                End Get
            End Property
            Public Shared ReadOnly Property acmNo As String
                Get
                    Return "@par" & TableDBColName.acmNo
                End Get
            End Property
            ''' <summary>
            ''' This uses the same TablePKColNameOld source as the OldacpPayYear parameter.
            ''' </summary>
            Public Shared ReadOnly Property OldacpPayYear As String
                Get
                    Return "@par" & TablePKColNameOld.OldacpPayYear
                End Get
            End Property
            Public Shared ReadOnly Property acpPayYear As String
                Get
                    Return "@par" & TableDBColName.acpPayYear
                End Get
            End Property
            ''' <summary>
            ''' This is paired with the OldacpPayNo parameter through TablePKColNameOld.OldacpPayNo.
            ''' </summary>
            Public Shared ReadOnly Property OldacpPayNo As String
                Get
                    Return "@par" & TablePKColNameOld.OldacpPayNo
                End Get
            End Property
            Public Shared ReadOnly Property acpPayNo As String
                Get
                    Return "@par" & TableDBColName.acpPayNo
                End Get
            End Property
            ''' <summary>
            ''' This is the last Old placeholder, and it reads the same TablePKColNameOld entry as
            ''' its parameter.
            ''' </summary>
            Public Shared ReadOnly Property OldacpPayNo1 As String
                Get
                    Return "@par" & TablePKColNameOld.OldacpPayNo1
                End Get
            End Property
            Public Shared ReadOnly Property acpPayNo1 As String
                Get
                    Return "@par" & TableDBColName.acpPayNo1
                End Get
            End Property
            Public Shared ReadOnly Property acpPayYear1 As String
                Get
                    Return "@par" & TableDBColName.acpPayYear1
                End Get
            End Property
            Public Shared ReadOnly Property acpPayMonth As String
                Get
                    Return "@par" & TableDBColName.acpPayMonth
                End Get
            End Property
            Public Shared ReadOnly Property acpPayDay As String
                Get
                    Return "@par" & TableDBColName.acpPayDay
                End Get
            End Property
            ''' <summary>
            ''' This is built from TableDBColName.acpMarkDate, the same name the acpMarkDate
            ''' parameter uses.
            ''' </summary>
            Public Shared ReadOnly Property acpMarkDate As String
                Get
                    Return "@par" & TableDBColName.acpMarkDate
                End Get
            End Property
            Public Shared ReadOnly Property acpTeaCode As String
                Get
                    Return "@par" & TableDBColName.acpTeaCode
                End Get
            End Property
            Public Shared ReadOnly Property acpMarkUnitNo As String
                Get
                    Return "@par" & TableDBColName.acpMarkUnitNo
                End Get
            End Property
            Public Shared ReadOnly Property acpMarkUnitSubNo As String
                Get
                    Return "@par" & TableDBColName.acpMarkUnitSubNo
                End Get
            End Property
            Public Shared ReadOnly Property acpMarkUserNo As String
                Get
                    Return "@par" & TableDBColName.acpMarkUserNo
                End Get
            End Property
            Public Shared ReadOnly Property acpMoney As String
                Get
                    Return "@par" & TableDBColName.acpMoney
                End Get
            End Property
            Public Shared ReadOnly Property acpMemo As String
                Get
                    Return "@par" & TableDBColName.acpMemo
                End Get
            End Property
            Public Shared ReadOnly Property acpGroupNo As String
                Get
                    Return "@par" & TableDBColName.acpGroupNo
                End Get
            End Property
            Public Shared ReadOnly Property acpCreateDTime As String
                Get
                    Return "@par" & TableDBColName.acpCreateDTime
                End Get
            End Property
            Public Shared ReadOnly Property acpCreateUser As String
                Get
                    Return "@par" & TableDBColName.acpCreateUser
                End Get
            End Property
            Public Shared ReadOnly Property acpModifyDTime As String
                Get
                    Return "@par" & TableDBColName.acpModifyDTime
                End Get
            End Property
            Public Shared ReadOnly Property acpModifyUser As String
                Get
                    Return "@par" & TableDBColName.acpModifyUser
                End Get
            End Property
            Public Shared ReadOnly Property acpPassFlag As String
                Get
                    Return "@par" & TableDBColName.acpPassFlag
                End Get
            End Property
            Public Shared ReadOnly Property acpPassDate As String
                Get
                    Return "@par" & TableDBColName.acpPassDate
                End Get
            End Property
            Public Shared ReadOnly Property acpPassDTime As String
                Get
                    Return "@par" & TableDBColName.acpPassDTime
                End Get
            End Property
            Public Shared ReadOnly Property acpPassUser As String
                Get
                    Return "@par" & TableDBColName.acpPassUser
                End Get
            End Property
            Public Shared ReadOnly Property acpPassMoney As String
                Get
                    Return "@par" & TableDBColName.acpPassMoney
                End Get
            End Property
            Public Shared ReadOnly Property acpPassMemo As String
                Get
                    Return "@par" & TableDBColName.acpPassMemo
                End Get
            End Property
            Public Shared ReadOnly Property acpPassBat As String
                Get
                    Return "@par" & TableDBColName.acpPassBat
                End Get
            End Property
            Public Shared ReadOnly Property acmDate As String
                Get
                    Return "@par" & TableDBColName.acmDate
                End Get
            End Property
            Public Shared ReadOnly Property acpUserModifyDTime As String
                Get
                    Return "@par" & TableDBColName.acpUserModifyDTime
                End Get
            End Property
            Public Shared ReadOnly Property acpReadyFlag As String
                Get
                    Return "@par" & TableDBColName.acpReadyFlag
                End Get
            End Property
            Public Shared ReadOnly Property acpSubMemo As String
                Get
                    Return "@par" & TableDBColName.acpSubMemo
                End Get
            End Property
            Public Shared ReadOnly Property acpUnitPassFlag As String
                Get
                    Return "@par" & TableDBColName.acpUnitPassFlag
                End Get
            End Property
            Public Shared ReadOnly Property acpUnitPassDTime As String
                Get
                    Return "@par" & TableDBColName.acpUnitPassDTime
                End Get
            End Property
            Public Shared ReadOnly Property acpUnitPassUser As String
                Get
                    Return "@par" & TableDBColName.acpUnitPassUser
                End Get
            End Property
            Public Shared ReadOnly Property acpUnitPassMoney As String
                Get
                    Return "@par" & TableDBColName.acpUnitPassMoney
                End Get
            End Property
            Public Shared ReadOnly Property acpUnitPassDate As String
                Get
                    Return "@par" & TableDBColName.acpUnitPassDate
                End Get
            End Property
            Public Shared ReadOnly Property acpUnitPassMemo As String
                Get
                    Return "@par" & TableDBColName.acpUnitPassMemo
                End Get
            End Property
            Public Shared ReadOnly Property acpBatchMemo As String
                Get
                    Return "@par" & TableDBColName.acpBatchMemo
                End Get
            End Property
            Public Shared ReadOnly Property acpPayKind As String
                Get
                    Return "@par" & TableDBColName.acpPayKind
                End Get
            End Property
            Public Shared ReadOnly Property acpPayCnt As String
                Get
                    Return "@par" & TableDBColName.acpPayCnt
                End Get
            End Property
            Public Shared ReadOnly Property acpPayName As String
                Get
                    Return "@par" & TableDBColName.acpPayName
                End Get
            End Property
            Public Shared ReadOnly Property acpPayNoPrv As String
                Get
                    Return "@par" & TableDBColName.acpPayNoPrv
                End Get
            End Property
            Public Shared ReadOnly Property acmNo1 As String
                Get
                    Return "@par" & TableDBColName.acmNo1
                End Get
            End Property
        End Class

    End Class
End Namespace
