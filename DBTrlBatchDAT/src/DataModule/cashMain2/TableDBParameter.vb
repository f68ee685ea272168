' Builds a SqlParameter for each column of the cshMain region: each shared read-only property
' takes the value to bind and hands MyDBTools.DBSQLTool.GetSqlParameter three things, a column
' name from TableColName or TablePKColNameOld, the value, and the SqlDbType from TableDataType.
' The class has no fields, so callers can fetch parameters in any order and combine them in one
' command. Key properties pass their value straight through. Every non-key property maps a
' "nothing" input to the matching SqlTypes null: Nothing or empty text for strings, and zero for
' Integer and Double.
Imports DB.TrlBatch.DAT.DataModule.cashMain2
Namespace DataModule.cashMain2

''' <summary>
''' Only shared read-only properties with an argument appear here, so each call goes back to
''' GetSqlParameter and nothing is cached in this class.
''' </summary>
Public Class TableDBParameter

#Region "cshMain Parameter  "

    '== PK :Old ===================================================================
    Public Shared ReadOnly Property OldcsmYear(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Draws its name from TablePKColNameOld rather than TableColName while sharing
            ' TableDataType.csmYear with csmYear, so only the name tells the two parameters apart;
            ' the value is passed unchanged, so 0 binds as 0, not NULL.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldcsmYear, parValue, TableDataType.csmYear)
        End Get
    End Property
    Public Shared ReadOnly Property csmYear(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Takes an Integer, but the type it is paired with is SmallInt, which only holds
            ' −32768 to 32767.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmYear, parValue, TableDataType.csmYear)
        End Get
    End Property
    Public Shared ReadOnly Property OldcsmNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Key builder for the previous number; like the other key builders it has no null
            ' branch, so OldcsmNo(0) binds 0.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldcsmNo, parValue, TableDataType.csmNo)
        End Get
    End Property
    Public Shared ReadOnly Property csmNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Both this and OldcsmNo read TableDataType.csmNo, so changing that one property
            ' retypes both parameters.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmNo, parValue, TableDataType.csmNo)
        End Get
    End Property
    '== end PK=======================================================


    '== 非PK 欄位 ===================================================================

    Public Shared ReadOnly Property csmSDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' In VB a String compared with Nothing treats Nothing as empty text, so both Nothing
            ' and "" take the else branch; any other text, even a single space, is passed as
            ' given.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmSDate, parValue, TableDataType.csmSDate)
            Else
                ' SqlString.Null lets the parameter stand for a database NULL while keeping the
                ' DateTime type from TableDataType.csmSDate; every String builder below repeats
                ' this pattern.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmSDate, System.Data.SqlTypes.SqlString.Null, TableDataType.csmSDate)
            End If

        End Get
    End Property
    Public Shared ReadOnly Property csmEDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            ' The value stays a String here; pairing it with DateTime is left to GetSqlParameter,
            ' so no date parsing happens in this class.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmEDate, parValue, TableDataType.csmEDate)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmEDate, System.Data.SqlTypes.SqlString.Null, TableDataType.csmEDate)
            End If

        End Get
    End Property
    Public Shared ReadOnly Property csmMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            ' csmMemo is paired with NVarChar, so non-empty memo text may carry Unicode
            ' characters; an empty memo becomes NULL rather than an empty string.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmMemo, parValue, TableDataType.csmMemo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.csmMemo)
            End If


        End Get
    End Property

    Public Shared ReadOnly Property csmCnt(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get

            ' For an Integer, Nothing is 0, so this test is really parValue <> 0: csmCnt(0) binds
            ' SqlInt16.Null, while csmCnt(3) or csmCnt(-1) binds the number.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmCnt, (parValue), TableDataType.csmCnt)
            Else
                ' SqlInt16.Null is used because TableDataType.csmCnt is SmallInt, a 16-bit
                ' integer.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmCnt, System.Data.SqlTypes.SqlInt16.Null, TableDataType.csmCnt)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmMoney(ByVal parValue As Double) As SqlClient.SqlParameter
        Get

            ' For a Double, Nothing is 0.0: csmMoney(0) binds SqlMoney.Null, while csmMoney(12.5)
            ' or csmMoney(-3) binds the amount.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmMoney, (parValue), TableDataType.csmMoney)
            Else
                ' SqlMoney.Null matches the Money type that TableDataType.csmMoney returns.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.csmMoney)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmInFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            ' csmInFlag is paired with VarChar, not NVarChar, so its text is sent as non-Unicode;
            ' an empty flag is sent as NULL.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmInFlag, parValue, TableDataType.csmInFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmInFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmInFlag)
            End If

        End Get
    End Property
    Public Shared ReadOnly Property csmInDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' Same text-to-DateTime pairing as csmSDate; empty text here also means NULL.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmInDate, parValue, TableDataType.csmInDate)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmInDate, System.Data.SqlTypes.SqlString.Null, TableDataType.csmInDate)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmInMoney(ByVal parValue As Double) As SqlClient.SqlParameter
        Get

            ' Same zero-to-NULL rule as csmMoney: csmInMoney(0) sends SqlMoney.Null, and any
            ' nonzero amount is sent as given.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmInMoney, (parValue), TableDataType.csmInMoney)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmInMoney, System.Data.SqlTypes.SqlMoney.Null, TableDataType.csmInMoney)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property CreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' CreateDTime and ModifyDTime follow the String-to-DateTime pattern; a caller
                ' passing Nothing gets NULL, since no timestamp is filled in here.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateDTime, parValue, TableDataType.CreateDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.CreateDTime)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property CreateUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' CreateUser and ModifyUser are NVarChar, unlike the VarChar flags and codes, so
                ' user names with non-ASCII characters are kept.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateUser, parValue, TableDataType.CreateUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.CreateUser, System.Data.SqlTypes.SqlString.Null, TableDataType.CreateUser)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property ModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyDTime, parValue, TableDataType.ModifyDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.ModifyDTime)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property ModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyUser, parValue, TableDataType.ModifyUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.ModifyUser, System.Data.SqlTypes.SqlString.Null, TableDataType.ModifyUser)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property acvTranID(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' acvTranID, acvTranBNo, acvExchNo and acpGroupNo are all VarChar in
                ' TableDataType; each still maps empty text to NULL.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranID, parValue, TableDataType.acvTranID)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranID, System.Data.SqlTypes.SqlString.Null, TableDataType.acvTranID)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property acvTranBNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranBNo, parValue, TableDataType.acvTranBNo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranBNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acvTranBNo)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property acvTranDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' acvTranDTime pairs a String with DateTime, while acvTranUser just below is
                ' NVarChar.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranDTime, parValue, TableDataType.acvTranDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.acvTranDTime)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property acvTranUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranUser, parValue, TableDataType.acvTranUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvTranUser, System.Data.SqlTypes.SqlString.Null, TableDataType.acvTranUser)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property acvExchNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvExchNo, parValue, TableDataType.acvExchNo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acvExchNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acvExchNo)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property acpGroupNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acpGroupNo, parValue, TableDataType.acpGroupNo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.acpGroupNo, System.Data.SqlTypes.SqlString.Null, TableDataType.acpGroupNo)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmBatchNo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' csmBatchNo and csmKind are VarChar; the null test checks the raw string, so
                ' leading or trailing spaces are passed through untrimmed.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmBatchNo, parValue, TableDataType.csmBatchNo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmBatchNo, System.Data.SqlTypes.SqlString.Null, TableDataType.csmBatchNo)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmKind(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmKind, parValue, TableDataType.csmKind)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmKind, System.Data.SqlTypes.SqlString.Null, TableDataType.csmKind)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmPassDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' The pass builders (date, time, flag, memo, user) mirror the unit-pass builders
                ' further down column for column, with matching types in TableDataType.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassDate, parValue, TableDataType.csmPassDate)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.csmPassDate)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmPassDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassDTime, parValue, TableDataType.csmPassDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.csmPassDTime)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmPassFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' csmPassFlag is VarChar while csmPassMemo and csmPassUser are NVarChar; all three
                ' turn empty text into NULL.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassFlag, parValue, TableDataType.csmPassFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmPassFlag)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmPassMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassMemo, parValue, TableDataType.csmPassMemo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.csmPassMemo)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmPassUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassUser, parValue, TableDataType.csmPassUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmPassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.csmPassUser)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassDate(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                ' The unit-pass builders repeat the pass builders under their own column names, so
                ' a change to one group's null handling does not carry over to the other.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassDate, parValue, TableDataType.csmUnitPassDate)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassDate, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitPassDate)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassDTime, parValue, TableDataType.csmUnitPassDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitPassDTime)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassFlag(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassFlag, parValue, TableDataType.csmUnitPassFlag)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassFlag, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitPassFlag)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassMemo(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassMemo, parValue, TableDataType.csmUnitPassMemo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassMemo, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitPassMemo)
            End If


        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get

            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassUser, parValue, TableDataType.csmUnitPassUser)
            Else
                ' Last builder; a new column needs a property here, a member in TableColName and a
                ' type in TableDataType, since each builder reads both.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.csmUnitPassUser, System.Data.SqlTypes.SqlString.Null, TableDataType.csmUnitPassUser)
            End If


        End Get
    End Property
    '=== end 非PK 欄位===================================================================

#End Region


End Class
End Namespace
