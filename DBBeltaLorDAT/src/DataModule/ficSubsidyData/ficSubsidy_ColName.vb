' Defines the subsidy table's names as shared read-only strings in four classes: the old-key
' parameter names, the identity columns, the primary-key columns and the full column list.
' TableDBParameter reads TablePKColNameOld and TableColName to name its parameters.
' TableIdentityColName and TablePKColName both list prjYear and prjCaseNo. Every getter returns
' text equal to its property name and keeps no state.
Imports MyDBTools.DBSQLTool

Namespace DataModule.ficSubsidyData
''' <summary>
''' The Old prefix gives the previous key values parameter names distinct from prjYear and
''' prjCaseNo, so a single command can carry both the old key and the new key.
''' </summary>
Public Class TablePKColNameOld

    '表格PKcolumnName 定義
    Public Shared ReadOnly Property [OldprjYear]() As String
        Get
            ' This text keeps the Old prefix and is not one of the names in TableColName.
            Return "OldprjYear"
        End Get
    End Property
    Public Shared ReadOnly Property [OldprjCaseNo]() As String
        Get
            Return "OldprjCaseNo"
        End Get
    End Property
End Class
''' <summary>
''' Lists the same two columns as TablePKColName; each class repeats the literal instead of
''' referring to TableColName, so a rename has to be made in all three classes.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property prjYear() As String
        Get
            Return "prjYear"
        End Get
    End Property
    Public Shared ReadOnly Property prjCaseNo() As String
        Get
            Return "prjCaseNo"
        End Get
    End Property
End Class
''' <summary>
''' Names the two key columns, prjYear and prjCaseNo, as plain strings, just as TableIdentityColName
''' does.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property prjYear() As String
        Get
            Return "prjYear"
        End Get
    End Property
    Public Shared ReadOnly Property prjCaseNo() As String
        Get
            Return "prjCaseNo"
        End Get
    End Property
End Class
''' <summary>
''' This is the full list of 32 columns, and each one has a parameter property of the same name in
''' TableDBParameter, which passes it as the first argument to GetSqlParameter.
''' </summary>
Public Class TableColName
    '表格columnName定義
    Public Shared ReadOnly Property [prjYear]() As String
        Get
            Return "prjYear"
        End Get
    End Property

    Public Shared ReadOnly Property [prjCaseNo]() As String
        Get
            Return "prjCaseNo"
        End Get
    End Property
    Public Shared ReadOnly Property [prjCaseNum]() As String
        Get
            Return "prjCaseNum"
        End Get
    End Property
    Public Shared ReadOnly Property [OulName]() As String
        Get
            Return "OulName"
        End Get
    End Property
    Public Shared ReadOnly Property [acmMemo]() As String
        Get
            Return "acmMemo"
        End Get
    End Property
    Public Shared ReadOnly Property [PlanName]() As String
        Get
            Return "PlanName"
        End Get
    End Property
    Public Shared ReadOnly Property [subsidy_y]() As String
        Get
            Return "subsidy_y"
        End Get
    End Property
    Public Shared ReadOnly Property [subsidy_n]() As String
        Get
            Return "subsidy_n"
        End Get
    End Property
    Public Shared ReadOnly Property [PayMoney]() As String
        Get
            ' This is only a name; the Double type of the money values is set in
            ' TableDBParameter's signatures, not here.
            Return "PayMoney"
        End Get
    End Property
    Public Shared ReadOnly Property [KeepMoney]() As String
        Get
            Return "KeepMoney"
        End Get
    End Property
    Public Shared ReadOnly Property [TotalMoney]() As String
        Get
            Return "TotalMoney"
        End Get
    End Property
    Public Shared ReadOnly Property [finish_y]() As String
        Get
            Return "finish_y"
        End Get
    End Property
    Public Shared ReadOnly Property [finish_n]() As String
        Get
            Return "finish_n"
        End Get
    End Property
    Public Shared ReadOnly Property [bgt_y]() As String
        Get
            Return "bgt_y"
        End Get
    End Property
    Public Shared ReadOnly Property [bgt_n]() As String
        Get
            Return "bgt_n"
        End Get
    End Property
    Public Shared ReadOnly Property [unfinishmemo]() As String
        Get
            Return "unfinishmemo"
        End Get
    End Property
    Public Shared ReadOnly Property [ReturnMoney]() As String
        Get
            Return "ReturnMoney"
        End Get
    End Property
    Public Shared ReadOnly Property [markdate]() As String
        Get
            Return "markdate"
        End Get
    End Property
    Public Shared ReadOnly Property [check_y]() As String
        Get
            Return "check_y"
        End Get
    End Property
    Public Shared ReadOnly Property [check_n]() As String
        Get
            Return "check_n"
        End Get
    End Property
    Public Shared ReadOnly Property [memo1]() As String
        Get
            Return "memo1"
        End Get
    End Property
    Public Shared ReadOnly Property [subsidykind]() As String
        Get
            Return "subsidykind"
        End Get
    End Property
    Public Shared ReadOnly Property [CreateDTime]() As String
        Get
            ' The name says nothing about format, which the caller supplies as a String when
            ' building the parameter.
            Return "CreateDTime"
        End Get
    End Property
    Public Shared ReadOnly Property [CreateUser]() As String
        Get
            Return "CreateUser"
        End Get
    End Property
    Public Shared ReadOnly Property [ModifyDTime]() As String
        Get
            Return "ModifyDTime"
        End Get
    End Property
    Public Shared ReadOnly Property [ModifyUser]() As String
        Get
            Return "ModifyUser"
        End Get
    End Property
    Public Shared ReadOnly Property [PassFlag]() As String
        Get
            Return "PassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property [PassDate]() As String
        Get
            Return "PassDate"
        End Get
    End Property
    Public Shared ReadOnly Property [PassDTime]() As String
        Get
            Return "PassDTime"
        End Get
    End Property
    Public Shared ReadOnly Property [PassUser]() As String
        Get
            Return "PassUser"
        End Get
    End Property
    Public Shared ReadOnly Property [attachFilesCode]() As String
        Get
            Return "attachFilesCode"
        End Get
    End Property
    Public Shared ReadOnly Property [AutoSaveFlag]() As String
        Get
            ' This is the last entry. A new column needs a name here as well as a matching
            ' property in TableDBParameter.
            Return "AutoSaveFlag"
        End Get
    End Property
End Class
End Namespace
