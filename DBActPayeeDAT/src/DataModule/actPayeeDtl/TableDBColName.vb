' Gives each column of one database table a fixed name string and turns a value for each column
' into a SqlParameter. The name classes hold only constant strings. TableDBParameter reads those
' strings for the parameter name, pairs each with the TableDataType member of the same name, and
' hands both, with the value, to DBSQLTool.GetSqlParameter. The three key columns also have
' Old-prefixed names, so one command can carry a key's earlier and current values as two
' separately named parameters. Non-key properties send a typed SQL NULL instead of the value when
' the input equals its type's default.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports MyDBTools

Namespace DataModule.actPayeeDtl

''' <summary>
''' Key column names with an Old prefix. In this file they serve only as parameter names:
''' TableDBParameter's OldaceYear, OldaceNo and OldacdNo use them but take the data type of the
''' unprefixed column.
''' </summary>
Public Class TablePKColNameOld
    Public Shared ReadOnly Property OldaceYear() As String
        Get
            ' Example: TableDBParameter.OldaceYear(7) gives a parameter named OldaceYear that
            ' carries 7 and uses TableDataType.aceYear as its type.
            Return "OldaceYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldaceNo() As String
        Get
            Return "OldaceNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacdNo() As String
        Get
            Return "OldacdNo"
        End Get
    End Property
End Class

''' <summary>
''' Returns the same three strings as TablePKColName and the first three entries of TableColName, so
''' renaming one of these columns means changing all three classes alike.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property aceYear() As String
        Get
            Return "aceYear"
        End Get
    End Property
    Public Shared ReadOnly Property aceNo() As String
        Get
            Return "aceNo"
        End Get
    End Property
    Public Shared ReadOnly Property acdNo() As String
        Get
            Return "acdNo"
        End Get
    End Property
End Class

''' <summary>
''' Key column names, matching TablePKColNameOld entry for entry once the Old prefix is dropped.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property aceYear() As String
        Get
            Return "aceYear"
        End Get
    End Property
    Public Shared ReadOnly Property aceNo() As String
        Get
            Return "aceNo"
        End Get
    End Property
    Public Shared ReadOnly Property acdNo() As String
        Get
            Return "acdNo"
        End Get
    End Property
End Class

''' <summary>
''' Column names used by TableDBParameter's unprefixed properties. Each property returns its own
''' name as text, so parameter name and column name stay identical, and editing a string here
''' renames the parameter too.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property aceYear() As String
        Get
            Return "aceYear"
        End Get
    End Property
    Public Shared ReadOnly Property aceNo() As String
        Get
            Return "aceNo"
        End Get
    End Property
    Public Shared ReadOnly Property acdNo() As String
        Get
            Return "acdNo"
        End Get
    End Property
    ''' <summary>
    ''' The acn-prefixed names from here on are the non-key columns; their TableDBParameter
    ''' properties all apply a default-to-NULL test, unlike the key columns above.
    ''' </summary>
    Public Shared ReadOnly Property acnDepositor() As String
        Get
            Return "acnDepositor"
        End Get
    End Property
    Public Shared ReadOnly Property acnDepositorNo() As String
        Get
            Return "acnDepositorNo"
        End Get
    End Property
    Public Shared ReadOnly Property acnBankName() As String
        Get
            Return "acnBankName"
        End Get
    End Property
    Public Shared ReadOnly Property acnBankCode() As String
        Get
            Return "acnBankCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnBranchCode() As String
        Get
            Return "acnBranchCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayName() As String
        Get
            Return "acnPayName"
        End Get
    End Property
    ''' <summary>
    ''' acnMoney, acnTransferMoney, acnPayFeeMoney and acnPayTaxMoney are the columns whose
    ''' parameters take a Double and send SqlMoney.Null when given 0.
    ''' </summary>
    Public Shared ReadOnly Property acnMoney() As String
        Get
            Return "acnMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acnTransferMoney() As String
        Get
            Return "acnTransferMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayFeeFlag() As String
        Get
            Return "acnPayFeeFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayFeeMoney() As String
        Get
            Return "acnPayFeeMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayTaxMoney() As String
        Get
            Return "acnPayTaxMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acnDepositorType() As String
        Get
            Return "acnDepositorType"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayCode() As String
        Get
            Return "acnPayCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayMethod() As String
        Get
            Return "acnPayMethod"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayID() As String
        Get
            Return "acnPayID"
        End Get
    End Property
    Public Shared ReadOnly Property acnPayKind() As String
        Get
            Return "acnPayKind"
        End Get
    End Property
    Public Shared ReadOnly Property acnInvoiceNo() As String
        Get
            Return "acnInvoiceNo"
        End Get
    End Property
    ''' <summary>
    ''' The contact columns here (acnEMail, acnAddress, acnAreaCode, acnTel) are all text in
    ''' TableDBParameter, so empty text reaches the database as NULL.
    ''' </summary>
    Public Shared ReadOnly Property acnEMail() As String
        Get
            Return "acnEMail"
        End Get
    End Property
    Public Shared ReadOnly Property acnAddress() As String
        Get
            Return "acnAddress"
        End Get
    End Property
    Public Shared ReadOnly Property acnAreaCode() As String
        Get
            Return "acnAreaCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnTel() As String
        Get
            Return "acnTel"
        End Get
    End Property
    Public Shared ReadOnly Property acnDepCode() As String
        Get
            Return "acnDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnDepName() As String
        Get
            Return "acnDepName"
        End Get
    End Property
    Public Shared ReadOnly Property acnEmpCode() As String
        Get
            Return "acnEmpCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnEmpName() As String
        Get
            Return "acnEmpName"
        End Get
    End Property
    Public Shared ReadOnly Property acnMemo() As String
        Get
            Return "acnMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acnDesc() As String
        Get
            Return "acnDesc"
        End Get
    End Property
    ''' <summary>
    ''' The acv- and mms-prefixed names share this class with the acn columns and are built into
    ''' parameters the same way.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCode() As String
        Get
            Return "acvPlanCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCode() As String
        Get
            Return "acvOutlayCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCodePN() As String
        Get
            Return "acvPlanCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCodePN() As String
        Get
            Return "acvOutlayCodePN"
        End Get
    End Property
    ''' <summary>
    ''' acvOutlayYear and acnSortNo are the only non-key columns whose parameters take an Integer,
    ''' and both use SqlInt16.Null for 0.
    ''' </summary>
    Public Shared ReadOnly Property acvOutlayYear() As String
        Get
            Return "acvOutlayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acnCateCode() As String
        Get
            Return "acnCateCode"
        End Get
    End Property
    Public Shared ReadOnly Property mmsMailCode() As String
        Get
            Return "mmsMailCode"
        End Get
    End Property
    Public Shared ReadOnly Property acnSourKeys() As String
        Get
            Return "acnSourKeys"
        End Get
    End Property
    Public Shared ReadOnly Property acnSortNo() As String
        Get
            Return "acnSortNo"
        End Get
    End Property
    ''' <summary>
    ''' acnRejectFlag and acnRejectMemo are text columns; an empty value for either is sent as NULL,
    ''' not as an empty string.
    ''' </summary>
    Public Shared ReadOnly Property acnRejectFlag() As String
        Get
            Return "acnRejectFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acnRejectMemo() As String
        Get
            Return "acnRejectMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acnSubKind() As String
        Get
            Return "acnSubKind"
        End Get
    End Property

End Class


''' <summary>
''' Each property takes a value and returns DBSQLTool.GetSqlParameter built from a name-class
''' string, the value and the TableDataType member of the same name. As parameterized read-only
''' properties they are called like functions, e.g. TableDBParameter.acnMemo(text), and keep no
''' state between calls.
''' </summary>
Public Class TableDBParameter

    ''' <summary>
    ''' The six key properties pass the value straight through with no default test, so a key of 0
    ''' is sent as 0, not as NULL. The Old and unprefixed versions of a key differ only in the
    ''' parameter name.
    ''' </summary>
    Public Shared ReadOnly Property OldaceYear(ByVal parValue As Integer) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldaceYear, parValue, TableDataType.aceYear)
        End Get
    End Property
    ''' <summary>
    ''' Example: aceYear(0) yields a parameter named aceYear holding 0, while acvOutlayYear(0)
    ''' further down yields NULL.
    ''' </summary>
    Public Shared ReadOnly Property aceYear(ByVal parValue As Integer) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.aceYear, parValue, TableDataType.aceYear)
        End Get
    End Property
    Public Shared ReadOnly Property OldaceNo(ByVal parValue As Integer) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldaceNo, parValue, TableDataType.aceNo)
        End Get
    End Property
    Public Shared ReadOnly Property aceNo(ByVal parValue As Integer) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.aceNo, parValue, TableDataType.aceNo)
        End Get
    End Property
    Public Shared ReadOnly Property OldacdNo(ByVal parValue As Integer) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldacdNo, parValue, TableDataType.acdNo)
        End Get
    End Property
    Public Shared ReadOnly Property acdNo(ByVal parValue As Integer) As SqlParameter
        Get
            Return DBSQLTool.GetSqlParameter(TableColName.acdNo, parValue, TableDataType.acdNo)
        End Get
    End Property
    ''' <summary>
    ''' In Visual Basic, comparing a String with Nothing treats Nothing as an empty string. Both
    ''' Nothing and "" therefore fail this test and are sent as SqlString.Null, while a single space
    ''' passes and is sent unchanged.
    ''' </summary>
    Public Shared ReadOnly Property acnDepositor(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnDepositor, parValue, TableDataType.acnDepositor)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnDepositor, SqlTypes.SqlString.Null, TableDataType.acnDepositor)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same text rule: acnDepositorNo("") and acnDepositorNo(Nothing) both give a NULL parameter
    ''' named acnDepositorNo.
    ''' </summary>
    Public Shared ReadOnly Property acnDepositorNo(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnDepositorNo, parValue, TableDataType.acnDepositorNo)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnDepositorNo, SqlTypes.SqlString.Null, TableDataType.acnDepositorNo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnBankName(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnBankName, parValue, TableDataType.acnBankName)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnBankName, SqlTypes.SqlString.Null, TableDataType.acnBankName)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Codes are passed as text, so leading zeros in a value such as "007" are kept as given; only
    ''' empty text turns into NULL.
    ''' </summary>
    Public Shared ReadOnly Property acnBankCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnBankCode, parValue, TableDataType.acnBankCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnBankCode, SqlTypes.SqlString.Null, TableDataType.acnBankCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnBranchCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnBranchCode, parValue, TableDataType.acnBranchCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnBranchCode, SqlTypes.SqlString.Null, TableDataType.acnBranchCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnPayName(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayName, parValue, TableDataType.acnPayName)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayName, SqlTypes.SqlString.Null, TableDataType.acnPayName)
            End If
        End Get
    End Property
    ''' <summary>
    ''' For a Double, Nothing means 0.0, so acnMoney(0) sends SqlMoney.Null while acnMoney(12.5)
    ''' sends 12.5. Zero and NULL therefore reach the database alike through this property.
    ''' </summary>
    Public Shared ReadOnly Property acnMoney(ByVal parValue As Double) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnMoney, parValue, TableDataType.acnMoney)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnMoney, SqlTypes.SqlMoney.Null, TableDataType.acnMoney)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Checked apart from acnMoney, so one amount may be NULL while the other carries a value in
    ''' the same command.
    ''' </summary>
    Public Shared ReadOnly Property acnTransferMoney(ByVal parValue As Double) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnTransferMoney, parValue, TableDataType.acnTransferMoney)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnTransferMoney, SqlTypes.SqlMoney.Null, TableDataType.acnTransferMoney)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The flag is text; an empty flag becomes NULL just like any other string column here.
    ''' </summary>
    Public Shared ReadOnly Property acnPayFeeFlag(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayFeeFlag, parValue, TableDataType.acnPayFeeFlag)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayFeeFlag, SqlTypes.SqlString.Null, TableDataType.acnPayFeeFlag)
            End If
        End Get
    End Property
    ''' <summary>
    ''' acnPayFeeMoney is tested on its own, separately from acnPayFeeFlag, so a non-empty flag can
    ''' be sent together with a NULL fee when the fee is 0.
    ''' </summary>
    Public Shared ReadOnly Property acnPayFeeMoney(ByVal parValue As Double) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayFeeMoney, parValue, TableDataType.acnPayFeeMoney)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayFeeMoney, SqlTypes.SqlMoney.Null, TableDataType.acnPayFeeMoney)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Negative amounts pass the test and are sent unchanged; only exactly 0.0 becomes NULL.
    ''' </summary>
    Public Shared ReadOnly Property acnPayTaxMoney(ByVal parValue As Double) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayTaxMoney, parValue, TableDataType.acnPayTaxMoney)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayTaxMoney, SqlTypes.SqlMoney.Null, TableDataType.acnPayTaxMoney)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnDepositorType(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnDepositorType, parValue, TableDataType.acnDepositorType)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnDepositorType, SqlTypes.SqlString.Null, TableDataType.acnDepositorType)
            End If
        End Get
    End Property
    ''' <summary>
    ''' acnPayCode, acnPayMethod, acnPayID and acnPayKind below all follow the same text rule, each
    ''' checked independently.
    ''' </summary>
    Public Shared ReadOnly Property acnPayCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayCode, parValue, TableDataType.acnPayCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayCode, SqlTypes.SqlString.Null, TableDataType.acnPayCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnPayMethod(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayMethod, parValue, TableDataType.acnPayMethod)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayMethod, SqlTypes.SqlString.Null, TableDataType.acnPayMethod)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnPayID(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayID, parValue, TableDataType.acnPayID)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayID, SqlTypes.SqlString.Null, TableDataType.acnPayID)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnPayKind(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnPayKind, parValue, TableDataType.acnPayKind)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnPayKind, SqlTypes.SqlString.Null, TableDataType.acnPayKind)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnInvoiceNo(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnInvoiceNo, parValue, TableDataType.acnInvoiceNo)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnInvoiceNo, SqlTypes.SqlString.Null, TableDataType.acnInvoiceNo)
            End If
        End Get
    End Property
    ''' <summary>
    ''' No trimming or format check happens here; any non-empty text goes through as given.
    ''' </summary>
    Public Shared ReadOnly Property acnEMail(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnEMail, parValue, TableDataType.acnEMail)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnEMail, SqlTypes.SqlString.Null, TableDataType.acnEMail)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnAddress(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnAddress, parValue, TableDataType.acnAddress)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnAddress, SqlTypes.SqlString.Null, TableDataType.acnAddress)
            End If
        End Get
    End Property
    ''' <summary>
    ''' An area code and number of "" and "" both become NULL, so a caller cannot tell an empty
    ''' entry from an absent one after sending.
    ''' </summary>
    Public Shared ReadOnly Property acnAreaCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnAreaCode, parValue, TableDataType.acnAreaCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnAreaCode, SqlTypes.SqlString.Null, TableDataType.acnAreaCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnTel(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnTel, parValue, TableDataType.acnTel)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnTel, SqlTypes.SqlString.Null, TableDataType.acnTel)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnDepCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnDepCode, parValue, TableDataType.acnDepCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnDepCode, SqlTypes.SqlString.Null, TableDataType.acnDepCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnDepName(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnDepName, parValue, TableDataType.acnDepName)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnDepName, SqlTypes.SqlString.Null, TableDataType.acnDepName)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnEmpCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnEmpCode, parValue, TableDataType.acnEmpCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnEmpCode, SqlTypes.SqlString.Null, TableDataType.acnEmpCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnEmpName(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnEmpName, parValue, TableDataType.acnEmpName)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnEmpName, SqlTypes.SqlString.Null, TableDataType.acnEmpName)
            End If
        End Get
    End Property
    ''' <summary>
    ''' No length is checked here; the value is handed on as it is whenever it is not empty.
    ''' </summary>
    Public Shared ReadOnly Property acnMemo(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnMemo, parValue, TableDataType.acnMemo)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnMemo, SqlTypes.SqlString.Null, TableDataType.acnMemo)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnDesc(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnDesc, parValue, TableDataType.acnDesc)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnDesc, SqlTypes.SqlString.Null, TableDataType.acnDesc)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The acv text columns use the same SqlString.Null replacement as the acn ones.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acvPlanCode, parValue, TableDataType.acvPlanCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acvPlanCode, SqlTypes.SqlString.Null, TableDataType.acvPlanCode)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acvOutlayCode, parValue, TableDataType.acvOutlayCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acvOutlayCode, SqlTypes.SqlString.Null, TableDataType.acvOutlayCode)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The PN variants are separate parameters from acvPlanCode and acvOutlayCode and are each
    ''' tested on their own.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCodePN(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acvPlanCodePN, parValue, TableDataType.acvPlanCodePN)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acvPlanCodePN, SqlTypes.SqlString.Null, TableDataType.acvPlanCodePN)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCodePN(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acvOutlayCodePN, parValue, TableDataType.acvOutlayCodePN)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acvOutlayCodePN, SqlTypes.SqlString.Null, TableDataType.acvOutlayCodePN)
            End If
        End Get
    End Property
    ''' <summary>
    ''' For an Integer, Nothing is 0, so acvOutlayYear(0) sends SqlInt16.Null. The null marker is a
    ''' SqlInt16 even though the input is an Integer, and the value branch passes the Integer
    ''' itself.
    ''' </summary>
    Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acvOutlayYear, parValue, TableDataType.acvOutlayYear)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acvOutlayYear, SqlTypes.SqlInt16.Null, TableDataType.acvOutlayYear)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnCateCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnCateCode, parValue, TableDataType.acnCateCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnCateCode, SqlTypes.SqlString.Null, TableDataType.acnCateCode)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The mms-prefixed column is handled exactly like the acn text columns; only its name prefix
    ''' differs.
    ''' </summary>
    Public Shared ReadOnly Property mmsMailCode(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.mmsMailCode, parValue, TableDataType.mmsMailCode)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.mmsMailCode, SqlTypes.SqlString.Null, TableDataType.mmsMailCode)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The value goes through as a single string, with no splitting or parsing here.
    ''' </summary>
    Public Shared ReadOnly Property acnSourKeys(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnSourKeys, parValue, TableDataType.acnSourKeys)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnSourKeys, SqlTypes.SqlString.Null, TableDataType.acnSourKeys)
            End If
        End Get
    End Property
    ''' <summary>
    ''' A sort number of 0 is sent as NULL, so code that reads the column back should expect NULL
    ''' rather than 0 for that case; 1 and up, and negative numbers, are sent unchanged.
    ''' </summary>
    Public Shared ReadOnly Property acnSortNo(ByVal parValue As Integer) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnSortNo, parValue, TableDataType.acnSortNo)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnSortNo, SqlTypes.SqlInt16.Null, TableDataType.acnSortNo)
            End If
        End Get
    End Property
    ''' <summary>
    ''' An empty flag is sent as NULL, so an SQL test for equality with '' will not match rows
    ''' written through this property.
    ''' </summary>
    Public Shared ReadOnly Property acnRejectFlag(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnRejectFlag, parValue, TableDataType.acnRejectFlag)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnRejectFlag, SqlTypes.SqlString.Null, TableDataType.acnRejectFlag)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property acnRejectMemo(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnRejectMemo, parValue, TableDataType.acnRejectMemo)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnRejectMemo, SqlTypes.SqlString.Null, TableDataType.acnRejectMemo)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Adding a column means a name property in TableColName, a property here built on this same
    ''' pattern, and a TableDataType member with the matching name.
    ''' </summary>
    Public Shared ReadOnly Property acnSubKind(ByVal parValue As String) As SqlParameter
        Get
            If parValue <> Nothing Then
                Return DBSQLTool.GetSqlParameter(TableColName.acnSubKind, parValue, TableDataType.acnSubKind)
            Else : Return DBSQLTool.GetSqlParameter(TableColName.acnSubKind, SqlTypes.SqlString.Null, TableDataType.acnSubKind)
            End If
        End Get
    End Property

End Class
End Namespace
