' Builds the SQL Server parameters for one table's columns, one shared read-only property per
' column. Each property takes a value and passes it to MyDBTools.DBSQLTool.GetSqlParameter,
' together with a column name from TableColName (or TablePKColNameOld for the two Old properties)
' and a type from TableDataType. The class holds no fields, so properties can be read in any
' order, and every read calls GetSqlParameter again. Apart from the four year and case-number
' properties at the top, every property first turns its type's Nothing value into a typed SQL
' null. An empty or Nothing string, a zero Double or a zero Integer therefore reaches
' GetSqlParameter as NULL rather than as a value.
Imports System
Imports MyDBTools.DBSQL

Namespace DataModule.ficEntrustDataFinal

    ''' <summary>
    ''' Shared, stateless factory: callers write TableDBParameter.PayName(x) to get a parameter, and
    ''' nothing here depends on earlier calls or on an instance.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' Pairs the year value with the name from TablePKColNameOld but keeps the type of the
        ''' current prjYear column, so the Old and current parameters differ only in name. There is
        ''' no Nothing check, so 0 is passed on as 0, not NULL.
        ''' </summary>
        Public Shared ReadOnly Property OldprjYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                ' Unlike the properties further down, OldprjYear(0) sends a real 0 because the
                ' Integer goes straight to GetSqlParameter.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldprjYear, parValue, TableDataType.prjYear)
            End Get
        End Property
        ''' <summary>
        ''' Same value handling as OldprjYear, but named from TableColName; together the two let one
        ''' command carry both the old and the new year.
        ''' </summary>
        Public Shared ReadOnly Property prjYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.prjYear, parValue, TableDataType.prjYear)
            End Get
        End Property
        ''' <summary>
        ''' Old counterpart of prjCaseNo: the name comes from TablePKColNameOld and the type is
        ''' shared with prjCaseNo; there is no null mapping, so any Integer, including 0, is sent
        ''' unchanged.
        ''' </summary>
        Public Shared ReadOnly Property OldprjCaseNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldprjCaseNo, parValue, TableDataType.prjCaseNo)
            End Get
        End Property
        ''' <summary>
        ''' Passes the case number through unchanged; prjCaseNo(0) yields a parameter holding 0,
        ''' because this is one of the four properties without the Nothing test.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.prjCaseNo, parValue, TableDataType.prjCaseNo)
            End Get
        End Property
        ''' <summary>
        ''' First of the guarded String properties: a non-empty value is sent as given, while
        ''' Nothing or an empty string becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property prjCaseNum(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                ' In Visual Basic, comparing a String with Nothing treats Nothing as an empty
                ' string, so this test is False for both Nothing and "". Only a string of length
                ' one or more takes the first branch; " " (a single space) counts as a value.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.prjCaseNum, parValue, TableDataType.prjCaseNum)
                Else
                    ' Passes a typed SqlString null instead of Nothing, so the value handed to
                    ' GetSqlParameter is an explicit SQL null of string type.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.prjCaseNum, Data.SqlTypes.SqlString.Null, TableDataType.prjCaseNum)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same rule as prjCaseNum: PayName("") and PayName(Nothing) both produce the NULL branch;
        ''' PayName("A") keeps "A".
        ''' </summary>
        Public Shared ReadOnly Property PayName(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PayName, parValue, TableDataType.PayName)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PayName, Data.SqlTypes.SqlString.Null, TableDataType.PayName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column with the same empty-to-NULL mapping; a caller cannot use this property to
        ''' store an empty string in acmMemo.
        ''' </summary>
        Public Shared ReadOnly Property acmMemo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmMemo, parValue, TableDataType.acmMemo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmMemo, Data.SqlTypes.SqlString.Null, TableDataType.acmMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' For a Double, Nothing is 0.0, so this test sends NULL for zero and the value for
        ''' anything else: V2Money(0) gives SqlMoney.Null, while V2Money(12.5) and V2Money(-3) keep
        ''' their numbers.
        ''' </summary>
        Public Shared ReadOnly Property V2Money(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.V2Money, parValue, TableDataType.V2Money)
                Else
                    ' The null is SqlMoney.Null rather than SqlString.Null, matching the money
                    ' kind of the other Double branches.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.V2Money, Data.SqlTypes.SqlMoney.Null, TableDataType.V2Money)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The date arrives as a String, not a DateTime, and is handed over as text; any conversion
        ''' is left to GetSqlParameter and the type from TableDataType. An empty string becomes
        ''' NULL.
        ''' </summary>
        Public Shared ReadOnly Property ContractDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractDate, parValue, TableDataType.ContractDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractDate, Data.SqlTypes.SqlString.Null, TableDataType.ContractDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same String handling as ContractDate, with the name and type of ContractBDate.
        ''' </summary>
        Public Shared ReadOnly Property ContractBDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractBDate, parValue, TableDataType.ContractBDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractBDate, Data.SqlTypes.SqlString.Null, TableDataType.ContractBDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same String handling as ContractDate, with the name and type of ContractEDate; "" and
        ''' Nothing both become SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property ContractEDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractEDate, parValue, TableDataType.ContractEDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractEDate, Data.SqlTypes.SqlString.Null, TableDataType.ContractEDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Free-text companion of ContractEDate, treated like every other guarded String: non-empty
        ''' text is sent, and empty text becomes NULL.
        ''' </summary>
        Public Shared ReadOnly Property ContractEDateMemo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractEDateMemo, parValue, TableDataType.ContractEDateMemo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ContractEDateMemo, Data.SqlTypes.SqlString.Null, TableDataType.ContractEDateMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Plain String column using the shared empty-or-Nothing to SqlString.Null rule.
        ''' </summary>
        Public Shared ReadOnly Property PlanName(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PlanName, parValue, TableDataType.PlanName)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PlanName, Data.SqlTypes.SqlString.Null, TableDataType.PlanName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Double-to-money mapping like V2Money: AcpPayMoney(0) becomes NULL, so a real zero amount
        ''' cannot be told apart from a missing one once it is stored.
        ''' </summary>
        Public Shared ReadOnly Property AcpPayMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.AcpPayMoney, parValue, TableDataType.AcpPayMoney)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.AcpPayMoney, Data.SqlTypes.SqlMoney.Null, TableDataType.AcpPayMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Zero maps to SqlMoney.Null; any other Double, including negatives, is passed on
        ''' unchanged.
        ''' </summary>
        Public Shared ReadOnly Property AcpTempPayMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.AcpTempPayMoney, parValue, TableDataType.AcpTempPayMoney)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.AcpTempPayMoney, Data.SqlTypes.SqlMoney.Null, TableDataType.AcpTempPayMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same zero-is-NULL money rule as AcpPayMoney, with the name and type of VisaMoney.
        ''' </summary>
        Public Shared ReadOnly Property VisaMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.VisaMoney, parValue, TableDataType.VisaMoney)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.VisaMoney, Data.SqlTypes.SqlMoney.Null, TableDataType.VisaMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' A Double of 0.0, or -0.0, which compares equal to it, goes to the SqlMoney.Null branch;
        ''' 100.25 goes through as 100.25.
        ''' </summary>
        Public Shared ReadOnly Property ReserveMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ReserveMoney, parValue, TableDataType.ReserveMoney)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ReserveMoney, Data.SqlTypes.SqlMoney.Null, TableDataType.ReserveMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same money handling as the other Double properties; a total of 0 is stored as NULL.
        ''' </summary>
        Public Shared ReadOnly Property TotalMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.TotalMoney, parValue, TableDataType.TotalMoney)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.TotalMoney, Data.SqlTypes.SqlMoney.Null, TableDataType.TotalMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Short-named String column; non-empty text such as "1" is sent as given, and "" becomes
        ''' SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property gov_y(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.gov_y, parValue, TableDataType.gov_y)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.gov_y, Data.SqlTypes.SqlString.Null, TableDataType.gov_y)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same mapping as gov_y, with gov_n's name and type.
        ''' </summary>
        Public Shared ReadOnly Property gov_n(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.gov_n, parValue, TableDataType.gov_n)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.gov_n, Data.SqlTypes.SqlString.Null, TableDataType.gov_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Guarded String column: only a string of length one or more reaches the first branch.
        ''' </summary>
        Public Shared ReadOnly Property auth_a(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.auth_a, parValue, TableDataType.auth_a)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.auth_a, Data.SqlTypes.SqlString.Null, TableDataType.auth_a)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same empty-to-NULL rule as auth_a, with the auth_s name and type.
        ''' </summary>
        Public Shared ReadOnly Property auth_s(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.auth_s, parValue, TableDataType.auth_s)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.auth_s, Data.SqlTypes.SqlString.Null, TableDataType.auth_s)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same empty-to-NULL rule as auth_a, with the auth_o name and type.
        ''' </summary>
        Public Shared ReadOnly Property auth_o(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.auth_o, parValue, TableDataType.auth_o)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.auth_o, Data.SqlTypes.SqlString.Null, TableDataType.auth_o)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column with the shared Nothing/"" to SqlString.Null mapping.
        ''' </summary>
        Public Shared ReadOnly Property report_y(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.report_y, parValue, TableDataType.report_y)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.report_y, Data.SqlTypes.SqlString.Null, TableDataType.report_y)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same as report_y, but with the report_n name and type.
        ''' </summary>
        Public Shared ReadOnly Property report_n(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.report_n, parValue, TableDataType.report_n)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.report_n, Data.SqlTypes.SqlString.Null, TableDataType.report_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Guarded String: judge_y("") produces the null parameter, and judge_y("0") keeps "0",
        ''' because only the empty string is treated as missing.
        ''' </summary>
        Public Shared ReadOnly Property judge_y(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.judge_y, parValue, TableDataType.judge_y)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.judge_y, Data.SqlTypes.SqlString.Null, TableDataType.judge_y)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same mapping as judge_y, with the judge_n name and type.
        ''' </summary>
        Public Shared ReadOnly Property judge_n(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.judge_n, parValue, TableDataType.judge_n)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.judge_n, Data.SqlTypes.SqlString.Null, TableDataType.judge_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column; whitespace is not trimmed before the test, so "  " is sent as text.
        ''' </summary>
        Public Shared ReadOnly Property proc_s(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.proc_s, parValue, TableDataType.proc_s)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.proc_s, Data.SqlTypes.SqlString.Null, TableDataType.proc_s)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same empty-to-NULL handling as proc_s, with the proc_p name and type.
        ''' </summary>
        Public Shared ReadOnly Property proc_p(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.proc_p, parValue, TableDataType.proc_p)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.proc_p, Data.SqlTypes.SqlString.Null, TableDataType.proc_p)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same empty-to-NULL handling as proc_s, with the proc_o name and type.
        ''' </summary>
        Public Shared ReadOnly Property proc_o(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.proc_o, parValue, TableDataType.proc_o)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.proc_o, Data.SqlTypes.SqlString.Null, TableDataType.proc_o)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column with the shared mapping; non-empty values pass through untouched.
        ''' </summary>
        Public Shared ReadOnly Property check_y(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.check_y, parValue, TableDataType.check_y)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.check_y, Data.SqlTypes.SqlString.Null, TableDataType.check_y)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same as check_y, with the check_n name and type.
        ''' </summary>
        Public Shared ReadOnly Property check_n(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.check_n, parValue, TableDataType.check_n)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.check_n, Data.SqlTypes.SqlString.Null, TableDataType.check_n)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Text column following the empty-or-Nothing to SqlString.Null rule.
        ''' </summary>
        Public Shared ReadOnly Property memo1(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.memo1, parValue, TableDataType.memo1)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.memo1, Data.SqlTypes.SqlString.Null, TableDataType.memo1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The timestamp is taken as a String, so its format is whatever the caller supplies; an
        ''' empty string yields NULL rather than a default time.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateDTime, parValue, TableDataType.CreateDTime)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateDTime, Data.SqlTypes.SqlString.Null, TableDataType.CreateDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column; CreateUser(Nothing) produces SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property CreateUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateUser, parValue, TableDataType.CreateUser)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateUser, Data.SqlTypes.SqlString.Null, TableDataType.CreateUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same String-as-timestamp handling as CreateDTime: empty input gives NULL, and the text
        ''' is not parsed here.
        ''' </summary>
        Public Shared ReadOnly Property ModifyDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyDTime, parValue, TableDataType.ModifyDTime)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyDTime, Data.SqlTypes.SqlString.Null, TableDataType.ModifyDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Guarded String, the same as CreateUser, with the ModifyUser name and type.
        ''' </summary>
        Public Shared ReadOnly Property ModifyUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyUser, parValue, TableDataType.ModifyUser)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyUser, Data.SqlTypes.SqlString.Null, TableDataType.ModifyUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Flag held as a String: any non-empty text is passed on, and "" becomes NULL, so an empty
        ''' flag and a missing flag end up the same.
        ''' </summary>
        Public Shared ReadOnly Property PassFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassFlag, parValue, TableDataType.PassFlag)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassFlag, Data.SqlTypes.SqlString.Null, TableDataType.PassFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Date passed as text under the shared String rule; nothing here checks its format.
        ''' </summary>
        Public Shared ReadOnly Property PassDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassDate, parValue, TableDataType.PassDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassDate, Data.SqlTypes.SqlString.Null, TableDataType.PassDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same as PassDate, with the PassDTime name and type.
        ''' </summary>
        Public Shared ReadOnly Property PassDTime(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassDTime, parValue, TableDataType.PassDTime)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassDTime, Data.SqlTypes.SqlString.Null, TableDataType.PassDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column using the shared empty-to-NULL mapping.
        ''' </summary>
        Public Shared ReadOnly Property PassUser(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassUser, parValue, TableDataType.PassUser)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.PassUser, Data.SqlTypes.SqlString.Null, TableDataType.PassUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Text code column; empty or Nothing gives SqlString.Null, and any other string is sent as
        ''' given.
        ''' </summary>
        Public Shared ReadOnly Property attachFilesCode(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attachFilesCode, parValue, TableDataType.attachFilesCode)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attachFilesCode, Data.SqlTypes.SqlString.Null, TableDataType.attachFilesCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String flag with the same handling as PassFlag.
        ''' </summary>
        Public Shared ReadOnly Property AutoSaveFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.AutoSaveFlag, parValue, TableDataType.AutoSaveFlag)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.AutoSaveFlag, Data.SqlTypes.SqlString.Null, TableDataType.AutoSaveFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String flag: NoV2MoneyFlag("") becomes NULL, so a blank flag is never stored as an empty
        ''' string.
        ''' </summary>
        Public Shared ReadOnly Property NoV2MoneyFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoV2MoneyFlag, parValue, TableDataType.NoV2MoneyFlag)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoV2MoneyFlag, Data.SqlTypes.SqlString.Null, TableDataType.NoV2MoneyFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same String flag handling, with the NoContractDateFlag name and type.
        ''' </summary>
        Public Shared ReadOnly Property NoContractDateFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoContractDateFlag, parValue, TableDataType.NoContractDateFlag)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoContractDateFlag, Data.SqlTypes.SqlString.Null, TableDataType.NoContractDateFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same String flag handling, with the NoContractBDateFlag name and type.
        ''' </summary>
        Public Shared ReadOnly Property NoContractBDateFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoContractBDateFlag, parValue, TableDataType.NoContractBDateFlag)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoContractBDateFlag, Data.SqlTypes.SqlString.Null, TableDataType.NoContractBDateFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same String flag handling, with the NoContractEDateFlag name and type.
        ''' </summary>
        Public Shared ReadOnly Property NoContractEDateFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoContractEDateFlag, parValue, TableDataType.NoContractEDateFlag)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.NoContractEDateFlag, Data.SqlTypes.SqlString.Null, TableDataType.NoContractEDateFlag)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Text column using the shared empty-to-NULL rule.
        ''' </summary>
        Public Shared ReadOnly Property attachMemo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attachMemo, parValue, TableDataType.attachMemo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.attachMemo, Data.SqlTypes.SqlString.Null, TableDataType.attachMemo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Taken as a String even though numbers may appear in it; leading zeros in text such as
        ''' "007" are kept because no conversion happens here.
        ''' </summary>
        Public Shared ReadOnly Property acmWordNum(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWordNum, parValue, TableDataType.acmWordNum)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWordNum, Data.SqlTypes.SqlString.Null, TableDataType.acmWordNum)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column with the shared Nothing/"" to SqlString.Null mapping.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUnitNo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWorkUnitNo, parValue, TableDataType.acmWorkUnitNo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWorkUnitNo, Data.SqlTypes.SqlString.Null, TableDataType.acmWorkUnitNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same mapping as acmWorkUnitNo, with the acmWorkUserNo name and type.
        ''' </summary>
        Public Shared ReadOnly Property acmWorkUserNo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWorkUserNo, parValue, TableDataType.acmWorkUserNo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWorkUserNo, Data.SqlTypes.SqlString.Null, TableDataType.acmWorkUserNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column; a non-empty name is sent as given.
        ''' </summary>
        Public Shared ReadOnly Property WorkDepName(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.WorkDepName, parValue, TableDataType.WorkDepName)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.WorkDepName, Data.SqlTypes.SqlString.Null, TableDataType.WorkDepName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Integer with a Nothing test: in Visual Basic, Nothing for Integer is 0, so
        ''' acvOutlayYear(0) takes the null branch and acvOutlayYear(5) sends 5.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvOutlayYear, parValue, TableDataType.acvOutlayYear)
                Else
                    ' The null handed over here is SqlInt16.Null, while the non-null branch passes
                    ' an Integer; the type from TableDataType is passed in both branches.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvOutlayYear, Data.SqlTypes.SqlInt16.Null, TableDataType.acvOutlayYear)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column under the shared empty-to-NULL rule.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvOutlayCode, parValue, TableDataType.acvOutlayCode)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvOutlayCode, Data.SqlTypes.SqlString.Null, TableDataType.acvOutlayCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same as acvOutlayCode, with the acvPlanCode name and type.
        ''' </summary>
        Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvPlanCode, parValue, TableDataType.acvPlanCode)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvPlanCode, Data.SqlTypes.SqlString.Null, TableDataType.acvPlanCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Text column; every non-empty string, whatever its content, takes the first branch
        ''' unchanged.
        ''' </summary>
        Public Shared ReadOnly Property actKeys(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.actKeys, parValue, TableDataType.actKeys)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.actKeys, Data.SqlTypes.SqlString.Null, TableDataType.actKeys)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Integer guarded like acvOutlayYear: 0 becomes SqlInt16.Null, and any other value,
        ''' negatives included, is passed on.
        ''' </summary>
        Public Shared ReadOnly Property acmBgtYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmBgtYear, parValue, TableDataType.acmBgtYear)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmBgtYear, Data.SqlTypes.SqlInt16.Null, TableDataType.acmBgtYear)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Integer with zero treated as missing: acmNo1(0) gives SqlInt16.Null, and acmNo1(3) gives
        ''' 3.
        ''' </summary>
        Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmNo1, parValue, TableDataType.acmNo1)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmNo1, Data.SqlTypes.SqlInt16.Null, TableDataType.acmNo1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same zero-to-NULL rule as acmNo1, with the acmNo2 name and type.
        ''' </summary>
        Public Shared ReadOnly Property acmNo2(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmNo2, parValue, TableDataType.acmNo2)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmNo2, Data.SqlTypes.SqlInt16.Null, TableDataType.acmNo2)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Zero maps to SqlInt16.Null; unlike prjCaseNo at the top, a number of 0 cannot be sent
        ''' through this property.
        ''' </summary>
        Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acpPayNo, parValue, TableDataType.acpPayNo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acpPayNo, Data.SqlTypes.SqlInt16.Null, TableDataType.acpPayNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same Integer handling as acmNo1, with the acmNo name and type.
        ''' </summary>
        Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmNo, parValue, TableDataType.acmNo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmNo, Data.SqlTypes.SqlInt16.Null, TableDataType.acmNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Money Double: 0 becomes SqlMoney.Null, while a negative adjustment such as -50 is passed
        ''' on as -50.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvAdjustMoney, parValue, TableDataType.acvAdjustMoney)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvAdjustMoney, Data.SqlTypes.SqlMoney.Null, TableDataType.acvAdjustMoney)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Date kept as a String under the shared empty-to-NULL rule.
        ''' </summary>
        Public Shared ReadOnly Property acmProdCaseVDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmProdCaseVDate, parValue, TableDataType.acmProdCaseVDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmProdCaseVDate, Data.SqlTypes.SqlString.Null, TableDataType.acmProdCaseVDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Same as acmProdCaseVDate, with the acmProdCaseEDate name and type.
        ''' </summary>
        Public Shared ReadOnly Property acmProdCaseEDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmProdCaseEDate, parValue, TableDataType.acmProdCaseEDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmProdCaseEDate, Data.SqlTypes.SqlString.Null, TableDataType.acmProdCaseEDate)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Zero maps to SqlMoney.Null, so a remaining amount of exactly 0 is stored as NULL; 0.01
        ''' is passed on.
        ''' </summary>
        Public Shared ReadOnly Property VisaMoneyLeft(ByVal parValue As Double) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.VisaMoneyLeft, parValue, TableDataType.VisaMoneyLeft)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.VisaMoneyLeft, Data.SqlTypes.SqlMoney.Null, TableDataType.VisaMoneyLeft)
                End If
            End Get
        End Property
        ''' <summary>
        ''' String column; non-empty text is passed on, and "" or Nothing becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property acmWordNumFull(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWordNumFull, parValue, TableDataType.acmWordNumFull)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acmWordNumFull, Data.SqlTypes.SqlString.Null, TableDataType.acmWordNumFull)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Last property, with the same String rule: a date string is sent as text, and an empty
        ''' one becomes a typed SQL null.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkDate(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
            Get
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acpMarkDate, parValue, TableDataType.acpMarkDate)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acpMarkDate, Data.SqlTypes.SqlString.Null, TableDataType.acpMarkDate)
                End If
            End Get
        End Property
    End Class
End Namespace
