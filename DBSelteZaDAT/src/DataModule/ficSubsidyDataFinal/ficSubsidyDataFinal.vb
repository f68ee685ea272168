' Supplies the column names of the subsidy final-result table as shared read-only string
' properties, so callers refer to a name through a property instead of repeating string literals.
' Each getter returns a literal equal to its own property name, with no state and no dependence on
' call order. The key is the pair prjYear and prjCaseNo. TablePKColName lists only that pair,
' TableColName repeats it among all columns, and TablePKColNameOld gives the same pair with an Old
' prefix. Renaming a column means changing its literal in every class that lists it.
Imports System.Data.SqlClient

Namespace DataModule.ficSubsidyDataFinal

    ''' <summary>
    ''' 返回普通代码表的主键列名（旧）
    ''' </summary>
    Public Class TablePKColNameOld

        '主键
        Public Shared ReadOnly Property OldprjYear As String
            Get
                ' The string differs from TablePKColName.prjYear only by the Old prefix, so one
                ' statement can name an earlier key value and a new one without the names
                ' colliding.
                Return "OldprjYear"
            End Get
        End Property

        Public Shared ReadOnly Property OldprjCaseNo As String
            Get
                ' Like OldprjYear, this pairs with the current key name prjCaseNo, and the two
                ' must stay distinct strings.
                Return "OldprjCaseNo"
            End Get
        End Property

    End Class

    Public Class TableIdentityColName
        '采用标识列的时候，返回标识列的列名

    End Class
    ''' <summary>
    ''' 返回普通代码表的主键列名
    ''' </summary>
    Public Class TablePKColName

        '主键
        Public Shared ReadOnly Property prjYear As String
            Get
                ' Returns the same string as TableColName.prjYear; both name one column, so a
                ' change to one must be made to the other.
                Return "prjYear"
            End Get
        End Property

        Public Shared ReadOnly Property prjCaseNo As String
            Get
                ' This class returns two names, so any key built from it involves both prjYear and
                ' prjCaseNo, not prjCaseNo alone.
                Return "prjCaseNo"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' 返回普通数据表的所有列名
    ''' </summary>
    Public Class TableColName

        ''' <summary>
        ''' Each literal is the exact column name. A misspelling here is not caught at compile time;
        ''' it shows up only when a statement or column lookup using it runs.
        ''' </summary>
        Public Shared ReadOnly Property prjYear As String
            Get
                Return "prjYear"
            End Get
        End Property

        Public Shared ReadOnly Property prjCaseNo As String
            Get
                Return "prjCaseNo"
            End Get
        End Property

        Public Shared ReadOnly Property prjCaseNum As String
            Get
                Return "prjCaseNum"
            End Get
        End Property

        ''' <summary>
        ''' OulName is distinct from PayName, which appears further down, so the two name separate
        ''' columns.
        ''' </summary>
        Public Shared ReadOnly Property OulName As String
            Get
                Return "OulName"
            End Get
        End Property

        Public Shared ReadOnly Property acmMemo As String
            Get
                Return "acmMemo"
            End Get
        End Property

        Public Shared ReadOnly Property PlanName As String
            Get
                Return "PlanName"
            End Get
        End Property

        ''' <summary>
        ''' subsidy_y and subsidy_n, like the finish_, bgt_ and check_ pairs after them, are
        ''' separate columns, each reached through its own property.
        ''' </summary>
        Public Shared ReadOnly Property subsidy_y As String
            Get
                Return "subsidy_y"
            End Get
        End Property

        Public Shared ReadOnly Property subsidy_n As String
            Get
                Return "subsidy_n"
            End Get
        End Property

        ''' <summary>
        ''' PayMoney, KeepMoney, AcpRealPayMoney, AcpTempPayMoney, ReturnMoney and TotalMoney are
        ''' returned here only as names; no column type is declared for them in this file.
        ''' </summary>
        Public Shared ReadOnly Property PayMoney As String
            Get
                Return "PayMoney"
            End Get
        End Property

        Public Shared ReadOnly Property KeepMoney As String
            Get
                Return "KeepMoney"
            End Get
        End Property

        Public Shared ReadOnly Property AcpRealPayMoney As String
            Get
                Return "AcpRealPayMoney"
            End Get
        End Property

        Public Shared ReadOnly Property AcpTempPayMoney As String
            Get
                Return "AcpTempPayMoney"
            End Get
        End Property

        Public Shared ReadOnly Property ReturnMoney As String
            Get
                Return "ReturnMoney"
            End Get
        End Property

        Public Shared ReadOnly Property TotalMoney As String
            Get
                Return "TotalMoney"
            End Get
        End Property

        Public Shared ReadOnly Property finish_y As String
            Get
                Return "finish_y"
            End Get
        End Property

        Public Shared ReadOnly Property finish_n As String
            Get
                Return "finish_n"
            End Get
        End Property

        Public Shared ReadOnly Property bgt_y As String
            Get
                Return "bgt_y"
            End Get
        End Property

        Public Shared ReadOnly Property bgt_n As String
            Get
                Return "bgt_n"
            End Get
        End Property

        ''' <summary>
        ''' unfinishmemo and markdate are all lower case, unlike most names here, and are returned
        ''' exactly as written; any case-sensitive comparison must use this form.
        ''' </summary>
        Public Shared ReadOnly Property unfinishmemo As String
            Get
                Return "unfinishmemo"
            End Get
        End Property

        Public Shared ReadOnly Property markdate As String
            Get
                Return "markdate"
            End Get
        End Property

        Public Shared ReadOnly Property check_y As String
            Get
                Return "check_y"
            End Get
        End Property

        Public Shared ReadOnly Property check_n As String
            Get
                Return "check_n"
            End Get
        End Property

        Public Shared ReadOnly Property memo1 As String
            Get
                Return "memo1"
            End Get
        End Property

        Public Shared ReadOnly Property subsidykind As String
            Get
                Return "subsidykind"
            End Get
        End Property

        ''' <summary>
        ''' The audit pairs CreateDTime/CreateUser and ModifyDTime/ModifyUser, and the Pass fields,
        ''' use the same names as the matching properties of the entrust table's TableDataType.
        ''' </summary>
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

        ''' <summary>
        ''' PassUser is listed after AutoSaveFlag rather than beside the other Pass fields; property
        ''' order has no effect, since each name is read individually.
        ''' </summary>
        Public Shared ReadOnly Property PassUser As String
            Get
                Return "PassUser"
            End Get
        End Property

        Public Shared ReadOnly Property attachMemo As String
            Get
                Return "attachMemo"
            End Get
        End Property

        Public Shared ReadOnly Property acmWordNum As String
            Get
                Return "acmWordNum"
            End Get
        End Property

        Public Shared ReadOnly Property acmWorkUnitNo As String
            Get
                Return "acmWorkUnitNo"
            End Get
        End Property

        Public Shared ReadOnly Property acmWorkUserNo As String
            Get
                Return "acmWorkUserNo"
            End Get
        End Property

        Public Shared ReadOnly Property WorkDepName As String
            Get
                Return "WorkDepName"
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayYear As String
            Get
                Return "acvOutlayYear"
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCode As String
            Get
                Return "acvOutlayCode"
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCode As String
            Get
                Return "acvPlanCode"
            End Get
        End Property

        Public Shared ReadOnly Property actKeys As String
            Get
                Return "actKeys"
            End Get
        End Property

        ''' <summary>
        ''' acmWordNumFull is a column separate from acmWordNum above, with its own property.
        ''' </summary>
        Public Shared ReadOnly Property acmWordNumFull As String
            Get
                Return "acmWordNumFull"
            End Get
        End Property

        Public Shared ReadOnly Property PayName As String
            Get
                Return "PayName"
            End Get
        End Property

        Public Shared ReadOnly Property acmNo1 As String
            Get
                Return "acmNo1"
            End Get
        End Property

        Public Shared ReadOnly Property acmNo2 As String
            Get
                Return "acmNo2"
            End Get
        End Property

        Public Shared ReadOnly Property acpPayNo As String
            Get
                Return "acpPayNo"
            End Get
        End Property

        ''' <summary>
        ''' acmNo is a separate column from acmNo1 and acmNo2; the digits are part of each name.
        ''' </summary>
        Public Shared ReadOnly Property acmNo As String
            Get
                Return "acmNo"
            End Get
        End Property

        ''' <summary>
        ''' acpPayNo1 is distinct from acpPayNo, and the trailing 1 is part of the column name, so
        ''' values bound to the two must not be swapped.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo1 As String
            Get
                Return "acpPayNo1"
            End Get
        End Property

        ''' <summary>
        ''' acvAdjustMoney is the last column listed; a new column needs a property here that
        ''' returns its exact name.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney As String
            Get
                Return "acvAdjustMoney"
            End Get
        End Property

    End Class

End Namespace
