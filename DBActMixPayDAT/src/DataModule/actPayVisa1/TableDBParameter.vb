' Builds SqlParameter objects for the columns of one table. There is one Shared read-only property
' per column, and each takes the value to bind as its argument. Every property hands
' GetSqlParameter three things: a column name from TableColName (or from TablePKColNameOld for the
' Old-prefixed properties), the caller's value, and the column's type from TableDataType. The
' paired Integer properties near the top bind their value exactly as given, zero included. Every
' property after them first turns an empty string or a zero number into a typed SQL null and then
' binds it. The class holds no fields, so properties can be read in any order and any number of
' times.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool
Imports MyAutoUpdateDBData.ClsBaseDBTableAdapter
Imports MyAutoUpdateDBData

Namespace DataModule.actPayVisa1


    ''' <summary>
    ''' Every member is Shared, so callers write TableDBParameter.acvMoney(value) without creating
    ''' an instance. Members fall into two groups. The first is Integer properties that come in
    ''' Old-prefixed and plain pairs and pass any value through. The second is single properties
    ''' that replace "" or 0 with a typed null. When adding a column, pick the group by whether a
    ''' zero or an empty input must reach the database as that value or as NULL.
    ''' </summary>
    Public Class TableDBParameter


        ''' <summary>
        ''' Binds the same value type as acmYear below but takes its name from TablePKColNameOld
        ''' instead of TableColName. This lets a statement hold an old and a new acmYear side by
        ''' side, as long as the two name sources give different names. Both properties read the
        ''' same TableDataType entry, so both parameters get the same SQL type.
        ''' </summary>
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlParameter
            Get
                ' Zero is bound as 0 here, not as NULL, unlike the numeric properties from
                ' acvOutlayYear onward; negative values also pass unchanged.
                Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' Plain-name counterpart of OldacmYear; acmYear(0) yields a parameter holding 0, because
        ''' no null substitution happens in this group.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acmNo; like every Old-prefixed property, it differs from its partner
        ''' only in which name class supplies the parameter name.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        ''' <summary>
        ''' Binds acmNo as given. Compare acmNoPrv further down, where the same kind of Integer
        ''' input turns 0 into SqlInt16.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acpPayYear, using the acpPayYear data type from TableDataType so the
        ''' old and new parameters agree on type.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property

        ''' <summary>
        ''' Passes the year value straight through; no range check is made, so 0 or negative years
        ''' are bound as they are.
        ''' </summary>
        Public Shared ReadOnly Property acpPayYear(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acpPayNo. Its plain partner and acpPayNoPrv further down handle zero
        ''' differently, so choose carefully when binding a previous number.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property

        ''' <summary>
        ''' Value is bound unchanged; acpPayNo(0) gives 0, whereas acpPayNoPrv(0) gives a null
        ''' parameter.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acvNo, pairing with the plain acvNo below under the shared
        ''' TableDataType.acvNo type.
        ''' </summary>
        Public Shared ReadOnly Property OldacvNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvNo, parValue, TableDataType.acvNo)
            End Get
        End Property

        ''' <summary>
        ''' Binds acvNo unchanged, zero included.
        ''' </summary>
        Public Shared ReadOnly Property acvNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvNo, parValue, TableDataType.acvNo)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acmNo1. The numbered variants (1 and 2) follow the same pattern as
        ''' their unnumbered bases, but each has its own name and type entries.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo1, parValue, TableDataType.acmNo1)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acmNo1; the value passes through with no zero-to-null mapping.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acvNo1, built from TablePKColNameOld.OldacvNo1.
        ''' </summary>
        Public Shared ReadOnly Property OldacvNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvNo1, parValue, TableDataType.acvNo1)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acvNo1, bound unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acvNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvNo1, parValue, TableDataType.acvNo1)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acmNo2; the 2 variants mirror the 1 variants above.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo2(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo2, parValue, TableDataType.acmNo2)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acmNo2, bound unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acmNo2(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmNo2, parValue, TableDataType.acmNo2)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acvNo2.
        ''' </summary>
        Public Shared ReadOnly Property OldacvNo2(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvNo2, parValue, TableDataType.acvNo2)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acvNo2, bound unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acvNo2(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvNo2, parValue, TableDataType.acvNo2)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acvSubNo, using TableDataType.acvSubNo for its type.
        ''' </summary>
        Public Shared ReadOnly Property OldacvSubNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvSubNo, parValue, TableDataType.acvSubNo)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acvSubNo; 0 is bound as 0.
        ''' </summary>
        Public Shared ReadOnly Property acvSubNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvSubNo, parValue, TableDataType.acvSubNo)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acpPayNo1.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayNo1, parValue, TableDataType.acpPayNo1)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acpPayNo1, bound unchanged.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acpPayNo1, parValue, TableDataType.acpPayNo1)
            End Get
        End Property

        ''' <summary>
        ''' Old-name form of acvSubNo1. It is the last of the paired properties; everything after it
        ''' has only a plain form.
        ''' </summary>
        Public Shared ReadOnly Property OldacvSubNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvSubNo1, parValue, TableDataType.acvSubNo1)
            End Get
        End Property

        ''' <summary>
        ''' Plain form of acvSubNo1, bound unchanged. From here on, every property maps an empty or
        ''' zero input to a typed null.
        ''' </summary>
        Public Shared ReadOnly Property acvSubNo1(ByVal parValue As Integer) As SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvSubNo1, parValue, TableDataType.acvSubNo1)
            End Get
        End Property

        ''' <summary>
        ''' First of the null-mapping properties. Only an empty input becomes null, so acvPlanCode("
        ''' ") is sent as two spaces while acvPlanCode("") is sent as null.
        ''' </summary>
        Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As SqlParameter
            Get
                ' Visual Basic's string <> operator treats Nothing as equal to "", so a Nothing
                ' argument also fails this test and takes the null branch instead of raising an
                ' error.
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvPlanCode, parValue, TableDataType.acvPlanCode)
                Else
                    ' The null is typed SqlString to match text columns. The numeric properties
                    ' below use SqlInt16.Null or SqlMoney.Null instead, so copy the right one when
                    ' adding a column.
                    Return GetSqlParameter(TableColName.acvPlanCode, SqlString.Null, TableDataType.acvPlanCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Integer input where 0 selects the null branch. Negative numbers are non-zero and pass
        ''' through, so acvOutlayYear(-1) binds -1.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvOutlayYear, parValue, TableDataType.acvOutlayYear)
                Else
                    ' The null passed here is SqlInt16.Null although the input is Integer.
                    ' acmNoPrv, acpPayNoPrv and acvMixPayGrpNo use the same null type.
                    Return GetSqlParameter(TableColName.acvOutlayYear, SqlInt16.Null, TableDataType.acvOutlayYear)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Text column; "" and Nothing become SqlString.Null, and any other string is passed
        ''' through untouched, with no trimming.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvOutlayCode, parValue, TableDataType.acvOutlayCode)
                Else
                    Return GetSqlParameter(TableColName.acvOutlayCode, SqlString.Null, TableDataType.acvOutlayCode)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule as acvPlanCode; the type comes from
        ''' TableDataType.acvBgtSourceCode.
        ''' </summary>
        Public Shared ReadOnly Property acvBgtSourceCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvBgtSourceCode, parValue, TableDataType.acvBgtSourceCode)
                Else
                    Return GetSqlParameter(TableColName.acvBgtSourceCode, SqlString.Null, TableDataType.acvBgtSourceCode)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule; a single-character value such as "A" is bound as is.
        ''' </summary>
        Public Shared ReadOnly Property acvAccKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvAccKind, parValue, TableDataType.acvAccKind)
                Else
                    Return GetSqlParameter(TableColName.acvAccKind, SqlString.Null, TableDataType.acvAccKind)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvBizCode.
        ''' </summary>
        Public Shared ReadOnly Property acvBizCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvBizCode, parValue, TableDataType.acvBizCode)
                Else
                    Return GetSqlParameter(TableColName.acvBizCode, SqlString.Null, TableDataType.acvBizCode)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Flag held as text. An empty flag is bound as NULL, not as a default character, so
        ''' readers cannot tell "not set" from "never given".
        ''' </summary>
        Public Shared ReadOnly Property acvPrePayFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvPrePayFlag, parValue, TableDataType.acvPrePayFlag)
                Else
                    Return GetSqlParameter(TableColName.acvPrePayFlag, SqlString.Null, TableDataType.acvPrePayFlag)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' The Double is compared with 0 exactly. 0.0 and -0.0 both take the null branch, while a
        ''' small amount such as 0.001 is non-zero and is passed on. A real zero amount is therefore
        ''' stored as NULL, and cannot be told apart from a missing one.
        ''' </summary>
        Public Shared ReadOnly Property acvVisaMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvVisaMoney, parValue, TableDataType.acvVisaMoney)
                Else
                    ' SqlMoney.Null gives the null the money type; TableDataType.acvVisaMoney
                    ' still supplies the declared parameter type.
                    Return GetSqlParameter(TableColName.acvVisaMoney, SqlMoney.Null, TableDataType.acvVisaMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same zero-to-SqlMoney.Null rule as acvVisaMoney. acvMoney(0) and acvMoney(-0.0) produce
        ''' a null parameter, and acvMoney(-5) binds -5.
        ''' </summary>
        Public Shared ReadOnly Property acvMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvMoney, parValue, TableDataType.acvMoney)
                Else
                    Return GetSqlParameter(TableColName.acvMoney, SqlMoney.Null, TableDataType.acvMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Free text; empty becomes SqlString.Null, and any length is passed on unchanged, so any
        ''' limit on length is applied after this point.
        ''' </summary>
        Public Shared ReadOnly Property acvMemo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvMemo, parValue, TableDataType.acvMemo)
                Else
                    Return GetSqlParameter(TableColName.acvMemo, SqlString.Null, TableDataType.acvMemo)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvFinalKind.
        ''' </summary>
        Public Shared ReadOnly Property acvFinalKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvFinalKind, parValue, TableDataType.acvFinalKind)
                Else
                    Return GetSqlParameter(TableColName.acvFinalKind, SqlString.Null, TableDataType.acvFinalKind)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' The date arrives as a String and is passed on as text with no parsing here. Any format
        ''' check or conversion depends on the caller and on how GetSqlParameter treats
        ''' TableDataType.acvFinalDate.
        ''' </summary>
        Public Shared ReadOnly Property acvFinalDate(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvFinalDate, parValue, TableDataType.acvFinalDate)
                Else
                    Return GetSqlParameter(TableColName.acvFinalDate, SqlString.Null, TableDataType.acvFinalDate)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Adjustment amount with the same exact-zero test: 0 becomes SqlMoney.Null, and negative
        ''' adjustments such as -100 pass through.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvAdjustMoney, parValue, TableDataType.acvAdjustMoney)
                Else
                    Return GetSqlParameter(TableColName.acvAdjustMoney, SqlMoney.Null, TableDataType.acvAdjustMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Text value, so "007" is passed as the string "007"; nothing here converts it to a
        ''' number.
        ''' </summary>
        Public Shared ReadOnly Property acvRePayNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvRePayNo, parValue, TableDataType.acvRePayNo)
                Else
                    Return GetSqlParameter(TableColName.acvRePayNo, SqlString.Null, TableDataType.acvRePayNo)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvTranID.
        ''' </summary>
        Public Shared ReadOnly Property acvTranID(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvTranID, parValue, TableDataType.acvTranID)
                Else
                    Return GetSqlParameter(TableColName.acvTranID, SqlString.Null, TableDataType.acvTranID)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvTranBNo.
        ''' </summary>
        Public Shared ReadOnly Property acvTranBNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvTranBNo, parValue, TableDataType.acvTranBNo)
                Else
                    Return GetSqlParameter(TableColName.acvTranBNo, SqlString.Null, TableDataType.acvTranBNo)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Time value carried as text like acvFinalDate; only "" or Nothing is replaced with null.
        ''' </summary>
        Public Shared ReadOnly Property acvTranDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvTranDTime, parValue, TableDataType.acvTranDTime)
                Else
                    Return GetSqlParameter(TableColName.acvTranDTime, SqlString.Null, TableDataType.acvTranDTime)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvTranUser.
        ''' </summary>
        Public Shared ReadOnly Property acvTranUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvTranUser, parValue, TableDataType.acvTranUser)
                Else
                    Return GetSqlParameter(TableColName.acvTranUser, SqlString.Null, TableDataType.acvTranUser)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvExchNo.
        ''' </summary>
        Public Shared ReadOnly Property acvExchNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvExchNo, parValue, TableDataType.acvExchNo)
                Else
                    Return GetSqlParameter(TableColName.acvExchNo, SqlString.Null, TableDataType.acvExchNo)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Numbered variant of acvTranID with its own column name and type entries.
        ''' </summary>
        Public Shared ReadOnly Property acvTranID1(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvTranID1, parValue, TableDataType.acvTranID1)
                Else
                    Return GetSqlParameter(TableColName.acvTranID1, SqlString.Null, TableDataType.acvTranID1)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Numbered variant of acvExchNo, built the same way.
        ''' </summary>
        Public Shared ReadOnly Property acvExchNo1(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvExchNo1, parValue, TableDataType.acvExchNo1)
                Else
                    Return GetSqlParameter(TableColName.acvExchNo1, SqlString.Null, TableDataType.acvExchNo1)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Despite its lower-case name, inspect follows the same empty-to-SqlString.Null rule as
        ''' the other text properties.
        ''' </summary>
        Public Shared ReadOnly Property inspect(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.inspect, parValue, TableDataType.inspect)
                Else
                    Return GetSqlParameter(TableColName.inspect, SqlString.Null, TableDataType.inspect)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Money property with the exact-zero rule, so a zero passed adjustment is stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property acvPassAdjustMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvPassAdjustMoney, parValue, TableDataType.acvPassAdjustMoney)
                Else
                    Return GetSqlParameter(TableColName.acvPassAdjustMoney, SqlMoney.Null, TableDataType.acvPassAdjustMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unlike acmNo at the top, this Integer property maps 0 to SqlInt16.Null. acmNoPrv(0)
        ''' therefore yields a null parameter, while acmNo(0) yields 0.
        ''' </summary>
        Public Shared ReadOnly Property acmNoPrv(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acmNoPrv, parValue, TableDataType.acmNoPrv)
                Else
                    Return GetSqlParameter(TableColName.acmNoPrv, SqlInt16.Null, TableDataType.acmNoPrv)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same zero-to-SqlMoney.Null rule as the other money properties.
        ''' </summary>
        Public Shared ReadOnly Property acvPassMoney(ByVal parValue As Double) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvPassMoney, parValue, TableDataType.acvPassMoney)
                Else
                    Return GetSqlParameter(TableColName.acvPassMoney, SqlMoney.Null, TableDataType.acvPassMoney)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Contrast with acpPayNo: acpPayNoPrv(0) gives SqlInt16.Null, while acpPayNo(0) gives 0.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acpPayNoPrv, parValue, TableDataType.acpPayNoPrv)
                Else
                    Return GetSqlParameter(TableColName.acpPayNoPrv, SqlInt16.Null, TableDataType.acpPayNoPrv)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Second memo column; its empty-to-null rule is identical to acvMemo's.
        ''' </summary>
        Public Shared ReadOnly Property acvMemo1(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvMemo1, parValue, TableDataType.acvMemo1)
                Else
                    Return GetSqlParameter(TableColName.acvMemo1, SqlString.Null, TableDataType.acvMemo1)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvBgtDepCode.
        ''' </summary>
        Public Shared ReadOnly Property acvBgtDepCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvBgtDepCode, parValue, TableDataType.acvBgtDepCode)
                Else
                    Return GetSqlParameter(TableColName.acvBgtDepCode, SqlString.Null, TableDataType.acvBgtDepCode)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvCostKind.
        ''' </summary>
        Public Shared ReadOnly Property acvCostKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvCostKind, parValue, TableDataType.acvCostKind)
                Else
                    Return GetSqlParameter(TableColName.acvCostKind, SqlString.Null, TableDataType.acvCostKind)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvPlanCateCode.
        ''' </summary>
        Public Shared ReadOnly Property acvPlanCateCode(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvPlanCateCode, parValue, TableDataType.acvPlanCateCode)
                Else
                    Return GetSqlParameter(TableColName.acvPlanCateCode, SqlString.Null, TableDataType.acvPlanCateCode)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Start of the W-prefixed group, which repeats acvTranID through acvExchNo1 with its own
        ''' names and types but the same null rule.
        ''' </summary>
        Public Shared ReadOnly Property acvWTranID(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWTranID, parValue, TableDataType.acvWTranID)
                Else
                    Return GetSqlParameter(TableColName.acvWTranID, SqlString.Null, TableDataType.acvWTranID)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' W-group counterpart of acvTranBNo.
        ''' </summary>
        Public Shared ReadOnly Property acvWTranBNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWTranBNo, parValue, TableDataType.acvWTranBNo)
                Else
                    Return GetSqlParameter(TableColName.acvWTranBNo, SqlString.Null, TableDataType.acvWTranBNo)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' W-group counterpart of acvTranDTime, also passed as text.
        ''' </summary>
        Public Shared ReadOnly Property acvWTranDTime(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWTranDTime, parValue, TableDataType.acvWTranDTime)
                Else
                    Return GetSqlParameter(TableColName.acvWTranDTime, SqlString.Null, TableDataType.acvWTranDTime)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' W-group counterpart of acvTranUser.
        ''' </summary>
        Public Shared ReadOnly Property acvWTranUser(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWTranUser, parValue, TableDataType.acvWTranUser)
                Else
                    Return GetSqlParameter(TableColName.acvWTranUser, SqlString.Null, TableDataType.acvWTranUser)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' W-group counterpart of acvExchNo.
        ''' </summary>
        Public Shared ReadOnly Property acvWExchNo(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWExchNo, parValue, TableDataType.acvWExchNo)
                Else
                    Return GetSqlParameter(TableColName.acvWExchNo, SqlString.Null, TableDataType.acvWExchNo)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' W-group counterpart of acvTranID1.
        ''' </summary>
        Public Shared ReadOnly Property acvWTranID1(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWTranID1, parValue, TableDataType.acvWTranID1)
                Else
                    Return GetSqlParameter(TableColName.acvWTranID1, SqlString.Null, TableDataType.acvWTranID1)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' W-group counterpart of acvExchNo1; it ends the W group.
        ''' </summary>
        Public Shared ReadOnly Property acvWExchNo1(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvWExchNo1, parValue, TableDataType.acvWExchNo1)
                Else
                    Return GetSqlParameter(TableColName.acvWExchNo1, SqlString.Null, TableDataType.acvWExchNo1)
                End If
            End Get
            'String
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvBgtKindSet.
        ''' </summary>
        Public Shared ReadOnly Property acvBgtKindSet(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvBgtKindSet, parValue, TableDataType.acvBgtKindSet)
                Else
                    Return GetSqlParameter(TableColName.acvBgtKindSet, SqlString.Null, TableDataType.acvBgtKindSet)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Flag held as text; an empty flag becomes NULL, as with acvPrePayFlag.
        ''' </summary>
        Public Shared ReadOnly Property acvAutoTRFlag(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvAutoTRFlag, parValue, TableDataType.acvAutoTRFlag)
                Else
                    Return GetSqlParameter(TableColName.acvAutoTRFlag, SqlString.Null, TableDataType.acvAutoTRFlag)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvDesc.
        ''' </summary>
        Public Shared ReadOnly Property acvDesc(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvDesc, parValue, TableDataType.acvDesc)
                Else
                    Return GetSqlParameter(TableColName.acvDesc, SqlString.Null, TableDataType.acvDesc)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same empty-to-null rule as acvPlanCode, but with its own column name and type entries.
        ''' </summary>
        Public Shared ReadOnly Property acvPlanCodePN(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvPlanCodePN, parValue, TableDataType.acvPlanCodePN)
                Else
                    Return GetSqlParameter(TableColName.acvPlanCodePN, SqlString.Null, TableDataType.acvPlanCodePN)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same empty-to-null rule as acvOutlayCode, with its own name and type entries.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayCodePN(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvOutlayCodePN, parValue, TableDataType.acvOutlayCodePN)
                Else
                    Return GetSqlParameter(TableColName.acvOutlayCodePN, SqlString.Null, TableDataType.acvOutlayCodePN)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same empty-to-null rule for acvPrePayKind.
        ''' </summary>
        Public Shared ReadOnly Property acvPrePayKind(ByVal parValue As String) As SqlParameter
            Get
                If parValue <> "" Then
                    Return GetSqlParameter(TableColName.acvPrePayKind, parValue, TableDataType.acvPrePayKind)
                Else
                    Return GetSqlParameter(TableColName.acvPrePayKind, SqlString.Null, TableDataType.acvPrePayKind)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Integer with zero-to-SqlInt16.Null, so acvMixPayGrpNo(0) means no group value is stored,
        ''' while any non-zero number, negative included, is bound as given.
        ''' </summary>
        Public Shared ReadOnly Property acvMixPayGrpNo(ByVal parValue As Integer) As SqlParameter
            Get
                If parValue <> 0 Then
                    Return GetSqlParameter(TableColName.acvMixPayGrpNo, parValue, TableDataType.acvMixPayGrpNo)
                Else
                    Return GetSqlParameter(TableColName.acvMixPayGrpNo, SqlInt16.Null, TableDataType.acvMixPayGrpNo)
                End If
            End Get
        End Property
    End Class
   
End Namespace
