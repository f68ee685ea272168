' Builds SqlClient parameters for the columns of one table through shared, read-only parameterized
' properties. Each property forwards three things to GetSqlParameter from the imported DBSQLTool
' module and returns its result: a column name, the caller's value and a TableDataType entry. Key
' columns come in pairs: an Old-prefixed property takes its name from TablePKColNameOld and a
' plain one from TableColName, so one statement can carry a former and a new key value side by
' side. Key properties forward their value unchanged, while every other property first swaps an
' unset value for a typed SQL null. The class keeps no state of its own, so properties can be read
' in any order and as often as needed.
Imports MyDBTools.DBSQLTool
Namespace DataModule.actPayVisa
    ''' <summary>
    ''' Every member is Shared and ReadOnly, so callers write TableDBParameter.acmNo(5) without
    ''' creating an instance; the value in parentheses is the parameter's value, not an index.
    ''' </summary>
    Public Class TableDBParameter
        '表格共用參數宣告:
        Public Shared ReadOnly Property OldacmYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' Old-prefixed key properties take the column name from TablePKColNameOld but
                ' share the TableDataType entry with the matching plain property, so OldacmYear
                ' and acmYear differ only in the name the parameter is built with.
                Return GetSqlParameter(TablePKColNameOld.OldacmYear, parValue, TableDataType.acmYear)
            End Get
        End Property
        ''' <summary>
        ''' Plain key properties take the name from TableColName; like their Old partners they skip
        ''' any null test, so acmYear(0) yields a parameter holding 0, not a SQL null, unlike the
        ''' nullable columns further down.
        ''' </summary>
        Public Shared ReadOnly Property acmYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmYear, parValue, TableDataType.acmYear)
            End Get
        End Property
        ''' <summary>
        ''' When a statement needs a key's former and current value together, OldacmNo and acmNo
        ''' supply two parameters over one TableDataType entry, differing only in the name source.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo, parValue, TableDataType.acmNo)
            End Get
        End Property
        ''' <summary>
        ''' acmNo forwards parValue as given; a zero here reaches GetSqlParameter as the number 0.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
            End Get
        End Property
        ''' <summary>
        ''' Adding another key column follows this pattern: one Old-prefixed property reading
        ''' TablePKColNameOld and one plain property reading TableColName, both pointing at the same
        ''' TableDataType member so the pair stays typed alike.
        ''' </summary>
        Public Shared ReadOnly Property OldacpPayYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property
        Public Shared ReadOnly Property acpPayYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' acpPayYear passes its Integer straight through, so acpPayYear(0) binds 0 rather
                ' than NULL.
                Return GetSqlParameter(TableColName.acpPayYear, parValue, TableDataType.acpPayYear)
            End Get
        End Property
        Public Shared ReadOnly Property OldacpPayNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' OldacpPayNo pairs with acpPayNo below; neither tests its value before
                ' forwarding.
                Return GetSqlParameter(TablePKColNameOld.OldacpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property
        Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acpPayNo, parValue, TableDataType.acpPayNo)
            End Get
        End Property
        ''' <summary>
        ''' OldacvNo and acvNo follow the same pairing; the only difference between the two getters
        ''' is the enum that supplies the column name.
        ''' </summary>
        Public Shared ReadOnly Property OldacvNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvNo, parValue, TableDataType.acvNo)
            End Get
        End Property
        Public Shared ReadOnly Property acvNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvNo, parValue, TableDataType.acvNo)
            End Get
        End Property
        ''' <summary>
        ''' The numbered variants acmNo1 and acvNo1 (and acmNo2 and acvNo2 below) are key pairs in
        ''' their own right, each with its own Old name and its own TableDataType entry.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo1, parValue, TableDataType.acmNo1)
            End Get
        End Property
        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
            End Get
        End Property
        Public Shared ReadOnly Property OldacvNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvNo1, parValue, TableDataType.acvNo1)
            End Get
        End Property
        Public Shared ReadOnly Property acvNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvNo1, parValue, TableDataType.acvNo1)
            End Get
        End Property
        ''' <summary>
        ''' OldacmNo2 reads TablePKColNameOld.OldacmNo2 while its type comes from
        ''' TableDataType.acmNo2, the same entry acmNo2 uses.
        ''' </summary>
        Public Shared ReadOnly Property OldacmNo2(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacmNo2, parValue, TableDataType.acmNo2)
            End Get
        End Property
        Public Shared ReadOnly Property acmNo2(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acmNo2, parValue, TableDataType.acmNo2)
            End Get
        End Property
        Public Shared ReadOnly Property OldacvNo2(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvNo2, parValue, TableDataType.acvNo2)
            End Get
        End Property
        Public Shared ReadOnly Property acvNo2(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvNo2, parValue, TableDataType.acvNo2)
            End Get
        End Property
        ''' <summary>
        ''' acvSubNo is the last key pair; every property after it tests its argument and may send a
        ''' SQL null.
        ''' </summary>
        Public Shared ReadOnly Property OldacvSubNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldacvSubNo, parValue, TableDataType.acvSubNo)
            End Get
        End Property
        Public Shared ReadOnly Property acvSubNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.acvSubNo, parValue, TableDataType.acvSubNo)
            End Get
        End Property
        ''' <summary>
        ''' From here on each property tests its argument first and, when the argument equals its
        ''' type's default, passes a typed null instead of the value.
        ''' </summary>
        Public Shared ReadOnly Property acmNoPrv(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' In VB an Integer compared with Nothing is compared with 0, so acmNoPrv(0) takes
                ' the Else branch and sends SqlInt16.Null, while acmNoPrv(7) sends 7; a genuine
                ' zero cannot be stored through this property.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acmNoPrv, parValue, TableDataType.acmNoPrv)
                Else
                    ' The null branch keeps the same column name and TableDataType entry as the
                    ' value branch, so the parameter binds to the same placeholder whichever
                    ' branch runs.
                    Return GetSqlParameter(TableColName.acmNoPrv, SqlTypes.SqlInt16.Null, TableDataType.acmNoPrv)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For String arguments VB string comparison treats Nothing and a zero-length string as
        ''' equal, so acvPlanCode(Nothing) and acvPlanCode("") both send SqlString.Null, while any
        ''' non-empty text, even a single space, is forwarded as is.
        ''' </summary>
        Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPlanCode, parValue, TableDataType.acvPlanCode)
                Else
                    Return GetSqlParameter(TableColName.acvPlanCode, SqlTypes.SqlString.Null, TableDataType.acvPlanCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvOutlayYear(0) sends SqlInt16.Null and acvOutlayYear(5) sends 5, by the same
        ''' default-equals-zero rule as acmNoPrv.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvOutlayYear, parValue, TableDataType.acvOutlayYear)
                Else
                    Return GetSqlParameter(TableColName.acvOutlayYear, SqlTypes.SqlInt16.Null, TableDataType.acvOutlayYear)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvOutlayCode, acvBgtSourceCode, acvAccKind and the other String columns below share the
        ''' rule that Nothing or an empty string becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvOutlayCode, parValue, TableDataType.acvOutlayCode)
                Else
                    Return GetSqlParameter(TableColName.acvOutlayCode, SqlTypes.SqlString.Null, TableDataType.acvOutlayCode)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvBgtSourceCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvBgtSourceCode, parValue, TableDataType.acvBgtSourceCode)
                Else
                    Return GetSqlParameter(TableColName.acvBgtSourceCode, SqlTypes.SqlString.Null, TableDataType.acvBgtSourceCode)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvAccKind(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvAccKind, parValue, TableDataType.acvAccKind)
                Else
                    Return GetSqlParameter(TableColName.acvAccKind, SqlTypes.SqlString.Null, TableDataType.acvAccKind)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvBizCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvBizCode, parValue, TableDataType.acvBizCode)
                Else
                    Return GetSqlParameter(TableColName.acvBizCode, SqlTypes.SqlString.Null, TableDataType.acvBizCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvPrePayFlag takes text rather than a Boolean; only an empty or missing string turns
        ''' into NULL, so any other content, including "0", is stored as given.
        ''' </summary>
        Public Shared ReadOnly Property acvPrePayFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPrePayFlag, parValue, TableDataType.acvPrePayFlag)
                Else
                    Return GetSqlParameter(TableColName.acvPrePayFlag, SqlTypes.SqlString.Null, TableDataType.acvPrePayFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A Double compared with Nothing is compared with 0.0, so acvVisaMoney(0) sends
        ''' SqlMoney.Null and acvVisaMoney(1500.5) sends 1500.5; an amount of exactly zero cannot be
        ''' written as zero through this property.
        ''' </summary>
        Public Shared ReadOnly Property acvVisaMoney(ByVal parValue As Double) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvVisaMoney, parValue, TableDataType.acvVisaMoney)
                Else
                    Return GetSqlParameter(TableColName.acvVisaMoney, SqlTypes.SqlMoney.Null, TableDataType.acvVisaMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvMoney uses the same Double rule, so a caller that must store 0 in this column cannot
        ''' do so through this property.
        ''' </summary>
        Public Shared ReadOnly Property acvMoney(ByVal parValue As Double) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvMoney, parValue, TableDataType.acvMoney)
                Else
                    Return GetSqlParameter(TableColName.acvMoney, SqlTypes.SqlMoney.Null, TableDataType.acvMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvDateMemo is plain text; the null test looks only at emptiness, not at whether the
        ''' content reads as a date.
        ''' </summary>
        Public Shared ReadOnly Property acvDateMemo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvDateMemo, parValue, TableDataType.acvDateMemo)
                Else
                    Return GetSqlParameter(TableColName.acvDateMemo, SqlTypes.SqlString.Null, TableDataType.acvDateMemo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvMemo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvMemo, parValue, TableDataType.acvMemo)
                Else
                    Return GetSqlParameter(TableColName.acvMemo, SqlTypes.SqlString.Null, TableDataType.acvMemo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvFinalKind(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvFinalKind, parValue, TableDataType.acvFinalKind)
                Else
                    Return GetSqlParameter(TableColName.acvFinalKind, SqlTypes.SqlString.Null, TableDataType.acvFinalKind)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvFinalDate takes a String, not a DateTime, so no date conversion happens here; the
        ''' text goes to GetSqlParameter together with TableDataType.acvFinalDate.
        ''' </summary>
        Public Shared ReadOnly Property acvFinalDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvFinalDate, parValue, TableDataType.acvFinalDate)
                Else
                    Return GetSqlParameter(TableColName.acvFinalDate, SqlTypes.SqlString.Null, TableDataType.acvFinalDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Negative amounts are not zero and pass through: acvAdjustMoney(-200) sends -200, while
        ''' acvAdjustMoney(0) sends SqlMoney.Null.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney(ByVal parValue As Double) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvAdjustMoney, parValue, TableDataType.acvAdjustMoney)
                Else
                    Return GetSqlParameter(TableColName.acvAdjustMoney, SqlTypes.SqlMoney.Null, TableDataType.acvAdjustMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvTranID, acvTranBNo, acvTranDTime, acvTranUser and acvExchNo are all String columns
        ''' with the empty-to-NULL rule; acvTranDTime carries its time as text like acvFinalDate.
        ''' </summary>
        Public Shared ReadOnly Property acvTranID(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvTranID, parValue, TableDataType.acvTranID)
                Else
                    Return GetSqlParameter(TableColName.acvTranID, SqlTypes.SqlString.Null, TableDataType.acvTranID)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvTranBNo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvTranBNo, parValue, TableDataType.acvTranBNo)
                Else
                    Return GetSqlParameter(TableColName.acvTranBNo, SqlTypes.SqlString.Null, TableDataType.acvTranBNo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvTranDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvTranDTime, parValue, TableDataType.acvTranDTime)
                Else
                    Return GetSqlParameter(TableColName.acvTranDTime, SqlTypes.SqlString.Null, TableDataType.acvTranDTime)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvTranUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvTranUser, parValue, TableDataType.acvTranUser)
                Else
                    Return GetSqlParameter(TableColName.acvTranUser, SqlTypes.SqlString.Null, TableDataType.acvTranUser)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvExchNo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvExchNo, parValue, TableDataType.acvExchNo)
                Else
                    Return GetSqlParameter(TableColName.acvExchNo, SqlTypes.SqlString.Null, TableDataType.acvExchNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvPassMoney and acvPassAdjustMoney repeat the money rule: any nonzero Double is
        ''' forwarded, zero becomes SqlMoney.Null.
        ''' </summary>
        Public Shared ReadOnly Property acvPassMoney(ByVal parValue As Double) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPassMoney, parValue, TableDataType.acvPassMoney)
                Else
                    Return GetSqlParameter(TableColName.acvPassMoney, SqlTypes.SqlMoney.Null, TableDataType.acvPassMoney)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvPassAdjustMoney(ByVal parValue As Double) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPassAdjustMoney, parValue, TableDataType.acvPassAdjustMoney)
                Else
                    Return GetSqlParameter(TableColName.acvPassAdjustMoney, SqlTypes.SqlMoney.Null, TableDataType.acvPassAdjustMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' inspect follows the same String pattern as the acv columns despite its lowercase name;
        ''' inspect("") and inspect(Nothing) both send SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property inspect(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.inspect, parValue, TableDataType.inspect)
                Else
                    Return GetSqlParameter(TableColName.inspect, SqlTypes.SqlString.Null, TableDataType.inspect)
                End If
            End Get
        End Property
        ''' <summary>
        ''' FK_VisaNo(0) sends SqlInt16.Null and FK_VisaNo(12) sends 12, so a zero argument and an
        ''' unset one produce the same parameter.
        ''' </summary>
        Public Shared ReadOnly Property FK_VisaNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.FK_VisaNo, parValue, TableDataType.FK_VisaNo)
                Else
                    Return GetSqlParameter(TableColName.FK_VisaNo, SqlTypes.SqlInt16.Null, TableDataType.FK_VisaNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' FK_DetailNo applies the same Integer rule as FK_VisaNo; the two are independent, so one
        ''' may be NULL while the other holds a value.
        ''' </summary>
        Public Shared ReadOnly Property FK_DetailNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.FK_DetailNo, parValue, TableDataType.FK_DetailNo)
                Else
                    Return GetSqlParameter(TableColName.FK_DetailNo, SqlTypes.SqlInt16.Null, TableDataType.FK_DetailNo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvBgtDepCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvBgtDepCode, parValue, TableDataType.acvBgtDepCode)
                Else
                    Return GetSqlParameter(TableColName.acvBgtDepCode, SqlTypes.SqlString.Null, TableDataType.acvBgtDepCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvAccPayFlag and acvAccPayDate are both String; the date, like the other dates here, is
        ''' passed as text.
        ''' </summary>
        Public Shared ReadOnly Property acvAccPayFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvAccPayFlag, parValue, TableDataType.acvAccPayFlag)
                Else
                    Return GetSqlParameter(TableColName.acvAccPayFlag, SqlTypes.SqlString.Null, TableDataType.acvAccPayFlag)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvAccPayDate(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvAccPayDate, parValue, TableDataType.acvAccPayDate)
                Else
                    Return GetSqlParameter(TableColName.acvAccPayDate, SqlTypes.SqlString.Null, TableDataType.acvAccPayDate)
                End If
            End Get
        End Property
        '分類用
        Public Shared ReadOnly Property acvPlanCateCode(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                ' acvPlanCateCode and acvCostKind are String columns with the empty-to-NULL rule.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPlanCateCode, parValue, TableDataType.acvPlanCateCode)
                Else
                    Return GetSqlParameter(TableColName.acvPlanCateCode, SqlTypes.SqlString.Null, TableDataType.acvPlanCateCode)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvCostKind(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvCostKind, parValue, TableDataType.acvCostKind)
                Else
                    Return GetSqlParameter(TableColName.acvCostKind, SqlTypes.SqlString.Null, TableDataType.acvCostKind)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvWTranID through acvWExchNo mirror acvTranID through acvExchNo field for field, each a
        ''' String column with its own TableColName and TableDataType entry and the same
        ''' empty-to-NULL rule.
        ''' </summary>
        Public Shared ReadOnly Property acvWTranID(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvWTranID, parValue, TableDataType.acvWTranID)
                Else
                    Return GetSqlParameter(TableColName.acvWTranID, SqlTypes.SqlString.Null, TableDataType.acvWTranID)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvWTranBNo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvWTranBNo, parValue, TableDataType.acvWTranBNo)
                Else
                    Return GetSqlParameter(TableColName.acvWTranBNo, SqlTypes.SqlString.Null, TableDataType.acvWTranBNo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvWTranDTime(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvWTranDTime, parValue, TableDataType.acvWTranDTime)
                Else
                    Return GetSqlParameter(TableColName.acvWTranDTime, SqlTypes.SqlString.Null, TableDataType.acvWTranDTime)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvWTranUser(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvWTranUser, parValue, TableDataType.acvWTranUser)
                Else
                    Return GetSqlParameter(TableColName.acvWTranUser, SqlTypes.SqlString.Null, TableDataType.acvWTranUser)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvWExchNo(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvWExchNo, parValue, TableDataType.acvWExchNo)
                Else
                    Return GetSqlParameter(TableColName.acvWExchNo, SqlTypes.SqlString.Null, TableDataType.acvWExchNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvBgtKindSet, acvAutoTRFlag and acvDesc are String columns; a value made only of spaces
        ''' is not empty and is stored as given.
        ''' </summary>
        Public Shared ReadOnly Property acvBgtKindSet(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvBgtKindSet, parValue, TableDataType.acvBgtKindSet)
                Else
                    Return GetSqlParameter(TableColName.acvBgtKindSet, SqlTypes.SqlString.Null, TableDataType.acvBgtKindSet)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvAutoTRFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvAutoTRFlag, parValue, TableDataType.acvAutoTRFlag)
                Else
                    Return GetSqlParameter(TableColName.acvAutoTRFlag, SqlTypes.SqlString.Null, TableDataType.acvAutoTRFlag)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvDesc(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvDesc, parValue, TableDataType.acvDesc)
                Else
                    Return GetSqlParameter(TableColName.acvDesc, SqlTypes.SqlString.Null, TableDataType.acvDesc)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acvPlanCodePN and acvOutlayCodePN are separate columns from acvPlanCode and
        ''' acvOutlayCode, each with its own name and type entry.
        ''' </summary>
        Public Shared ReadOnly Property acvPlanCodePN(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPlanCodePN, parValue, TableDataType.acvPlanCodePN)
                Else
                    Return GetSqlParameter(TableColName.acvPlanCodePN, SqlTypes.SqlString.Null, TableDataType.acvPlanCodePN)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acvOutlayCodePN(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvOutlayCodePN, parValue, TableDataType.acvOutlayCodePN)
                Else
                    Return GetSqlParameter(TableColName.acvOutlayCodePN, SqlTypes.SqlString.Null, TableDataType.acvOutlayCodePN)
                End If
            End Get
        End Property
        ''' <summary>
        ''' acpPayNoPrv(0) sends SqlInt16.Null, unlike the key property acpPayNo, which would send 0
        ''' for the same argument.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNoPrv(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acpPayNoPrv, parValue, TableDataType.acpPayNoPrv)
                Else
                    Return GetSqlParameter(TableColName.acpPayNoPrv, SqlTypes.SqlInt16.Null, TableDataType.acpPayNoPrv)
                End If
            End Get
        End Property
        '配合總帳整理
        Public Shared ReadOnly Property acvNextYearFlag(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                ' acvNextYearFlag is a String flag; only an empty or missing string becomes
                ' SqlString.Null.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvNextYearFlag, parValue, TableDataType.acvNextYearFlag)
                Else
                    Return GetSqlParameter(TableColName.acvNextYearFlag, SqlTypes.SqlString.Null, TableDataType.acvNextYearFlag)
                End If
            End Get
        End Property
        '抵繳
        Public Shared ReadOnly Property acvPrePayKind(ByVal parValue As String) As SqlClient.SqlParameter
            Get
                ' acvPrePayKind applies the same String rule as acvPrePayFlag.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvPrePayKind, parValue, TableDataType.acvPrePayKind)
                Else
                    Return GetSqlParameter(TableColName.acvPrePayKind, SqlTypes.SqlString.Null, TableDataType.acvPrePayKind)
                End If
            End Get
        End Property
        '混合支付分配編號
        Public Shared ReadOnly Property acvMixPayGrpNo(ByVal parValue As Integer) As SqlClient.SqlParameter
            Get
                ' acvMixPayGrpNo(0) sends SqlInt16.Null and acvMixPayGrpNo(3) sends 3, so a caller
                ' cannot tell group 0 apart from no group once the parameter is built.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acvMixPayGrpNo, parValue, TableDataType.acvMixPayGrpNo)
                Else
                    Return GetSqlParameter(TableColName.acvMixPayGrpNo, SqlTypes.SqlInt16.Null, TableDataType.acvMixPayGrpNo)
                End If
            End Get
        End Property
    End Class
End Namespace
