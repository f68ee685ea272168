' Gives each column of the entrust-funding joint-review result table a fixed SqlDbType through a
' shared read-only property named after that column. Nothing is stored and no instance is needed.
' Every getter returns a constant, so properties can be read any number of times and in any order
' with the same result. Code that declares a typed parameter or column for one of these fields can
' take its type from here, which keeps each type in one place. Changing a return value changes it
' for every reader at once.
Imports System.Data.SqlClient

Namespace DataModule.ficEntrustDataFinal

    '***************************************************************
    '委托经费联审结果数据表结构模块
    '***************************************************************

    '经费数据表结构中的列数据类型
    Public Class TableDataType

        ''' <summary>
        ''' SmallInt is a 16-bit signed type, so a year held here must lie between -32768 and 32767.
        ''' </summary>
        Public Shared ReadOnly Property prjYear As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        ''' <summary>
        ''' Int is 32-bit, a wider range than the SmallInt used for prjYear, so case numbers above
        ''' 32767 fit here while years would not.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNo As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        ''' <summary>
        ''' prjCaseNum is text while prjCaseNo is an integer, so values bound to the two are not
        ''' interchangeable. VarChar is non-Unicode, so characters outside the column's code page
        ''' are not kept as sent.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNum As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' NVarChar stores Unicode text, so names in any script keep their characters; contrast
        ''' PlanName below, which is VarChar.
        ''' </summary>
        Public Shared ReadOnly Property PayName As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmMemo As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        ''' <summary>
        ''' Money is an eight-byte fixed-point type with four decimal places. An amount such as
        ''' 1234.5678 is held exactly, while a fifth decimal digit is rounded away.
        ''' </summary>
        Public Shared ReadOnly Property V2Money As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        ''' <summary>
        ''' DateTime rather than Date, so the time of day is kept as well; SQL Server rounds its
        ''' fraction of a second to steps of about 3 milliseconds.
        ''' </summary>
        Public Shared ReadOnly Property ContractDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property ContractBDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property ContractEDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        ''' <summary>
        ''' The end-date memo is NVarChar text, kept apart from the DateTime value in ContractEDate,
        ''' so a free-form note never has to parse as a date.
        ''' </summary>
        Public Shared ReadOnly Property ContractEDateMemo As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        ''' <summary>
        ''' Unlike PayName, PlanName is VarChar, so Unicode-only characters in plan names depend on
        ''' the column's code page.
        ''' </summary>
        Public Shared ReadOnly Property PlanName As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' The payment, temporary-payment, visa, reserve and total amounts all share the Money
        ''' type, so arithmetic between them in SQL stays at four decimal places without conversion.
        ''' </summary>
        Public Shared ReadOnly Property AcpPayMoney As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property AcpTempPayMoney As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property VisaMoney As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property ReserveMoney As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property TotalMoney As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        ''' <summary>
        ''' Each _y/_n pair from here through check_n is typed VarChar, so whatever marker it holds
        ''' is passed and compared as text, not as Bit or a number.
        ''' </summary>
        Public Shared ReadOnly Property gov_y As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property gov_n As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property auth_a As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property auth_s As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property auth_o As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property report_y As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property report_n As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property judge_y As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property judge_n As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property proc_s As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property proc_p As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property proc_o As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property check_y As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property check_n As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' Unlike acmMemo, memo1 is VarChar, so Unicode-only characters written here depend on the
        ''' column's code page.
        ''' </summary>
        Public Shared ReadOnly Property memo1 As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' Creation and modification each pair a DateTime with an NVarChar user name; the DateTime
        ''' type keeps the time of day, not just the date.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property CreateUser As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property ModifyDTime As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property ModifyUser As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property PassFlag As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' PassDate and PassDTime are both DateTime, so the type alone does not separate a
        ''' date-only value from a full timestamp; any such difference lies only in the values
        ''' written.
        ''' </summary>
        Public Shared ReadOnly Property PassDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property PassDTime As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property PassUser As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property attachFilesCode As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property AutoSaveFlag As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' The No...Flag fields are VarChar like PassFlag and AutoSaveFlag, so every flag here is
        ''' sent as a string rather than a Bit.
        ''' </summary>
        Public Shared ReadOnly Property NoV2MoneyFlag As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property NoContractDateFlag As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property NoContractBDateFlag As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property NoContractEDateFlag As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property attachMemo As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmWordNum As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmWorkUnitNo As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' acmWorkUserNo is NVarChar although acmWorkUnitNo above is VarChar, so the two
        ''' identifiers do not share a parameter type.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUserNo As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property WorkDepName As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        ''' <summary>
        ''' acvOutlayYear uses the same SmallInt as prjYear, as acmBgtYear does below, so all year
        ''' fields share one range.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCode As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCode As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property actKeys As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property acmBgtYear As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        ''' <summary>
        ''' acmNo1, acmNo2, acpPayNo and acmNo are SmallInt, so each must stay within -32768 to
        ''' 32767, a narrower range than prjCaseNo's Int.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1 As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmNo2 As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acpPayNo As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        Public Shared ReadOnly Property acmNo As SqlDbType
            Get
                Return SqlDbType.SmallInt
            End Get
        End Property

        ''' <summary>
        ''' Money is signed, so a negative adjustment amount is representable here as well as a
        ''' positive one.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property acmProdCaseVDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property acmProdCaseEDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        ''' <summary>
        ''' VisaMoneyLeft shares the Money type with VisaMoney, so subtracting one from the other
        ''' needs no conversion.
        ''' </summary>
        Public Shared ReadOnly Property VisaMoneyLeft As SqlDbType
            Get
                Return SqlDbType.Money
            End Get
        End Property

        Public Shared ReadOnly Property acmWordNumFull As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' acpMarkDate is the last property; a new column needs its own shared read-only property
        ''' here that returns its SqlDbType.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkDate As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property


    End Class

End Namespace
