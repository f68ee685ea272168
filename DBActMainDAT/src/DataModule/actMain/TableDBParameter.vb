' Builds SqlParameter objects for the columns of one table, with one shared, parameterized
' read-only property per column, so command code can write TableDBParameter.acmMonth(value)
' instead of spelling out the column name and type each time. Every property calls GetSqlParameter
' with three arguments: a column name, the caller's value and the column's entry in TableDataType.
' The four year and number properties at the top pass the value through unchanged. Every property
' from acmKidNum on first turns the type's default value into a SqlTypes null, so that value is
' written as database NULL. The class keeps no state, so its properties can be read in any order
' and as often as needed.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool

Namespace DataModule.actMain
    ''' <summary>
    ''' Has no fields and no constructor logic. Each property pairs a TableColName (or
    ''' TablePKColNameOld) member with the TableDataType member of the same name. A new column
    ''' therefore needs entries under that name in both of those and a property here that follows
    ''' the same pattern.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' Takes its parameter name from TablePKColNameOld rather than TableColName but uses the
        ''' same TableDataType.acmYear as acmYear. One command can therefore carry two year values
        ''' under two different names. No null mapping is done: OldacmYear(0) sends 0, not NULL.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' Has no null branch, unlike the properties from acmKidNum on, so every Integer is sent as
        ''' given. acmYear(0) sends 0, which means this column cannot be set to NULL through this
        ''' property.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' The counterpart of OldacmYear for the number column. The name comes from
        ''' TablePKColNameOld and the type from TableDataType.acmNo, which acmNo also uses. The
        ''' value is passed straight through, zero included.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        ''' <summary>
        ''' Passes the Integer unchanged, like acmYear. Compare acmBgtAcmNo below: for that column
        ''' zero does become NULL, so acmNo(0) and acmBgtAcmNo(0) send different things.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TableColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        ''' <summary>
        ''' This is the first of the string columns, and all of them share one rule. VB's string
        ''' &lt;&gt; treats Nothing and the empty string as equal, so both fall to the Else branch.
        ''' acmKidNum(Nothing) and acmKidNum("") both send SqlString.Null. acmKidNum(" ") keeps its
        ''' single space and is sent as text, because it is not equal to "".
        ''' </summary>
        Public Shared ReadOnly Property acmKidNum(ByVal parValue As String) As SqlParameter
            Get
                ' CStr(Nothing) is a null String, and <> is VB's string comparison, not a
                ' reference test. A null parValue therefore raises no exception here and simply
                ' compares equal.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmKidNum, parValue, TableDataType.acmKidNum)
                Else
                    ' Only the value argument differs from the branch above. The name and the
                    ' TableDataType entry are the same, so the parameter carries the column's
                    ' declared type whichever branch runs.
                    Return GetSqlParameter( _
                     TableColName.acmKidNum, SqlString.Null, TableDataType.acmKidNum)
                End If
            End Get
        End Property

        ''' <summary>
        ''' This is the first of the Integer columns that map to NULL. CInt(Nothing) is 0, so zero
        ''' acts as the "no value" sentinel: acmMonth(0) sends SqlInt16.Null and acmMonth(12) sends
        ''' 12. No range check is made, so 13 or -1 reach the database unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmMonth(ByVal parValue As Integer) As SqlParameter
            Get
                ' A zero value cannot be told apart from an unset Integer, because a VB Integer is
                ' never Nothing. That is why the check compares against 0 in practice.
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMonth, parValue, TableDataType.acmMonth)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMonth, SqlInt16.Null, TableDataType.acmMonth)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the same zero-means-NULL rule as acmMonth: acmDay(0) sends NULL and acmDay(31)
        ''' sends 31. The day is not checked against any month or year value.
        ''' </summary>
        Public Shared ReadOnly Property acmDay(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmDay, parValue, TableDataType.acmDay)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmDay, SqlInt16.Null, TableDataType.acmDay)
                End If
            End Get
        End Property

        ''' <summary>
        ''' A string column, so Nothing or "" gives SqlString.Null and any other text, including
        ''' whitespace, is sent verbatim. No trimming or length check happens here.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtKind, parValue, TableDataType.acmBgtKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtKind, SqlString.Null, TableDataType.acmBgtKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' acmBgtYear(0) sends SqlInt16.Null. Any nonzero Integer, negative ones included, is
        ''' passed to GetSqlParameter unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtYear(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtYear, parValue, TableDataType.acmBgtYear)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtYear, SqlInt16.Null, TableDataType.acmBgtYear)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the same rule as acmMonth but with its own column name and TableDataType entry.
        ''' acmBgtMonth(0) gives NULL and acmBgtMonth(6) gives 6.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtMonth(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtMonth, parValue, TableDataType.acmBgtMonth)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtMonth, SqlInt16.Null, TableDataType.acmBgtMonth)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unlike acmNo, this Integer property treats 0 as NULL. Passing 0 here therefore clears
        ''' the column rather than storing a zero number.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtAcmNo(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtAcmNo, parValue, TableDataType.acmBgtAcmNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtAcmNo, SqlInt16.Null, TableDataType.acmBgtAcmNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Held as a String, so a code such as "007" keeps its leading zeros. Only Nothing or ""
        ''' becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtUnitNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtUnitNo, parValue, TableDataType.acmBgtUnitNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtUnitNo, SqlString.Null, TableDataType.acmBgtUnitNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Applies the same Nothing-or-empty-to-NULL rule as acmBgtUnitNo, with its own column and
        ''' type entry.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtUnitSubNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtUnitSubNo, parValue, TableDataType.acmBgtUnitSubNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtUnitSubNo, SqlString.Null, TableDataType.acmBgtUnitSubNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Any non-empty text goes through as is. An empty string is stored as NULL, so a caller
        ''' cannot write a zero-length value to this column through this property.
        ''' </summary>
        Public Shared ReadOnly Property acmWord(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWord, parValue, TableDataType.acmWord)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWord, SqlString.Null, TableDataType.acmWord)
                End If
            End Get
        End Property

        ''' <summary>
        ''' A String, whereas acmWordNumSubNo is an Integer. An empty acmWordNum becomes
        ''' SqlString.Null, while the sub-number uses zero as its null sentinel.
        ''' </summary>
        Public Shared ReadOnly Property acmWordNum(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWordNum, parValue, TableDataType.acmWordNum)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWordNum, SqlString.Null, TableDataType.acmWordNum)
                End If
            End Get
        End Property

        ''' <summary>
        ''' acmWordNumSubNo(0) sends SqlInt16.Null and acmWordNumSubNo(2) sends 2. A caller who
        ''' needs a real zero sub-number cannot express it here.
        ''' </summary>
        Public Shared ReadOnly Property acmWordNumSubNo(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWordNumSubNo, parValue, TableDataType.acmWordNumSubNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWordNumSubNo, SqlInt16.Null, TableDataType.acmWordNumSubNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column with the usual rule: Nothing or "" becomes NULL, and anything else is
        ''' passed unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmSourWordNum(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmSourWordNum, parValue, TableDataType.acmSourWordNum)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmSourWordNum, SqlString.Null, TableDataType.acmSourWordNum)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Works the same way as acmSourWordNum: empty input is written as NULL and other text is
        ''' sent verbatim.
        ''' </summary>
        Public Shared ReadOnly Property acmTopWordNum(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmTopWordNum, parValue, TableDataType.acmTopWordNum)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmTopWordNum, SqlString.Null, TableDataType.acmTopWordNum)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The date arrives as a String and is handed on untouched. No parsing, validation or
        ''' format conversion happens here, so the caller must supply the form the column expects.
        ''' "" means NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmMarkDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMarkDate, parValue, TableDataType.acmMarkDate)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMarkDate, SqlString.Null, TableDataType.acmMarkDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String code column. Nothing or "" yields SqlString.Null, and a value made only of spaces
        ''' is not treated as empty.
        ''' </summary>
        Public Shared ReadOnly Property acmTeaCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmTeaCode, parValue, TableDataType.acmTeaCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmTeaCode, SqlString.Null, TableDataType.acmTeaCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Applies the Nothing-or-empty rule to the mark unit code. The value is not compared with
        ''' acmMarkUnitSubNo or any other column.
        ''' </summary>
        Public Shared ReadOnly Property acmMarkUnitNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMarkUnitNo, parValue, TableDataType.acmMarkUnitNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMarkUnitNo, SqlString.Null, TableDataType.acmMarkUnitNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Each property handles only its own column. If acmMarkUnitNo is NULL, this column is
        ''' still sent with whatever the caller passes.
        ''' </summary>
        Public Shared ReadOnly Property acmMarkUnitSubNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMarkUnitSubNo, parValue, TableDataType.acmMarkUnitSubNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMarkUnitSubNo, SqlString.Null, TableDataType.acmMarkUnitSubNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column. acmMarkUserNo("") and acmMarkUserNo(Nothing) both produce SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmMarkUserNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMarkUserNo, parValue, TableDataType.acmMarkUserNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMarkUserNo, SqlString.Null, TableDataType.acmMarkUserNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Work unit code as a String. Empty input becomes NULL, and other values are sent as
        ''' given.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUnitNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkUnitNo, parValue, TableDataType.acmWorkUnitNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkUnitNo, SqlString.Null, TableDataType.acmWorkUnitNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the same rule as acmWorkUnitNo, with the sub-number's own column name and type.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUnitSubNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkUnitSubNo, parValue, TableDataType.acmWorkUnitSubNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkUnitSubNo, SqlString.Null, TableDataType.acmWorkUnitSubNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column with the Nothing-or-empty-to-NULL rule. No lookup or check against other
        ''' tables is done here.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUserNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkUserNo, parValue, TableDataType.acmWorkUserNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkUserNo, SqlString.Null, TableDataType.acmWorkUserNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Rank number kept as a String, so "01" and "1" are different values here. Only "" or
        ''' Nothing is nulled.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkRankNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkRankNo, parValue, TableDataType.acmWorkRankNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkRankNo, SqlString.Null, TableDataType.acmWorkRankNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Level number as a String, following the same rule as acmWorkRankNo.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkLevelNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkLevelNo, parValue, TableDataType.acmWorkLevelNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkLevelNo, SqlString.Null, TableDataType.acmWorkLevelNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Free text goes straight through. An empty name is stored as NULL rather than as an empty
        ''' string.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkLevelName(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkLevelName, parValue, TableDataType.acmWorkLevelName)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkLevelName, SqlString.Null, TableDataType.acmWorkLevelName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String kind code. Nothing or "" gives NULL and any other text is sent unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkRankKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkRankKind, parValue, TableDataType.acmWorkRankKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkRankKind, SqlString.Null, TableDataType.acmWorkRankKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same pattern as acmWorkRankKind, with its own column and type.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkLevelKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkLevelKind, parValue, TableDataType.acmWorkLevelKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkLevelKind, SqlString.Null, TableDataType.acmWorkLevelKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column, so an empty map number becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkMapNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmWorkMapNo, parValue, TableDataType.acmWorkMapNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmWorkMapNo, SqlString.Null, TableDataType.acmWorkMapNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' This is the first of the Double columns. CDbl(Nothing) is 0.0, so acmMoney(0) sends
        ''' SqlMoney.Null and a true zero amount cannot be written as 0 through this property.
        ''' acmMoney(0.01) and acmMoney(-5.5) are sent as given. The comparison is exact, so 1E-20
        ''' counts as nonzero and is passed on.
        ''' </summary>
        Public Shared ReadOnly Property acmMoney(ByVal parValue As Double) As SqlParameter
            Get
                ' Compares with 0.0 as a Double. Only an exact zero takes the null branch; a
                ' rounding remainder such as 0.1+0.2-0.3 does not.
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMoney, parValue, TableDataType.acmMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMoney, SqlMoney.Null, TableDataType.acmMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Memo text passes through verbatim. Nothing or "" becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmMemo, parValue, TableDataType.acmMemo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmMemo, SqlString.Null, TableDataType.acmMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same rule as acmMemo for the secondary memo column.
        ''' </summary>
        Public Shared ReadOnly Property acmSubMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmSubMemo, parValue, TableDataType.acmSubMemo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmSubMemo, SqlString.Null, TableDataType.acmSubMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Zero is the null sentinel for this count: acmBillCnt(0) sends SqlInt16.Null and
        ''' acmBillCnt(3) sends 3. A count of none is therefore stored as NULL, not 0.
        ''' </summary>
        Public Shared ReadOnly Property acmBillCnt(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBillCnt, parValue, TableDataType.acmBillCnt)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBillCnt, SqlInt16.Null, TableDataType.acmBillCnt)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String kind code. An empty value is written as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmRepayKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmRepayKind, parValue, TableDataType.acmRepayKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmRepayKind, SqlString.Null, TableDataType.acmRepayKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Double column using the same zero-to-SqlMoney.Null rule as acmMoney. acmDtlMoney(0)
        ''' sends NULL and acmDtlMoney(250.75) sends 250.75.
        ''' </summary>
        Public Shared ReadOnly Property acmDtlMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmDtlMoney, parValue, TableDataType.acmDtlMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmDtlMoney, SqlMoney.Null, TableDataType.acmDtlMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String kind code with the usual empty-to-NULL mapping.
        ''' </summary>
        Public Shared ReadOnly Property acmProdLevelKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmProdLevelKind, parValue, TableDataType.acmProdLevelKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmProdLevelKind, SqlString.Null, TableDataType.acmProdLevelKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Follows the same pattern as acmProdLevelKind, with its own column name and TableDataType
        ''' entry.
        ''' </summary>
        Public Shared ReadOnly Property acmProdVisaKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmProdVisaKind, parValue, TableDataType.acmProdVisaKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmProdVisaKind, SqlString.Null, TableDataType.acmProdVisaKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Nothing or "" becomes SqlString.Null, and any other text is passed unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmProdKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmProdKind, parValue, TableDataType.acmProdKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmProdKind, SqlString.Null, TableDataType.acmProdKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The name is sent exactly as given, with no trimming. Only an empty or Nothing value
        ''' turns into NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmPayName(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPayName, parValue, TableDataType.acmPayName)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPayName, SqlString.Null, TableDataType.acmPayName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Double amount: 0 becomes SqlMoney.Null and any other value, negative included, is sent
        ''' as given.
        ''' </summary>
        Public Shared ReadOnly Property acmPayReMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPayReMoney, parValue, TableDataType.acmPayReMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPayReMoney, SqlMoney.Null, TableDataType.acmPayReMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Memo for the amount above, following the same string rule.
        ''' </summary>
        Public Shared ReadOnly Property acmPayReMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPayReMemo, parValue, TableDataType.acmPayReMemo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPayReMemo, SqlString.Null, TableDataType.acmPayReMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The timestamp is a String, not a DateTime, so its text form is fixed by the caller. An
        ''' empty string writes NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmCreateDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmCreateDTime, parValue, TableDataType.acmCreateDTime)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmCreateDTime, SqlString.Null, TableDataType.acmCreateDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column. acmCreateUser("") sends NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmCreateUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmCreateUser, parValue, TableDataType.acmCreateUser)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmCreateUser, SqlString.Null, TableDataType.acmCreateUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Like acmCreateDTime, the value is passed as text with no parsing, and "" means NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmModifyDTime, parValue, TableDataType.acmModifyDTime)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmModifyDTime, SqlString.Null, TableDataType.acmModifyDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column with the Nothing-or-empty-to-NULL rule.
        ''' </summary>
        Public Shared ReadOnly Property acmModifyUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmModifyUser, parValue, TableDataType.acmModifyUser)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmModifyUser, SqlString.Null, TableDataType.acmModifyUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The flag is a String, so "1" and "0" are both sent as text. Unlike the Integer
        ''' properties, "0" here is not treated as empty and is not nulled; only Nothing or "" is.
        ''' </summary>
        Public Shared ReadOnly Property acmPassFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPassFlag, parValue, TableDataType.acmPassFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPassFlag, SqlString.Null, TableDataType.acmPassFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The date is carried as text. An empty value gives NULL, and no format check is made.
        ''' </summary>
        Public Shared ReadOnly Property acmPassDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPassDate, parValue, TableDataType.acmPassDate)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPassDate, SqlString.Null, TableDataType.acmPassDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date-time as a String, passed unchanged unless it is empty.
        ''' </summary>
        Public Shared ReadOnly Property acmPassDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPassDTime, parValue, TableDataType.acmPassDTime)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPassDTime, SqlString.Null, TableDataType.acmPassDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String user column. Empty input is stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmPassUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPassUser, parValue, TableDataType.acmPassUser)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPassUser, SqlString.Null, TableDataType.acmPassUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Kind code as text with the usual empty-to-NULL mapping.
        ''' </summary>
        Public Shared ReadOnly Property acmFinalKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmFinalKind, parValue, TableDataType.acmFinalKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmFinalKind, SqlString.Null, TableDataType.acmFinalKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date as a String. "" sends SqlString.Null, and other text is sent as given.
        ''' </summary>
        Public Shared ReadOnly Property acmFinalDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmFinalDate, parValue, TableDataType.acmFinalDate)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmFinalDate, SqlString.Null, TableDataType.acmFinalDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String code column. Nothing or "" becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmSubsidyCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmSubsidyCode, parValue, TableDataType.acmSubsidyCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmSubsidyCode, SqlString.Null, TableDataType.acmSubsidyCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Money as a Double: acmPassMoney(0) sends SqlMoney.Null and acmPassMoney(1200) sends
        ''' 1200. A passed amount of exactly zero is not stored as 0.
        ''' </summary>
        Public Shared ReadOnly Property acmPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPassMoney, parValue, TableDataType.acmPassMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPassMoney, SqlMoney.Null, TableDataType.acmPassMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Memo text with the usual string rule.
        ''' </summary>
        Public Shared ReadOnly Property acmPassMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmPassMemo, parValue, TableDataType.acmPassMemo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmPassMemo, SqlString.Null, TableDataType.acmPassMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Employee number kept as a String, so leading zeros are preserved. An empty value becomes
        ''' NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmEmpNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmEmpNo, parValue, TableDataType.acmEmpNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmEmpNo, SqlString.Null, TableDataType.acmEmpNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String flag. Only Nothing or "" is nulled; any other marker is sent verbatim.
        ''' </summary>
        Public Shared ReadOnly Property acmAutoBidFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmAutoBidFlag, parValue, TableDataType.acmAutoBidFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmAutoBidFlag, SqlString.Null, TableDataType.acmAutoBidFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date as text, passed through unless it is empty.
        ''' </summary>
        Public Shared ReadOnly Property acmDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmDate, parValue, TableDataType.acmDate)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmDate, SqlString.Null, TableDataType.acmDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unit-level flag as a String, following the same rule as acmPassFlag.
        ''' </summary>
        Public Shared ReadOnly Property acmUnitPassFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUnitPassFlag, parValue, TableDataType.acmUnitPassFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUnitPassFlag, SqlString.Null, TableDataType.acmUnitPassFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date as a String. Empty input gives NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmUnitPassDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUnitPassDate, parValue, TableDataType.acmUnitPassDate)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUnitPassDate, SqlString.Null, TableDataType.acmUnitPassDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date-time as text. No parsing is done, and "" becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmUnitPassDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUnitPassDTime, parValue, TableDataType.acmUnitPassDTime)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUnitPassDTime, SqlString.Null, TableDataType.acmUnitPassDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String user column with the empty-to-NULL mapping.
        ''' </summary>
        Public Shared ReadOnly Property acmUnitPassUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUnitPassUser, parValue, TableDataType.acmUnitPassUser)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUnitPassUser, SqlString.Null, TableDataType.acmUnitPassUser)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Double amount using the zero-to-SqlMoney.Null rule. acmUnitPassMoney(0) sends NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmUnitPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUnitPassMoney, parValue, TableDataType.acmUnitPassMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUnitPassMoney, SqlMoney.Null, TableDataType.acmUnitPassMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Memo text: Nothing or "" becomes NULL, and anything else is sent unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmUnitPassMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUnitPassMemo, parValue, TableDataType.acmUnitPassMemo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUnitPassMemo, SqlString.Null, TableDataType.acmUnitPassMemo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column, so an empty set value is written as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtKindSet(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBgtKindSet, parValue, TableDataType.acmBgtKindSet)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBgtKindSet, SqlString.Null, TableDataType.acmBgtKindSet)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Named without the acm prefix of the other columns, but follows the same pattern. The
        ''' name and type come from TableColName.inspect and TableDataType.inspect, and empty text
        ''' becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property inspect(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.inspect, parValue, TableDataType.inspect)
                Else
                    Return GetSqlParameter( _
                     TableColName.inspect, SqlString.Null, TableDataType.inspect)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Integer column using the zero sentinel: FK_VisaNo(0) sends SqlInt16.Null and
        ''' FK_VisaNo(7) sends 7. A zero reference therefore leaves the column NULL.
        ''' </summary>
        Public Shared ReadOnly Property FK_VisaNo(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.FK_VisaNo, parValue, TableDataType.FK_VisaNo)
                Else
                    Return GetSqlParameter( _
                     TableColName.FK_VisaNo, SqlInt16.Null, TableDataType.FK_VisaNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column. Nothing or "" gives SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmEtcPayment(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmEtcPayment, parValue, TableDataType.acmEtcPayment)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmEtcPayment, SqlString.Null, TableDataType.acmEtcPayment)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Text flag with the same rule as the other flags: only an empty or Nothing value becomes
        ''' NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmAutoPrePayFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmAutoPrePayFlag, parValue, TableDataType.acmAutoPrePayFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmAutoPrePayFlag, SqlString.Null, TableDataType.acmAutoPrePayFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String flag, passed unchanged unless it is empty.
        ''' </summary>
        Public Shared ReadOnly Property acmReadyFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmReadyFlag, parValue, TableDataType.acmReadyFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmReadyFlag, SqlString.Null, TableDataType.acmReadyFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Department code as text. Empty input is stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmProdDepCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmProdDepCode, parValue, TableDataType.acmProdDepCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmProdDepCode, SqlString.Null, TableDataType.acmProdDepCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Kind code as a String with the usual empty-to-NULL mapping.
        ''' </summary>
        Public Shared ReadOnly Property acmVisaKindCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmVisaKindCode, parValue, TableDataType.acmVisaKindCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmVisaKindCode, SqlString.Null, TableDataType.acmVisaKindCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String code column. acmProdMethodCode("") sends NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmProdMethodCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmProdMethodCode, parValue, TableDataType.acmProdMethodCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmProdMethodCode, SqlString.Null, TableDataType.acmProdMethodCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Date-time carried as text with no format check. "" means NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmUserModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmUserModifyDTime, parValue, TableDataType.acmUserModifyDTime)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmUserModifyDTime, SqlString.Null, TableDataType.acmUserModifyDTime)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String code, passed verbatim unless it is Nothing or empty.
        ''' </summary>
        Public Shared ReadOnly Property acmBaseItemsKindCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmBaseItemsKindCode, parValue, TableDataType.acmBaseItemsKindCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmBaseItemsKindCode, SqlString.Null, TableDataType.acmBaseItemsKindCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Integer column where 0 is the null sentinel: acmPayHour(0) sends SqlInt16.Null and
        ''' acmPayHour(8) sends 8. Zero hours is therefore stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmPayHour(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter(TableColName.acmPayHour, parValue, TableDataType.acmPayHour)
                Else
                    Return GetSqlParameter(TableColName.acmPayHour, SqlInt16.Null, TableDataType.acmPayHour)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date as a String. Empty input gives SqlString.Null, and other text is sent as given.
        ''' </summary>
        Public Shared ReadOnly Property acmReturnDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmReturnDate, parValue, TableDataType.acmReturnDate)
                Else
                    Return GetSqlParameter(TableColName.acmReturnDate, SqlString.Null, TableDataType.acmReturnDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Works the same way as acmReturnDate: the text is not parsed, and "" becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmPrePayDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmPrePayDate, parValue, TableDataType.acmPrePayDate)
                Else
                    Return GetSqlParameter(TableColName.acmPrePayDate, SqlString.Null, TableDataType.acmPrePayDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Department code as text with the empty-to-NULL rule.
        ''' </summary>
        Public Shared ReadOnly Property acmRequireDepCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmRequireDepCode, parValue, TableDataType.acmRequireDepCode)
                Else
                    Return GetSqlParameter(TableColName.acmRequireDepCode, SqlString.Null, TableDataType.acmRequireDepCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The name is sent exactly as given. Only Nothing or "" turns into NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmRequireUserName(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmRequireUserName, parValue, TableDataType.acmRequireUserName)
                Else
                    Return GetSqlParameter(TableColName.acmRequireUserName, SqlString.Null, TableDataType.acmRequireUserName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String flag: "0" is kept as text, and only empty input is nulled.
        ''' </summary>
        Public Shared ReadOnly Property acmCateGrpFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmCateGrpFlag, parValue, TableDataType.acmCateGrpFlag)
                Else
                    Return GetSqlParameter(TableColName.acmCateGrpFlag, SqlString.Null, TableDataType.acmCateGrpFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Date as a String, passed unchanged unless it is empty.
        ''' </summary>
        Public Shared ReadOnly Property acmRequireDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmRequireDate, parValue, TableDataType.acmRequireDate)
                Else
                    Return GetSqlParameter(TableColName.acmRequireDate, SqlString.Null, TableDataType.acmRequireDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Text flag following the same rule as the other string flags.
        ''' </summary>
        Public Shared ReadOnly Property acmSelfProdFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmSelfProdFlag, parValue, TableDataType.acmSelfProdFlag)
                Else
                    Return GetSqlParameter(TableColName.acmSelfProdFlag, SqlString.Null, TableDataType.acmSelfProdFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' String column, so Nothing or "" becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmReserveWordNum(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmReserveWordNum, parValue, TableDataType.acmReserveWordNum)
                Else
                    Return GetSqlParameter(TableColName.acmReserveWordNum, SqlString.Null, TableDataType.acmReserveWordNum)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Flag as text. An empty value is stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acmReserveFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmReserveFlag, parValue, TableDataType.acmReserveFlag)
                Else
                    Return GetSqlParameter(TableColName.acmReserveFlag, SqlString.Null, TableDataType.acmReserveFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Memo text, and the last column. Like every string property from acmKidNum on, it writes
        ''' NULL for Nothing or "" and sends anything else unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmBatchMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter(TableColName.acmBatchMemo, parValue, TableDataType.acmBatchMemo)
                Else
                    Return GetSqlParameter(TableColName.acmBatchMemo, SqlString.Null, TableDataType.acmBatchMemo)
                End If
            End Get
        End Property
    End Class
End Namespace
