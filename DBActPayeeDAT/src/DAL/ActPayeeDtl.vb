' Builds the SQL for rows of the ActPayeeDtl table, keyed by aceYear, aceNo and acdNo, and runs
' that SQL through the DBSQLTool helpers. The Get...Sql functions only return parameterised text.
' InsertData, UpdateData and DeleteData fill a parameter collection through the DataModule
' TableDBParameter helpers and run that text. GetSelectDT and its wrappers add exactly the
' parameters whose placeholders GetSelectSql emitted. Every method takes an optional command,
' connection and transaction ByRef, so several calls can share one transaction, and the write
' methods let DBSQLTool.CheckConnection decide whether they commit and release those objects
' themselves. Returned DataTables are named by TableName, which AutoUpdateDataToDBSrv reads back
' as its target table.
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyEnumTools
Imports MyDataTableTool
Imports MyAutoUpdateDBData
Namespace DAL
''' <summary>
''' All members are Shared and the class keeps no state between calls; callers that want several
''' calls in one transaction carry it in the ByRef command, connection and transaction arguments.
''' </summary>
Public Class ActPayeeDtl
    ''' <summary>
    ''' Matches on aceYear and aceNo only, so every acdNo under that pair is deleted at once;
    ''' DeleteData supplies exactly these two parameters.
    ''' </summary>
    Shared Function GetDeleteSql() As String
        Dim parSQLTxt As String

        parSQLTxt =
    " Delete From  ActPayeeDtl" & vbCrLf &
    " Where 1=1 " & vbCrLf &
    " And aceYear = @paraceYear" & vbCrLf &
    " And aceNo = @paraceNo" & vbCrLf &
    "; "

        Return parSQLTxt
    End Function
    Shared Function GetEditSql() As String
        Dim parSQLTxt As String

        parSQLTxt =
    " Update ActPayeeDtl Set " & vbCrLf &
    "               aceYear = @paraceYear, aceNo = @paraceNo " & vbCrLf &
    ", acdNo = @paracdNo, acnDepositor = @paracnDepositor " & vbCrLf &
    ", acnDepositorNo = @paracnDepositorNo, acnBankName = @paracnBankName " & vbCrLf &
    ", acnBankCode = @paracnBankCode, acnBranchCode = @paracnBranchCode " & vbCrLf &
    ", acnPayName = @paracnPayName, acnMoney = @paracnMoney " & vbCrLf &
    ", acnTransferMoney = @paracnTransferMoney, acnPayFeeFlag = @paracnPayFeeFlag " & vbCrLf &
    ", acnPayFeeMoney = @paracnPayFeeMoney, acnPayTaxMoney = @paracnPayTaxMoney " & vbCrLf &
    ", acnDepositorType = @paracnDepositorType, acnPayCode = @paracnPayCode " & vbCrLf &
    ", acnPayMethod = @paracnPayMethod, acnPayID = @paracnPayID " & vbCrLf &
    ", acnPayKind = @paracnPayKind, acnInvoiceNo = @paracnInvoiceNo " & vbCrLf &
    ", acnEMail = @paracnEMail, acnAddress = @paracnAddress " & vbCrLf &
    ", acnAreaCode = @paracnAreaCode, acnTel = @paracnTel " & vbCrLf &
    ", acnDepCode = @paracnDepCode, acnDepName = @paracnDepName " & vbCrLf &
    ", acnEmpCode = @paracnEmpCode, acnEmpName = @paracnEmpName " & vbCrLf &
    ", acnMemo = @paracnMemo, acnDesc = @paracnDesc " & vbCrLf &
    ", acvPlanCode = @paracvPlanCode, acvOutlayCode = @paracvOutlayCode " & vbCrLf &
    ", acvPlanCodePN = @paracvPlanCodePN, acvOutlayCodePN = @paracvOutlayCodePN " & vbCrLf &
    ", acvOutlayYear = @paracvOutlayYear, acnCateCode = @paracnCateCode, mmsMailCode = @parmmsMailCode " & vbCrLf &
    "                    Where 1=1 " & vbCrLf &
    "                And aceYear = @parOldaceYear" & vbCrLf &
    "                And aceNo = @parOldaceNo" & vbCrLf &
    "                And acdNo = @parOldacdNo" & vbCrLf &
    ""

        Return parSQLTxt
    End Function
    Shared Function GetInsertSql() As String
        Dim parSQLTxt As String
        parSQLTxt =
            " Insert Into ActPayeeDtl ( " & vbCrLf &
            "aceYear , aceNo , acdNo" & vbCrLf &
            " , acnDepositor , acnDepositorNo , acnBankName" & vbCrLf &
            " , acnBankCode , acnBranchCode , acnPayName" & vbCrLf &
            " , acnMoney , acnTransferMoney , acnPayFeeFlag" & vbCrLf &
            " , acnPayFeeMoney , acnPayTaxMoney , acnDepositorType" & vbCrLf &
            " , acnPayCode , acnPayMethod , acnPayID" & vbCrLf &
            " , acnPayKind , acnInvoiceNo , acnEMail" & vbCrLf &
            " , acnAddress , acnAreaCode , acnTel" & vbCrLf &
            " , acnDepCode , acnDepName , acnEmpCode" & vbCrLf &
            " , acnEmpName , acnMemo , acnDesc" & vbCrLf &
            " , acvPlanCode , acvOutlayCode , acvPlanCodePN" & vbCrLf &
            " , acvOutlayCodePN , acvOutlayYear , acnCateCode" & vbCrLf &
            " , mmsMailCode                       " & vbCrLf &
            "                                  ) Values (" & vbCrLf &
            "@paraceYear , @paraceNo , @paracdNo" & vbCrLf &
            " , @paracnDepositor , @paracnDepositorNo , @paracnBankName" & vbCrLf &
            " , @paracnBankCode , @paracnBranchCode , @paracnPayName" & vbCrLf &
            " , @paracnMoney , @paracnTransferMoney , @paracnPayFeeFlag" & vbCrLf &
            " , @paracnPayFeeMoney , @paracnPayTaxMoney , @paracnDepositorType" & vbCrLf &
            " , @paracnPayCode , @paracnPayMethod , @paracnPayID" & vbCrLf &
            " , @paracnPayKind , @paracnInvoiceNo , @paracnEMail" & vbCrLf &
            " , @paracnAddress , @paracnAreaCode , @paracnTel" & vbCrLf &
            " , @paracnDepCode , @paracnDepName , @paracnEmpCode" & vbCrLf &
            " , @paracnEmpName , @paracnMemo , @paracnDesc" & vbCrLf &
            " , @paracvPlanCode , @paracvOutlayCode , @paracvPlanCodePN" & vbCrLf &
            " , @paracvOutlayCodePN , @paracvOutlayYear , @paracnCateCode" & vbCrLf &
            " , @parmmsMailCode                       " & vbCrLf &
            "                            )"

        Return parSQLTxt
    End Function
    Public Shared Function GetSelectSql( _
            Optional ByVal paraceYear As Integer = Nothing _
    , Optional ByVal paraceNo As Integer = Nothing _
    , Optional ByVal paracdNo As Integer = Nothing _
    , Optional ByVal parSelectTxt As String = Nothing _
    , Optional ByVal parWhereTxt As String = Nothing _
    , Optional ByVal parOrderTxt As String = Nothing _
    ) As String
        Dim parSQLTxt As String

        ' A Nothing or an empty parSelectTxt both count as not given here; custom text must start
        ' with Select itself and may use the PD, PN, O and K aliases of the joins below.
        If parSelectTxt <> Nothing Then
            parSQLTxt = parSelectTxt
        Else
            ' Plan and outlay names are looked up in the code version given by the row's
            ' acvOutlayYear; Left Joins keep a detail row even when no name matches, and the name
            ' column is then NULL.
            parSQLTxt = " Select PD.*, PN.plnPlanName As acvPlanName, O.oulOutlayName As acvOutlayName, K.pekName As acnSubKindName "
        End If
        parSQLTxt = parSQLTxt & "" &
        "  From  ActPayeeDtl PD " & vbCrLf &
        "      Left Join codPlanCode PN On PN.codCodeVer=PD.acvOutlayYear And PN.plnPlanCode=PD.acvPlanCode " & vbCrLf &
        "      Left Join codOutlayCode O ON O.codCodeVer=PD.acvOutlayYear And O.oulOutlayCode=PD.acvOutlayCode " & vbCrLf &
        "      Left Join codActPayeeKind K On K.pekCode=PD.acnSubKind " & vbCrLf &
        "  Where 1=1 " & vbCrLf

        ' Integer Nothing is 0, so an omitted aceYear is still tested, against 0.
        parSQLTxt = parSQLTxt & " And aceYear =  @paraceYear"
        ' A key of 0 is treated as omitted, so this argument cannot select rows whose aceNo is 0;
        ' the same holds for acdNo below.
        If paraceNo <> Nothing Then
            parSQLTxt = parSQLTxt & " And aceNo =  @paraceNo"

        End If

        If paracdNo <> Nothing Then
            parSQLTxt = parSQLTxt & " And acdNo =  @paracdNo"

        End If

        ' parWhereTxt is appended as raw SQL right after the key tests, so it must begin with its
        ' own And, as GetEmptyDT's ' And 1=2 ' does, and any @ names it uses need parameters in
        ' the caller's collection.
        If parWhereTxt <> Nothing Then
            parSQLTxt = parSQLTxt & parWhereTxt
        End If

        parSQLTxt = parSQLTxt & "" &
        "  Order By  "
        ' Without parOrderTxt the query orders by ordinal 1, the first column of the select list.
        If parOrderTxt <> Nothing Then
            parSQLTxt = parSQLTxt & parOrderTxt
        Else
            parSQLTxt = parSQLTxt & "  1  "
        End If


        Return parSQLTxt
    End Function
    ''' <summary>
    ''' Lower-case name given to the DataTables that GetSelectDT, GetPrimaryKeyDataDT and
    ''' GetEmptyDTByStringType return; AutoUpdateDataToDBSrv takes its target from
    ''' DataTable.TableName, so those tables can go straight back to it.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            TableName = "actPayeeDtl"
        End Get

    End Property
    ''' <summary>
    ''' Rewrites the row matched by the old keys with every value passed. Since the SQL sets all
    ''' columns, an omitted argument is not skipped: numeric ones are sent as 0 and string ones as
    ''' Nothing, whatever the parameter helpers make of that, so callers should pass the full row.
    ''' Returns "Y" on success and rethrows any failure after the rollback below.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, ByVal parAcdNo As Integer _
    , Optional ByVal parAcnDepositor As String = Nothing _
    , Optional ByVal parAcnDepositorNo As String = Nothing _
    , Optional ByVal parAcnBankName As String = Nothing _
    , Optional ByVal parAcnBankCode As String = Nothing _
    , Optional ByVal parAcnBranchCode As String = Nothing _
    , Optional ByVal parAcnPayName As String = Nothing _
    , Optional ByVal parAcnMoney As Double = Nothing _
    , Optional ByVal parAcnTransferMoney As Double = Nothing _
    , Optional ByVal parAcnPayFeeFlag As String = Nothing _
    , Optional ByVal parAcnPayFeeMoney As Double = Nothing _
    , Optional ByVal parAcnPayTaxMoney As Double = Nothing _
    , Optional ByVal parAcnDepositorType As String = Nothing _
    , Optional ByVal parAcnPayCode As String = Nothing _
    , Optional ByVal parAcnPayMethod As String = Nothing _
    , Optional ByVal parAcnPayID As String = Nothing _
    , Optional ByVal parAcnPayKind As String = Nothing _
    , Optional ByVal parAcnInvoiceNo As String = Nothing _
    , Optional ByVal parAcnEMail As String = Nothing _
    , Optional ByVal parAcnAddress As String = Nothing _
    , Optional ByVal parAcnAreaCode As String = Nothing _
    , Optional ByVal parAcnTel As String = Nothing _
    , Optional ByVal parAcnDepCode As String = Nothing _
    , Optional ByVal parAcnDepName As String = Nothing _
    , Optional ByVal parAcnEmpCode As String = Nothing _
    , Optional ByVal parAcnEmpName As String = Nothing _
    , Optional ByVal parAcnMemo As String = Nothing _
    , Optional ByVal parAcnDesc As String = Nothing _
    , Optional ByVal parAcvPlanCode As String = Nothing _
    , Optional ByVal parAcvOutlayCode As String = Nothing _
    , Optional ByVal parAcvPlanCodePN As String = Nothing _
    , Optional ByVal parAcvOutlayCodePN As String = Nothing _
    , Optional ByVal parAcvOutlayYear As Integer = Nothing _
    , Optional ByVal parAcnCateCode As String = Nothing _
    , Optional ByVal parMmsMailCode As String = Nothing _
    , Optional ByVal parOldAceYear As Integer = Nothing _
    , Optional ByVal parOldAceNo As Integer = Nothing _
    , Optional ByVal parOldAcdNo As Integer = Nothing _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    ) As String
        ' The collection is new on every call, so parameters from one call never appear in
        ' another.
        Dim parParams As New DBBaseTool.ParameterCollection
        Dim bolCloseConnection As Boolean
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        ' An old key of 0 counts as not given and falls back to the new key, so a call without old
        ' keys updates the row in place. For example, parAceNo 5 with parOldAceNo 3 moves the row
        ' with aceNo 3 to 5, while parOldAceNo 0 looks for aceNo 5. A row whose old key really is
        ' 0 cannot be named as the old key this way.
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.OldaceYear(IIf(parOldAceYear <> Nothing, parOldAceYear, parAceYear)))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.OldaceNo(IIf(parOldAceNo <> Nothing, parOldAceNo, parAceNo)))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acdNo(parAcdNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.OldacdNo(IIf(parOldAcdNo <> Nothing, parOldAcdNo, parAcdNo)))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepositor(parAcnDepositor))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepositorNo(parAcnDepositorNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnBankName(parAcnBankName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnBankCode(parAcnBankCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnBranchCode(parAcnBranchCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayName(parAcnPayName))
        ' Double Nothing is 0, so an omitted amount is written as 0 and does not keep the stored
        ' value.
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnMoney(parAcnMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnTransferMoney(parAcnTransferMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayFeeFlag(parAcnPayFeeFlag))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayFeeMoney(parAcnPayFeeMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayTaxMoney(parAcnPayTaxMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepositorType(parAcnDepositorType))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayCode(parAcnPayCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayMethod(parAcnPayMethod))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayID(parAcnPayID))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayKind(parAcnPayKind))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnInvoiceNo(parAcnInvoiceNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnEMail(parAcnEMail))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnAddress(parAcnAddress))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnAreaCode(parAcnAreaCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnTel(parAcnTel))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepCode(parAcnDepCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepName(parAcnDepName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnEmpCode(parAcnEmpCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnEmpName(parAcnEmpName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnMemo(parAcnMemo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDesc(parAcnDesc))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvPlanCode(parAcvPlanCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnCateCode(parAcnCateCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.mmsMailCode(parMmsMailCode))
        ' CheckConnection receives the command, transaction and connection ByRef together with the
        ' parameters and the SQL; its Boolean result alone decides below whether this method
        ' commits or rolls back and then releases the command and connection, and when it is False
        ' none of that happens here.
        bolCloseConnection = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, _
        parParams, _
         GetEditSql)
        Try
            ' GetDBVal runs the prepared statement; its return value is not used, and success
            ' means only that no exception was raised.
            DBSQLTool.GetDBVal(parSqlCm)
            If bolCloseConnection = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If bolCloseConnection = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup runs on success and on failure alike; afterwards the caller's ByRef command
            ' and connection variables point to disposed objects and must not be reused.
            If bolCloseConnection = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Adds one row. The arguments mirror UpdateData without the old keys, since the insert has no
    ''' WHERE clause; the three keys are required, and GetMaxPKCode can supply the next acdNo
    ''' beforehand. Omitted amounts are stored as 0. Returns "Y" and follows the same commit,
    ''' rollback and release rule as UpdateData.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, ByVal parAcdNo As Integer _
    , Optional ByVal parAcnDepositor As String = Nothing _
    , Optional ByVal parAcnDepositorNo As String = Nothing _
    , Optional ByVal parAcnBankName As String = Nothing _
    , Optional ByVal parAcnBankCode As String = Nothing _
    , Optional ByVal parAcnBranchCode As String = Nothing _
    , Optional ByVal parAcnPayName As String = Nothing _
    , Optional ByVal parAcnMoney As Double = Nothing _
    , Optional ByVal parAcnTransferMoney As Double = Nothing _
    , Optional ByVal parAcnPayFeeFlag As String = Nothing _
    , Optional ByVal parAcnPayFeeMoney As Double = Nothing _
    , Optional ByVal parAcnPayTaxMoney As Double = Nothing _
    , Optional ByVal parAcnDepositorType As String = Nothing _
    , Optional ByVal parAcnPayCode As String = Nothing _
    , Optional ByVal parAcnPayMethod As String = Nothing _
    , Optional ByVal parAcnPayID As String = Nothing _
    , Optional ByVal parAcnPayKind As String = Nothing _
    , Optional ByVal parAcnInvoiceNo As String = Nothing _
    , Optional ByVal parAcnEMail As String = Nothing _
    , Optional ByVal parAcnAddress As String = Nothing _
    , Optional ByVal parAcnAreaCode As String = Nothing _
    , Optional ByVal parAcnTel As String = Nothing _
    , Optional ByVal parAcnDepCode As String = Nothing _
    , Optional ByVal parAcnDepName As String = Nothing _
    , Optional ByVal parAcnEmpCode As String = Nothing _
    , Optional ByVal parAcnEmpName As String = Nothing _
    , Optional ByVal parAcnMemo As String = Nothing _
    , Optional ByVal parAcnDesc As String = Nothing _
    , Optional ByVal parAcvPlanCode As String = Nothing _
    , Optional ByVal parAcvOutlayCode As String = Nothing _
    , Optional ByVal parAcvPlanCodePN As String = Nothing _
    , Optional ByVal parAcvOutlayCodePN As String = Nothing _
    , Optional ByVal parAcvOutlayYear As Integer = Nothing _
    , Optional ByVal parAcnCateCode As String = Nothing _
    , Optional ByVal parMmsMailCode As String = Nothing _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    ) As String
        Dim parParams As New DBBaseTool.ParameterCollection
        Dim bolCloseConnection As Boolean
        ' Unlike the select methods, all three keys are added unconditionally, because the insert
        ' text always uses all three placeholders.
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acdNo(parAcdNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepositor(parAcnDepositor))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepositorNo(parAcnDepositorNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnBankName(parAcnBankName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnBankCode(parAcnBankCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnBranchCode(parAcnBranchCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayName(parAcnPayName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnMoney(parAcnMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnTransferMoney(parAcnTransferMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayFeeFlag(parAcnPayFeeFlag))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayFeeMoney(parAcnPayFeeMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayTaxMoney(parAcnPayTaxMoney))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepositorType(parAcnDepositorType))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayCode(parAcnPayCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayMethod(parAcnPayMethod))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayID(parAcnPayID))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnPayKind(parAcnPayKind))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnInvoiceNo(parAcnInvoiceNo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnEMail(parAcnEMail))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnAddress(parAcnAddress))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnAreaCode(parAcnAreaCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnTel(parAcnTel))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepCode(parAcnDepCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDepName(parAcnDepName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnEmpCode(parAcnEmpCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnEmpName(parAcnEmpName))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnMemo(parAcnMemo))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnDesc(parAcnDesc))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvPlanCode(parAcvPlanCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acnCateCode(parAcnCateCode))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.mmsMailCode(parMmsMailCode))
        bolCloseConnection = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, _
        parParams, _
         GetInsertSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)

            If bolCloseConnection = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If bolCloseConnection = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bolCloseConnection = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes every detail row under the aceYear and aceNo pair; there is no acdNo argument. The
    ''' function has no As clause, so its "Y" result comes back as Object. Commit, rollback and
    ''' release follow the same CheckConnection rule as UpdateData.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    )
        Dim parParams As New DBBaseTool.ParameterCollection
        Dim bolCloseConnection As Boolean
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))
        bolCloseConnection = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, _
       parParams, _
        GetDeleteSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If bolCloseConnection = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If bolCloseConnection = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bolCloseConnection = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs GetSelectSql's query and returns the rows as a DataTable named by TableName. Parameters
    ''' are built to match the placeholders: aceYear always, aceNo and acdNo only when nonzero, the
    ''' same tests GetSelectSql applies. Changing one of these tests without the other leaves a
    ''' placeholder unbound or adds a parameter the SQL never uses.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parAceYear As Integer = Nothing _
    , Optional ByVal parAceNo As Integer = Nothing _
    , Optional ByVal parAcdNo As Integer = Nothing _
    , Optional ByVal parSelectTxt As String = Nothing _
    , Optional ByVal parWhereTxt As String = Nothing _
    , Optional ByVal parOrderTxt As String = Nothing _
    , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    ) As System.Data.DataTable
        ' parParams is ByRef and the local refers to the same collection, so the key parameters
        ' added below also land in the caller's collection; reusing one collection for a second
        ' call adds the keys to it again.
        Dim parParamsTmp As DBBaseTool.ParameterCollection = parParams

        If parParamsTmp Is Nothing Then
            parParamsTmp = New DBBaseTool.ParameterCollection
        End If

        ' An omitted year is sent as 0, so results are limited to rows whose aceYear is 0 rather
        ' than covering all years.
        parParamsTmp.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        If parAceNo <> Nothing Then
            parParamsTmp.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))

        End If
        If parAcdNo <> Nothing Then
            parParamsTmp.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acdNo(parAcdNo))

        End If

        Try
            ' Command, connection and transaction are passed ByRef to CreateSqlCommand; unlike
            ' GetPrimaryKeyDataDT, this method does not close the connection afterwards.
            Dim dt As System.Data.DataTable = _
            DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand( _
            GetSelectSql(parAceYear, parAceNo, parAcdNo, parSelectTxt, parWhereTxt, parOrderTxt _
            ), parParamsTmp, parSqlCm, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the columns of the default select, joined name columns included, with no rows. All
    ''' keys are 0, so only aceYear = 0 is tested, and the appended ' And 1=2 ' can never be true.
    ''' The query still runs against the database, so the column types come from the database.
    ''' </summary>
    Public Shared Function GetEmptyDT() As System.Data.DataTable
        Dim parAceYear As Integer = Nothing
        Dim parAceNo As Integer = Nothing
        Dim parAcdNo As Integer = Nothing
        Dim parWhereTxt As String = " And 1=2 "

        Return GetSelectDT(parAceYear, parAceNo, parAcdNo, Nothing, parWhereTxt)
    End Function
    ''' <summary>
    ''' Builds the table without touching the database, with every column typed as string through
    ''' DataColumnTool. It carries Old key columns matching UpdateData's old-key arguments but none
    ''' of the joined name columns of the default select, so its layout differs from GetEmptyDT's.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As System.Data.DataTable
        Dim dt As New DataTable

        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("aceYear", DataColumnTool.DataColumnDataType.TypeString))
        ' Each key column is followed by its Old copy, the same pairing UpdateData uses for the
        ' new keys and the WHERE keys.
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldaceYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("aceNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldaceNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acdNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacdNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnDepositor", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnDepositorNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnBankName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnBankCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnBranchCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnTransferMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayFeeFlag", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayFeeMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayTaxMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnDepositorType", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayMethod", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayID", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnPayKind", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnInvoiceNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnEMail", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnAddress", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnAreaCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnTel", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnDepCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnDepName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnEmpCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnEmpName", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnMemo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnDesc", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCodePN", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCodePN", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acnCateCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("mmsMailCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.TableName = TableName
        Return dt
    End Function
    ''' <summary>
    ''' Applies the same key filtering and parameter sharing as GetSelectDT but selects only
    ''' aceYear, aceNo and acdNo, and closes a connection that carries no transaction once the query
    ''' has run.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAceYear As Integer = Nothing _
    , Optional ByVal parAceNo As Integer = Nothing _
    , Optional ByVal parAcdNo As Integer = Nothing _
    , Optional ByVal parSelectTxt As String = Nothing _
    , Optional ByVal parWhereTxt As String = Nothing _
    , Optional ByVal parOrderTxt As String = Nothing _
    , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    ) As System.Data.DataTable
        Dim parParamsTmp As DBBaseTool.ParameterCollection = parParams
        If parParamsTmp Is Nothing Then
            parParamsTmp = New DBBaseTool.ParameterCollection
        End If
        ' As in GetSelectDT, a zero aceYear is added too, because the SQL always refers to
        ' @paraceYear.
        parParamsTmp.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        If parAceNo <> Nothing Then
            parParamsTmp.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))
        End If
        If parAcdNo <> Nothing Then
            parParamsTmp.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acdNo(parAcdNo))
        End If
        Dim parSelectTxtTmp As String
        parSelectTxtTmp = " Select aceYear, aceNo, acdNo"
        Try
            Dim dt As System.Data.DataTable = _
            DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand( _
             GetSelectSql(parAceYear, parAceNo, parAcdNo, parSelectTxtTmp, parWhereTxt, parOrderTxt), _
             parParamsTmp, _
             parSqlCm, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then
                DBSQLTool.CloseCn(parSqlCn)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds an empty table of three Int32 key columns locally, taking the column names from
    ''' TablePKColName rather than from literal strings; unlike the other empty tables, its
    ''' TableName is left unset.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As System.Data.DataTable
        Dim parDT As New System.Data.DataTable
        Dim parDC As System.Data.DataColumn
        parDC = New System.Data.DataColumn
        parDC.ColumnName = DB.ActPayee.DAT.DataModule.actPayeeDtl.TablePKColName.aceYear
        parDC.DataType = System.Type.GetType("System.Int32")
        parDT.Columns.Add(parDC)
        parDC = New System.Data.DataColumn
        parDC.ColumnName = DB.ActPayee.DAT.DataModule.actPayeeDtl.TablePKColName.aceNo
        parDC.DataType = System.Type.GetType("System.Int32")
        parDT.Columns.Add(parDC)
        parDC = New System.Data.DataColumn
        parDC.ColumnName = DB.ActPayee.DAT.DataModule.actPayeeDtl.TablePKColName.acdNo
        parDC.DataType = System.Type.GetType("System.Int32")
        parDT.Columns.Add(parDC)
        Return parDT
    End Function
    ''' <summary>
    ''' Returns, as a string, one more than the largest stored value of each key passed as 0, among
    ''' rows matching the keys that were given. Example: with aceYear and aceNo 12 given and
    ''' parAcdNo omitted, the select is ' Select Max(acdNo) As acdNo' over the rows with those two
    ''' keys; if their highest acdNo is 4 the result is "5", and if the value comes back empty the
    ''' result is "1".
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parAceYear As Integer = Nothing _
    , Optional ByVal parAceNo As Integer = Nothing _
    , Optional ByVal parAcdNo As Integer = Nothing _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    ) As String
        Dim parParams As New DBBaseTool.ParameterCollection
        parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        If parAceNo <> Nothing Then
            parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))
        End If
        If parAcdNo <> Nothing Then
            parParams.Add(DB.ActPayee.DAT.DataModule.actPayeeDtl.TableDBParameter.acdNo(parAcdNo))
        End If
        Dim parSelectTxt As String
        Dim parMaxPKCode As String
        ' Each key passed as 0 adds a Max column. The local starts as Nothing, which compares
        ' equal to empty, so a comma is added only once a column is already in the list.
        If parAceYear = Nothing Then
            If parSelectTxt <> Nothing Then
                parSelectTxt = parSelectTxt & ", "
            End If
            parSelectTxt = parSelectTxt & "Max(aceYear) As aceYear"
        End If
        If parAceNo = Nothing Then
            If parSelectTxt <> Nothing Then
                parSelectTxt = parSelectTxt & ", "
            End If
            parSelectTxt = parSelectTxt & "Max(aceNo) As aceNo"
        End If
        If parAcdNo = Nothing Then
            If parSelectTxt <> Nothing Then
                parSelectTxt = parSelectTxt & ", "
            End If
            parSelectTxt = parSelectTxt & "Max(acdNo) As acdNo"
        End If
        ' The leading ' Select ' makes the list into custom select text for GetSelectSql, which
        ' then adds the FROM clause, the joins, the key tests and Order By 1.
        parSelectTxt = " Select " & parSelectTxt
        Try
            ' Appending "" turns whatever GetDBVal returns, Nothing included, into a string, so
            ' the emptiness test below works.
            parMaxPKCode = _
           DBSQLTool.GetDBVal(DBSQLTool.CreateSqlCommand( _
           GetSelectSql(parAceYear, parAceNo, parAcdNo, parSelectTxt, Nothing, Nothing), _
           parParams, _
           parSqlCm, parSqlCn, parSqlTrans)) & ""
            ' Empty means no stored value, so numbering starts at 1; a numeric string such as "41"
            ' is converted, incremented to 42, and held by the string variable as "42".
            If parMaxPKCode = "" Then
                parMaxPKCode = "1"
            ElseIf IsNumeric(parMaxPKCode) = True Then
                parMaxPKCode = CInt(parMaxPKCode) + 1
            Else
                parMaxPKCode = parMaxPKCode + 1
            End If
            Return parMaxPKCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns only the three key columns by going through GetSelectDT, so it keeps GetSelectDT's
    ''' key filtering, its shared parameter collection and its table name.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parAceYear As Integer = Nothing _
    , Optional ByVal parAceNo As Integer = Nothing _
    , Optional ByVal parAcdNo As Integer = Nothing _
    , Optional ByVal parSelectTxt As String = Nothing _
    , Optional ByVal parWhereTxt As String = Nothing _
    , Optional ByVal parOrderTxt As String = Nothing _
    , Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing _
    , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
    , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
    , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
    ) As System.Data.DataTable
        Dim parSelectTxtTmp As String
        parSelectTxtTmp = " Select aceYear, aceNo, acdNo"
        Try
            Return GetSelectDT(parAceYear, parAceNo, parAcdNo, parSelectTxtTmp, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Configures a SqlDmlPreparation with the DataTable, its TableName, the DML type, the
    ''' connection and the transaction, then calls its UpdateData. This overload uses the
    ''' two-argument CheckConnection because it builds no command or parameter set. When that call
    ''' returns True, this method commits or rolls back and then closes the connection and disposes
    ''' the transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As System.Data.DataTable, _
    ByVal parSqlDMLType As EnumClass.SqlDMLType, _
    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
    Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bolCloseConnection As Boolean
        bolCloseConnection = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim parSqlDml As New SqlDmlPreparation
            With parSqlDml
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target comes from the DataTable's own name, not from this class's TableName,
                ' so any table name may be passed; tables named by this class carry 'actPayeeDtl'.
                .TableName = parDT.TableName
                .UpdateData()
            End With
            If bolCloseConnection = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bolCloseConnection = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bolCloseConnection = True Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Writes each table of the DataSet in turn by calling the DataTable overload with the same
    ''' connection and transaction, so all the tables share one transaction and a failure in any of
    ''' them reaches the Catch below. Commit, rollback and cleanup here follow this call's own
    ''' CheckConnection result.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As System.Data.DataSet, _
    ByVal parSqlDMLType As EnumClass.SqlDMLType, _
    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
    Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim bolCloseConnection As Boolean
        bolCloseConnection = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            For Each itm As DataTable In parDS.Tables
                ' Nothing is passed for the command, and each table's own TableName picks its
                ' target, so the DataSet may hold tables other than actPayeeDtl.
                AutoUpdateDataToDBSrv(itm, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If bolCloseConnection = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bolCloseConnection = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If bolCloseConnection = True Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
