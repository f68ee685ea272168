Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool

Namespace DataModule.actVisa
    ''' <summary>
    ''' Each property returns the SqlParameter for one column of the allocation table (actVisa). It
    ''' pairs the column name from TableColName, or TablePKColNameOld for the old key values, with the
    ''' column type from TableDataType, and passes both to GetSqlParameter. The key columns are sent
    ''' as given; every other column turns an empty value (Nothing, "" or 0) into a database null.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' The old-key year is passed through with no empty check, so 0 reaches the database as 0
        ''' rather than null. Its name comes from TablePKColNameOld, but its type is the same
        ''' TableDataType.acmYear entry that acmYear uses.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' Shares TableDataType.acmYear with OldacmYear, so the current-key and old-key year
        ''' parameters have the same type and differ only in column name; callers that need both
        ''' must pass both values themselves.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' Like the other old-key properties, it has no zero-to-null branch: an unset number of 0
        ''' is sent as 0, which keeps the key comparable instead of null.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter( _
                    TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' Key column: 0 is sent as 0. Contrast acmNoPrv below, which has a similar name
                ' but nulls a 0.
                Return GetSqlParameter( _
                    TableColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        Public Shared ReadOnly Property OldacvNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' Old-key counterpart of acvNo; it uses the same TableDataType.acvNo, so the old
                ' and new parameters stay the same type.
                Return GetSqlParameter( _
                    TablePKColNameOld.OldacvNo, parValue, TableDataType.acvNo)
            End Get
        End Property

        Public Shared ReadOnly Property acvNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' Last of the key columns. Every property after this one applies the empty-to-null
                ' branch.
                Return GetSqlParameter( _
                    TableColName.acvNo, parValue, TableDataType.acvNo)
            End Get
        End Property

        Public Shared ReadOnly Property acvBgtYear(ByVal parValue As Integer) As SqlParameter
            Get
                ' CInt(Nothing) is 0, so this test is simply parValue <> 0. Any nonzero value,
                ' negatives included, goes to the database as given, and 0 always becomes null. A
                ' real budget year of 0 therefore cannot be stored: 5 is sent as 5, while 0 is
                ' sent as null.
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBgtYear, parValue, TableDataType.acvBgtYear)
                Else
                    ' The null branch passes SqlInt16.Null, while the value branch passes a plain
                    ' Integer. Both branches take the type from TableDataType.acvBgtYear, so the
                    ' resulting parameter describes the same column type either way.
                    Return GetSqlParameter( _
                     TableColName.acvBgtYear, SqlInt16.Null, TableDataType.acvBgtYear)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvBgtMonth(ByVal parValue As Integer) As SqlParameter
            Get
                ' Month follows the same zero test: 3 is sent as 3 and 0 becomes null.
                ' Out-of-range values such as 13 or -1 are nonzero and pass through unchecked.
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBgtMonth, parValue, TableDataType.acvBgtMonth)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvBgtMonth, SqlInt16.Null, TableDataType.acvBgtMonth)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As SqlParameter
            Get
                ' CStr(Nothing) is Nothing, and VB string <> treats Nothing and "" as equal, so
                ' both take the null branch. A value of only spaces, such as " ", is not empty and
                ' is sent as is.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPlanCode, parValue, TableDataType.acvPlanCode)
                Else
                    ' SqlString.Null stands in for the missing code. The declared type still comes
                    ' from TableDataType.acvPlanCode, not from the null value.
                    Return GetSqlParameter( _
                     TableColName.acvPlanCode, SqlString.Null, TableDataType.acvPlanCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As SqlParameter
            Get
                ' Same zero rule as acvBgtYear: an outlay year of 0 is stored as null, never as 0.
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvOutlayYear, parValue, TableDataType.acvOutlayYear)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvOutlayYear, SqlInt16.Null, TableDataType.acvOutlayYear)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As SqlParameter
            Get
                ' Empty test as for acvPlanCode: Nothing or "" becomes SqlString.Null, and
                ' anything else, including whitespace, is passed on.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvOutlayCode, parValue, TableDataType.acvOutlayCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvOutlayCode, SqlString.Null, TableDataType.acvOutlayCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvBgtSourceCode(ByVal parValue As String) As SqlParameter
            Get
                ' The source code is sent untrimmed and unvalidated. Only exact emptiness switches
                ' it to null.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBgtSourceCode, parValue, TableDataType.acvBgtSourceCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvBgtSourceCode, SqlString.Null, TableDataType.acvBgtSourceCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvAccKind(ByVal parValue As String) As SqlParameter
            Get
                ' An empty kind becomes null. A non-empty kind is passed as the String, with its
                ' length and type left to GetSqlParameter and TableDataType.acvAccKind.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvAccKind, parValue, TableDataType.acvAccKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvAccKind, SqlString.Null, TableDataType.acvAccKind)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvBizCode(ByVal parValue As String) As SqlParameter
            Get
                ' Same empty-string rule. "" and Nothing give the same null parameter, so callers
                ' cannot store an empty string in this column.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBizCode, parValue, TableDataType.acvBizCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvBizCode, SqlString.Null, TableDataType.acvBizCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPrePayFlag(ByVal parValue As String) As SqlParameter
            Get
                ' The flag is a String here, so "0" is non-empty and is sent as "0"; only Nothing
                ' or "" produce null.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPrePayFlag, parValue, TableDataType.acvPrePayFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPrePayFlag, SqlString.Null, TableDataType.acvPrePayFlag)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvMoney(ByVal parValue As Double) As SqlParameter
            Get
                ' CDbl(Nothing) is 0.0, so an amount of exactly zero becomes SqlMoney.Null, and a
                ' zero amount cannot be told apart from a missing one. -0.0 also equals 0.0 and is
                ' nulled. Negative amounts such as -150.5 are nonzero and sent as is.
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvMoney, parValue, TableDataType.acvMoney)
                Else
                    ' The money null is SqlMoney.Null, while the value branch passes a Double. Any
                    ' conversion from Double to the declared money type happens after this
                    ' property returns.
                    Return GetSqlParameter( _
                     TableColName.acvMoney, SqlMoney.Null, TableDataType.acvMoney)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvMemo(ByVal parValue As String) As SqlParameter
            Get
                ' A memo of "" is stored as null rather than as an empty string.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvMemo, parValue, TableDataType.acvMemo)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvMemo, SqlString.Null, TableDataType.acvMemo)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acmNoPrv(ByVal parValue As Integer) As SqlParameter
            Get
                ' Although the name resembles the key acmNo, this column is not handled like a
                ' key: 0 becomes SqlInt16.Null, so "no previous number" is represented by passing
                ' 0.
                If parValue <> CInt(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acmNoPrv, parValue, TableDataType.acmNoPrv)
                Else
                    Return GetSqlParameter( _
                     TableColName.acmNoPrv, SqlInt16.Null, TableDataType.acmNoPrv)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property inspect(ByVal parValue As String) As SqlParameter
            Get
                ' The inspect value follows the general string rule: Nothing or "" is sent as
                ' null, and any other text, whatever its length, is passed unchanged.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.inspect, parValue, TableDataType.inspect)
                Else
                    Return GetSqlParameter( _
                     TableColName.inspect, SqlString.Null, TableDataType.inspect)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvBgtDepCode(ByVal parValue As String) As SqlParameter
            Get
                ' Department code: an empty value becomes null, and a non-empty one is passed
                ' exactly as supplied, with any case or padding kept.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBgtDepCode, parValue, TableDataType.acvBgtDepCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvBgtDepCode, SqlString.Null, TableDataType.acvBgtDepCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPassAdjustMoney(ByVal parValue As Double) As SqlParameter
            Get
                ' An adjustment of 0.0 becomes null, just like acvMoney. A negative adjustment,
                ' for example -20, is nonzero and is kept.
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPassAdjustMoney, parValue, TableDataType.acvPassAdjustMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPassAdjustMoney, SqlMoney.Null, TableDataType.acvPassAdjustMoney)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvNextYearFlag(ByVal parValue As String) As SqlParameter
            Get
                ' As with acvPrePayFlag, the flag is compared as text, so only Nothing or "" reach
                ' the null branch.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvNextYearFlag, parValue, TableDataType.acvNextYearFlag)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvNextYearFlag, SqlString.Null, TableDataType.acvNextYearFlag)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                ' A zero passed amount is stored as null. A value such as 0.001 is nonzero and is
                ' sent, with any rounding left to the database type from
                ' TableDataType.acvPassMoney.
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPassMoney, parValue, TableDataType.acvPassMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPassMoney, SqlMoney.Null, TableDataType.acvPassMoney)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvBgtKind(ByVal parValue As String) As SqlParameter
            Get
                ' A kind of "" is nulled. A distinct kind value is sent as given, with no check
                ' against any list of allowed values.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBgtKind, parValue, TableDataType.acvBgtKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvBgtKind, SqlString.Null, TableDataType.acvBgtKind)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvBgtKindSet(ByVal parValue As String) As SqlParameter
            Get
                ' Same string rule as acvBgtKind, but it uses its own TableDataType.acvBgtKindSet
                ' entry, so the two may differ in declared size.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvBgtKindSet, parValue, TableDataType.acvBgtKindSet)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvBgtKindSet, SqlString.Null, TableDataType.acvBgtKindSet)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCateCode(ByVal parValue As String) As SqlParameter
            Get
                ' Category code: Nothing or "" gives SqlString.Null, and anything else is passed
                ' through untouched.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPlanCateCode, parValue, TableDataType.acvPlanCateCode)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPlanCateCode, SqlString.Null, TableDataType.acvPlanCateCode)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvCostKind(ByVal parValue As String) As SqlParameter
            Get
                ' Cost kind follows the shared empty-to-null string rule.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvCostKind, parValue, TableDataType.acvCostKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvCostKind, SqlString.Null, TableDataType.acvCostKind)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvDesc(ByVal parValue As String) As SqlParameter
            Get
                ' A description of "" is stored as null, so reading it back returns a database
                ' null rather than an empty string.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvDesc, parValue, TableDataType.acvDesc)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvDesc, SqlString.Null, TableDataType.acvDesc)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCodePN(ByVal parValue As String) As SqlParameter
            Get
                ' Pairs with acvPlanCode, but it has its own column name and type entry. Each is
                ' nulled independently when empty.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPlanCodePN, parValue, TableDataType.acvPlanCodePN)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPlanCodePN, SqlString.Null, TableDataType.acvPlanCodePN)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCodePN(ByVal parValue As String) As SqlParameter
            Get
                ' Pairs with acvOutlayCode in the same way. An empty value here does not affect
                ' the other column.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvOutlayCodePN, parValue, TableDataType.acvOutlayCodePN)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvOutlayCodePN, SqlString.Null, TableDataType.acvOutlayCodePN)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPrePayKind(ByVal parValue As String) As SqlParameter
            Get
                ' Pre-pay kind uses the usual check: only exact emptiness produces null.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPrePayKind, parValue, TableDataType.acvPrePayKind)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPrePayKind, SqlString.Null, TableDataType.acvPrePayKind)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvPrePayMoney(ByVal parValue As Double) As SqlParameter
            Get
                ' A zero pre-pay amount becomes SqlMoney.Null, so a caller that needs to record an
                ' explicit 0 cannot do so through this property.
                If parValue <> CDbl(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvPrePayMoney, parValue, TableDataType.acvPrePayMoney)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvPrePayMoney, SqlMoney.Null, TableDataType.acvPrePayMoney)
                End If
            End Get
        End Property

        Public Shared ReadOnly Property acvGroupPay(ByVal parValue As String) As SqlParameter
            Get
                ' Last column. An empty group-pay value is sent as SqlString.Null, and any other
                ' string is sent as is.
                If parValue <> CStr(Nothing) Then
                    Return GetSqlParameter( _
                        TableColName.acvGroupPay, parValue, TableDataType.acvGroupPay)
                Else
                    Return GetSqlParameter( _
                     TableColName.acvGroupPay, SqlString.Null, TableDataType.acvGroupPay)
                End If
            End Get
        End Property
    End Class
End Namespace
