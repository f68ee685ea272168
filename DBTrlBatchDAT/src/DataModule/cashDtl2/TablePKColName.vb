' Supplies fixed column-name strings and SQL type codes for the columns grouped under this
' namespace, and combines them into SqlParameter objects. Each TableDBParameter property takes a
' value and picks its name from TableColName or TablePKColNameOld. It picks its SqlDbType from
' TableDataType and hands all three to MyDBTools.DBSQLTool.GetSqlParameter. The Old-prefixed names
' differ from the plain key names, so one command can hold a row's prior key values alongside its
' current ones. Optional columns turn a zero or empty input into a typed SQL null before the
' parameter is built.
Namespace DataModule.cashDtl2
''' <summary>
'''dtl2主键(旧)
''' </summary>
''' <remarks></remarks>
Public Class TablePKColNameOld

#Region "公有 属性定义"
    ''' <summary>
    ''' Each getter returns its key name with an Old prefix. TableDBParameter uses these strings as
    ''' parameter names, so a prior key value does not share a name with the csmYear, csmNo or csdNo
    ''' parameter in the same command.
    ''' </summary>
    Public Shared ReadOnly Property OldcsmYear As String
        Get
           Return "OldcsmYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldcsmNo As String
        Get
           Return "OldcsmNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldcsdNo As String
        Get
           Return "OldcsdNo"
        End Get
    End Property
#End Region

End Class
''' <summary>
''' Returns the same three strings as TablePKColName and the key entries of TableColName, so
''' renaming a key column means changing it in all three classes to keep them in step.
''' </summary>
Public Class TableIdentityColName

#Region "公有 属性定义"
    Public Shared ReadOnly Property csmYear As String
        Get
           Return "csmYear"
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As String
        Get
           Return "csmNo"
        End Get
    End Property
    Public Shared ReadOnly Property csdNo As String
        Get
           Return "csdNo"
        End Get
    End Property
#End Region


End Class
''' <summary>
'''dtl2主键
''' </summary>
''' <remarks></remarks>
Public Class TablePKColName

#Region "公有 属性定义"
    Public Shared ReadOnly Property csmYear As String
        Get
           Return "csmYear"
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As String
        Get
           Return "csmNo"
        End Get
    End Property
    Public Shared ReadOnly Property csdNo As String
        Get
           Return "csdNo"
        End Get
    End Property
#End Region

End Class
''' <summary>
''' Every string here becomes the name argument TableDBParameter passes to GetSqlParameter, and each
''' entry pairs with the same-named entry in TableDataType.
''' </summary>
Public Class TableColName

#Region "公有 属性定义"
    Public Shared ReadOnly Property csmYear As String
        Get
           Return "csmYear"
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As String
        Get
           Return "csmNo"
        End Get
    End Property
    Public Shared ReadOnly Property csdNo As String
        Get
           Return "csdNo"
        End Get
    End Property
    ''' <summary>
    ''' The columns from csmOrderFlag down to csdMoney are the non-key columns; each of them gets
    ''' null substitution in TableDBParameter, while the three key columns do not.
    ''' </summary>
    Public Shared ReadOnly Property csmOrderFlag As String
        Get
           Return "csmOrderFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmPassFlag As String
        Get
           Return "csmPassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassFlag As String
        Get
           Return "csmUnitPassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmRejectCause As String
        Get
           Return "csmRejectCause"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitRejectCause As String
        Get
           Return "csmUnitRejectCause"
        End Get
    End Property
    Public Shared ReadOnly Property csmRejectFlag As String
        Get
           Return "csmRejectFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitRejectFlag As String
        Get
           Return "csmUnitRejectFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmSourKeys As String
        Get
           Return "csmSourKeys"
        End Get
    End Property
    Public Shared ReadOnly Property csdMoney As String
        Get
           Return "csdMoney"
        End Get
    End Property
#End Region

End Class
''' <summary>
''' These parameterised read-only properties act as factory calls: each read, such as
''' TableDBParameter.csmNo(5), calls GetSqlParameter again with the value supplied.
''' </summary>
Public Class TableDBParameter

#Region "公有 Sql参数定义"


    ''' <summary>
    ''' Typed SmallInt like csmYear, so the Integer passed in has to fit -32768 to 32767 even though
    ''' the signature accepts a wider range.
    ''' </summary>
    Public Shared ReadOnly Property OldcsmYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldcsmYear, parValue, TableDataType.csmYear)
        End Get
    End Property

    ''' <summary>
    ''' Key parameters take the value as it is, with no null mapping, so 0 is sent as 0, unlike
    ''' csmOrderFlag below.
    ''' </summary>
    Public Shared ReadOnly Property csmYear(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmYear, parValue, TableDataType.csmYear)
        End Get
    End Property

    Public Shared ReadOnly Property OldcsmNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldcsmNo, parValue, TableDataType.csmNo)
        End Get
    End Property

    Public Shared ReadOnly Property csmNo(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmNo, parValue, TableDataType.csmNo)
        End Get
    End Property

    ''' <summary>
    ''' csdNo takes a string typed NChar, and no null substitution happens here, so Nothing or ""
    ''' reaches GetSqlParameter unchanged.
    ''' </summary>
    Public Shared ReadOnly Property OldcsdNo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldcsdNo, parValue, TableDataType.csdNo)
        End Get
    End Property

    Public Shared ReadOnly Property csdNo(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csdNo, parValue, TableDataType.csdNo)
        End Get
    End Property

    Public Shared ReadOnly Property csmOrderFlag(ByVal parValue As Integer) As System.Data.SqlClient.SqlParameter
        Get
            ' Zero stands for no value: csmOrderFlag(3) sends 3, but csmOrderFlag(0) sends
            ' SqlInt16.Null, so a stored 0 can't be written through this property.
            If parValue <> 0 Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmOrderFlag, parValue, TableDataType.csmOrderFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmOrderFlag, System.Data.SqlTypes.SqlInt16.Null, TableDataType.csmOrderFlag)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmPassFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            ' In Visual Basic, comparing a String with Nothing treats Nothing as an empty string,
            ' so both Nothing and "" take the Else branch and become SqlString.Null, while "1" is
            ' passed through; the flag, cause and key-list properties below follow the same rule.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassFlag, parValue, TableDataType.csmPassFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmPassFlag)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitPassFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassFlag, parValue, TableDataType.csmUnitPassFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitPassFlag)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmRejectCause(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmRejectCause, parValue, TableDataType.csmRejectCause)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmRejectCause, System.Data.SqlTypes.SqlString.Null, TableDataType.csmRejectCause)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitRejectCause(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitRejectCause, parValue, TableDataType.csmUnitRejectCause)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitRejectCause, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitRejectCause)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmRejectFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmRejectFlag, parValue, TableDataType.csmRejectFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmRejectFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmRejectFlag)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitRejectFlag(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitRejectFlag, parValue, TableDataType.csmUnitRejectFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitRejectFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitRejectFlag)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csmSourKeys(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmSourKeys, parValue, TableDataType.csmSourKeys)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmSourKeys, System.Data.SqlTypes.SqlString.Null, TableDataType.csmSourKeys)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property csdMoney(ByVal parValue As String) As System.Data.SqlClient.SqlParameter
        Get
            ' The amount arrives as a String but is given the Money type; "" or Nothing becomes
            ' SqlMoney.Null, while any other text, such as "12.50", is passed on as that string.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csdMoney, parValue, TableDataType.csdMoney)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csdMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.csdMoney)
            End If
        End Get
    End Property

#End Region

End Class
''' <summary>
''' TableDBParameter reads these type codes together with the names in TableColName, so a column's
''' name and type have to be changed together when either changes.
''' </summary>
Public Class TableDataType

#Region "共有 数据类型定义"
    ''' <summary>
    ''' csmYear, csmNo and csmOrderFlag all map to SmallInt, with the range -32768 to 32767.
    ''' </summary>
    Public Shared ReadOnly Property csmYear As System.Data.SqlDbType
        Get
           Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As System.Data.SqlDbType
        Get
           Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property csdNo As System.Data.SqlDbType
        Get
           ' NChar is fixed-length Unicode; SQL Server pads shorter stored values with trailing
           ' spaces, so csdNo values read back may carry them.
           Return SqlDbType.NChar
        End Get
    End Property
    Public Shared ReadOnly Property csmOrderFlag As System.Data.SqlDbType
        Get
           Return SqlDbType.SmallInt
        End Get
    End Property
    Public Shared ReadOnly Property csmPassFlag As System.Data.SqlDbType
        Get
           ' The flag and key-list columns are non-Unicode VarChar, while the two reject-cause
           ' columns below are NVarChar and keep Unicode text.
           Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassFlag As System.Data.SqlDbType
        Get
           Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property csmRejectCause As System.Data.SqlDbType
        Get
           Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitRejectCause As System.Data.SqlDbType
        Get
           Return SqlDbType.NVarChar
        End Get
    End Property
    Public Shared ReadOnly Property csmRejectFlag As System.Data.SqlDbType
        Get
           Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitRejectFlag As System.Data.SqlDbType
        Get
           Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property csmSourKeys As System.Data.SqlDbType
        Get
           Return SqlDbType.VarChar
        End Get
    End Property
    Public Shared ReadOnly Property csdMoney As System.Data.SqlDbType
        Get
           ' SQL Server money keeps four decimal places, so an amount such as 12.34567 is rounded
           ' to 12.3457.
           Return SqlDbType.Money
        End Get
    End Property
#End Region

End Class
End Namespace
