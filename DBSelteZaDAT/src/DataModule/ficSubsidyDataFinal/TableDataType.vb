' Maps each column of the ficSubsidyDataFinal data to the SqlDbType used when binding values for
' SQL Server. Each Shared property returns one enum member: SmallInt for prjYear, acvOutlayYear
' and the acmNo/acpPayNo counters; Int for prjCaseNo; Money for the amounts; DateTime for the time
' stamps; NVarChar for the user and name fields; VarChar for the rest. The Imports of
' System.Data.SqlDbType lets the bare member names such as VarChar and Money resolve to the enum.
' Callers read a property to get the type to pass with a value, so changing a return here changes
' how that column's values are bound everywhere it is used.
Imports System.Data.SqlDbType
Namespace DataModule.ficSubsidyDataFinal
    Public Class TableDataType

        ''' <summary>
        ''' SmallInt is a 16-bit integer, so a bound value must lie between -32768 and 32767. A year
        ''' such as 112 or 2023 fits within that range.
        ''' </summary>
        Public Shared ReadOnly Property prjYear() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        ''' <summary>
        ''' Int is 32-bit, so prjCaseNo accepts values up to 2147483647. That gives it a wider range
        ''' than the SmallInt columns.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNo() As SqlDbType
            Get
                Return Int
            End Get
        End Property

        ''' <summary>
        ''' prjCaseNum is bound as text even though prjCaseNo is numeric, so any formatting in
        ''' prjCaseNum is kept as given.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNum() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property OulName() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmMemo() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property PlanName() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        ''' <summary>
        ''' Each _y/_n pair in this class is bound as VarChar, as text rather than as a bit or
        ''' number.
        ''' </summary>
        Public Shared ReadOnly Property subsidy_y() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property subsidy_n() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        ''' <summary>
        ''' SQL Server money stores exactly four decimal places. For example, 1234.56789 is kept as
        ''' 1234.5679 once it is stored.
        ''' </summary>
        Public Shared ReadOnly Property PayMoney() As SqlDbType
            Get
                Return Money
            End Get
        End Property

        Public Shared ReadOnly Property KeepMoney() As SqlDbType
            Get
                Return Money
            End Get
        End Property

        Public Shared ReadOnly Property AcpRealPayMoney() As SqlDbType
            Get
                Return Money
            End Get
        End Property

        Public Shared ReadOnly Property AcpTempPayMoney() As SqlDbType
            Get
                Return Money
            End Get
        End Property

        Public Shared ReadOnly Property ReturnMoney() As SqlDbType
            Get
                Return Money
            End Get
        End Property

        Public Shared ReadOnly Property TotalMoney() As SqlDbType
            Get
                Return Money
            End Get
        End Property

        Public Shared ReadOnly Property finish_y() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property finish_n() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property bgt_y() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property bgt_n() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property unfinishmemo() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        ''' <summary>
        ''' SQL Server datetime keeps time only to about one three-hundredth of a second. Values
        ''' read back can therefore differ slightly from a .NET DateTime that carried finer ticks.
        ''' </summary>
        Public Shared ReadOnly Property markdate() As SqlDbType
            Get
                Return DateTime
            End Get
        End Property

        Public Shared ReadOnly Property check_y() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property check_n() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property memo1() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property subsidykind() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property CreateDTime() As SqlDbType
            Get
                Return DateTime
            End Get
        End Property

        ''' <summary>
        ''' The user and name columns use NVarChar, which keeps any Unicode text. The VarChar
        ''' columns store text in the collation's code page, where characters it lacks are replaced.
        ''' </summary>
        Public Shared ReadOnly Property CreateUser() As SqlDbType
            Get
                Return NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property ModifyDTime() As SqlDbType
            Get
                Return DateTime
            End Get
        End Property

        Public Shared ReadOnly Property ModifyUser() As SqlDbType
            Get
                Return NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property PassFlag() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        ''' <summary>
        ''' PassDate and PassDTime are both bound as DateTime, so the binding type does not separate
        ''' a date-only value from one with a time.
        ''' </summary>
        Public Shared ReadOnly Property PassDate() As SqlDbType
            Get
                Return DateTime
            End Get
        End Property

        Public Shared ReadOnly Property PassDTime() As SqlDbType
            Get
                Return DateTime
            End Get
        End Property

        Public Shared ReadOnly Property attachFilesCode() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property AutoSaveFlag() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property PassUser() As SqlDbType
            Get
                Return NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property attachMemo() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmWordNum() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmWorkUnitNo() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        ''' <summary>
        ''' acmWorkUserNo is NVarChar while acmWorkUnitNo just above is VarChar, so only the user
        ''' number keeps Unicode characters.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUserNo() As SqlDbType
            Get
                Return NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property WorkDepName() As SqlDbType
            Get
                Return NVarChar
            End Get
        End Property

        ''' <summary>
        ''' Uses the same SmallInt type as prjYear, with the same range limit.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCode() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCode() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property actKeys() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmWordNumFull() As SqlDbType
            Get
                Return VarChar
            End Get
        End Property

        Public Shared ReadOnly Property PayName() As SqlDbType
            Get
                Return NVarChar
            End Get
        End Property

        ''' <summary>
        ''' acmNo1, acmNo2, acpPayNo, acmNo and acpPayNo1 are all SmallInt. A value above 32767
        ''' cannot be bound to any of these columns.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmNo2() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acpPayNo() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmNo() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acpPayNo1() As SqlDbType
            Get
                Return SmallInt
            End Get
        End Property

        ''' <summary>
        ''' Written with the SqlDbType qualifier, but this returns the same member as the bare Money
        ''' used by the other amount columns.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney() As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

    End Class
End Namespace
