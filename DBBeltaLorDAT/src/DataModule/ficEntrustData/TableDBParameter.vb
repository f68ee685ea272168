Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool

Namespace DataModule.ficEntrustData
    ''' <summary>
    ''' Builds one SqlParameter per ficEntrustData column from its name and SQL type. prjYear,
    ''' prjCaseNo and their Old forms pass every value through, 0 included. All other builders take
    ''' text, amounts and dates included, and send Nothing or "" as database null.
    ''' </summary>
    Public Class TableDBParameter

        '舊值PK
        Public Shared ReadOnly Property OldprjYear(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
            Get
                ' Named from TablePKColNameOld but typed with prjYear's data type, so the old and
                ' new year parameters agree. An update can then set a new prjYear while matching
                ' the row on this old value. The argument is an Integer, so a caller passing
                ' Nothing sends 0, never a database null.
                Return GetSqlParameter(TablePKColNameOld.OldprjYear, parValue, TableDataType.prjYear)
            End Get
        End Property
        ''' <summary>
        ''' Sends the Integer as given. Because Integer cannot hold Nothing, this builder has no
        ''' null branch.
        ''' </summary>
        Public Shared ReadOnly Property prjYear(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.prjYear, parValue, TableDataType.prjYear)
            End Get
        End Property
        ''' <summary>
        ''' Pairs with prjCaseNo the same way OldprjYear pairs with prjYear. It lets one statement
        ''' carry both the case number being matched and the one being written.
        ''' </summary>
        Public Shared ReadOnly Property OldprjCaseNo(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TablePKColNameOld.OldprjCaseNo, parValue, TableDataType.prjCaseNo)
            End Get
        End Property
        ''' <summary>
        ''' Takes an Integer like prjYear. A missing case number therefore arrives as 0 and is
        ''' stored or matched as 0.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNo(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
            Get
                Return GetSqlParameter(TableColName.prjCaseNo, parValue, TableDataType.prjCaseNo)
            End Get
        End Property
        ''' <summary>
        ''' The text builders below all share this two-branch form. They differ only in column name,
        ''' data type and the typed null used for missing values.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNum(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                ' For String, "<> Nothing" compares by value with Nothing treated as "". A single
                ' space " " is not empty, so it is sent as a space rather than as null.
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.prjCaseNum, parValue, TableDataType.prjCaseNum)
                Else
                    ' SqlString.Null is a typed null, so GetSqlParameter receives a null value it
                    ' can recognise instead of a Nothing reference.
                    Return GetSqlParameter(TableColName.prjCaseNum, SqlString.Null, TableDataType.prjCaseNum)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Follows the text rule. There is no trimming or length check here, so an over-long name
        ''' reaches GetSqlParameter unchanged.
        ''' </summary>
        Public Shared ReadOnly Property PayName(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.PayName, parValue, TableDataType.PayName)
                Else
                    Return GetSqlParameter(TableColName.PayName, SqlString.Null, TableDataType.PayName)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property acmMemo(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.acmMemo, parValue, TableDataType.acmMemo)
                Else
                    Return GetSqlParameter(TableColName.acmMemo, SqlString.Null, TableDataType.acmMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The money value arrives as text and is handed on unchanged. This builder does no numeric
        ''' check, so a string such as "1,500" or "abc" reaches GetSqlParameter as is.
        ''' </summary>
        Public Shared ReadOnly Property V2Money(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.V2Money, parValue, TableDataType.V2Money)
                Else
                    ' The null for a money column is SqlMoney.Null rather than SqlString.Null,
                    ' matching the column's numeric kind.
                    Return GetSqlParameter(TableColName.V2Money, SqlMoney.Null, TableDataType.V2Money)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The date arrives as text and is passed on without parsing, so its format is not checked
        ''' here.
        ''' </summary>
        Public Shared ReadOnly Property ContractDate(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.ContractDate, parValue, TableDataType.ContractDate)
                Else
                    Return GetSqlParameter(TableColName.ContractDate, SqlString.Null, TableDataType.ContractDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Handled independently of ContractEDate. A blank end date sends null while a filled begin
        ''' date still carries its value.
        ''' </summary>
        Public Shared ReadOnly Property ContractBDate(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.ContractBDate, parValue, TableDataType.ContractBDate)
                Else
                    Return GetSqlParameter(TableColName.ContractBDate, SqlString.Null, TableDataType.ContractBDate)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property ContractEDate(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.ContractEDate, parValue, TableDataType.ContractEDate)
                Else
                    Return GetSqlParameter(TableColName.ContractEDate, SqlString.Null, TableDataType.ContractEDate)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property PlanName(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.PlanName, parValue, TableDataType.PlanName)
                Else
                    Return GetSqlParameter(TableColName.PlanName, SqlString.Null, TableDataType.PlanName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Only Nothing or "" become null, so the text "0" is sent as a real zero amount. Callers
        ''' must send "" to mean "no amount".
        ''' </summary>
        Public Shared ReadOnly Property AcpPayMoney(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.AcpPayMoney, parValue, TableDataType.AcpPayMoney)
                Else
                    Return GetSqlParameter(TableColName.AcpPayMoney, SqlMoney.Null, TableDataType.AcpPayMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Follows the same money rule as AcpPayMoney, with SqlMoney.Null for empty input.
        ''' </summary>
        Public Shared ReadOnly Property VisaMoney(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.VisaMoney, parValue, TableDataType.VisaMoney)
                Else
                    Return GetSqlParameter(TableColName.VisaMoney, SqlMoney.Null, TableDataType.VisaMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Follows the same money rule as AcpPayMoney, with SqlMoney.Null for empty input.
        ''' </summary>
        Public Shared ReadOnly Property ReserveMoney(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.ReserveMoney, parValue, TableDataType.ReserveMoney)
                Else
                    Return GetSqlParameter(TableColName.ReserveMoney, SqlMoney.Null, TableDataType.ReserveMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' TotalMoney is built from its own argument alone. No sum of the other amounts is computed
        ''' here.
        ''' </summary>
        Public Shared ReadOnly Property TotalMoney(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.TotalMoney, parValue, TableDataType.TotalMoney)
                Else
                    Return GetSqlParameter(TableColName.TotalMoney, SqlMoney.Null, TableDataType.TotalMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Each member of the gov_y/gov_n pair is built from its own argument, so both, one or
        ''' neither may end up null.
        ''' </summary>
        Public Shared ReadOnly Property gov_y(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.gov_y, parValue, TableDataType.gov_y)
                Else
                    Return GetSqlParameter(TableColName.gov_y, SqlString.Null, TableDataType.gov_y)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property gov_n(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.gov_n, parValue, TableDataType.gov_n)
                Else
                    Return GetSqlParameter(TableColName.gov_n, SqlString.Null, TableDataType.gov_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The auth_a, auth_s and auth_o builders are independent text parameters, with no check
        ''' that only one of them is set.
        ''' </summary>
        Public Shared ReadOnly Property auth_a(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.auth_a, parValue, TableDataType.auth_a)
                Else
                    Return GetSqlParameter(TableColName.auth_a, SqlString.Null, TableDataType.auth_a)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property auth_s(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.auth_s, parValue, TableDataType.auth_s)
                Else
                    Return GetSqlParameter(TableColName.auth_s, SqlString.Null, TableDataType.auth_s)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property auth_o(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.auth_o, parValue, TableDataType.auth_o)
                Else
                    Return GetSqlParameter(TableColName.auth_o, SqlString.Null, TableDataType.auth_o)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The report_y/report_n pair follows the text rule, each null on its own empty input.
        ''' </summary>
        Public Shared ReadOnly Property report_y(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.report_y, parValue, TableDataType.report_y)
                Else
                    Return GetSqlParameter(TableColName.report_y, SqlString.Null, TableDataType.report_y)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property report_n(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.report_n, parValue, TableDataType.report_n)
                Else
                    Return GetSqlParameter(TableColName.report_n, SqlString.Null, TableDataType.report_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The judge_y/judge_n pair follows the text rule, each null on its own empty input.
        ''' </summary>
        Public Shared ReadOnly Property judge_y(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.judge_y, parValue, TableDataType.judge_y)
                Else
                    Return GetSqlParameter(TableColName.judge_y, SqlString.Null, TableDataType.judge_y)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property judge_n(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.judge_n, parValue, TableDataType.judge_n)
                Else
                    Return GetSqlParameter(TableColName.judge_n, SqlString.Null, TableDataType.judge_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The proc_s, proc_p and proc_o builders are independent text parameters, each null on its
        ''' own empty input.
        ''' </summary>
        Public Shared ReadOnly Property proc_s(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.proc_s, parValue, TableDataType.proc_s)
                Else
                    Return GetSqlParameter(TableColName.proc_s, SqlString.Null, TableDataType.proc_s)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property proc_p(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.proc_p, parValue, TableDataType.proc_p)
                Else
                    Return GetSqlParameter(TableColName.proc_p, SqlString.Null, TableDataType.proc_p)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property proc_o(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.proc_o, parValue, TableDataType.proc_o)
                Else
                    Return GetSqlParameter(TableColName.proc_o, SqlString.Null, TableDataType.proc_o)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The check_y/check_n pair follows the text rule, each null on its own empty input.
        ''' </summary>
        Public Shared ReadOnly Property check_y(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.check_y, parValue, TableDataType.check_y)
                Else
                    Return GetSqlParameter(TableColName.check_y, SqlString.Null, TableDataType.check_y)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property check_n(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.check_n, parValue, TableDataType.check_n)
                Else
                    Return GetSqlParameter(TableColName.check_n, SqlString.Null, TableDataType.check_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The memo is passed exactly as given, including any leading or trailing spaces.
        ''' </summary>
        Public Shared ReadOnly Property memo1(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.memo1, parValue, TableDataType.memo1)
                Else
                    Return GetSqlParameter(TableColName.memo1, SqlString.Null, TableDataType.memo1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' No default time is filled in. A missing value sends null, so callers must supply the
        ''' creation time themselves.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.CreateDTime, parValue, TableDataType.CreateDTime)
                Else
                    Return GetSqlParameter(TableColName.CreateDTime, SqlString.Null, TableDataType.CreateDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A missing user sends null; this builder does not look up any current user.
        ''' </summary>
        Public Shared ReadOnly Property CreateUser(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.CreateUser, parValue, TableDataType.CreateUser)
                Else
                    Return GetSqlParameter(TableColName.CreateUser, SqlString.Null, TableDataType.CreateUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' As with CreateDTime, nothing stamps the current time here, and an empty argument gives
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property ModifyDTime(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.ModifyDTime, parValue, TableDataType.ModifyDTime)
                Else
                    Return GetSqlParameter(TableColName.ModifyDTime, SqlString.Null, TableDataType.ModifyDTime)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.ModifyUser, parValue, TableDataType.ModifyUser)
                Else
                    Return GetSqlParameter(TableColName.ModifyUser, SqlString.Null, TableDataType.ModifyUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The flag text is passed through unchecked, so any non-empty value is accepted.
        ''' </summary>
        Public Shared ReadOnly Property PassFlag(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.PassFlag, parValue, TableDataType.PassFlag)
                Else
                    Return GetSqlParameter(TableColName.PassFlag, SqlString.Null, TableDataType.PassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The date text is passed on unparsed, and an empty string becomes null rather than a
        ''' minimum date.
        ''' </summary>
        Public Shared ReadOnly Property PassDate(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.PassDate, parValue, TableDataType.PassDate)
                Else
                    Return GetSqlParameter(TableColName.PassDate, SqlString.Null, TableDataType.PassDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Built separately from PassDate, so the two can disagree or be null independently.
        ''' </summary>
        Public Shared ReadOnly Property PassDTime(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.PassDTime, parValue, TableDataType.PassDTime)
                Else
                    Return GetSqlParameter(TableColName.PassDTime, SqlString.Null, TableDataType.PassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The flag text is passed unchecked. An empty argument sends null rather than a default
        ''' flag.
        ''' </summary>
        Public Shared ReadOnly Property AutoSaveFlag(ByVal parValue As String) As Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return GetSqlParameter(TableColName.AutoSaveFlag, parValue, TableDataType.AutoSaveFlag)
                Else
                    Return GetSqlParameter(TableColName.AutoSaveFlag, SqlString.Null, TableDataType.AutoSaveFlag)
                End If
            End Get
        End Property

    End Class
End Namespace
