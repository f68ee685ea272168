' Builds SqlParameter objects for the subsidy table by handing GetSqlParameter a column name from
' TableColName, or from TablePKColNameOld for the two old-key values, together with a value and
' the SqlDbType from TableDataType. prjYear and prjCaseNo, old and new, are passed as given. Every
' other property first tests its value against VB's Nothing and substitutes SqlString.Null on a
' match. As a result, empty text and money amounts of 0 are both sent as null. No state is kept,
' and every read calls GetSqlParameter again.
Imports System.Data.SqlTypes
Imports MyDBTools.DBSQLTool

Namespace DataModule.ficSubsidyData
Public Class TableDBParameter

    '舊值PK
    Public Shared ReadOnly Property OldprjYear(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            ' The name comes from TablePKColNameOld, so it never clashes with the prjYear
            ' parameter, while the type is taken from TableDataType.prjYear. A year of 0 is sent
            ' as 0, with no null substitution.
            Return GetSqlParameter(TablePKColNameOld.OldprjYear, parValue, TableDataType.prjYear)
        End Get
    End Property

    Public Shared ReadOnly Property [prjYear](ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            ' This is the current-value key and has no null check, so a 0 passes through
            ' unchanged.
            Return GetSqlParameter(TableColName.prjYear, parValue, TableDataType.prjYear)
        End Get
    End Property

    Public Shared ReadOnly Property OldprjCaseNo(ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            ' Same pattern as OldprjYear: the TablePKColNameOld name keeps it apart from the
            ' prjCaseNo parameter, while the type comes from the current key column.
            Return GetSqlParameter(TablePKColNameOld.OldprjCaseNo, parValue, TableDataType.prjCaseNo)
        End Get
    End Property
    Public Shared ReadOnly Property [prjCaseNo](ByVal parValue As Integer) As Data.SqlClient.SqlParameter
        Get
            ' prjYear and prjCaseNo are the two columns listed in TablePKColName.
            Return GetSqlParameter(TableColName.prjCaseNo, parValue, TableDataType.prjCaseNo)
        End Get
    End Property
    Public Shared ReadOnly Property [prjCaseNum](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' A VB String compared with Nothing by <> counts as Nothing when it is either Nothing
            ' or an empty string, so both reach the Else branch and become SqlString.Null. A value
            ' of a single space is not empty and is passed as is.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.prjCaseNum, parValue, TableDataType.prjCaseNum)
            Else
                Return GetSqlParameter(TableColName.prjCaseNum, SqlString.Null, TableDataType.prjCaseNum)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [OulName](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' By the same rule, this column never receives an empty string through this property;
            ' it gets null instead.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.OulName, parValue, TableDataType.OulName)
            Else
                Return GetSqlParameter(TableColName.OulName, SqlString.Null, TableDataType.OulName)
            End If

        End Get
    End Property
    Public Shared ReadOnly Property [acmMemo](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' Text is not trimmed or shortened here; any non-empty value goes to GetSqlParameter
            ' exactly as given.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.acmMemo, parValue, TableDataType.acmMemo)
            Else
                Return GetSqlParameter(TableColName.acmMemo, SqlString.Null, TableDataType.acmMemo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [PlanName](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.PlanName, parValue, TableDataType.PlanName)
            Else
                Return GetSqlParameter(TableColName.PlanName, SqlString.Null, TableDataType.PlanName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [subsidy_y](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' The _y/_n pairs (subsidy, finish, bgt, check) are separate String parameters, and
            ' nothing here keeps the two halves of a pair consistent.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.subsidy_y, parValue, TableDataType.subsidy_y)
            Else
                Return GetSqlParameter(TableColName.subsidy_y, SqlString.Null, TableDataType.subsidy_y)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [subsidy_n](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.subsidy_n, parValue, TableDataType.subsidy_n)
            Else
                Return GetSqlParameter(TableColName.subsidy_n, SqlString.Null, TableDataType.subsidy_n)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [PayMoney](ByVal parValue As Double) As Data.SqlClient.SqlParameter
        Get
            ' For a Double, Nothing converts to 0.0, so a payment of exactly 0 goes out as
            ' SqlString.Null with the PayMoney SqlDbType, while 0.01 or -5 is passed as a number.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.PayMoney, parValue, TableDataType.PayMoney)
            Else
                Return GetSqlParameter(TableColName.PayMoney, SqlString.Null, TableDataType.PayMoney)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [KeepMoney](ByVal parValue As Double) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Because 0 and an unset Double are the same value, a caller cannot record an
                ' explicit zero through this property.
                Return GetSqlParameter(TableColName.KeepMoney, parValue, TableDataType.KeepMoney)
            Else
                Return GetSqlParameter(TableColName.KeepMoney, SqlString.Null, TableDataType.KeepMoney)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [TotalMoney](ByVal parValue As Double) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' TotalMoney is not computed from PayMoney and KeepMoney here; the caller supplies
                ' it, and 0 again becomes null.
                Return GetSqlParameter(TableColName.TotalMoney, parValue, TableDataType.TotalMoney)
            Else
                Return GetSqlParameter(TableColName.TotalMoney, SqlString.Null, TableDataType.TotalMoney)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [finish_y](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' The finish and bgt pairs below use the same empty-to-null rule as all the other text
            ' columns.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.finish_y, parValue, TableDataType.finish_y)
            Else
                Return GetSqlParameter(TableColName.finish_y, SqlString.Null, TableDataType.finish_y)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [finish_n](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.finish_n, parValue, TableDataType.finish_n)
            Else
                Return GetSqlParameter(TableColName.finish_n, SqlString.Null, TableDataType.finish_n)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [bgt_y](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.bgt_y, parValue, TableDataType.bgt_y)
            Else
                Return GetSqlParameter(TableColName.bgt_y, SqlString.Null, TableDataType.bgt_y)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [bgt_n](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.bgt_n, parValue, TableDataType.bgt_n)
            Else
                Return GetSqlParameter(TableColName.bgt_n, SqlString.Null, TableDataType.bgt_n)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [unfinishmemo](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Long free text goes through the same empty-to-null rule, and no length is given
                ' here.
                Return GetSqlParameter(TableColName.unfinishmemo, parValue, TableDataType.unfinishmemo)
            Else
                Return GetSqlParameter(TableColName.unfinishmemo, SqlString.Null, TableDataType.unfinishmemo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [ReturnMoney](ByVal parValue As Double) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' As with the other money columns, a returned amount of 0 is sent as null rather
                ' than as 0.
                Return GetSqlParameter(TableColName.ReturnMoney, parValue, TableDataType.ReturnMoney)
            Else
                Return GetSqlParameter(TableColName.ReturnMoney, SqlString.Null, TableDataType.ReturnMoney)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [markdate](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            ' Dates arrive as String, so no parsing or format check happens here, and an empty
            ' date becomes null like any other text.
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.markdate, parValue, TableDataType.markdate)
            Else
                Return GetSqlParameter(TableColName.markdate, SqlString.Null, TableDataType.markdate)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [check_y](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.check_y, parValue, TableDataType.check_y)
            Else
                Return GetSqlParameter(TableColName.check_y, SqlString.Null, TableDataType.check_y)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [check_n](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.check_n, parValue, TableDataType.check_n)
            Else
                Return GetSqlParameter(TableColName.check_n, SqlString.Null, TableDataType.check_n)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [memo1](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' memo1 is independent of acmMemo and unfinishmemo; each is built from its own
                ' argument.
                Return GetSqlParameter(TableColName.memo1, parValue, TableDataType.memo1)
            Else
                Return GetSqlParameter(TableColName.memo1, SqlString.Null, TableDataType.memo1)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [subsidykind](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' The kind is plain text here, and no list of allowed values is checked before the
                ' parameter is built.
                Return GetSqlParameter(TableColName.subsidykind, parValue, TableDataType.subsidykind)
            Else
                Return GetSqlParameter(TableColName.subsidykind, SqlString.Null, TableDataType.subsidykind)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [CreateDTime](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Timestamps are strings too: whatever text the caller formats is handed to
                ' GetSqlParameter unchanged when it is non-empty.
                Return GetSqlParameter(TableColName.CreateDTime, parValue, TableDataType.CreateDTime)
            Else
                Return GetSqlParameter(TableColName.CreateDTime, SqlString.Null, TableDataType.CreateDTime)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [CreateUser](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' The Create and Modify properties only wrap what the caller passes; this class
                ' does not fill in a time or a user itself.
                Return GetSqlParameter(TableColName.CreateUser, parValue, TableDataType.CreateUser)
            Else
                Return GetSqlParameter(TableColName.CreateUser, SqlString.Null, TableDataType.CreateUser)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [ModifyDTime](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ModifyDTime, parValue, TableDataType.ModifyDTime)
            Else
                Return GetSqlParameter(TableColName.ModifyDTime, SqlString.Null, TableDataType.ModifyDTime)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [ModifyUser](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.ModifyUser, parValue, TableDataType.ModifyUser)
            Else
                Return GetSqlParameter(TableColName.ModifyUser, SqlString.Null, TableDataType.ModifyUser)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [PassFlag](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' PassFlag, PassDate, PassDTime and PassUser are built separately, and nothing
                ' links a flag value to the date or user fields.
                Return GetSqlParameter(TableColName.PassFlag, parValue, TableDataType.PassFlag)
            Else
                Return GetSqlParameter(TableColName.PassFlag, SqlString.Null, TableDataType.PassFlag)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [PassDate](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.PassDate, parValue, TableDataType.PassDate)
            Else
                Return GetSqlParameter(TableColName.PassDate, SqlString.Null, TableDataType.PassDate)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [PassDTime](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.PassDTime, parValue, TableDataType.PassDTime)
            Else
                Return GetSqlParameter(TableColName.PassDTime, SqlString.Null, TableDataType.PassDTime)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [PassUser](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return GetSqlParameter(TableColName.PassUser, parValue, TableDataType.PassUser)
            Else
                Return GetSqlParameter(TableColName.PassUser, SqlString.Null, TableDataType.PassUser)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [attachFilesCode](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Any non-empty code text is passed through, and an empty code is stored as null.
                Return GetSqlParameter(TableColName.attachFilesCode, parValue, TableDataType.attachFilesCode)
            Else
                Return GetSqlParameter(TableColName.attachFilesCode, SqlString.Null, TableDataType.attachFilesCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property [AutoSaveFlag](ByVal parValue As String) As Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Adding a column means adding a property here, a name in TableColName and a type
                ' in TableDataType, because each getter reads from both of those classes.
                Return GetSqlParameter(TableColName.AutoSaveFlag, parValue, TableDataType.AutoSaveFlag)
            Else
                Return GetSqlParameter(TableColName.AutoSaveFlag, SqlString.Null, TableDataType.AutoSaveFlag)
            End If
        End Get
    End Property

End Class
End Namespace
