Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool
Imports MyAutoUpdateDBData
Imports C = DB.ActMixPay.DAT.DataModule.actPay

Namespace DAL
    Public Class ActPay

#Region "SQL Preparation"

    ''' <summary>
    ''' Builds a two-statement batch. The first statement stamps acpModifyDTime and acpModifyUser on
    ''' the matching rows, and the second deletes them. Both use the same four filters, so the stamp
    ''' reaches exactly the rows the delete removes. The match is on acpPayNoPrv rather than
    ''' acpPayNo, so callers must pass the value stored in that column, as DeleteData does.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim DoSql As String

        DoSql = " Update actPay Set " & vbCrLf
        DoSql += "acpModifyDTime = @paracpModifyDTime" & vbCrLf
        DoSql += ", acpModifyUser = @paracpModifyUser" & vbCrLf
        ' "Where 1=1" lets each following condition start with " And" without tracking which
        ' condition comes first.
        DoSql += " Where 1=1 " & vbCrLf
        DoSql += " And acmYear = @paracmYear" & vbCrLf
        DoSql += " And acmNo = @paracmNo" & vbCrLf
        DoSql += " And acpPayYear = @paracpPayYear" & vbCrLf
        DoSql += " And acpPayNoPrv = @paracpPayNoPrv" & vbCrLf
        ' The semicolon separates the update from the delete, so a single execution of this text
        ' runs both, in the order written.
        DoSql += "; " & vbCrLf
        DoSql += " Delete From  ActPay" & vbCrLf
        DoSql += " Where 1=1 " & vbCrLf
        DoSql += " And acmYear = @paracmYear" & vbCrLf
        DoSql += " And acmNo = @paracmNo" & vbCrLf
        DoSql += " And acpPayYear = @paracpPayYear" & vbCrLf
        DoSql += " And acpPayNoPrv = @paracpPayNoPrv" & vbCrLf
        DoSql += "; "

        GetDeleteSql = DoSql
    End Function

    Public Shared Function GetEditSql() As String
        Dim DoSql As String

        DoSql = " Update ActPay Set " & vbCrLf
        ' The key columns are reassigned here as well; when the old and new key values are equal,
        ' the same values are simply written back.
        DoSql += "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf
        DoSql += ", acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo " & vbCrLf
        DoSql += ", acpPayMonth = @paracpPayMonth, acpPayDay = @paracpPayDay " & vbCrLf
        DoSql += ", acpPayKind = @paracpPayKind, acpBgtUnitNo = @paracpBgtUnitNo " & vbCrLf
        DoSql += ", acpMarkDate = @paracpMarkDate, acpTeaCode = @paracpTeaCode " & vbCrLf
        DoSql += ", acpMarkUnitNo = @paracpMarkUnitNo, acpMarkUnitSubNo = @paracpMarkUnitSubNo " & vbCrLf
        DoSql += ", acpMarkUserNo = @paracpMarkUserNo, acpMoney = @paracpMoney " & vbCrLf
        DoSql += ", acpMemo = @paracpMemo, acpDtlMoney = @paracpDtlMoney " & vbCrLf
        DoSql += ", acpPayCnt = @paracpPayCnt, acpProdVisaKind = @paracpProdVisaKind " & vbCrLf
        DoSql += ", acpGroupNo = @paracpGroupNo, acpCreateDTime = @paracpCreateDTime " & vbCrLf
        DoSql += ", acpCreateUser = @paracpCreateUser, acpModifyDTime = @paracpModifyDTime " & vbCrLf
        DoSql += ", acpModifyUser = @paracpModifyUser, acpPassFlag = @paracpPassFlag " & vbCrLf
        DoSql += ", acpPassDate = @paracpPassDate, acpPassMoney = @paracpPassMoney " & vbCrLf
        DoSql += ", acpPassBat = @paracpPassBat, acpPassMemo = @paracpPassMemo " & vbCrLf
        DoSql += ", acpPassDTime = @paracpPassDTime, acpPassUser = @paracpPassUser " & vbCrLf
        DoSql += ", acpBasePrice = @paracpBasePrice, acmNo1 = @paracmNo1 " & vbCrLf
        DoSql += ", acpPayName = @paracpPayName, acmDate = @paracmDate " & vbCrLf
        DoSql += ", acpUnitPassFlag = @paracpUnitPassFlag, acpUnitPassDate = @paracpUnitPassDate " & vbCrLf
        DoSql += ", acpUnitPassDTime = @paracpUnitPassDTime, acpUnitPassUser = @paracpUnitPassUser " & vbCrLf
        DoSql += ", acpUnitPassMoney = @paracpUnitPassMoney, acpUnitPassMemo = @paracpUnitPassMemo " & vbCrLf
        DoSql += ", FK_VisaNo = @parFK_VisaNo, acpAutoPrePayFlag = @paracpAutoPrePayFlag " & vbCrLf
        DoSql += ", acpEtcPayment = @paracpEtcPayment, acpSubMemo = @paracpSubMemo " & vbCrLf
        DoSql += ", acpReadyFlag = @paracpReadyFlag, acpUserModifyDTime = @paracpUserModifyDTime " & vbCrLf
        DoSql += ", acpPayHour = @paracpPayHour, acpReturnDate = @paracpReturnDate " & vbCrLf
        DoSql += ", acpPrePayDate = @paracpPrePayDate, acpEtcPayWordNum = @paracpEtcPayWordNum " & vbCrLf
        ' acpPayNoPrv is written like any other column, so an edit also replaces the value that
        ' GetDeleteSql later matches on.
        DoSql += ", acpPayNo_Old = @paracpPayNo_Old, acpBatchMemo = @paracpBatchMemo, acpPayNoPrv = @paracpPayNoPrv " & vbCrLf
        ' WHERE matches all four key columns by their old values; acpPayNoPrv takes no part in
        ' this match.
        DoSql += "                    Where 1=1 " & vbCrLf
        DoSql += "                And acmYear = @parOldacmYear" & vbCrLf
        DoSql += "                And acmNo = @parOldacmNo" & vbCrLf
        DoSql += "                And acpPayYear = @parOldacpPayYear" & vbCrLf
        DoSql += "                And acpPayNo = @parOldacpPayNo" & vbCrLf

        GetEditSql = DoSql
    End Function

    ''' <summary>
    ''' Builds the INSERT for a full row. The column list and the VALUES list follow the same order,
    ''' group for group. Adding a column therefore means placing it at the same position in both
    ''' lists and adding its parameter in InsertData.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim DoSql As String

        DoSql = " Insert Into ActPay ( " & vbCrLf
        DoSql += "acmYear , acmNo , acpPayYear" & vbCrLf
        DoSql += " , acpPayNo , acpPayMonth , acpPayDay" & vbCrLf
        DoSql += " , acpPayKind , acpBgtUnitNo , acpMarkDate" & vbCrLf
        DoSql += " , acpTeaCode , acpMarkUnitNo , acpMarkUnitSubNo" & vbCrLf
        DoSql += " , acpMarkUserNo , acpMoney , acpMemo" & vbCrLf
        DoSql += " , acpDtlMoney , acpPayCnt , acpProdVisaKind" & vbCrLf
        DoSql += " , acpGroupNo , acpCreateDTime , acpCreateUser" & vbCrLf
        DoSql += " , acpModifyDTime , acpModifyUser , acpPassFlag" & vbCrLf
        DoSql += " , acpPassDate , acpPassMoney , acpPassBat" & vbCrLf
        DoSql += " , acpPassMemo , acpPassDTime , acpPassUser" & vbCrLf
        DoSql += " , acpBasePrice , acmNo1 , acpPayName" & vbCrLf
        DoSql += " , acmDate , acpUnitPassFlag , acpUnitPassDate" & vbCrLf
        DoSql += " , acpUnitPassDTime , acpUnitPassUser , acpUnitPassMoney" & vbCrLf
        DoSql += " , acpUnitPassMemo , FK_VisaNo , acpAutoPrePayFlag" & vbCrLf
        DoSql += " , acpEtcPayment , acpSubMemo , acpReadyFlag" & vbCrLf
        DoSql += " , acpUserModifyDTime , acpPayHour , acpReturnDate" & vbCrLf
        DoSql += " , acpPrePayDate , acpEtcPayWordNum , acpPayNo_Old" & vbCrLf
        DoSql += " , acpBatchMemo , acpPayNoPrv                       " & vbCrLf
        ' This line closes the column list and opens VALUES; the extra spaces in the text have no
        ' effect on the SQL.
        DoSql += "                                  ) Values (" & vbCrLf
        DoSql += "@paracmYear , @paracmNo , @paracpPayYear" & vbCrLf
        DoSql += " , @paracpPayNo , @paracpPayMonth , @paracpPayDay" & vbCrLf
        DoSql += " , @paracpPayKind , @paracpBgtUnitNo , @paracpMarkDate" & vbCrLf
        DoSql += " , @paracpTeaCode , @paracpMarkUnitNo , @paracpMarkUnitSubNo" & vbCrLf
        DoSql += " , @paracpMarkUserNo , @paracpMoney , @paracpMemo" & vbCrLf
        DoSql += " , @paracpDtlMoney , @paracpPayCnt , @paracpProdVisaKind" & vbCrLf
        DoSql += " , @paracpGroupNo , @paracpCreateDTime , @paracpCreateUser" & vbCrLf
        DoSql += " , @paracpModifyDTime , @paracpModifyUser , @paracpPassFlag" & vbCrLf
        DoSql += " , @paracpPassDate , @paracpPassMoney , @paracpPassBat" & vbCrLf
        DoSql += " , @paracpPassMemo , @paracpPassDTime , @paracpPassUser" & vbCrLf
        DoSql += " , @paracpBasePrice , @paracmNo1 , @paracpPayName" & vbCrLf
        DoSql += " , @paracmDate , @paracpUnitPassFlag , @paracpUnitPassDate" & vbCrLf
        DoSql += " , @paracpUnitPassDTime , @paracpUnitPassUser , @paracpUnitPassMoney" & vbCrLf
        DoSql += " , @paracpUnitPassMemo , @parFK_VisaNo , @paracpAutoPrePayFlag" & vbCrLf
        DoSql += " , @paracpEtcPayment , @paracpSubMemo , @paracpReadyFlag" & vbCrLf
        DoSql += " , @paracpUserModifyDTime , @paracpPayHour , @paracpReturnDate" & vbCrLf
        DoSql += " , @paracpPrePayDate , @paracpEtcPayWordNum , @paracpPayNo_Old" & vbCrLf
        DoSql += " , @paracpBatchMemo , @paracpPayNoPrv                       " & vbCrLf
        DoSql += "                            )"

        GetInsertSql = DoSql
    End Function

    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, Optional ByVal paracmNo As Integer = 0, Optional ByVal paracpPayYear As Integer = 0, Optional ByVal paracpPayNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim DoSql As String

        ' VB compares a String with Nothing as equal for both Nothing and "", so an empty
        ' parSelectTxt also falls back to "Select *". Supplied text must include the Select
        ' keyword and its column list, because only the FROM clause onward is appended after it.
        If parSelectTxt <> Nothing Then
            DoSql = parSelectTxt
        Else
            DoSql = " Select * "
        End If
        ' The FROM text begins with spaces, so a custom select text needs no trailing space to
        ' form valid SQL.
        DoSql += "  From  ActPay" & vbCrLf
        DoSql += "                                Where 1=1 " & vbCrLf
        ' The key filters are appended without line breaks, but each begins with a space, which
        ' keeps it apart from the previous token.
        If paracmYear > 0 Then DoSql += " And acmYear =  @paracmYear"
        If paracmNo > 0 Then DoSql += " And acmNo =  @paracmNo"
        If paracpPayYear > 0 Then DoSql += " And acpPayYear =  @paracpPayYear"
        If paracpPayNo > 0 Then DoSql += " And acpPayNo =  @paracpPayNo"
        ' parWhereTxt is appended verbatim after the key filters. It must therefore begin with "
        ' And" or " Or", and any @ parameters it names must be in the collection the caller
        ' passes.
        If parWhereTxt <> Nothing Then DoSql += parWhereTxt
        ' ORDER BY is always emitted. Without parOrderTxt it sorts by ordinal 1, the first column
        ' of the select list, which keeps the SQL valid whatever columns parSelectTxt chose.
        DoSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            DoSql += parOrderTxt
        Else
            DoSql += "  1  "
        End If

        GetSelectSql = DoSql
    End Function

#End Region

#Region "DB Action"

    ''' <summary>
    ''' The name given to the DataTables this class returns. AutoUpdateDataToDBSrv reads
    ''' parDT.TableName to pick the table it writes, so tables obtained here already carry that
    ''' target.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "actPay"
        End Get
    End Property

    ''' <summary>
    ''' Updates one row found by its old key (the parOld* arguments), writes every column from the
    ''' arguments, and returns "Y" when the command runs without throwing. A column argument left
    ''' out is sent with its default (0 or Nothing), as C.TableDBParameter converts it, and that
    ''' value replaces what the row held. Callers must therefore pass every value the row should
    ''' keep. Exceptions are rethrown after the rollback branch runs.
    ''' </summary>
    Public Shared Function UpdateData( _
        ByVal parAcmYear As Integer _
        , ByVal parAcmNo As Integer _
        , ByVal parAcpPayYear As Integer _
        , ByVal parAcpPayNo As Integer _
        , Optional ByVal parAcpPayMonth As Integer = 0 _
        , Optional ByVal parAcpPayDay As Integer = 0 _
        , Optional ByVal parAcpPayKind As String = Nothing _
        , Optional ByVal parAcpBgtUnitNo As String = Nothing _
        , Optional ByVal parAcpMarkDate As String = Nothing _
        , Optional ByVal parAcpTeaCode As String = Nothing _
        , Optional ByVal parAcpMarkUnitNo As String = Nothing _
        , Optional ByVal parAcpMarkUnitSubNo As String = Nothing _
        , Optional ByVal parAcpMarkUserNo As String = Nothing _
        , Optional ByVal parAcpMoney As Double = 0 _
        , Optional ByVal parAcpMemo As String = Nothing _
        , Optional ByVal parAcpDtlMoney As Double = 0 _
        , Optional ByVal parAcpPayCnt As Integer = 0 _
        , Optional ByVal parAcpProdVisaKind As String = Nothing _
        , Optional ByVal parAcpGroupNo As String = Nothing _
        , Optional ByVal parAcpCreateDTime As String = Nothing _
        , Optional ByVal parAcpCreateUser As String = Nothing _
        , Optional ByVal parAcpModifyDTime As String = Nothing _
        , Optional ByVal parAcpModifyUser As String = Nothing _
        , Optional ByVal parAcpPassFlag As String = Nothing _
        , Optional ByVal parAcpPassDate As String = Nothing _
        , Optional ByVal parAcpPassMoney As Double = 0 _
        , Optional ByVal parAcpPassBat As Integer = 0 _
        , Optional ByVal parAcpPassMemo As String = Nothing _
        , Optional ByVal parAcpPassDTime As String = Nothing _
        , Optional ByVal parAcpPassUser As String = Nothing _
        , Optional ByVal parAcpBasePrice As Double = 0 _
        , Optional ByVal parAcmNo1 As Integer = 0 _
        , Optional ByVal parAcpPayName As String = Nothing _
        , Optional ByVal parAcmDate As String = Nothing _
        , Optional ByVal parAcpUnitPassFlag As String = Nothing _
        , Optional ByVal parAcpUnitPassDate As String = Nothing _
        , Optional ByVal parAcpUnitPassDTime As String = Nothing _
        , Optional ByVal parAcpUnitPassUser As String = Nothing _
        , Optional ByVal parAcpUnitPassMoney As Double = 0 _
        , Optional ByVal parAcpUnitPassMemo As String = Nothing _
        , Optional ByVal parFK_VisaNo As Integer = 0 _
        , Optional ByVal parAcpAutoPrePayFlag As String = Nothing _
        , Optional ByVal parAcpEtcPayment As String = Nothing _
        , Optional ByVal parAcpSubMemo As String = Nothing _
        , Optional ByVal parAcpReadyFlag As String = Nothing _
        , Optional ByVal parAcpUserModifyDTime As String = Nothing _
        , Optional ByVal parAcpPayHour As Integer = 0 _
        , Optional ByVal parAcpReturnDate As String = Nothing _
        , Optional ByVal parAcpPrePayDate As String = Nothing _
        , Optional ByVal parAcpEtcPayWordNum As String = Nothing _
        , Optional ByVal parAcpPayNo_Old As Integer = 0 _
        , Optional ByVal parAcpBatchMemo As String = Nothing _
        , Optional ByVal parAcpPayNoPrv As Integer = 0 _
        , Optional ByVal parOldAcmYear As Integer = 0 _
        , Optional ByVal parOldAcmNo As Integer = 0 _
        , Optional ByVal parOldAcpPayYear As Integer = 0 _
        , Optional ByVal parOldAcpPayNo As Integer = 0 _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As String
        ' The collection gathers every parameter that GetEditSql references: the new values and
        ' the @parOld* lookup values.
        Dim Params As New ParameterCollection
        Dim MyChkBln As Boolean

        Params.Add(C.TableDBParameter.acmYear(parAcmYear))
        ' An Integer compared with Nothing is compared with 0, so an omitted or zero old key falls
        ' back to the new key, meaning the key is not changing. Example: parAcpPayNo = 7 with
        ' parOldAcpPayNo = 3 moves the row keyed 3 to 7. With parOldAcpPayNo omitted, the WHERE
        ' looks for 7. IIf evaluates both branches and returns Object, hence the CInt; the same
        ' rule applies to the other three old keys.
        Params.Add(C.TableDBParameter.OldacmYear(CInt(IIf(parOldAcmYear <> Nothing, parOldAcmYear, parAcmYear))))
        Params.Add(C.TableDBParameter.acmNo(parAcmNo))
        Params.Add(C.TableDBParameter.OldacmNo(CInt(IIf(parOldAcmNo <> Nothing, parOldAcmNo, parAcmNo))))
        Params.Add(C.TableDBParameter.acpPayYear(parAcpPayYear))
        Params.Add(C.TableDBParameter.OldacpPayYear(CInt(IIf(parOldAcpPayYear <> Nothing, parOldAcpPayYear, parAcpPayYear))))
        Params.Add(C.TableDBParameter.acpPayNo(parAcpPayNo))
        Params.Add(C.TableDBParameter.OldacpPayNo(CInt(IIf(parOldAcpPayNo <> Nothing, parOldAcpPayNo, parAcpPayNo))))
        Params.Add(C.TableDBParameter.acpPayMonth(parAcpPayMonth))
        Params.Add(C.TableDBParameter.acpPayDay(parAcpPayDay))
        Params.Add(C.TableDBParameter.acpPayKind(parAcpPayKind))
        Params.Add(C.TableDBParameter.acpBgtUnitNo(parAcpBgtUnitNo))
        Params.Add(C.TableDBParameter.acpMarkDate(parAcpMarkDate))
        Params.Add(C.TableDBParameter.acpTeaCode(parAcpTeaCode))
        Params.Add(C.TableDBParameter.acpMarkUnitNo(parAcpMarkUnitNo))
        Params.Add(C.TableDBParameter.acpMarkUnitSubNo(parAcpMarkUnitSubNo))
        Params.Add(C.TableDBParameter.acpMarkUserNo(parAcpMarkUserNo))
        Params.Add(C.TableDBParameter.acpMoney(parAcpMoney))
        Params.Add(C.TableDBParameter.acpMemo(parAcpMemo))
        Params.Add(C.TableDBParameter.acpDtlMoney(parAcpDtlMoney))
        Params.Add(C.TableDBParameter.acpPayCnt(parAcpPayCnt))
        Params.Add(C.TableDBParameter.acpProdVisaKind(parAcpProdVisaKind))
        Params.Add(C.TableDBParameter.acpGroupNo(parAcpGroupNo))
        Params.Add(C.TableDBParameter.acpCreateDTime(parAcpCreateDTime))
        Params.Add(C.TableDBParameter.acpCreateUser(parAcpCreateUser))
        Params.Add(C.TableDBParameter.acpModifyDTime(parAcpModifyDTime))
        Params.Add(C.TableDBParameter.acpModifyUser(parAcpModifyUser))
        Params.Add(C.TableDBParameter.acpPassFlag(parAcpPassFlag))
        Params.Add(C.TableDBParameter.acpPassDate(parAcpPassDate))
        Params.Add(C.TableDBParameter.acpPassMoney(parAcpPassMoney))
        Params.Add(C.TableDBParameter.acpPassBat(parAcpPassBat))
        Params.Add(C.TableDBParameter.acpPassMemo(parAcpPassMemo))
        Params.Add(C.TableDBParameter.acpPassDTime(parAcpPassDTime))
        Params.Add(C.TableDBParameter.acpPassUser(parAcpPassUser))
        Params.Add(C.TableDBParameter.acpBasePrice(parAcpBasePrice))
        Params.Add(C.TableDBParameter.acmNo1(parAcmNo1))
        Params.Add(C.TableDBParameter.acpPayName(parAcpPayName))
        Params.Add(C.TableDBParameter.acmDate(parAcmDate))
        Params.Add(C.TableDBParameter.acpUnitPassFlag(parAcpUnitPassFlag))
        Params.Add(C.TableDBParameter.acpUnitPassDate(parAcpUnitPassDate))
        Params.Add(C.TableDBParameter.acpUnitPassDTime(parAcpUnitPassDTime))
        Params.Add(C.TableDBParameter.acpUnitPassUser(parAcpUnitPassUser))
        Params.Add(C.TableDBParameter.acpUnitPassMoney(parAcpUnitPassMoney))
        Params.Add(C.TableDBParameter.acpUnitPassMemo(parAcpUnitPassMemo))
        Params.Add(C.TableDBParameter.FK_VisaNo(parFK_VisaNo))
        Params.Add(C.TableDBParameter.acpAutoPrePayFlag(parAcpAutoPrePayFlag))
        Params.Add(C.TableDBParameter.acpEtcPayment(parAcpEtcPayment))
        Params.Add(C.TableDBParameter.acpSubMemo(parAcpSubMemo))
        Params.Add(C.TableDBParameter.acpReadyFlag(parAcpReadyFlag))
        Params.Add(C.TableDBParameter.acpUserModifyDTime(parAcpUserModifyDTime))
        Params.Add(C.TableDBParameter.acpPayHour(parAcpPayHour))
        Params.Add(C.TableDBParameter.acpReturnDate(parAcpReturnDate))
        Params.Add(C.TableDBParameter.acpPrePayDate(parAcpPrePayDate))
        Params.Add(C.TableDBParameter.acpEtcPayWordNum(parAcpEtcPayWordNum))
        Params.Add(C.TableDBParameter.acpPayNo_Old(parAcpPayNo_Old))
        Params.Add(C.TableDBParameter.acpBatchMemo(parAcpBatchMemo))
        Params.Add(C.TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))

        ' CheckConnection receives the command, transaction, connection, parameters and SQL text.
        ' Its Boolean result decides whether this method commits, rolls back and releases the
        ' objects, or leaves all of that to the caller who supplied them.
        MyChkBln = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetEditSql())

        Try
            ' Runs the command that parSqlCm holds after CheckConnection. The returned value is
            ' not used; only whether the call throws matters.
            GetDBVal(parSqlCm)

            ' Commit happens only after GetDBVal has succeeded. When MyChkBln is False nothing is
            ' committed here, and the caller must commit its own transaction.
            If MyChkBln = True Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            ' On any failure the transaction is rolled back before the exception propagates,
            ' provided this call controls it (MyChkBln True).
            If MyChkBln = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            ' This runs after success and after failure alike, but only when MyChkBln is True.
            ' Otherwise the command and connection stay open for the caller's further work in the
            ' same transaction.
            If MyChkBln = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one full row using GetInsertSql and returns "Y" on success. It follows the same
    ''' commit, rollback and cleanup rules as UpdateData. The four key arguments are required and no
    ''' key is generated here; GetMaxPKCode returns the largest existing key plus one.
    ''' </summary>
    Public Shared Function InsertData( _
        ByVal parAcmYear As Integer _
        , ByVal parAcmNo As Integer _
        , ByVal parAcpPayYear As Integer _
        , ByVal parAcpPayNo As Integer _
        , Optional ByVal parAcpPayMonth As Integer = 0 _
        , Optional ByVal parAcpPayDay As Integer = 0 _
        , Optional ByVal parAcpPayKind As String = Nothing _
        , Optional ByVal parAcpBgtUnitNo As String = Nothing _
        , Optional ByVal parAcpMarkDate As String = Nothing _
        , Optional ByVal parAcpTeaCode As String = Nothing _
        , Optional ByVal parAcpMarkUnitNo As String = Nothing _
        , Optional ByVal parAcpMarkUnitSubNo As String = Nothing _
        , Optional ByVal parAcpMarkUserNo As String = Nothing _
        , Optional ByVal parAcpMoney As Double = 0 _
        , Optional ByVal parAcpMemo As String = Nothing _
        , Optional ByVal parAcpDtlMoney As Double = 0 _
        , Optional ByVal parAcpPayCnt As Integer = 0 _
        , Optional ByVal parAcpProdVisaKind As String = Nothing _
        , Optional ByVal parAcpGroupNo As String = Nothing _
        , Optional ByVal parAcpCreateDTime As String = Nothing _
        , Optional ByVal parAcpCreateUser As String = Nothing _
        , Optional ByVal parAcpModifyDTime As String = Nothing _
        , Optional ByVal parAcpModifyUser As String = Nothing _
        , Optional ByVal parAcpPassFlag As String = Nothing _
        , Optional ByVal parAcpPassDate As String = Nothing _
        , Optional ByVal parAcpPassMoney As Double = 0 _
        , Optional ByVal parAcpPassBat As Integer = 0 _
        , Optional ByVal parAcpPassMemo As String = Nothing _
        , Optional ByVal parAcpPassDTime As String = Nothing _
        , Optional ByVal parAcpPassUser As String = Nothing _
        , Optional ByVal parAcpBasePrice As Double = 0 _
        , Optional ByVal parAcmNo1 As Integer = 0 _
        , Optional ByVal parAcpPayName As String = Nothing _
        , Optional ByVal parAcmDate As String = Nothing _
        , Optional ByVal parAcpUnitPassFlag As String = Nothing _
        , Optional ByVal parAcpUnitPassDate As String = Nothing _
        , Optional ByVal parAcpUnitPassDTime As String = Nothing _
        , Optional ByVal parAcpUnitPassUser As String = Nothing _
        , Optional ByVal parAcpUnitPassMoney As Double = 0 _
        , Optional ByVal parAcpUnitPassMemo As String = Nothing _
        , Optional ByVal parFK_VisaNo As Integer = 0 _
        , Optional ByVal parAcpAutoPrePayFlag As String = Nothing _
        , Optional ByVal parAcpEtcPayment As String = Nothing _
        , Optional ByVal parAcpSubMemo As String = Nothing _
        , Optional ByVal parAcpReadyFlag As String = Nothing _
        , Optional ByVal parAcpUserModifyDTime As String = Nothing _
        , Optional ByVal parAcpPayHour As Integer = 0 _
        , Optional ByVal parAcpReturnDate As String = Nothing _
        , Optional ByVal parAcpPrePayDate As String = Nothing _
        , Optional ByVal parAcpEtcPayWordNum As String = Nothing _
        , Optional ByVal parAcpPayNo_Old As Integer = 0 _
        , Optional ByVal parAcpBatchMemo As String = Nothing _
        , Optional ByVal parAcpPayNoPrv As Integer = 0 _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As String
        Dim Params As New ParameterCollection
        Dim MyChkBln As Boolean

        ' Only new-value parameters are added; unlike UpdateData there are no @parOld* entries,
        ' because GetInsertSql does not reference any.
        Params.Add(C.TableDBParameter.acmYear(parAcmYear))
        Params.Add(C.TableDBParameter.acmNo(parAcmNo))
        Params.Add(C.TableDBParameter.acpPayYear(parAcpPayYear))
        Params.Add(C.TableDBParameter.acpPayNo(parAcpPayNo))
        Params.Add(C.TableDBParameter.acpPayMonth(parAcpPayMonth))
        Params.Add(C.TableDBParameter.acpPayDay(parAcpPayDay))
        Params.Add(C.TableDBParameter.acpPayKind(parAcpPayKind))
        Params.Add(C.TableDBParameter.acpBgtUnitNo(parAcpBgtUnitNo))
        Params.Add(C.TableDBParameter.acpMarkDate(parAcpMarkDate))
        Params.Add(C.TableDBParameter.acpTeaCode(parAcpTeaCode))
        Params.Add(C.TableDBParameter.acpMarkUnitNo(parAcpMarkUnitNo))
        Params.Add(C.TableDBParameter.acpMarkUnitSubNo(parAcpMarkUnitSubNo))
        Params.Add(C.TableDBParameter.acpMarkUserNo(parAcpMarkUserNo))
        Params.Add(C.TableDBParameter.acpMoney(parAcpMoney))
        Params.Add(C.TableDBParameter.acpMemo(parAcpMemo))
        Params.Add(C.TableDBParameter.acpDtlMoney(parAcpDtlMoney))
        Params.Add(C.TableDBParameter.acpPayCnt(parAcpPayCnt))
        Params.Add(C.TableDBParameter.acpProdVisaKind(parAcpProdVisaKind))
        Params.Add(C.TableDBParameter.acpGroupNo(parAcpGroupNo))
        Params.Add(C.TableDBParameter.acpCreateDTime(parAcpCreateDTime))
        Params.Add(C.TableDBParameter.acpCreateUser(parAcpCreateUser))
        Params.Add(C.TableDBParameter.acpModifyDTime(parAcpModifyDTime))
        Params.Add(C.TableDBParameter.acpModifyUser(parAcpModifyUser))
        Params.Add(C.TableDBParameter.acpPassFlag(parAcpPassFlag))
        Params.Add(C.TableDBParameter.acpPassDate(parAcpPassDate))
        Params.Add(C.TableDBParameter.acpPassMoney(parAcpPassMoney))
        Params.Add(C.TableDBParameter.acpPassBat(parAcpPassBat))
        Params.Add(C.TableDBParameter.acpPassMemo(parAcpPassMemo))
        Params.Add(C.TableDBParameter.acpPassDTime(parAcpPassDTime))
        Params.Add(C.TableDBParameter.acpPassUser(parAcpPassUser))
        Params.Add(C.TableDBParameter.acpBasePrice(parAcpBasePrice))
        Params.Add(C.TableDBParameter.acmNo1(parAcmNo1))
        Params.Add(C.TableDBParameter.acpPayName(parAcpPayName))
        Params.Add(C.TableDBParameter.acmDate(parAcmDate))
        Params.Add(C.TableDBParameter.acpUnitPassFlag(parAcpUnitPassFlag))
        Params.Add(C.TableDBParameter.acpUnitPassDate(parAcpUnitPassDate))
        Params.Add(C.TableDBParameter.acpUnitPassDTime(parAcpUnitPassDTime))
        Params.Add(C.TableDBParameter.acpUnitPassUser(parAcpUnitPassUser))
        Params.Add(C.TableDBParameter.acpUnitPassMoney(parAcpUnitPassMoney))
        Params.Add(C.TableDBParameter.acpUnitPassMemo(parAcpUnitPassMemo))
        Params.Add(C.TableDBParameter.FK_VisaNo(parFK_VisaNo))
        Params.Add(C.TableDBParameter.acpAutoPrePayFlag(parAcpAutoPrePayFlag))
        Params.Add(C.TableDBParameter.acpEtcPayment(parAcpEtcPayment))
        Params.Add(C.TableDBParameter.acpSubMemo(parAcpSubMemo))
        Params.Add(C.TableDBParameter.acpReadyFlag(parAcpReadyFlag))
        Params.Add(C.TableDBParameter.acpUserModifyDTime(parAcpUserModifyDTime))
        Params.Add(C.TableDBParameter.acpPayHour(parAcpPayHour))
        Params.Add(C.TableDBParameter.acpReturnDate(parAcpReturnDate))
        Params.Add(C.TableDBParameter.acpPrePayDate(parAcpPrePayDate))
        Params.Add(C.TableDBParameter.acpEtcPayWordNum(parAcpEtcPayWordNum))
        Params.Add(C.TableDBParameter.acpPayNo_Old(parAcpPayNo_Old))
        Params.Add(C.TableDBParameter.acpBatchMemo(parAcpBatchMemo))
        Params.Add(C.TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))

        ' Same contract as UpdateData: a True result means this method commits or rolls back, then
        ' disposes the command and closes the connection.
        MyChkBln = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetInsertSql())

        Try
            GetDBVal(parSqlCm)

            If MyChkBln = True Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If MyChkBln = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            If MyChkBln = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes the rows matching acmYear, acmNo, acpPayYear and acpPayNoPrv, first stamping the
    ''' modify time and user on them within the same command. The fourth key is acpPayNoPrv, not
    ''' acpPayNo, so pass the value stored in that column. No return type is declared, so the "Y"
    ''' returned on success comes back as Object.
    ''' </summary>
    Public Shared Function DeleteData( _
        ByVal parAcmYear As Integer _
        , ByVal parAcmNo As Integer _
        , ByVal parAcpPayYear As Integer _
        , ByVal parAcpPayNoPrv As Integer _
        , Optional ByVal parAcpModifyDTime As String = Nothing _
        , Optional ByVal parAcpModifyUser As String = Nothing _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        )
        Dim Params As New ParameterCollection
        Dim MyChkBln As Boolean

        Params.Add(C.TableDBParameter.acmYear(parAcmYear))
        Params.Add(C.TableDBParameter.acmNo(parAcmNo))
        Params.Add(C.TableDBParameter.acpPayYear(parAcpPayYear))
        Params.Add(C.TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        ' Both stamp parameters are required even though the rows are deleted, because the leading
        ' UPDATE in GetDeleteSql references them.
        Params.Add(C.TableDBParameter.acpModifyDTime(parAcpModifyDTime))
        Params.Add(C.TableDBParameter.acpModifyUser(parAcpModifyUser))

        ' The command, transaction and connection are committed and released here only when
        ' CheckConnection returns True, as in the other writers.
        MyChkBln = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetDeleteSql())

        Try
            ' Executes both statements of the batch. The DELETE uses the same filters as the
            ' UPDATE, so when no row matches, neither statement changes anything.
            GetDBVal(parSqlCm)

            If MyChkBln = True Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If MyChkBln = True Then parSqlTrans.Rollback()

            Throw ex
        Finally
            If MyChkBln = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the text from GetSelectSql and returns the rows as a DataTable named "actPay". Key
    ''' arguments act as equality filters; extra conditions go in parWhereTxt, with their parameters
    ''' in parParams. Afterwards the connection is closed unless a transaction was supplied, in
    ''' which case it stays open for the caller.
    ''' </summary>
    Public Shared Function GetSelectDT( _
        Optional ByVal parAcmYear As Integer = 0 _
        , Optional ByVal parAcmNo As Integer = 0 _
        , Optional ByVal parAcpPayYear As Integer = 0 _
        , Optional ByVal parAcpPayNo As Integer = 0 _
        , Optional ByVal parSelectTxt As String = Nothing _
        , Optional ByVal parWhereTxt As String = Nothing _
        , Optional ByVal parOrderTxt As String = Nothing _
        , Optional ByRef parParams As ParameterCollection = Nothing _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As DataTable
        Dim DoSql As String
        Dim MyDt As DataTable
        Dim TmpComm As SqlCommand
        ' When the caller passes a collection, Params refers to that same object, not a copy, so
        ' the key parameters added below also end up in the caller's collection.
        Dim Params As ParameterCollection = parParams
        If Params Is Nothing Then Params = New ParameterCollection

        ' An Integer compared with Nothing is compared with 0, so a key parameter is added for any
        ' nonzero value. GetSelectSql references the parameter only for values above zero; for
        ' positive keys the two agree.
        If parAcmYear <> Nothing Then Params.Add(C.TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> Nothing Then Params.Add(C.TableDBParameter.acmNo(parAcmNo))
        If parAcpPayYear <> Nothing Then Params.Add(C.TableDBParameter.acpPayYear(parAcpPayYear))
        If parAcpPayNo <> Nothing Then Params.Add(C.TableDBParameter.acpPayNo(parAcpPayNo))

        Try
            DoSql = GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' CreateSqlCommand receives the SQL, the parameter collection and the caller's
            ' command, connection and transaction, and GetDBTable executes the command it returns.
            TmpComm = CreateSqlCommand(DoSql, Params, parSqlCm, parSqlCn, parSqlTrans)

            MyDt = GetDBTable(TmpComm)
            ' Naming the result "actPay" lets it go straight back to AutoUpdateDataToDBSrv, which
            ' writes to the table named by parDT.TableName.
            MyDt.TableName = TableName

            Return MyDt
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs after success and after failure. With a caller transaction the connection must
            ' stay open for the rest of that transaction, so it is closed only when no transaction
            ' was passed.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the Select * column schema of ActPay with no rows. " And 1=2 " is never true, so the
    ''' query yields structure only. Unlike GetEmptyDTByStringType, it still needs a database round
    ''' trip.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(parWhereTxt:=" And 1=2 ")
    End Function

    ''' <summary>
    ''' Builds a table without touching the database. It has a string-typed column for each ActPay
    ''' column, plus OldacmYear, OldacmNo, OldacpPayYear and OldacpPayNo to mirror the old-key
    ''' inputs of UpdateData. Every column holds strings, so values read from it must be converted
    ''' back to the numeric types that UpdateData and InsertData take.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim rtnDT As New DataTable
        With rtnDT.Columns
            .Add(DataColumnTool.GetNewDataColumnObj("acmYear", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("OldacmYear", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acmNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("OldacmNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayYear", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("OldacpPayYear", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("OldacpPayNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayMonth", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayDay", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayKind", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpBgtUnitNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpMarkDate", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpTeaCode", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpMarkUnitNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpMarkUnitSubNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpMarkUserNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpMemo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpDtlMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayCnt", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpProdVisaKind", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpGroupNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpCreateDTime", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpCreateUser", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpModifyDTime", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpModifyUser", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassFlag", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassDate", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassBat", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassMemo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassDTime", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPassUser", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpBasePrice", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acmNo1", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayName", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acmDate", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUnitPassFlag", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUnitPassDate", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUnitPassDTime", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUnitPassUser", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUnitPassMoney", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUnitPassMemo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("FK_VisaNo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpAutoPrePayFlag", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpEtcPayment", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpSubMemo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpReadyFlag", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpUserModifyDTime", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayHour", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpReturnDate", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPrePayDate", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpEtcPayWordNum", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayNo_Old", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpBatchMemo", DataColumnTool.DataColumnDataType.TypeString))
            .Add(DataColumnTool.GetNewDataColumnObj("acpPayNoPrv", DataColumnTool.DataColumnDataType.TypeString))

        End With
        ' The table is named "actPay" like the database-backed tables, so code that routes by
        ' TableName treats it the same way.
        rtnDT.TableName = TableName

        Return rtnDT
    End Function

    ''' <summary>
    ''' Follows the same query path as GetSelectDT but always selects only acmYear, acmNo,
    ''' acpPayYear and acpPayNo. parSelectTxt is accepted, but the select list built below replaces
    ''' it. Filters, the shared parameter collection and the connection closing behave as in
    ''' GetSelectDT.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT( _
        Optional ByVal parAcmYear As Integer = 0 _
        , Optional ByVal parAcmNo As Integer = 0 _
        , Optional ByVal parAcpPayYear As Integer = 0 _
        , Optional ByVal parAcpPayNo As Integer = 0 _
        , Optional ByVal parSelectTxt As String = Nothing _
        , Optional ByVal parWhereTxt As String = Nothing _
        , Optional ByVal parOrderTxt As String = Nothing _
        , Optional ByRef parParams As ParameterCollection = Nothing _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As DataTable
        Dim DoSql As String
        Dim MyDt As DataTable
        Dim TmpComm As SqlCommand
        Dim Params As ParameterCollection = parParams
        If Params Is Nothing Then Params = New ParameterCollection

        If parAcmYear <> Nothing Then Params.Add(C.TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> Nothing Then Params.Add(C.TableDBParameter.acmNo(parAcmNo))
        If parAcpPayYear <> Nothing Then Params.Add(C.TableDBParameter.acpPayYear(parAcpPayYear))
        If parAcpPayNo <> Nothing Then Params.Add(C.TableDBParameter.acpPayNo(parAcpPayNo))
        ' This fixed list is passed to GetSelectSql as its select text, so only the FROM, WHERE
        ' and ORDER BY parts come from there.
        DoSql = " Select acmYear"
        DoSql &= ", acmNo"
        DoSql &= ", acpPayYear"
        DoSql &= ", acpPayNo"

        Try
            DoSql = GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, DoSql, parWhereTxt, parOrderTxt)
            TmpComm = CreateSqlCommand(DoSql, Params, parSqlCm, parSqlCn, parSqlTrans)

            MyDt = GetDBTable(TmpComm)
            MyDt.TableName = TableName

            Return MyDt
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Builds an empty table without a database call. Its four key columns are typed Int32 and
    ''' named from C.TablePKColName. Unlike the other table builders here, it does not set
    ''' TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim rtnDT As New DataTable
        Dim tmpColumn As DataColumn

        tmpColumn = New DataColumn
        tmpColumn.ColumnName = C.TablePKColName.acmYear
        ' Int32 matches the Integer type of the key arguments used throughout this class.
        tmpColumn.DataType = Type.GetType("System.Int32")
        rtnDT.Columns.Add(tmpColumn)

        tmpColumn = New DataColumn
        tmpColumn.ColumnName = C.TablePKColName.acmNo
        tmpColumn.DataType = Type.GetType("System.Int32")
        rtnDT.Columns.Add(tmpColumn)

        tmpColumn = New DataColumn
        tmpColumn.ColumnName = C.TablePKColName.acpPayYear
        tmpColumn.DataType = Type.GetType("System.Int32")
        rtnDT.Columns.Add(tmpColumn)

        tmpColumn = New DataColumn
        tmpColumn.ColumnName = C.TablePKColName.acpPayNo
        tmpColumn.DataType = Type.GetType("System.Int32")
        rtnDT.Columns.Add(tmpColumn)

        Return rtnDT
    End Function

    ''' <summary>
    ''' Returns one more than the largest key value, as a string. Supplied (nonzero) keys become
    ''' filters, and each key left at zero gets a Max() column. Example: acmYear = 5, acmNo = 2 and
    ''' acpPayYear = 5 with acpPayNo omitted selects "Max(acpPayNo) As acpPayNo" over the matching
    ''' rows. If the largest value is 41 the result is "42"; if no row matches, the result is "1".
    ''' When several keys are zero, several Max columns are selected, but only the value GetDBVal
    ''' returns is used.
    ''' </summary>
    Public Shared Function GetMaxPKCode( _
        Optional ByVal parAcmYear As Integer = 0 _
        , Optional ByVal parAcmNo As Integer = 0 _
        , Optional ByVal parAcpPayYear As Integer = 0 _
        , Optional ByVal parAcpPayNo As Integer = 0 _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As String
        Dim DoSql, rtnVal As String
        Dim MySqlCm As SqlCommand
        Dim Params As New ParameterCollection

        If parAcmYear <> Nothing Then Params.Add(C.TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> Nothing Then Params.Add(C.TableDBParameter.acmNo(parAcmNo))
        If parAcpPayYear <> Nothing Then Params.Add(C.TableDBParameter.acpPayYear(parAcpPayYear))
        If parAcpPayNo <> Nothing Then Params.Add(C.TableDBParameter.acpPayNo(parAcpPayNo))
        ' DoSql starts as Nothing, and a String compared with Nothing is equal for both Nothing
        ' and "". So the first Max term gets no leading comma, and each later one does.
        If parAcmYear = Nothing Then
            If DoSql <> Nothing Then DoSql &= ", "
            DoSql &= "Max(acmYear) As acmYear"
        End If
        If parAcmNo = Nothing Then
            If DoSql <> Nothing Then DoSql &= ", "
            DoSql &= "Max(acmNo) As acmNo"
        End If
        If parAcpPayYear = Nothing Then
            If DoSql <> Nothing Then DoSql &= ", "
            DoSql &= "Max(acpPayYear) As acpPayYear"
        End If
        If parAcpPayNo = Nothing Then
            If DoSql <> Nothing Then DoSql &= ", "
            DoSql &= "Max(acpPayNo) As acpPayNo"
        End If
        ' The select list is handed to GetSelectSql as parSelectTxt, which adds FROM, the filters
        ' for the supplied keys and "Order By 1".
        DoSql = " Select " & DoSql

        Try
            ' Params holds only the supplied keys, matching the filters that GetSelectSql emits
            ' for them.
            MySqlCm = CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, DoSql, Nothing, Nothing), Params, parSqlCm, parSqlCn, parSqlTrans)

            ' Concatenating with "" turns Nothing, and the DBNull that Max produces over no rows,
            ' into an empty string, which the next test maps to "1".
            rtnVal = GetDBVal(MySqlCm) & ""

            If rtnVal = "" Then
                rtnVal = "1"
            Else
                If IsNumeric(rtnVal) Then
                    ' CDbl plus one gives a Double, which becomes a String again on assignment; 41
                    ' becomes "42".
                    rtnVal = CDbl(rtnVal) + 1
                Else
                    ' This branch performs the same addition, so a non-numeric value makes CDbl
                    ' throw an InvalidCastException, which the Catch rethrows.
                    rtnVal = CDbl(rtnVal) + 1

                End If
            End If
            Return rtnVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the four key columns of the matching rows by passing a fixed select list to
    ''' GetSelectDT. parSelectTxt is accepted but not forwarded. Filters, the parameter collection
    ''' and the connection closing follow GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL( _
        Optional ByVal parAcmYear As Integer = 0 _
        , Optional ByVal parAcmNo As Integer = 0 _
        , Optional ByVal parAcpPayYear As Integer = 0 _
        , Optional ByVal parAcpPayNo As Integer = 0 _
        , Optional ByVal parSelectTxt As String = Nothing _
        , Optional ByVal parWhereTxt As String = Nothing _
        , Optional ByVal parOrderTxt As String = Nothing _
        , Optional ByRef parParams As ParameterCollection = Nothing _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As DataTable
        Dim DoSql As String

        DoSql = " Select acmYear"
        DoSql &= ", acmNo"
        DoSql &= ", acpPayYear"
        DoSql &= ", acpPayNo"

        Try
            Return GetSelectDT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, DoSql, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Hands parDT to SqlDmlPreparation, which performs the write. The statement kind comes from
    ''' parSqlDMLType and the target table from parDT.TableName. When CheckConnection's flag is
    ''' True, this method commits or rolls back, then closes the connection and disposes the
    ''' transaction. Otherwise the changes stay in the caller's transaction, uncommitted.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv( _
        ByRef parDT As DataTable _
        , ByVal parSqlDMLType As EnumClass.SqlDMLType _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        )
        Dim myChk As Boolean
        Dim DoSql As String
        Dim MySqlDmlPrepare As SqlDmlPreparation

        DoSql = AutoGenSqlByDT.GetSqlTxtByDataTable(parDT, parSqlDMLType, Nothing, Nothing, Nothing)

        ' This two-argument CheckConnection works on the transaction and connection only. Its
        ' result governs the commit, rollback and cleanup below.
        myChk = CheckConnection(parSqlTrans, parSqlCn)

        Try
            MySqlDmlPrepare = New SqlDmlPreparation
            With MySqlDmlPrepare
                ' The DataTable, connection and transaction are handed over together, so the write
                ' runs in the transaction that this method later commits or rolls back.
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table comes from parDT.TableName, so the DataTable must carry the
                ' database table name. The tables from GetSelectDT, GetEmptyDT and
                ' GetEmptyDTByStringType are all named "actPay".
                .TableName = parDT.TableName

                .UpdateData()
            End With

            If myChk = True Then parSqlTrans.Commit()
        Catch ex As Exception
            ' The rollback undoes the transaction's changes before the exception propagates, but
            ' only when myChk is True.
            If myChk = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If myChk = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes each DataTable in parDS with the same statement kind, in the order of parDS.Tables,
    ''' by calling the DataTable overload for each one. Every table receives this method's
    ''' connection and transaction. When myChk is True, this method commits or rolls back that
    ''' transaction once, after the loop.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv( _
        ByRef parDS As DataSet _
        , ByVal parSqlDMLType As EnumClass.SqlDMLType _
        , Optional ByRef parSqlCm As SqlCommand = Nothing _
        , Optional ByRef parSqlCn As SqlConnection = Nothing _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        )
        Dim myChk As Boolean
        Dim MyDt As DataTable

        myChk = CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' A failure in any table stops the loop at that table and leads to the rollback below.
            For Each MyDt In parDS.Tables
                ' parSqlCm is not forwarded; each table's write relies on the connection and
                ' transaction alone.
                AutoUpdateDataToDBSrv(MyDt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If myChk = True Then parSqlTrans.Commit()
        Catch ex As Exception
            If myChk = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Closes the connection and disposes the transaction only when myChk is True;
            ' otherwise they remain for the caller to finish.
            If myChk = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub


#End Region


    End Class
End Namespace
