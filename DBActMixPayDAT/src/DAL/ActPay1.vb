' Builds parameterized SQL for the actPay1 table and runs inserts, updates, deletes and selects
' against SQL Server through the MyDBTools helpers. Each write method follows the same path: it
' fills a ParameterCollection from TableDBParameter, takes the matching text from one of the
' Get*Sql builders, and hands both to CheckConnection. When CheckConnection reports that it
' created the connection, the write method commits or rolls back and disposes it itself; otherwise
' the caller's transaction is used and left for the caller to finish. Reads all go through
' GetSelectSql, and callers can inject a select list, extra WHERE text and ORDER BY text. Read
' results come back as DataTables named with TableName. The AutoUpdateDataToDBSrv overloads push
' whole DataTables or DataSets through SqlDmlPreparation.
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool.ParameterCollection
Imports DB.ActMixPay.DAT.DataModule.actPay1
Imports MyAutoUpdateDBData.EnumClass

Imports DataModule = DB.ActMixPay.DAT.DataModule
Imports DA = DB.ActMixPay.DAT.DAL


Namespace DAL
    ''' <summary>
    ''' Every member is Shared and the class holds no state, so the only thing calls share is the
    ''' command, connection and transaction objects the caller passes in by reference.
    ''' </summary>
    Public Class ActPay1

        ''' <summary>
        ''' Returns two statements in one command text, separated by semicolons. They run under one
        ''' command, so DeleteData binds a single parameter set to both of them.
        ''' </summary>
        Public Shared Function GetDeleteSql() As String
            Dim SqlTxt As String

            ' The row is first stamped with the modify time and user. The delete then runs with
            ' the same match values, so the last values written to those rows are the ones
            ' supplied to DeleteData.
            SqlTxt = " Update actPay1 Set " & vbCrLf
            SqlTxt &= TableDBColName.acpModifyDTime & " = " & TableDBParameter.DBParName.acpModifyDTime & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpModifyUser & " = " & TableDBParameter.DBParName.acpModifyUser & vbCrLf
            ' "1=1" lets every following condition start with " And ", so conditions can be added
            ' or removed without special-casing the first one.
            SqlTxt &= " Where 1=1 " & vbCrLf
            ' The match uses acmYear, acmNo, acpPayYear and acpPayNoPrv, not acpPayNo or
            ' acpPayNo1. Every row that shares these four values is stamped and then deleted.
            SqlTxt &= " And " & TableDBColName.acmYear & " = " & TableDBParameter.DBParName.acmYear & vbCrLf
            SqlTxt &= " And " & TableDBColName.acmNo & " = " & TableDBParameter.DBParName.acmNo & vbCrLf
            SqlTxt &= " And " & TableDBColName.acpPayYear & " = " & TableDBParameter.DBParName.acpPayYear & vbCrLf
            SqlTxt &= " And " & TableDBColName.acpPayNoPrv & " = " & TableDBParameter.DBParName.acpPayNoPrv & vbCrLf
            SqlTxt &= "; " & vbCrLf

            ' The WHERE clause here repeats the update's conditions with the same parameter names.
            ' If one clause changes, the other must change with it, or rows get stamped but not
            ' deleted, or the reverse.
            SqlTxt &= " Delete From  ActPay1" & vbCrLf
            SqlTxt &= " Where 1=1 " & vbCrLf
            SqlTxt &= " And " & TableDBColName.acmYear & " = " & TableDBParameter.DBParName.acmYear & vbCrLf
            SqlTxt &= " And " & TableDBColName.acmNo & " = " & TableDBParameter.DBParName.acmNo & vbCrLf
            SqlTxt &= " And " & TableDBColName.acpPayYear & " = " & TableDBParameter.DBParName.acpPayYear & vbCrLf
            SqlTxt &= " And " & TableDBColName.acpPayNoPrv & " = " & TableDBParameter.DBParName.acpPayNoPrv & vbCrLf
            SqlTxt &= "; "

            Return SqlTxt
        End Function

        ''' <summary>
        ''' Rewrites every column of one row. The row is found by the five key columns compared
        ''' against the Old* parameters, while the SET list writes new values from the plain
        ''' parameters.
        ''' </summary>
        Public Shared Function GetEditSql() As String
            Dim SqlTxt As String

            SqlTxt = " Update ActPay1 Set " & vbCrLf
            ' Key columns are in the SET list too. Because the match uses the Old* values, an edit
            ' can move a row to a new key; when old and new are equal, the keys are simply
            ' rewritten unchanged.
            SqlTxt &= "               " & TableDBColName.acmYear & " = " & TableDBParameter.DBParName.acmYear & ", " & TableDBColName.acmNo & " = " & TableDBParameter.DBParName.acmNo & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPayYear & " = " & TableDBParameter.DBParName.acpPayYear & ", " & TableDBColName.acpPayNo & " = " & TableDBParameter.DBParName.acpPayNo & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPayNo1 & " = " & TableDBParameter.DBParName.acpPayNo1 & ", " & TableDBColName.acpPayYear1 & " = " & TableDBParameter.DBParName.acpPayYear1 & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPayMonth & " = " & TableDBParameter.DBParName.acpPayMonth & ", " & TableDBColName.acpPayDay & " = " & TableDBParameter.DBParName.acpPayDay & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpMarkDate & " = " & TableDBParameter.DBParName.acpMarkDate & ", " & TableDBColName.acpTeaCode & " = " & TableDBParameter.DBParName.acpTeaCode & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpMarkUnitNo & " = " & TableDBParameter.DBParName.acpMarkUnitNo & ", " & TableDBColName.acpMarkUnitSubNo & " = " & TableDBParameter.DBParName.acpMarkUnitSubNo & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpMarkUserNo & " = " & TableDBParameter.DBParName.acpMarkUserNo & ", " & TableDBColName.acpMoney & " = " & TableDBParameter.DBParName.acpMoney & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpMemo & " = " & TableDBParameter.DBParName.acpMemo & ", " & TableDBColName.acpGroupNo & " = " & TableDBParameter.DBParName.acpGroupNo & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpCreateDTime & " = " & TableDBParameter.DBParName.acpCreateDTime & ", " & TableDBColName.acpCreateUser & " = " & TableDBParameter.DBParName.acpCreateUser & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpModifyDTime & " = " & TableDBParameter.DBParName.acpModifyDTime & ", " & TableDBColName.acpModifyUser & " = " & TableDBParameter.DBParName.acpModifyUser & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPassFlag & " = " & TableDBParameter.DBParName.acpPassFlag & ", " & TableDBColName.acpPassDate & " = " & TableDBParameter.DBParName.acpPassDate & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPassDTime & " = " & TableDBParameter.DBParName.acpPassDTime & ", " & TableDBColName.acpPassUser & " = " & TableDBParameter.DBParName.acpPassUser & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPassMoney & " = " & TableDBParameter.DBParName.acpPassMoney & ", " & TableDBColName.acpPassMemo & " = " & TableDBParameter.DBParName.acpPassMemo & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPassBat & " = " & TableDBParameter.DBParName.acpPassBat & ", " & TableDBColName.acmDate & " = " & TableDBParameter.DBParName.acmDate & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpUserModifyDTime & " = " & TableDBParameter.DBParName.acpUserModifyDTime & ", " & TableDBColName.acpReadyFlag & " = " & TableDBParameter.DBParName.acpReadyFlag & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpSubMemo & " = " & TableDBParameter.DBParName.acpSubMemo & ", " & TableDBColName.acpUnitPassFlag & " = " & TableDBParameter.DBParName.acpUnitPassFlag & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpUnitPassDTime & " = " & TableDBParameter.DBParName.acpUnitPassDTime & ", " & TableDBColName.acpUnitPassUser & " = " & TableDBParameter.DBParName.acpUnitPassUser & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpUnitPassMoney & " = " & TableDBParameter.DBParName.acpUnitPassMoney & ", " & TableDBColName.acpUnitPassDate & " = " & TableDBParameter.DBParName.acpUnitPassDate & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpUnitPassMemo & " = " & TableDBParameter.DBParName.acpUnitPassMemo & ", " & TableDBColName.acpBatchMemo & " = " & TableDBParameter.DBParName.acpBatchMemo & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPayKind & " = " & TableDBParameter.DBParName.acpPayKind & ", " & TableDBColName.acpPayCnt & " = " & TableDBParameter.DBParName.acpPayCnt & " " & vbCrLf
            SqlTxt &= ", " & TableDBColName.acpPayName & " = " & TableDBParameter.DBParName.acpPayName & ", " & TableDBColName.acpPayNoPrv & " = " & TableDBParameter.DBParName.acpPayNoPrv & ", " & TableDBColName.acmNo1 & " = " & TableDBParameter.DBParName.acmNo1 & " " & vbCrLf
            ' The row is found by five columns: acmYear, acmNo, acpPayYear, acpPayNo and
            ' acpPayNo1. acpPayNoPrv is only assigned here, not matched.
            SqlTxt &= "                    Where 1=1 " & vbCrLf
            SqlTxt &= "                And " & TableDBColName.acmYear & " = " & TableDBParameter.DBParName.OldacmYear & vbCrLf
            SqlTxt &= "                And " & TableDBColName.acmNo & " = " & TableDBParameter.DBParName.OldacmNo & vbCrLf
            SqlTxt &= "                And " & TableDBColName.acpPayYear & " = " & TableDBParameter.DBParName.OldacpPayYear & vbCrLf
            SqlTxt &= "                And " & TableDBColName.acpPayNo & " = " & TableDBParameter.DBParName.OldacpPayNo & vbCrLf
            SqlTxt &= "                And " & TableDBColName.acpPayNo1 & " = " & TableDBParameter.DBParName.OldacpPayNo1 & vbCrLf

            Return SqlTxt
        End Function

        ''' <summary>
        ''' The column list and the Values list must stay in the same order, one parameter per
        ''' column. A new column has to be added to both lists and to InsertData's Params, or the
        ''' statement fails or misplaces values.
        ''' </summary>
        Public Shared Function GetInsertSql() As String
            Dim SqlTxt As String

            SqlTxt = " Insert Into ActPay1 ( " & vbCrLf
            SqlTxt &= TableDBColName.acmYear & " , " & TableDBColName.acmNo & " , " & TableDBColName.acpPayYear & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpPayNo & " , " & TableDBColName.acpPayNo1 & " , " & TableDBColName.acpPayYear1 & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpPayMonth & " , " & TableDBColName.acpPayDay & " , " & TableDBColName.acpMarkDate & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpTeaCode & " , " & TableDBColName.acpMarkUnitNo & " , " & TableDBColName.acpMarkUnitSubNo & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpMarkUserNo & " , " & TableDBColName.acpMoney & " , " & TableDBColName.acpMemo & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpGroupNo & " , " & TableDBColName.acpCreateDTime & " , " & TableDBColName.acpCreateUser & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpModifyDTime & " , " & TableDBColName.acpModifyUser & " , " & TableDBColName.acpPassFlag & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpPassDate & " , " & TableDBColName.acpPassDTime & " , " & TableDBColName.acpPassUser & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpPassMoney & " , " & TableDBColName.acpPassMemo & " , " & TableDBColName.acpPassBat & vbCrLf
            SqlTxt &= " , " & TableDBColName.acmDate & " , " & TableDBColName.acpUserModifyDTime & " , " & TableDBColName.acpReadyFlag & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpSubMemo & " , " & TableDBColName.acpUnitPassFlag & " , " & TableDBColName.acpUnitPassDTime & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpUnitPassUser & " , " & TableDBColName.acpUnitPassMoney & " , " & TableDBColName.acpUnitPassDate & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpUnitPassMemo & " , " & TableDBColName.acpBatchMemo & " , " & TableDBColName.acpPayKind & vbCrLf
            SqlTxt &= " , " & TableDBColName.acpPayCnt & " , " & TableDBColName.acpPayName & " , " & TableDBColName.acpPayNoPrv & vbCrLf
            SqlTxt &= " , " & TableDBColName.acmNo1 & "                       " & vbCrLf
            ' Closes the column list and opens the Values list; the parameter names that follow
            ' mirror the columns above, in position.
            SqlTxt &= "                                  ) Values (" & vbCrLf
            SqlTxt &= TableDBParameter.DBParName.acmYear & " , " & TableDBParameter.DBParName.acmNo & " , " & TableDBParameter.DBParName.acpPayYear & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpPayNo & " , " & TableDBParameter.DBParName.acpPayNo1 & " , " & TableDBParameter.DBParName.acpPayYear1 & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpPayMonth & " , " & TableDBParameter.DBParName.acpPayDay & " , " & TableDBParameter.DBParName.acpMarkDate & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpTeaCode & " , " & TableDBParameter.DBParName.acpMarkUnitNo & " , " & TableDBParameter.DBParName.acpMarkUnitSubNo & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpMarkUserNo & " , " & TableDBParameter.DBParName.acpMoney & " , " & TableDBParameter.DBParName.acpMemo & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpGroupNo & " , " & TableDBParameter.DBParName.acpCreateDTime & " , " & TableDBParameter.DBParName.acpCreateUser & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpModifyDTime & " , " & TableDBParameter.DBParName.acpModifyUser & " , " & TableDBParameter.DBParName.acpPassFlag & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpPassDate & " , " & TableDBParameter.DBParName.acpPassDTime & " , " & TableDBParameter.DBParName.acpPassUser & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpPassMoney & " , " & TableDBParameter.DBParName.acpPassMemo & " , " & TableDBParameter.DBParName.acpPassBat & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acmDate & " , " & TableDBParameter.DBParName.acpUserModifyDTime & " , " & TableDBParameter.DBParName.acpReadyFlag & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpSubMemo & " , " & TableDBParameter.DBParName.acpUnitPassFlag & " , " & TableDBParameter.DBParName.acpUnitPassDTime & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpUnitPassUser & " , " & TableDBParameter.DBParName.acpUnitPassMoney & " , " & TableDBParameter.DBParName.acpUnitPassDate & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpUnitPassMemo & " , " & TableDBParameter.DBParName.acpBatchMemo & " , " & TableDBParameter.DBParName.acpPayKind & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acpPayCnt & " , " & TableDBParameter.DBParName.acpPayName & " , " & TableDBParameter.DBParName.acpPayNoPrv & vbCrLf
            SqlTxt &= " , " & TableDBParameter.DBParName.acmNo1 & "                       " & vbCrLf
            SqlTxt &= "                            )"

            Return SqlTxt
        End Function

        Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, Optional ByVal paracmNo As Integer = 0, Optional ByVal paracpPayYear As Integer = 0, Optional ByVal paracpPayNo As Integer = 0, Optional ByVal paracpPayNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
            Dim SqlTxt As String
            ' A supplied parSelectTxt replaces " Select * " entirely, so it must start with
            ' "Select" and list the columns. In VB, an empty string compares equal to Nothing, so
            ' passing "" also falls back to " Select * ".
            If parSelectTxt <> Nothing Then
                SqlTxt = parSelectTxt
            Else
                SqlTxt = " Select * "
            End If

            ' The FROM clause is appended straight after the select text. A custom parSelectTxt
            ' therefore must not contain its own FROM.
            SqlTxt &= "  From  ActPay1" & vbCrLf
            SqlTxt &= "                                Where 1=1 " & vbCrLf

            ' Each key adds a condition only when it is above zero, so zero means "don't filter on
            ' this key". Negative values also add no condition.
            If paracmYear > 0 Then
                ' The parameter name is formed as "@par" followed by the column name. The command
                ' must carry a parameter with exactly that name, which GetSelectDT and its
                ' siblings add from TableDBParameter.
                SqlTxt &= " And " & TableDBColName.acmYear & " = " & " @par" & TableDBColName.acmYear
            End If

            If paracmNo > 0 Then
                SqlTxt &= " And " & TableDBColName.acmNo & " = " & " @par" & TableDBColName.acmNo
            End If

            If paracpPayYear > 0 Then
                SqlTxt &= " And " & TableDBColName.acpPayYear & " = " & " @par" & TableDBColName.acpPayYear
            End If

            If paracpPayNo > 0 Then
                SqlTxt &= " And " & TableDBColName.acpPayNo & " = " & " @par" & TableDBColName.acpPayNo
            End If

            If paracpPayNo1 > 0 Then
                SqlTxt &= " And " & TableDBColName.acpPayNo1 & " = " & " @par" & TableDBColName.acpPayNo1
            End If

            ' parWhereTxt is appended as raw SQL after the key conditions. It must begin with "
            ' And " (GetEmptyDT passes " And 1=2 "), and any parameters it refers to must be in
            ' the collection given to GetSelectDT.
            If parWhereTxt <> Nothing Then
                SqlTxt &= parWhereTxt
            End If

            ' An ORDER BY is always emitted. parOrderTxt must be only the column list, without the
            ' "Order By" keywords.
            SqlTxt &= "  Order By  "
            If parOrderTxt <> Nothing Then
                SqlTxt &= parOrderTxt
            Else
                ' With no order text, "1" sorts by the first selected column. For the default "
                ' Select * " that is whichever column the table lists first.
                SqlTxt &= "  1  "
            End If

            Return SqlTxt
        End Function

        ''' <summary>
        ''' Used to name every DataTable the read methods return. AutoUpdateDataToDBSrv sends a
        ''' table's rows to the database table carrying that name.
        ''' </summary>
        Public Shared ReadOnly Property TableName() As String
            Get
                Return "actPay1"
            End Get
        End Property

        ''' <summary>
        ''' Every column is in GetEditSql's SET list, so an omitted optional argument is written as
        ''' its default (0, 0.0 or Nothing), not left untouched. Returns "Y" on success; any failure
        ''' is thrown rather than returned.
        ''' </summary>
        Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAcpPayYear1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parAcpPayDay As Integer = 0, Optional ByVal parAcpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing, Optional ByVal parAcpMarkUnitSubNo As String = Nothing, Optional ByVal parAcpMarkUserNo As String = Nothing, Optional ByVal parAcpMoney As Double = 0.0R, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpGroupNo As String = Nothing, Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing, Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing, Optional ByVal parAcpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassMoney As Double = 0.0R, Optional ByVal parAcpPassMemo As String = Nothing, Optional ByVal parAcpPassBat As Integer = 0, Optional ByVal parAcmDate As String = Nothing, Optional ByVal parAcpUserModifyDTime As String = Nothing, Optional ByVal parAcpReadyFlag As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing, Optional ByVal parAcpUnitPassFlag As String = Nothing, Optional ByVal parAcpUnitPassDTime As String = Nothing, Optional ByVal parAcpUnitPassUser As String = Nothing, Optional ByVal parAcpUnitPassMoney As Double = 0.0R, Optional ByVal parAcpUnitPassDate As String = Nothing, Optional ByVal parAcpUnitPassMemo As String = Nothing, Optional ByVal parAcpBatchMemo As String = Nothing, Optional ByVal parAcpPayKind As String = Nothing, Optional ByVal parAcpPayCnt As Integer = 0, Optional ByVal parAcpPayName As String = Nothing, Optional ByVal parAcpPayNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parOldAcmYear As Integer = 0, Optional ByVal parOldAcmNo As Integer = 0, Optional ByVal parOldAcpPayYear As Integer = 0, Optional ByVal parOldAcpPayNo As Integer = 0, Optional ByVal parOldAcpPayNo1 As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
            Dim SqlCnCreated As Boolean

            Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

            Params.Add(TableDBParameter.acmYear(parAcmYear))
            ' A zero Old* key falls back to the new key, so a plain edit finds the row by its
            ' current key. Example: parAcpPayNo = 3 with parOldAcpPayNo = 0 matches payment 3 and
            ' keeps it 3. parOldAcpPayNo = 2 instead matches payment 2 and renumbers it to 3.
            Params.Add(TableDBParameter.OldacmYear(IIf(parOldAcmYear <> 0, parOldAcmYear, parAcmYear)))
            Params.Add(TableDBParameter.acmNo(parAcmNo))
            Params.Add(TableDBParameter.OldacmNo(IIf(parOldAcmNo <> 0, parOldAcmNo, parAcmNo)))
            Params.Add(TableDBParameter.acpPayYear(parAcpPayYear))
            Params.Add(TableDBParameter.OldacpPayYear(IIf(parOldAcpPayYear <> 0, parOldAcpPayYear, parAcpPayYear)))
            Params.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            Params.Add(TableDBParameter.OldacpPayNo(IIf(parOldAcpPayNo <> 0, parOldAcpPayNo, parAcpPayNo)))
            Params.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
            Params.Add(TableDBParameter.OldacpPayNo1(IIf(parOldAcpPayNo1 <> 0, parOldAcpPayNo1, parAcpPayNo1)))
            ' From here on, non-key columns each get exactly one parameter, whose name matches the
            ' one GetEditSql puts in the SET list.
            Params.Add(TableDBParameter.acpPayYear1(parAcpPayYear1))
            Params.Add(TableDBParameter.acpPayMonth(parAcpPayMonth))
            Params.Add(TableDBParameter.acpPayDay(parAcpPayDay))
            Params.Add(TableDBParameter.acpMarkDate(parAcpMarkDate))
            Params.Add(TableDBParameter.acpTeaCode(parAcpTeaCode))
            Params.Add(TableDBParameter.acpMarkUnitNo(parAcpMarkUnitNo))
            Params.Add(TableDBParameter.acpMarkUnitSubNo(parAcpMarkUnitSubNo))
            Params.Add(TableDBParameter.acpMarkUserNo(parAcpMarkUserNo))
            Params.Add(TableDBParameter.acpMoney(parAcpMoney))
            Params.Add(TableDBParameter.acpMemo(parAcpMemo))
            Params.Add(TableDBParameter.acpGroupNo(parAcpGroupNo))
            Params.Add(TableDBParameter.acpCreateDTime(parAcpCreateDTime))
            Params.Add(TableDBParameter.acpCreateUser(parAcpCreateUser))
            Params.Add(TableDBParameter.acpModifyDTime(parAcpModifyDTime))
            Params.Add(TableDBParameter.acpModifyUser(parAcpModifyUser))
            Params.Add(TableDBParameter.acpPassFlag(parAcpPassFlag))
            Params.Add(TableDBParameter.acpPassDate(parAcpPassDate))
            Params.Add(TableDBParameter.acpPassDTime(parAcpPassDTime))
            Params.Add(TableDBParameter.acpPassUser(parAcpPassUser))
            Params.Add(TableDBParameter.acpPassMoney(parAcpPassMoney))
            Params.Add(TableDBParameter.acpPassMemo(parAcpPassMemo))
            Params.Add(TableDBParameter.acpPassBat(parAcpPassBat))
            Params.Add(TableDBParameter.acmDate(parAcmDate))
            Params.Add(TableDBParameter.acpUserModifyDTime(parAcpUserModifyDTime))
            Params.Add(TableDBParameter.acpReadyFlag(parAcpReadyFlag))
            Params.Add(TableDBParameter.acpSubMemo(parAcpSubMemo))
            Params.Add(TableDBParameter.acpUnitPassFlag(parAcpUnitPassFlag))
            Params.Add(TableDBParameter.acpUnitPassDTime(parAcpUnitPassDTime))
            Params.Add(TableDBParameter.acpUnitPassUser(parAcpUnitPassUser))
            Params.Add(TableDBParameter.acpUnitPassMoney(parAcpUnitPassMoney))
            Params.Add(TableDBParameter.acpUnitPassDate(parAcpUnitPassDate))
            Params.Add(TableDBParameter.acpUnitPassMemo(parAcpUnitPassMemo))
            Params.Add(TableDBParameter.acpBatchMemo(parAcpBatchMemo))
            Params.Add(TableDBParameter.acpPayKind(parAcpPayKind))
            Params.Add(TableDBParameter.acpPayCnt(parAcpPayCnt))
            Params.Add(TableDBParameter.acpPayName(parAcpPayName))
            Params.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
            Params.Add(TableDBParameter.acmNo1(parAcmNo1))

            ' CheckConnection receives the command, transaction and connection by reference
            ' together with the parameters and the edit SQL. Its Boolean result tells this method
            ' whether it now owns the connection and transaction, and so must finish and release
            ' them.
            SqlCnCreated = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, DA.ActPay1.GetEditSql)

            Try
                ' Executes the prepared UPDATE through parSqlCm, which CheckConnection has filled
                ' in with the SQL and parameters.
                MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
                ' Commits only a transaction this call opened. A transaction passed in by the
                ' caller stays open, so the caller can group this edit with other writes and
                ' commit once.
                If SqlCnCreated = True Then parSqlTrans.Commit()
                ' "Y" is the only value returned; callers learn of failure only through the
                ' exception.
                Return "Y"
            Catch ex As Exception
                ' The rollback, like the commit, is limited to a transaction this call created. A
                ' caller's transaction is left for the caller to roll back.
                If SqlCnCreated = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' Only objects this call created are disposed and closed. A caller's command and
                ' connection stay usable after the method returns or throws.
                If SqlCnCreated = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Same flow as UpdateData, but bound to GetInsertSql. There are no Old* parameters because
        ''' the INSERT has no WHERE clause.
        ''' </summary>
        Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAcpPayYear1 As Integer = 0, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parAcpPayDay As Integer = 0, Optional ByVal parAcpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing, Optional ByVal parAcpMarkUnitSubNo As String = Nothing, Optional ByVal parAcpMarkUserNo As String = Nothing, Optional ByVal parAcpMoney As Double = 0.0R, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpGroupNo As String = Nothing, Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing, Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing, Optional ByVal parAcpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassMoney As Double = 0.0R, Optional ByVal parAcpPassMemo As String = Nothing, Optional ByVal parAcpPassBat As Integer = 0, Optional ByVal parAcmDate As String = Nothing, Optional ByVal parAcpUserModifyDTime As String = Nothing, Optional ByVal parAcpReadyFlag As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing, Optional ByVal parAcpUnitPassFlag As String = Nothing, Optional ByVal parAcpUnitPassDTime As String = Nothing, Optional ByVal parAcpUnitPassUser As String = Nothing, Optional ByVal parAcpUnitPassMoney As Double = 0.0R, Optional ByVal parAcpUnitPassDate As String = Nothing, Optional ByVal parAcpUnitPassMemo As String = Nothing, Optional ByVal parAcpBatchMemo As String = Nothing, Optional ByVal parAcpPayKind As String = Nothing, Optional ByVal parAcpPayCnt As Integer = 0, Optional ByVal parAcpPayName As String = Nothing, Optional ByVal parAcpPayNoPrv As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
            Dim SqlCnCreated As Boolean
            Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

            ' Every column gets a parameter, including ones the caller left at their defaults. The
            ' INSERT names all of them, so each default is written into the new row.
            Params.Add(TableDBParameter.acmYear(parAcmYear))
            Params.Add(TableDBParameter.acmNo(parAcmNo))
            Params.Add(TableDBParameter.acpPayYear(parAcpPayYear))
            Params.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            Params.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
            Params.Add(TableDBParameter.acpPayYear1(parAcpPayYear1))
            Params.Add(TableDBParameter.acpPayMonth(parAcpPayMonth))
            Params.Add(TableDBParameter.acpPayDay(parAcpPayDay))
            Params.Add(TableDBParameter.acpMarkDate(parAcpMarkDate))
            Params.Add(TableDBParameter.acpTeaCode(parAcpTeaCode))
            Params.Add(TableDBParameter.acpMarkUnitNo(parAcpMarkUnitNo))
            Params.Add(TableDBParameter.acpMarkUnitSubNo(parAcpMarkUnitSubNo))
            Params.Add(TableDBParameter.acpMarkUserNo(parAcpMarkUserNo))
            Params.Add(TableDBParameter.acpMoney(parAcpMoney))
            Params.Add(TableDBParameter.acpMemo(parAcpMemo))
            Params.Add(TableDBParameter.acpGroupNo(parAcpGroupNo))
            Params.Add(TableDBParameter.acpCreateDTime(parAcpCreateDTime))
            Params.Add(TableDBParameter.acpCreateUser(parAcpCreateUser))
            Params.Add(TableDBParameter.acpModifyDTime(parAcpModifyDTime))
            Params.Add(TableDBParameter.acpModifyUser(parAcpModifyUser))
            Params.Add(TableDBParameter.acpPassFlag(parAcpPassFlag))
            Params.Add(TableDBParameter.acpPassDate(parAcpPassDate))
            Params.Add(TableDBParameter.acpPassDTime(parAcpPassDTime))
            Params.Add(TableDBParameter.acpPassUser(parAcpPassUser))
            Params.Add(TableDBParameter.acpPassMoney(parAcpPassMoney))
            Params.Add(TableDBParameter.acpPassMemo(parAcpPassMemo))
            Params.Add(TableDBParameter.acpPassBat(parAcpPassBat))
            Params.Add(TableDBParameter.acmDate(parAcmDate))
            Params.Add(TableDBParameter.acpUserModifyDTime(parAcpUserModifyDTime))
            Params.Add(TableDBParameter.acpReadyFlag(parAcpReadyFlag))
            Params.Add(TableDBParameter.acpSubMemo(parAcpSubMemo))
            Params.Add(TableDBParameter.acpUnitPassFlag(parAcpUnitPassFlag))
            Params.Add(TableDBParameter.acpUnitPassDTime(parAcpUnitPassDTime))
            Params.Add(TableDBParameter.acpUnitPassUser(parAcpUnitPassUser))
            Params.Add(TableDBParameter.acpUnitPassMoney(parAcpUnitPassMoney))
            Params.Add(TableDBParameter.acpUnitPassDate(parAcpUnitPassDate))
            Params.Add(TableDBParameter.acpUnitPassMemo(parAcpUnitPassMemo))
            Params.Add(TableDBParameter.acpBatchMemo(parAcpBatchMemo))
            Params.Add(TableDBParameter.acpPayKind(parAcpPayKind))
            Params.Add(TableDBParameter.acpPayCnt(parAcpPayCnt))
            Params.Add(TableDBParameter.acpPayName(parAcpPayName))
            Params.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
            Params.Add(TableDBParameter.acmNo1(parAcmNo1))

            ' Ownership works as in UpdateData: when CheckConnection returns True this method
            ' commits or rolls back and releases the objects, otherwise the caller does.
            SqlCnCreated = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, DA.ActPay1.GetInsertSql)

            Try
                MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
                If SqlCnCreated = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If SqlCnCreated = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If SqlCnCreated = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Stamps and then deletes every row matching acmYear, acmNo, acpPayYear and acpPayNoPrv.
        ''' parAcpModifyDTime and parAcpModifyUser supply the stamp written just before removal.
        ''' Returns "Y" on success and throws on failure.
        ''' </summary>
        Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer, Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
            Dim SqlCnCreated As Boolean
            Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

            ' Exactly the six parameter names GetDeleteSql uses are added. Its two statements
            ' share them.
            Params.Add(TableDBParameter.acmYear(parAcmYear))
            Params.Add(TableDBParameter.acmNo(parAcmNo))
            Params.Add(TableDBParameter.acpPayYear(parAcpPayYear))
            Params.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
            Params.Add(TableDBParameter.acpModifyDTime(parAcpModifyDTime))
            Params.Add(TableDBParameter.acpModifyUser(parAcpModifyUser))

            ' Both the stamp and the delete run under this one command, so with a created
            ' transaction they are committed or rolled back together below.
            SqlCnCreated = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, DA.ActPay1.GetDeleteSql)

            Try
                MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
                If SqlCnCreated = True Then parSqlTrans.Commit()
                Return "Y"
            Catch ex As Exception
                If SqlCnCreated = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If SqlCnCreated = True Then
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns rows filtered by any non-zero keys plus the optional select, WHERE and ORDER BY
        ''' text, in a DataTable named after the table. With a transaction supplied, the query runs
        ''' on the caller's connection and leaves it open.
        ''' </summary>
        Public Shared Function GetSelectDT(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
            ' Params points at the caller's collection when one is passed, so key parameters are
            ' appended to that same collection. Callers can pre-fill it with parameters that
            ' parWhereTxt refers to.
            Dim Params As MyDBTools.DBBaseTool.ParameterCollection = parParams
            If Params Is Nothing Then Params = New MyDBTools.DBBaseTool.ParameterCollection
            ' A parameter is added only for a non-zero key, and GetSelectSql adds the matching
            ' condition only for a key above zero. For zero keys, neither the parameter nor the
            ' condition appears.
            If parAcmYear <> 0 Then
                Params.Add(TableDBParameter.acmYear(parAcmYear))
            End If

            If parAcmNo <> 0 Then
                Params.Add(TableDBParameter.acmNo(parAcmNo))
            End If

            If parAcpPayYear <> 0 Then
                Params.Add(TableDBParameter.acpPayYear(parAcpPayYear))
            End If

            If parAcpPayNo <> 0 Then
                Params.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            End If

            If parAcpPayNo1 <> 0 Then
                Params.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
            End If

            Try
                ' The same key values drive both the parameter list above and the conditions in
                ' the text, keeping each "@par" name paired with its value.
                Dim SqlTxt As String = ActPay1.GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parSelectTxt, parWhereTxt, parOrderTxt)

                ' CreateSqlCommand receives the caller's command, connection and transaction by
                ' reference. When they are given, the query joins the caller's transaction.
                Dim SQLcm As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(SqlTxt, Params, parSqlCm, parSqlCn, parSqlTrans)
                Dim DT As DataTable = MyDBTools.DBSQLTool.GetDBTable(SQLcm)
                ' Naming the table lets AutoUpdateDataToDBSrv later send edited rows of this same
                ' DataTable back to actPay1.
                DT.TableName = DA.ActPay1.TableName
                Return DT
            Catch ex As Exception
                Throw ex
            Finally
                ' A connection that holds the caller's transaction stays open for the caller.
                If parSqlTrans Is Nothing Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function

        ''' <summary>
        ''' Runs a real query whose extra condition " And 1=2 " can match no row. The result has the
        ''' table's columns and types but no rows, named like any other read result.
        ''' </summary>
        Public Shared Function GetEmptyDT() As DataTable
            Return ActPay1.GetSelectDT(0, 0, 0, 0, 0, Nothing, " And 1=2 ")
        End Function

        ''' <summary>
        ''' Builds a table in memory without touching the database. Every column is string-typed,
        ''' and the Old* key columns sit beside each key in the same order UpdateData adds its
        ''' parameters.
        ''' </summary>
        Public Shared Function GetEmptyDTByStringType() As DataTable
            Dim DT As New DataTable
            ' Each key column is followed by its Old* twin, so a row can carry both the current
            ' key and the key it had before an edit, matching UpdateData's new/old pairs.
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacmYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacmNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacpPayYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacpPayNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldacpPayNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayYear1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayMonth", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayDay", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpMarkDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpTeaCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpMarkUnitNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpMarkUnitSubNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpMarkUserNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpGroupNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpCreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpCreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPassBat", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUserModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpReadyFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpSubMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUnitPassFlag", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUnitPassDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUnitPassUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUnitPassMoney", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUnitPassDate", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpUnitPassMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpBatchMemo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayKind", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayCnt", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayName", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acpPayNoPrv", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            DT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("acmNo1", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            ' Gets the same name as the read results, so this table can be handed to
            ' AutoUpdateDataToDBSrv like they are.
            DT.TableName = DA.ActPay1.TableName
            Return DT
        End Function

        ''' <summary>
        ''' Works like GetSelectDT but always selects just the five key columns. parSelectTxt is
        ''' accepted but not used.
        ''' </summary>
        Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim Params As MyDBTools.DBBaseTool.ParameterCollection = parParams
            If Params Is Nothing Then Params = New MyDBTools.DBBaseTool.ParameterCollection
            If parAcmYear <> 0 Then
                Params.Add(TableDBParameter.acmYear(parAcmYear))
            End If

            If parAcmNo <> 0 Then
                Params.Add(TableDBParameter.acmNo(parAcmNo))
            End If

            If parAcpPayYear <> 0 Then
                Params.Add(TableDBParameter.acpPayYear(parAcpPayYear))
            End If

            If parAcpPayNo <> 0 Then
                Params.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            End If

            If parAcpPayNo1 <> 0 Then
                Params.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
            End If

            ' This select list replaces the default " Select * ". GetSelectSql appends FROM, the
            ' key conditions, parWhereTxt and the ORDER BY after it.
            Dim SelectTxt As String
            SelectTxt = " Select " & TableDBColName.acmYear

            SelectTxt &= ", " & TableDBColName.acmNo

            SelectTxt &= ", " & TableDBColName.acpPayYear

            SelectTxt &= ", " & TableDBColName.acpPayNo

            SelectTxt &= ", " & TableDBColName.acpPayNo1

            Try
                ' With no parOrderTxt, rows are sorted by the first column in this list, acmYear.
                Dim SqlTxt As String = ActPay1.GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, SelectTxt, parWhereTxt, parOrderTxt)

                Dim SQLcm As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(SqlTxt, Params, parSqlCm, parSqlCn, parSqlTrans)
                Dim DT As DataTable = MyDBTools.DBSQLTool.GetDBTable(SQLcm)
                DT.TableName = DA.ActPay1.TableName
                Return DT
            Catch ex As Exception
                Throw ex
            Finally
                If parSqlTrans Is Nothing Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function

        ''' <summary>
        ''' An in-memory table of the five key columns, typed Int32 and named from TablePKColName.
        ''' Unlike the other empty tables, it gets no TableName.
        ''' </summary>
        Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
            Dim DT As New DataTable
            Dim DC As DataColumn

            'Creating and adding of a new column
            DC = New DataColumn
            ' Column names come from TablePKColName rather than TableDBColName; each of the five
            ' columns is built the same way.
            DC.ColumnName = TablePKColName.acmYear
            DC.DataType = System.Type.GetType("System.Int32")
            DT.Columns.Add(DC)

            'Creating and adding of a new column
            DC = New DataColumn
            DC.ColumnName = TablePKColName.acmNo
            DC.DataType = System.Type.GetType("System.Int32")
            DT.Columns.Add(DC)

            'Creating and adding of a new column
            DC = New DataColumn
            DC.ColumnName = TablePKColName.acpPayYear
            DC.DataType = System.Type.GetType("System.Int32")
            DT.Columns.Add(DC)

            'Creating and adding of a new column
            DC = New DataColumn
            DC.ColumnName = TablePKColName.acpPayNo
            DC.DataType = System.Type.GetType("System.Int32")
            DT.Columns.Add(DC)

            'Creating and adding of a new column
            DC = New DataColumn
            DC.ColumnName = TablePKColName.acpPayNo1
            DC.DataType = System.Type.GetType("System.Int32")
            DT.Columns.Add(DC)

            ' The table has no rows and no primary-key constraint set; callers add rows to it
            ' themselves.
            Return DT
        End Function

        ''' <summary>
        ''' Returns one more than the largest key value found among rows matching the given non-zero
        ''' keys. The zero keys are the ones aggregated with Max. The result is returned as a
        ''' string.
        ''' </summary>
        Public Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
            Dim SqlTxt As String
            ' Parameters are added only for non-zero keys, the same rule GetSelectSql uses to add
            ' its filters.
            Dim Params As New MyDBTools.DBBaseTool.ParameterCollection

            If parAcmYear <> 0 Then
                Params.Add(TableDBParameter.acmYear(parAcmYear))
            End If

            If parAcmNo <> 0 Then
                Params.Add(TableDBParameter.acmNo(parAcmNo))
            End If

            If parAcpPayYear <> 0 Then
                Params.Add(TableDBParameter.acpPayYear(parAcpPayYear))
            End If

            If parAcpPayNo <> 0 Then
                Params.Add(TableDBParameter.acpPayNo(parAcpPayNo))
            End If

            If parAcpPayNo1 <> 0 Then
                Params.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
            End If

            ' Each zero key becomes a Max column. Example: parAcmYear = 5, parAcmNo = 7 and the
            ' rest 0 gives "Max(acpPayYear) As acpPayYear, Max(acpPayNo) As acpPayNo,
            ' Max(acpPayNo1) As acpPayNo1", filtered to acmYear 5 and acmNo 7.
            If parAcmYear = 0 Then
                ' SqlTxt starts as Nothing, which VB compares equal to "". The separator is
                ' therefore skipped before the first Max column and added before each later one.
                If SqlTxt <> Nothing Then SqlTxt &= ", "
                SqlTxt &= "Max(" & TableDBColName.acmYear & ") As " & TableDBColName.acmYear
            End If

            If parAcmNo = 0 Then
                If SqlTxt <> Nothing Then SqlTxt &= ", "
                SqlTxt &= "Max(" & TableDBColName.acmNo & ") As " & TableDBColName.acmNo
            End If

            If parAcpPayYear = 0 Then
                If SqlTxt <> Nothing Then SqlTxt &= ", "
                SqlTxt &= "Max(" & TableDBColName.acpPayYear & ") As " & TableDBColName.acpPayYear
            End If

            If parAcpPayNo = 0 Then
                If SqlTxt <> Nothing Then SqlTxt &= ", "
                SqlTxt &= "Max(" & TableDBColName.acpPayNo & ") As " & TableDBColName.acpPayNo
            End If

            If parAcpPayNo1 = 0 Then
                If SqlTxt <> Nothing Then SqlTxt &= ", "
                SqlTxt &= "Max(" & TableDBColName.acpPayNo1 & ") As " & TableDBColName.acpPayNo1
            End If

            ' Prefixing "Select" turns the Max list into a complete select text, which
            ' GetSelectSql then uses in place of " Select * ".
            SqlTxt = " Select " & SqlTxt

            Try
                ' The command is built on the caller's command, connection and transaction when
                ' they are supplied, so the lookup can see rows written earlier in the same
                ' transaction.
                Dim SQLcm As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(ActPay1.GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, SqlTxt), Params, parSqlCm, parSqlCn, parSqlTrans)
                ' Concatenating "" turns a Nothing result into an empty string, so a filter that
                ' matches no rows lands in the next branch.
                Dim MaxCode As String = MyDBTools.DBSQLTool.GetDBVal(SQLcm) & ""
                ' With no existing value the next code starts at 1.
                If MaxCode = "" Then
                    MaxCode = "1"
                ElseIf IsNumeric(MaxCode) = True Then
                    ' The result is converted to Double, incremented, and stored back in the
                    ' String variable. Example: a stored maximum of 41 returns "42".
                    MaxCode = CDbl(MaxCode) + 1
                Else
                    MaxCode = CDbl(MaxCode) + 1
                End If
                Return MaxCode
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the five key columns for the rows matching the given keys and extra text, for
        ''' filling a list control. parSelectTxt is accepted but replaced by the fixed key list.
        ''' </summary>
        Public Shared Function GetSelectDataForDDL(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim SelectTxt As String

            SelectTxt = " Select " & TableDBColName.acmYear
            SelectTxt &= ", " & TableDBColName.acmNo
            SelectTxt &= ", " & TableDBColName.acpPayYear
            SelectTxt &= ", " & TableDBColName.acpPayNo
            SelectTxt &= ", " & TableDBColName.acpPayNo1

            Try
                ' All filtering, parameter handling, connection handling and table naming come
                ' from GetSelectDT. This method only fixes the select list.
                Return GetSelectDT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, SelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Pushes the rows of one DataTable to the table named by parDT.TableName, using the DML
        ''' kind given by parSqlDMLType. It opens its own connection and transaction when the caller
        ''' supplies none.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
            Dim SqlTransCreated As Boolean
            ' This two-argument CheckConnection returns whether it created the transaction. That
            ' result decides below who commits, rolls back and disposes.
            SqlTransCreated = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
            Try
                Dim SqlDmlprep As New MyAutoUpdateDBData.SqlDmlPreparation
                With SqlDmlprep
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    ' The target table comes from the DataTable's own name. Tables from
                    ' GetSelectDT or GetEmptyDT already carry "actPay1"; a table built elsewhere
                    ' must be named before this call.
                    .TableName = parDT.TableName
                    ' UpdateData performs the writes on the connection and transaction set above,
                    ' so they take part in whatever transaction is current.
                    .UpdateData()
                End With
                ' Commits only a transaction created here. When the caller passed one in, the rows
                ' stay uncommitted until the caller commits.
                If SqlTransCreated = True Then parSqlTrans.Commit()
            Catch ex As Exception
                If SqlTransCreated = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                ' Closes the connection and disposes the transaction only when this call created
                ' them; a caller's objects stay open for further work.
                If SqlTransCreated = True Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Sends every table of the DataSet, each one to the database table named by its TableName,
        ''' with the same DML kind for all of them.
        ''' </summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
            Dim SqlTransCreated As Boolean

            ' The connection and transaction are set up once here, before the loop, so all tables
            ' share them.
            SqlTransCreated = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

            Try
                ' Each table goes to the DataTable overload with this call's connection and
                ' transaction. All tables therefore run inside the one transaction this method
                ' commits or rolls back.
                For Each DT As DataTable In parDS.Tables
                    AutoUpdateDataToDBSrv(DT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
                Next
                ' Commit happens only after every table has been written. An exception from any
                ' table skips the commit and rolls back the owned transaction, so earlier tables'
                ' writes are undone as well.
                If SqlTransCreated = True Then parSqlTrans.Commit()
            Catch ex As Exception
                If SqlTransCreated = True Then parSqlTrans.Rollback()
                Throw ex
            Finally
                If SqlTransCreated = True Then
                    MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End Sub

    End Class
End Namespace
