Imports System.Data

Namespace DataModule.ficEntrustData
    ''' <summary>
    ''' SQL types of the ficEntrustData columns, one property per name in TableColName that the DAL
    ''' writes. The amounts and dates are handed over as text and converted to these types when the
    ''' command runs.
    ''' </summary>
    Public Class TableDataType
        Public Shared ReadOnly Property prjYear As System.Data.SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property
        ''' <summary>
        ''' Int is 32-bit. The report builds its case key as LTrim(prjYear) + ':' +
        ''' LTrim(prjCaseNo), so the key text comes from these numbers without any padding.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNo As System.Data.SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property
        Public Shared ReadOnly Property prjCaseNum As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' NVarChar keeps Unicode text as given. The VarChar columns here store non-Unicode text in
        ''' the database code page, where characters outside that page may not survive.
        ''' </summary>
        Public Shared ReadOnly Property PayName As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property acmMemo As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        ''' <summary>
        ''' Money keeps four decimal places, so a text amount of 12.34567 is rounded to 12.3457 when
        ''' it is converted.
        ''' </summary>
        Public Shared ReadOnly Property V2Money As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        ''' <summary>
        ''' DateTime stores times in steps of about 3 milliseconds. A date handed over as text must
        ''' be in a form the conversion accepts, or the command fails when it runs.
        ''' </summary>
        Public Shared ReadOnly Property ContractDate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property ContractBDate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property ContractEDate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property PlanName As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' AcpPayMoney, VisaMoney, ReserveMoney and TotalMoney all use Money, so each gets the same
        ''' four-place rounding as V2Money.
        ''' </summary>
        Public Shared ReadOnly Property AcpPayMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        Public Shared ReadOnly Property VisaMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        Public Shared ReadOnly Property ReserveMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        Public Shared ReadOnly Property TotalMoney As System.Data.SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property
        ''' <summary>
        ''' The gov, auth, report, judge, proc and check flags are all VarChar. The report query
        ''' turns '' into null with NullIF before grouping, so an empty flag and a missing one land
        ''' in the same group.
        ''' </summary>
        Public Shared ReadOnly Property gov_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property gov_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property auth_a As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property auth_s As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property auth_o As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property report_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property report_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property judge_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property judge_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property proc_s As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property proc_p As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property proc_o As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property check_y As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        Public Shared ReadOnly Property check_n As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' memo1 is VarChar, while acmMemo is NVarChar. The report joins memo1 with the
        ''' attached-files memo, so text stored here becomes part of that combined string.
        ''' </summary>
        Public Shared ReadOnly Property memo1 As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' CreateDTime and ModifyDTime share the DateTime rounding described above. Their user
        ''' columns are NVarChar, so user names may hold Unicode text.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property CreateUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property ModifyDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser As System.Data.SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property
        Public Shared ReadOnly Property PassFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
        ''' <summary>
        ''' PassDate and PassDTime are both DateTime, so a date given without a time is stored with
        ''' its time part at midnight.
        ''' </summary>
        Public Shared ReadOnly Property PassDate As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        Public Shared ReadOnly Property PassDTime As System.Data.SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property
        ''' <summary>
        ''' Every property in this class returns a fixed constant and keeps no state, so callers may
        ''' read these types in any order and any number of times.
        ''' </summary>
        Public Shared ReadOnly Property AutoSaveFlag As System.Data.SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property
    End Class
End Namespace
