' Holds the column names, SQL data types and SqlParameter builders for the codLocalAuditName
' table, so data code can refer to columns through properties instead of literal strings.
' TableColName and TablePKColName give the column names, and TableDataType gives each column's
' SqlDbType. TableDBParameter combines a name, a value and that type through
' DBSQLTool.GetSqlParameter. TablePKColNameOld supplies a separate name for the previous key
' value, so one command can carry both the new laCode and the old value it matches on.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools
Imports MyDataTableTool
Namespace DataModule.codLocalAuditName
''' <summary>
''' Table 表單的舊主機代碼欄位名稱
''' </summary>
''' <remarks></remarks>
Public Class TablePKColNameOld
    ''' <summary>
    ''' Name for the key's previous value, kept distinct from laCode so both values can be bound in
    ''' one command.
    ''' </summary>
    Public Shared ReadOnly Property OldlaCode() As String
        Get
            Return "OldlaCode"
        End Get
    End Property
End Class
''' <summary>
''' Table 表單的流水編號欄位
''' </summary>
''' <remarks></remarks>
Public Class TableIdentityColName
End Class
''' <summary>
'''Table 表單的 PRIMARY KEY 名稱集合物件。
''' </summary>
''' <remarks></remarks>
Public Class TablePKColName
    ''' <summary>
    ''' laCode is the only key column listed here, and it also appears in TableColName.
    ''' </summary>
    Public Shared ReadOnly Property laCode() As String
        Get
            Return "laCode"
        End Get
    End Property
End Class
''' <summary>
''' Table 表單的欄位名稱集合物件。
''' </summary>
''' <remarks></remarks>
Public Class TableColName
    ''' <summary>
    ''' Each property returns its own name as the column name. Renaming a column means changing this
    ''' string and also the matching TableDataType and TableDBParameter members.
    ''' </summary>
    Public Shared ReadOnly Property laCode() As String
        Get
            Return "laCode"
        End Get
    End Property
    Public Shared ReadOnly Property laName() As String
        Get
            Return "laName"
        End Get
    End Property
    Public Shared ReadOnly Property laCreateDate() As String
        Get
            Return "laCreateDate"
        End Get
    End Property
    Public Shared ReadOnly Property laStopFlag() As String
        Get
            Return "laStopFlag"
        End Get
    End Property
    Public Shared ReadOnly Property laSoptDate() As String
        Get
            Return "laSoptDate"
        End Get
    End Property
    Public Shared ReadOnly Property laMemo() As String
        Get
            Return "laMemo"
        End Get
    End Property
    Public Shared ReadOnly Property laDesc() As String
        Get
            Return "laDesc"
        End Get
    End Property
End Class
''' <summary>
''' Table 各欄位的 SQL PARAMETER 集合類別
''' </summary>
''' <remarks></remarks>
Public Class TableDBParameter
    ''' <summary>
    ''' Uses laCode's data type, because the old value belongs to the same key column.
    ''' </summary>
    Public Shared ReadOnly Property OldlaCode(ByVal parValue As String) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldlaCode, parValue, TableDataType.laCode)
        End Get
    End Property
    ''' <summary>
    ''' The key parameters pass the value through unchanged and do not turn empty input into
    ''' database NULL, unlike the other columns below.
    ''' </summary>
    Public Shared ReadOnly Property laCode(ByVal parValue As String) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.laCode, parValue, TableDataType.laCode)
        End Get
    End Property
    Public Shared ReadOnly Property laName(ByVal parValue As String) As SqlParameter
        Get
            ' In Visual Basic, a string compared with <> Nothing gives False for both Nothing and
            ' "", so both are sent as SqlString.Null. For example, laName "" becomes NULL, while
            ' "A" stays "A".
            If (parValue <> Nothing) Then _
                Return DBSQLTool.GetSqlParameter(TableColName.laName, parValue, TableDataType.laName)
            Return DBSQLTool.GetSqlParameter(TableColName.laName, SqlString.Null, TableDataType.laName)
        End Get
    End Property
    Public Shared ReadOnly Property laCreateDate(ByVal parValue As String) As SqlParameter
        Get
            ' The date arrives as text while the type passed is DateTime. Nothing or empty input
            ' becomes NULL, as it does for the other optional columns.
            If (parValue <> Nothing) Then _
                Return DBSQLTool.GetSqlParameter(TableColName.laCreateDate, parValue, TableDataType.laCreateDate)
            Return DBSQLTool.GetSqlParameter(TableColName.laCreateDate, SqlString.Null, TableDataType.laCreateDate)
        End Get
    End Property
    Public Shared ReadOnly Property laStopFlag(ByVal parValue As String) As SqlParameter
        Get
            If (parValue <> Nothing) Then _
                Return DBSQLTool.GetSqlParameter(TableColName.laStopFlag, parValue, TableDataType.laStopFlag)
            Return DBSQLTool.GetSqlParameter(TableColName.laStopFlag, SqlString.Null, TableDataType.laStopFlag)
        End Get
    End Property
    Public Shared ReadOnly Property laSoptDate(ByVal parValue As String) As SqlParameter
        Get
            If (parValue <> Nothing) Then _
                Return DBSQLTool.GetSqlParameter(TableColName.laSoptDate, parValue, TableDataType.laSoptDate)
            Return DBSQLTool.GetSqlParameter(TableColName.laSoptDate, SqlString.Null, TableDataType.laSoptDate)
        End Get
    End Property
    Public Shared ReadOnly Property laMemo(ByVal parValue As String) As SqlParameter
        Get
            If (parValue <> Nothing) Then _
                Return DBSQLTool.GetSqlParameter(TableColName.laMemo, parValue, TableDataType.laMemo)
            Return DBSQLTool.GetSqlParameter(TableColName.laMemo, SqlString.Null, TableDataType.laMemo)
        End Get
    End Property
    Public Shared ReadOnly Property laDesc(ByVal parValue As String) As SqlParameter
        Get
            If (parValue <> Nothing) Then _
                Return DBSQLTool.GetSqlParameter(TableColName.laDesc, parValue, TableDataType.laDesc)
            Return DBSQLTool.GetSqlParameter(TableColName.laDesc, SqlString.Null, TableDataType.laDesc)
        End Get
    End Property
End Class
''' <summary>
''' Table 各欄位的資料形態集合類別
''' </summary>
''' <remarks></remarks>
Public Class TableDataType
    ''' <summary>
    ''' These are the types TableDBParameter passes for each column. The code and stop flag are
    ''' VarChar, the name, memo and description are NVarChar, and the two dates are DateTime.
    ''' </summary>
    Public Shared ReadOnly Property laCode() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property laName() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property laCreateDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property laStopFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property laSoptDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property laMemo() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property laDesc() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
End Class
End Namespace
