Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool

Namespace DataModule.actPay
    ''' <summary>
    ''' Each shared property returns a SqlParameter built by GetSqlParameter from a column name, the
    ''' caller's value and the matching TableDataType entry. The properties take an argument, so
    ''' they are called like functions, for example TableDBParameter.acpMoney(12.5). The class has
    ''' no fields, so no state carries over between calls.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' The Old* properties take their names from TablePKColNameOld instead of TableColName, but
        ''' use the same TableDataType entry as the plain column. Their value is always passed
        ''' through, so 0 goes out as 0 and never becomes null here.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property
        ''' <summary>
        ''' Key values such as acmYear, acmNo, acpPayYear and acpPayNo go out unchanged, including
        ''' 0. Every property from acpPayMonth on sends 0, "" or Nothing as null instead.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property
        ''' <summary>
        ''' OldacmNo gets its name from TablePKColNameOld but its type from TableDataType.acmNo, the
        ''' same entry acmNo uses. So a command that holds both gets two parameters with different
        ''' names but one type, and editing that entry changes both.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property
        ''' <summary>
        ''' There is no If branch here, so every Integer reaches GetSqlParameter as given, including
        ''' negatives and Integer.MaxValue. A caller cannot send a null acmNo through this property.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property
        ''' <summary>
        ''' Like the other Old* properties, this one reads TableDataType.acpPayYear instead of an
        ''' entry of its own. The old and current pay-year parameters stay the same type as long as
        ''' both point at that entry.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayYear(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TablePKColNameOld.OldacpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property
        ''' <summary>
        ''' A pay year of 0 is sent as 0, not as null. A caller that never set the year therefore
        ''' puts a real 0 in the command.
        ''' </summary>
        Public Shared ReadOnly Property acpPayYear(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TableColName.acpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property
        ''' <summary>
        ''' OldacpPayNo is not the same as acpPayNo_Old further down. This one takes its name from
        ''' TablePKColNameOld and never turns a value into null.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayNo(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TablePKColNameOld.OldacpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property
        ''' <summary>
        ''' Each of the four unconditional key properties has an Old* twin that shares its
        ''' TableDataType entry. Because they take an Integer, none of the eight can carry a null.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                Return GetSqlParameter(TableColName.acpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property
        ''' <summary>
        ''' Zero means no month. acpPayMonth(0) gives null and acpPayMonth(3) gives 3. There is no
        ''' range check, so 13 or -1 are passed through.
        ''' </summary>
        Public Shared ReadOnly Property acpPayMonth(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> 0 Then
                    ' The test is written here as parValue <> 0, and the later Integer properties
                    ' write it as parValue <> Nothing. Both behave the same, because Nothing for
                    ' an Integer is 0.
                    Return GetSqlParameter(TableColName.acpPayMonth, parValue, TableDataType.acpPayMonth)
                Else
                    ' The null is typed SqlInt16, while the non-null branch passes an Integer.
                    ' Both branches pass the same TableDataType entry, so only the value differs
                    ' between them.
                    Return GetSqlParameter(TableColName.acpPayMonth, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayMonth)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Zero means no day, and it becomes null the same way as acpPayMonth. No check ties the
        ''' day to the month.
        ''' </summary>
        Public Shared ReadOnly Property acpPayDay(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> 0 Then
                    ' Any nonzero day takes this branch, so 31, 45 and -2 all reach
                    ' GetSqlParameter unchanged.
                    Return GetSqlParameter(TableColName.acpPayDay, parValue, TableDataType.acpPayDay)
                Else
                    ' As in acpPayMonth, the null is SqlInt16.Null even though the incoming day is
                    ' an Integer.
                    Return GetSqlParameter(TableColName.acpPayDay, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayDay)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For a String, parValue &lt;&gt; Nothing is a text comparison in which Nothing counts as
        ''' "". So both Nothing and "" take the null branch, while " " (one space) is not empty and
        ''' is sent as a space.
        ''' </summary>
        Public Shared ReadOnly Property acpPayKind(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' The string reaches GetSqlParameter untouched, with no trimming, case change
                    ' or length check. Nothing here stops an over-long code from being passed on.
                    Return GetSqlParameter(TableColName.acpPayKind, parValue, TableDataType.acpPayKind)
                Else
                    ' Every String property in the class uses SqlString.Null in its null branch,
                    ' so the null has the same kind of type as the text in the other branch.
                    Return GetSqlParameter(TableColName.acpPayKind, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPayKind)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The budget unit number is held as a String, so leading zeros such as "007" are kept as
        ''' written. Only Nothing or "" become null.
        ''' </summary>
        Public Shared ReadOnly Property acpBgtUnitNo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpBgtUnitNo, parValue, TableDataType.acpBgtUnitNo)
                Else
                    Return GetSqlParameter(TableColName.acpBgtUnitNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpBgtUnitNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The date goes in as text. Nothing here parses or checks its format, so any non-empty
        ''' string is passed through. Only Nothing and "" become null.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkDate(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpMarkDate, parValue, TableDataType.acpMarkDate)
                Else
                    Return GetSqlParameter(TableColName.acpMarkDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This follows the same String rule: Nothing or "" gives null, and any other text is sent
        ''' exactly as the caller wrote it.
        ''' </summary>
        Public Shared ReadOnly Property acpTeaCode(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpTeaCode, parValue, TableDataType.acpTeaCode)
                Else
                    Return GetSqlParameter(TableColName.acpTeaCode, System.Data.SqlTypes.SqlString.Null, TableDataType.acpTeaCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This property and acpMarkUnitSubNo below each decide on null by themselves. So a sub
        ''' number can be sent while the unit number goes out as null, or the other way round.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkUnitNo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpMarkUnitNo, parValue, TableDataType.acpMarkUnitNo)
                Else
                    Return GetSqlParameter(TableColName.acpMarkUnitNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkUnitNo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acpMarkUnitSubNo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpMarkUnitSubNo, parValue, TableDataType.acpMarkUnitSubNo)
                Else
                    Return GetSqlParameter(TableColName.acpMarkUnitSubNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkUnitSubNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The user code is not checked against any list or format here. Any non-empty text is
        ''' sent, and only Nothing or "" become null.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkUserNo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpMarkUserNo, parValue, TableDataType.acpMarkUserNo)
                Else
                    Return GetSqlParameter(TableColName.acpMarkUserNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMarkUserNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For a Double, Nothing is 0.0, so this test means "not zero". Both 0.0 and -0.0 take the
        ''' null branch, while 0.01 or -250 are sent as given. NaN never equals 0, so it goes to the
        ''' non-null branch.
        ''' </summary>
        Public Shared ReadOnly Property acpMoney(ByVal parValue As Double) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' No rounding happens here, so 12.345 reaches GetSqlParameter with all its
                    ' digits. The raw Double is passed, not a SqlMoney.
                    Return GetSqlParameter(TableColName.acpMoney, parValue, TableDataType.acpMoney)
                Else
                    ' The null is typed SqlMoney even though the incoming value is a Double. Both
                    ' branches give GetSqlParameter the same TableDataType.acpMoney entry.
                    Return GetSqlParameter(TableColName.acpMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A memo that is Nothing or "" becomes null. Leading or trailing spaces are kept, because
        ''' nothing here trims the value.
        ''' </summary>
        Public Shared ReadOnly Property acpMemo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpMemo, parValue, TableDataType.acpMemo)
                Else
                    Return GetSqlParameter(TableColName.acpMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The detail amount uses the same zero-to-null test as acpMoney. A detail line worth
        ''' exactly 0 is sent as null rather than as 0.
        ''' </summary>
        Public Shared ReadOnly Property acpDtlMoney(ByVal parValue As Double) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpDtlMoney, parValue, TableDataType.acpDtlMoney)
                Else
                    Return GetSqlParameter(TableColName.acpDtlMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpDtlMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A count of 0 takes the null branch, so zero payments and an unknown count look the same
        ''' once stored.
        ''' </summary>
        Public Shared ReadOnly Property acpPayCnt(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPayCnt, parValue, TableDataType.acpPayCnt)
                Else
                    ' The null is SqlInt16.Null, but there is no range check on the other branch.
                    ' A count of 40000 is still sent as that Integer.
                    Return GetSqlParameter(TableColName.acpPayCnt, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayCnt)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The kind code is text, with the usual rule: Nothing or "" becomes null, and anything
        ''' else, including spaces, is sent unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpProdVisaKind(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpProdVisaKind, parValue, TableDataType.acpProdVisaKind)
                Else
                    Return GetSqlParameter(TableColName.acpProdVisaKind, System.Data.SqlTypes.SqlString.Null, TableDataType.acpProdVisaKind)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The group number is a String here, unlike the Integer keys. So "" becomes null, while
        ''' "0" is not empty and is sent as the text 0.
        ''' </summary>
        Public Shared ReadOnly Property acpGroupNo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpGroupNo, parValue, TableDataType.acpGroupNo)
                Else
                    Return GetSqlParameter(TableColName.acpGroupNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpGroupNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The timestamp is taken as a string with no format check. An empty string is stored as
        ''' null, not as an empty value.
        ''' </summary>
        Public Shared ReadOnly Property acpCreateDTime(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpCreateDTime, parValue, TableDataType.acpCreateDTime)
                Else
                    Return GetSqlParameter(TableColName.acpCreateDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpCreateDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The creator is stored as text. Nothing or "" gives null, and any other value goes
        ''' through without a check.
        ''' </summary>
        Public Shared ReadOnly Property acpCreateUser(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpCreateUser, parValue, TableDataType.acpCreateUser)
                Else
                    Return GetSqlParameter(TableColName.acpCreateUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpCreateUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Like acpCreateDTime, the modify timestamp is plain text and is not parsed here. Its
        ''' format is whatever the caller built, and "" becomes null.
        ''' </summary>
        Public Shared ReadOnly Property acpModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpModifyDTime, parValue, TableDataType.acpModifyDTime)
                Else
                    Return GetSqlParameter(TableColName.acpModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpModifyDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The modifying user follows the String rule. An empty name is sent as null, not as an
        ''' empty string.
        ''' </summary>
        Public Shared ReadOnly Property acpModifyUser(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpModifyUser, parValue, TableDataType.acpModifyUser)
                Else
                    Return GetSqlParameter(TableColName.acpModifyUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpModifyUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A flag set to "" is sent as null, not as an empty string. So queries comparing with ""
        ''' will not match rows written through this property.
        ''' </summary>
        Public Shared ReadOnly Property acpPassFlag(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPassFlag, parValue, TableDataType.acpPassFlag)
                Else
                    Return GetSqlParameter(TableColName.acpPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The approval date is text with no format check. Nothing and "" become null, and any
        ''' other string is sent as written.
        ''' </summary>
        Public Shared ReadOnly Property acpPassDate(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPassDate, parValue, TableDataType.acpPassDate)
                Else
                    Return GetSqlParameter(TableColName.acpPassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An approved amount of 0 is sent as null, the same way as acpMoney. Negative amounts are
        ''' passed through.
        ''' </summary>
        Public Shared ReadOnly Property acpPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' A small amount such as 0.5 is not zero, so it takes this branch with the
                    ' Double unchanged.
                    Return GetSqlParameter(TableColName.acpPassMoney, parValue, TableDataType.acpPassMoney)
                Else
                    Return GetSqlParameter(TableColName.acpPassMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpPassMoney)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acpPassBat(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' A batch number of zero becomes null, and any other Integer is passed
                    ' through.
                    Return GetSqlParameter(TableColName.acpPassBat, parValue, TableDataType.acpPassBat)
                Else
                    ' The null is typed SqlInt16, as in the other Integer properties. The non-null
                    ' branch still receives the full Integer with no narrowing here.
                    Return GetSqlParameter(TableColName.acpPassBat, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPassBat)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The approval memo follows the same rule as acpMemo. Nothing or "" becomes null, and no
        ''' trimming takes place.
        ''' </summary>
        Public Shared ReadOnly Property acpPassMemo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPassMemo, parValue, TableDataType.acpPassMemo)
                Else
                    Return GetSqlParameter(TableColName.acpPassMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassMemo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acpPassDTime(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPassDTime, parValue, TableDataType.acpPassDTime)
                Else
                    Return GetSqlParameter(TableColName.acpPassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The approving user is text. An empty value becomes null in the same way as acpCreateUser
        ''' and acpModifyUser.
        ''' </summary>
        Public Shared ReadOnly Property acpPassUser(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPassUser, parValue, TableDataType.acpPassUser)
                Else
                    Return GetSqlParameter(TableColName.acpPassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPassUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The base price is a Double with the zero-to-null test. A base price of exactly 0.0 goes
        ''' out as null, and any other value, negative ones included, is sent.
        ''' </summary>
        Public Shared ReadOnly Property acpBasePrice(ByVal parValue As Double) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' A value such as 0.5 or -3 takes this branch and reaches GetSqlParameter as
                    ' the raw Double.
                    Return GetSqlParameter(TableColName.acpBasePrice, parValue, TableDataType.acpBasePrice)
                Else
                    ' The null here is typed SqlDouble, while acpMoney, acpDtlMoney, acpPassMoney
                    ' and acpUnitPassMoney use SqlMoney.Null. Both branches still pass
                    ' TableDataType.acpBasePrice.
                    Return GetSqlParameter(TableColName.acpBasePrice, System.Data.SqlTypes.SqlDouble.Null, TableDataType.acpBasePrice)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Unlike acmNo, this sends 0 as null. acmNo(0) gives 0, but acmNo1(0) gives a null
        ''' parameter.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' Only the zero case differs from acmNo. Any nonzero Integer is sent just as
                    ' acmNo would send it.
                    Return GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
                Else
                    ' The null here is SqlInt16.Null, the same typed null that the other nullable
                    ' Integer properties use.
                    Return GetSqlParameter(TableColName.acmNo1, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acmNo1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The pay name is text. Nothing or "" gives null, and leading or trailing spaces stay in
        ''' place.
        ''' </summary>
        Public Shared ReadOnly Property acpPayName(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPayName, parValue, TableDataType.acpPayName)
                Else
                    Return GetSqlParameter(TableColName.acpPayName, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPayName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acmDate shares the acm prefix with acmYear and acmNo, but unlike them it turns an empty
        ''' value into null, because it follows the String rule.
        ''' </summary>
        Public Shared ReadOnly Property acmDate(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acmDate, parValue, TableDataType.acmDate)
                Else
                    Return GetSqlParameter(TableColName.acmDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acmDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit approval flag follows the same rule as acpPassFlag: Nothing and "" both become
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassFlag(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpUnitPassFlag, parValue, TableDataType.acpUnitPassFlag)
                Else
                    Return GetSqlParameter(TableColName.acpUnitPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit approval date is text with no parsing here. "" becomes null, and any other
        ''' string passes through.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassDate(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpUnitPassDate, parValue, TableDataType.acpUnitPassDate)
                Else
                    Return GetSqlParameter(TableColName.acpUnitPassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassDate)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acpUnitPassDTime(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpUnitPassDTime, parValue, TableDataType.acpUnitPassDTime)
                Else
                    Return GetSqlParameter(TableColName.acpUnitPassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit approving user follows the String rule. Nothing or "" becomes null.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassUser(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpUnitPassUser, parValue, TableDataType.acpUnitPassUser)
                Else
                    Return GetSqlParameter(TableColName.acpUnitPassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A unit-approved amount of 0 becomes SqlMoney.Null, so zero and no amount look the same
        ''' once stored.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' Only an exact 0.0 is caught. A tiny amount such as 0.0001 is not zero, so it
                    ' is sent as given.
                    Return GetSqlParameter(TableColName.acpUnitPassMoney, parValue, TableDataType.acpUnitPassMoney)
                Else
                    Return GetSqlParameter(TableColName.acpUnitPassMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.acpUnitPassMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The unit approval memo uses the same rule as the other memos. Empty becomes null, and
        ''' text is kept untouched.
        ''' </summary>
        Public Shared ReadOnly Property acpUnitPassMemo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpUnitPassMemo, parValue, TableDataType.acpUnitPassMemo)
                Else
                    Return GetSqlParameter(TableColName.acpUnitPassMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUnitPassMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A zero FK_VisaNo becomes null, so 0 cannot be sent as a value through this property.
        ''' </summary>
        Public Shared ReadOnly Property FK_VisaNo(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.FK_VisaNo, parValue, TableDataType.FK_VisaNo)
                Else
                    ' As with the other Integer properties, the null is SqlInt16.Null while the
                    ' non-null branch passes the whole Integer.
                    Return GetSqlParameter(TableColName.FK_VisaNo, System.Data.SqlTypes.SqlInt16.Null, TableDataType.FK_VisaNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' An empty auto-prepay flag is sent as null. Any other text, such as a single space, is
        ''' sent unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpAutoPrePayFlag(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpAutoPrePayFlag, parValue, TableDataType.acpAutoPrePayFlag)
                Else
                    Return GetSqlParameter(TableColName.acpAutoPrePayFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpAutoPrePayFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The payment text is sent as written when it is not empty. Only Nothing or "" become
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property acpEtcPayment(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpEtcPayment, parValue, TableDataType.acpEtcPayment)
                Else
                    Return GetSqlParameter(TableColName.acpEtcPayment, System.Data.SqlTypes.SqlString.Null, TableDataType.acpEtcPayment)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The sub memo follows the memo rule. An empty value becomes null, and spaces are not
        ''' trimmed.
        ''' </summary>
        Public Shared ReadOnly Property acpSubMemo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpSubMemo, parValue, TableDataType.acpSubMemo)
                Else
                    Return GetSqlParameter(TableColName.acpSubMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpSubMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The ready flag follows acpPassFlag's rule. A flag cleared to "" is sent as null, not
        ''' kept as empty text.
        ''' </summary>
        Public Shared ReadOnly Property acpReadyFlag(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpReadyFlag, parValue, TableDataType.acpReadyFlag)
                Else
                    Return GetSqlParameter(TableColName.acpReadyFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.acpReadyFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The user modify time is plain text, not a parsed date. "" becomes null, and any other
        ''' text is sent unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpUserModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpUserModifyDTime, parValue, TableDataType.acpUserModifyDTime)
                Else
                    Return GetSqlParameter(TableColName.acpUserModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acpUserModifyDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Hour 0 and a missing hour both become null, so a pay hour of 0 cannot be told apart from
        ''' no hour.
        ''' </summary>
        Public Shared ReadOnly Property acpPayHour(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' Hours 1 through 23 pass through, and so do 24 or -1, since nothing here
                    ' checks the range.
                    Return GetSqlParameter(TableColName.acpPayHour, parValue, TableDataType.acpPayHour)
                Else
                    ' The null is typed SqlInt16, the same as the other Integer fields in this
                    ' class.
                    Return GetSqlParameter(TableColName.acpPayHour, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayHour)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The return date is text with the usual rule. Nothing or "" becomes null, and there is no
        ''' format check.
        ''' </summary>
        Public Shared ReadOnly Property acpReturnDate(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpReturnDate, parValue, TableDataType.acpReturnDate)
                Else
                    Return GetSqlParameter(TableColName.acpReturnDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpReturnDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The prepay date is handled like acpReturnDate. Empty becomes null, and any other text is
        ''' sent as written.
        ''' </summary>
        Public Shared ReadOnly Property acpPrePayDate(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPrePayDate, parValue, TableDataType.acpPrePayDate)
                Else
                    Return GetSqlParameter(TableColName.acpPrePayDate, System.Data.SqlTypes.SqlString.Null, TableDataType.acpPrePayDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The number is held as a String, so a value like "0012" keeps its leading zeros. Only
        ''' Nothing or "" become null.
        ''' </summary>
        Public Shared ReadOnly Property acpEtcPayWordNum(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpEtcPayWordNum, parValue, TableDataType.acpEtcPayWordNum)
                Else
                    Return GetSqlParameter(TableColName.acpEtcPayWordNum, System.Data.SqlTypes.SqlString.Null, TableDataType.acpEtcPayWordNum)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Despite its name, this parameter takes its name from TableColName, not
        ''' TablePKColNameOld. It also turns 0 into null, while OldacpPayNo passes 0 through.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo_Old(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    ' Any nonzero Integer, negatives included, takes this branch unchanged.
                    Return GetSqlParameter(TableColName.acpPayNo_Old, parValue, TableDataType.acpPayNo_Old)
                Else
                    Return GetSqlParameter(TableColName.acpPayNo_Old, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayNo_Old)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The batch memo follows the memo rule. An empty value becomes null, and the text is not
        ''' trimmed.
        ''' </summary>
        Public Shared ReadOnly Property acpBatchMemo(ByVal parValue As String) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpBatchMemo, parValue, TableDataType.acpBatchMemo)
                Else
                    Return GetSqlParameter(TableColName.acpBatchMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpBatchMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Zero becomes null. Any other Integer is passed through, even when it is negative.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv(ByVal parValue As Integer) As SqlParameter
            Get
                '缺省
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPayNoPrv, parValue, TableDataType.acpPayNoPrv)
                Else
                    ' The null is SqlInt16.Null, as in the other Integer properties. The non-null
                    ' branch passes the Integer without narrowing it.
                    Return GetSqlParameter(TableColName.acpPayNoPrv, System.Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayNoPrv)
                End If
            End Get
        End Property

    End Class
End Namespace
