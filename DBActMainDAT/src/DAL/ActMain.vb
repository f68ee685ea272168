' Builds and runs parameterised SQL for the ActMain table. Text builders produce the DELETE,
' UPDATE, INSERT and SELECT statements. Wrapper methods fill a ParameterCollection from their
' arguments and hand the text and parameters to shared helpers that create and execute the
' command. Each write method takes an optional command, connection and transaction by reference,
' and the Boolean returned by CheckConnection decides whether that method commits, rolls back and
' cleans up, or leaves this to the caller. Read methods return DataTables named from the TableName
' property, and the AutoUpdateDataToDBSrv routines take that same name from the table when they
' write a whole DataTable or DataSet back. In the read methods a key argument of 0 means the key
' is not given.
Imports System.Data.SqlClient
Imports MyAutoUpdateDBData
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyDataTableTool
Imports DB.ActMain.DAT.DataModule.actMain

Namespace DAL
''' <summary>
''' Shared-only data access for one table that keeps no state between calls, so every method gets
''' its connection context through its arguments. TableDBParameter builds the parameters column by
''' column, and each placeholder in the SQL text here must match the name the builder gives its
''' parameter, or the command fails to bind.
''' </summary>
Public Class ActMain

#Region "Table Basic Method"


    ''' <summary>
    ''' Returns a two-statement batch that runs as one command. The first statement writes the
    ''' modify time, modify user and user-modify time on the row chosen by acmYear and acmNo. The
    ''' second deletes that same row. Both statements use the same two key placeholders, so
    ''' DeleteData supplies the key only once. If no row matches, both statements affect nothing and
    ''' the SQL raises no error.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String

        ' The Where 1=1 in both statements lets every key condition begin with And, the same
        ' pattern GetSelectSql relies on when it appends optional filters.
        Dim Str As String = _
" Update actMain Set " & vbCrLf & _
"acmModifyDTime = @paracmModifyDTime" & vbCrLf & _
", acmModifyUser = @paracmModifyUser" & vbCrLf & _
", acmUserModifyDTime = @paracmUserModifyDTime" & vbCrLf & _
" Where 1=1 " & vbCrLf & _
" And acmYear = @paracmYear" & vbCrLf & _
" And acmNo = @paracmNo" & vbCrLf & _
"; " & vbCrLf & _
" Delete From  ActMain" & vbCrLf & _
" Where 1=1 " & vbCrLf & _
" And acmYear = @paracmYear" & vbCrLf & _
" And acmNo = @paracmNo" & vbCrLf & _
"; "

        Return Str
    End Function

    Public Shared Function GetEditSql() As String

        Dim Str As String = _
" Update ActMain Set " & vbCrLf & _
"               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
", acmKidNum = @paracmKidNum, acmMonth = @paracmMonth " & vbCrLf & _
", acmDay = @paracmDay, acmBgtKind = @paracmBgtKind " & vbCrLf & _
", acmBgtYear = @paracmBgtYear, acmBgtMonth = @paracmBgtMonth " & vbCrLf & _
", acmBgtAcmNo = @paracmBgtAcmNo, acmBgtUnitNo = @paracmBgtUnitNo " & vbCrLf & _
", acmBgtUnitSubNo = @paracmBgtUnitSubNo, acmWord = @paracmWord " & vbCrLf & _
", acmWordNum = @paracmWordNum, acmWordNumSubNo = @paracmWordNumSubNo " & vbCrLf & _
", acmSourWordNum = @paracmSourWordNum, acmTopWordNum = @paracmTopWordNum " & vbCrLf & _
", acmMarkDate = @paracmMarkDate, acmTeaCode = @paracmTeaCode " & vbCrLf & _
", acmMarkUnitNo = @paracmMarkUnitNo, acmMarkUnitSubNo = @paracmMarkUnitSubNo " & vbCrLf & _
", acmMarkUserNo = @paracmMarkUserNo, acmWorkUnitNo = @paracmWorkUnitNo " & vbCrLf & _
", acmWorkUnitSubNo = @paracmWorkUnitSubNo, acmWorkUserNo = @paracmWorkUserNo " & vbCrLf & _
", acmWorkRankNo = @paracmWorkRankNo, acmWorkLevelNo = @paracmWorkLevelNo " & vbCrLf & _
", acmWorkLevelName = @paracmWorkLevelName, acmWorkRankKind = @paracmWorkRankKind " & vbCrLf & _
", acmWorkLevelKind = @paracmWorkLevelKind, acmWorkMapNo = @paracmWorkMapNo " & vbCrLf & _
", acmMoney = @paracmMoney, acmMemo = @paracmMemo " & vbCrLf & _
", acmSubMemo = @paracmSubMemo, acmBillCnt = @paracmBillCnt " & vbCrLf & _
", acmRepayKind = @paracmRepayKind, acmDtlMoney = @paracmDtlMoney " & vbCrLf & _
", acmProdLevelKind = @paracmProdLevelKind, acmProdVisaKind = @paracmProdVisaKind " & vbCrLf & _
", acmProdKind = @paracmProdKind, acmPayName = @paracmPayName " & vbCrLf & _
", acmPayReMoney = @paracmPayReMoney, acmPayReMemo = @paracmPayReMemo " & vbCrLf & _
", acmCreateDTime = @paracmCreateDTime, acmCreateUser = @paracmCreateUser " & vbCrLf & _
", acmModifyDTime = @paracmModifyDTime, acmModifyUser = @paracmModifyUser " & vbCrLf & _
", acmPassFlag = @paracmPassFlag, acmPassDate = @paracmPassDate " & vbCrLf & _
", acmPassDTime = @paracmPassDTime, acmPassUser = @paracmPassUser " & vbCrLf & _
", acmFinalKind = @paracmFinalKind, acmFinalDate = @paracmFinalDate " & vbCrLf & _
", acmSubsidyCode = @paracmSubsidyCode, acmPassMoney = @paracmPassMoney " & vbCrLf & _
", acmPassMemo = @paracmPassMemo, acmEmpNo = @paracmEmpNo " & vbCrLf & _
", acmAutoBidFlag = @paracmAutoBidFlag, acmDate = @paracmDate " & vbCrLf & _
", acmUnitPassFlag = @paracmUnitPassFlag, acmUnitPassDate = @paracmUnitPassDate " & vbCrLf & _
", acmUnitPassDTime = @paracmUnitPassDTime, acmUnitPassUser = @paracmUnitPassUser " & vbCrLf & _
", acmUnitPassMoney = @paracmUnitPassMoney, acmUnitPassMemo = @paracmUnitPassMemo " & vbCrLf & _
", acmBgtKindSet = @paracmBgtKindSet, inspect = @parinspect " & vbCrLf & _
", FK_VisaNo = @parFK_VisaNo, acmEtcPayment = @paracmEtcPayment " & vbCrLf & _
", acmAutoPrePayFlag = @paracmAutoPrePayFlag, acmReadyFlag = @paracmReadyFlag " & vbCrLf & _
", acmProdDepCode = @paracmProdDepCode, acmVisaKindCode = @paracmVisaKindCode " & vbCrLf & _
", acmProdMethodCode = @paracmProdMethodCode, acmUserModifyDTime = @paracmUserModifyDTime " & vbCrLf & _
", acmBaseItemsKindCode = @paracmBaseItemsKindCode, acmPayHour = @paracmPayHour " & vbCrLf & _
", acmReturnDate = @paracmReturnDate, acmPrePayDate = @paracmPrePayDate " & vbCrLf & _
", acmRequireDepCode = @paracmRequireDepCode, acmRequireUserName = @paracmRequireUserName " & vbCrLf & _
", acmCateGrpFlag = @paracmCateGrpFlag, acmRequireDate = @paracmRequireDate " & vbCrLf & _
", acmSelfProdFlag = @paracmSelfProdFlag, acmReserveWordNum = @paracmReserveWordNum " & vbCrLf & _
", acmReserveFlag = @paracmReserveFlag, acmBatchMemo = @paracmBatchMemo " & vbCrLf & _
"                    Where 1=1 " & vbCrLf & _
"                And acmYear = @parOldacmYear" & vbCrLf & _
"                And acmNo = @parOldacmNo" & vbCrLf & _
""

        ' The text ends without a semicolon, so the command holds only this single statement.
        Return Str
    End Function

    ''' <summary>
    ''' Returns an INSERT whose column list and VALUES list match by position: the n-th placeholder
    ''' fills the n-th column. The two lists must therefore be edited together and kept in the same
    ''' order. Only new-key placeholders appear, which is why InsertData adds no Old parameters.
    ''' </summary>
    Public Shared Function GetInsertSql() As String

        Dim Str As String = _
" Insert Into ActMain ( " & vbCrLf & _
"acmYear , acmNo , acmKidNum" & vbCrLf & _
" , acmMonth , acmDay , acmBgtKind" & vbCrLf & _
" , acmBgtYear , acmBgtMonth , acmBgtAcmNo" & vbCrLf & _
" , acmBgtUnitNo , acmBgtUnitSubNo , acmWord" & vbCrLf & _
" , acmWordNum , acmWordNumSubNo , acmSourWordNum" & vbCrLf & _
" , acmTopWordNum , acmMarkDate , acmTeaCode" & vbCrLf & _
" , acmMarkUnitNo , acmMarkUnitSubNo , acmMarkUserNo" & vbCrLf & _
" , acmWorkUnitNo , acmWorkUnitSubNo , acmWorkUserNo" & vbCrLf & _
" , acmWorkRankNo , acmWorkLevelNo , acmWorkLevelName" & vbCrLf & _
" , acmWorkRankKind , acmWorkLevelKind , acmWorkMapNo" & vbCrLf & _
" , acmMoney , acmMemo , acmSubMemo" & vbCrLf & _
" , acmBillCnt , acmRepayKind , acmDtlMoney" & vbCrLf & _
" , acmProdLevelKind , acmProdVisaKind , acmProdKind" & vbCrLf & _
" , acmPayName , acmPayReMoney , acmPayReMemo" & vbCrLf & _
" , acmCreateDTime , acmCreateUser , acmModifyDTime" & vbCrLf & _
" , acmModifyUser , acmPassFlag , acmPassDate" & vbCrLf & _
" , acmPassDTime , acmPassUser , acmFinalKind" & vbCrLf & _
" , acmFinalDate , acmSubsidyCode , acmPassMoney" & vbCrLf & _
" , acmPassMemo , acmEmpNo , acmAutoBidFlag" & vbCrLf & _
" , acmDate , acmUnitPassFlag , acmUnitPassDate" & vbCrLf & _
" , acmUnitPassDTime , acmUnitPassUser , acmUnitPassMoney" & vbCrLf & _
" , acmUnitPassMemo , acmBgtKindSet , inspect" & vbCrLf & _
" , FK_VisaNo , acmEtcPayment , acmAutoPrePayFlag" & vbCrLf & _
" , acmReadyFlag , acmProdDepCode , acmVisaKindCode" & vbCrLf & _
" , acmProdMethodCode , acmUserModifyDTime , acmBaseItemsKindCode" & vbCrLf & _
" , acmPayHour , acmReturnDate , acmPrePayDate" & vbCrLf & _
" , acmRequireDepCode , acmRequireUserName , acmCateGrpFlag" & vbCrLf & _
" , acmRequireDate , acmSelfProdFlag , acmReserveWordNum" & vbCrLf & _
" , acmReserveFlag , acmBatchMemo                       " & vbCrLf & _
"                                  ) Values (" & vbCrLf & _
"@paracmYear , @paracmNo , @paracmKidNum" & vbCrLf & _
" , @paracmMonth , @paracmDay , @paracmBgtKind" & vbCrLf & _
" , @paracmBgtYear , @paracmBgtMonth , @paracmBgtAcmNo" & vbCrLf & _
" , @paracmBgtUnitNo , @paracmBgtUnitSubNo , @paracmWord" & vbCrLf & _
" , @paracmWordNum , @paracmWordNumSubNo , @paracmSourWordNum" & vbCrLf & _
" , @paracmTopWordNum , @paracmMarkDate , @paracmTeaCode" & vbCrLf & _
" , @paracmMarkUnitNo , @paracmMarkUnitSubNo , @paracmMarkUserNo" & vbCrLf & _
" , @paracmWorkUnitNo , @paracmWorkUnitSubNo , @paracmWorkUserNo" & vbCrLf & _
" , @paracmWorkRankNo , @paracmWorkLevelNo , @paracmWorkLevelName" & vbCrLf & _
" , @paracmWorkRankKind , @paracmWorkLevelKind , @paracmWorkMapNo" & vbCrLf & _
" , @paracmMoney , @paracmMemo , @paracmSubMemo" & vbCrLf & _
" , @paracmBillCnt , @paracmRepayKind , @paracmDtlMoney" & vbCrLf & _
" , @paracmProdLevelKind , @paracmProdVisaKind , @paracmProdKind" & vbCrLf & _
" , @paracmPayName , @paracmPayReMoney , @paracmPayReMemo" & vbCrLf & _
" , @paracmCreateDTime , @paracmCreateUser , @paracmModifyDTime" & vbCrLf & _
" , @paracmModifyUser , @paracmPassFlag , @paracmPassDate" & vbCrLf & _
" , @paracmPassDTime , @paracmPassUser , @paracmFinalKind" & vbCrLf & _
" , @paracmFinalDate , @paracmSubsidyCode , @paracmPassMoney" & vbCrLf & _
" , @paracmPassMemo , @paracmEmpNo , @paracmAutoBidFlag" & vbCrLf & _
" , @paracmDate , @paracmUnitPassFlag , @paracmUnitPassDate" & vbCrLf & _
" , @paracmUnitPassDTime , @paracmUnitPassUser , @paracmUnitPassMoney" & vbCrLf & _
" , @paracmUnitPassMemo , @paracmBgtKindSet , @parinspect" & vbCrLf & _
" , @parFK_VisaNo , @paracmEtcPayment , @paracmAutoPrePayFlag" & vbCrLf & _
" , @paracmReadyFlag , @paracmProdDepCode , @paracmVisaKindCode" & vbCrLf & _
" , @paracmProdMethodCode , @paracmUserModifyDTime , @paracmBaseItemsKindCode" & vbCrLf & _
" , @paracmPayHour , @paracmReturnDate , @paracmPrePayDate" & vbCrLf & _
" , @paracmRequireDepCode , @paracmRequireUserName , @paracmCateGrpFlag" & vbCrLf & _
" , @paracmRequireDate , @paracmSelfProdFlag , @paracmReserveWordNum" & vbCrLf & _
" , @paracmReserveFlag , @paracmBatchMemo                       " & vbCrLf & _
"                            )"
        ' The placeholder names follow the same @par prefix as GetEditSql, so UpdateData and
        ' InsertData can share the per-column parameter builders.
        Return Str
    End Function

    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0 _
                , Optional ByVal paracmNo As Integer = 0 _
              , Optional ByVal parSelectTxt As String = Nothing _
              , Optional ByVal parWhereTxt As String = Nothing _
              , Optional ByVal parOrderTxt As String = Nothing _
              ) As String

        Dim Str As String

        ' A caller's select list replaces the default completely and must start with Select
        ' itself, because no keyword is added before the FROM clause.
        If parSelectTxt <> Nothing Then
            Str = parSelectTxt
        Else
            Str = " Select * "
        End If

        ' The 1=1 gives every later condition a leading And. The key filters and parWhereTxt can
        ' then be appended in any combination without checking whether a condition is already
        ' present.
        Str = Str & _
"  From  ActMain" & vbCrLf & _
"                                Where 1=1 " & vbCrLf

        ' A year of 0 adds no year filter, so rows from every year are in scope. This method only
        ' writes the placeholder, and the caller must add the matching @paracmYear parameter.
        If paracmYear > 0 Then

            Str = Str & _
" And acmYear =  @paracmYear"

        End If
        ' acmNo is filtered whenever it is non-zero. Example: GetSelectSql(0, 12) filters on acmNo
        ' alone and returns number 12 from every year.
        If paracmNo <> 0 Then

            Str = Str & _
" And acmNo =  @paracmNo"

        End If

        ' parWhereTxt is appended as-is right after the key filters, with no separator. It must
        ' therefore start with a space and its own And, as GetEmptyDT's " And 1=2 " does. Any
        ' placeholder it names must exist in the parameter collection the command is built with.
        If parWhereTxt <> Nothing Then
            Str = Str & parWhereTxt
        End If

        ' ORDER BY is always emitted, so parOrderTxt holds only the sort list and never the
        ' keywords themselves.
        Str = Str & _
"  Order By  "

        If parOrderTxt <> Nothing Then
            Str = Str & parOrderTxt
        Else
            ' The default 1 sorts by the first column of the select list. With " Select * " that
            ' is the table's first column. With the key-only lists used elsewhere in this class it
            ' is acmYear.
            Str = Str & _
"  1  "
        End If

        ' The text is returned without being run. GetSelectData, GetSelectDT, GetPrimaryKeyDataDT
        ' and GetMaxPKCode each run it with their own parameter collection.
        Return Str

    End Function

    ''' <summary>
    ''' The name set on every DataTable this class returns. AutoUpdateDataToDBSrv reads
    ''' DataTable.TableName and passes it to SqlDmlPreparation, so tables from the readers here
    ''' already carry the name that routine uses.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "actMain"
        End Get
    End Property

    ''' <summary>
    ''' Writes every column of one row through GetEditSql and returns "Y" when the command
    ''' completes; any failure is rethrown instead of being reported in the return value. Every
    ''' column in the SET list takes its argument's value. An omitted optional argument therefore
    ''' writes whatever its parameter builder makes of Nothing or 0, rather than keeping the stored
    ''' value, so a caller changing one field should pass the whole current row. Pass parOldAcmYear
    ''' and parOldAcmNo only when the key itself changes.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer _
  , ByVal parAcmNo As Integer _
  , Optional ByVal parAcmKidNum As String = Nothing _
  , Optional ByVal parAcmMonth As Integer = 0 _
  , Optional ByVal parAcmDay As Integer = 0 _
  , Optional ByVal parAcmBgtKind As String = Nothing _
  , Optional ByVal parAcmBgtYear As Integer = 0 _
  , Optional ByVal parAcmBgtMonth As Integer = 0 _
  , Optional ByVal parAcmBgtAcmNo As Integer = 0 _
  , Optional ByVal parAcmBgtUnitNo As String = Nothing _
  , Optional ByVal parAcmBgtUnitSubNo As String = Nothing _
  , Optional ByVal parAcmWord As String = Nothing _
  , Optional ByVal parAcmWordNum As String = Nothing _
  , Optional ByVal parAcmWordNumSubNo As Integer = 0 _
  , Optional ByVal parAcmSourWordNum As String = Nothing _
  , Optional ByVal parAcmTopWordNum As String = Nothing _
  , Optional ByVal parAcmMarkDate As String = Nothing _
  , Optional ByVal parAcmTeaCode As String = Nothing _
  , Optional ByVal parAcmMarkUnitNo As String = Nothing _
  , Optional ByVal parAcmMarkUnitSubNo As String = Nothing _
  , Optional ByVal parAcmMarkUserNo As String = Nothing _
  , Optional ByVal parAcmWorkUnitNo As String = Nothing _
  , Optional ByVal parAcmWorkUnitSubNo As String = Nothing _
  , Optional ByVal parAcmWorkUserNo As String = Nothing _
  , Optional ByVal parAcmWorkRankNo As String = Nothing _
  , Optional ByVal parAcmWorkLevelNo As String = Nothing _
  , Optional ByVal parAcmWorkLevelName As String = Nothing _
  , Optional ByVal parAcmWorkRankKind As String = Nothing _
  , Optional ByVal parAcmWorkLevelKind As String = Nothing _
  , Optional ByVal parAcmWorkMapNo As String = Nothing _
  , Optional ByVal parAcmMoney As Double = 0 _
  , Optional ByVal parAcmMemo As String = Nothing _
  , Optional ByVal parAcmSubMemo As String = Nothing _
  , Optional ByVal parAcmBillCnt As Integer = 0 _
  , Optional ByVal parAcmRepayKind As String = Nothing _
  , Optional ByVal parAcmDtlMoney As Double = 0 _
  , Optional ByVal parAcmProdLevelKind As String = Nothing _
  , Optional ByVal parAcmProdVisaKind As String = Nothing _
  , Optional ByVal parAcmProdKind As String = Nothing _
  , Optional ByVal parAcmPayName As String = Nothing _
  , Optional ByVal parAcmPayReMoney As Double = 0 _
  , Optional ByVal parAcmPayReMemo As String = Nothing _
  , Optional ByVal parAcmCreateDTime As String = Nothing _
  , Optional ByVal parAcmCreateUser As String = Nothing _
  , Optional ByVal parAcmModifyDTime As String = Nothing _
  , Optional ByVal parAcmModifyUser As String = Nothing _
  , Optional ByVal parAcmPassFlag As String = Nothing _
  , Optional ByVal parAcmPassDate As String = Nothing _
  , Optional ByVal parAcmPassDTime As String = Nothing _
  , Optional ByVal parAcmPassUser As String = Nothing _
  , Optional ByVal parAcmFinalKind As String = Nothing _
  , Optional ByVal parAcmFinalDate As String = Nothing _
  , Optional ByVal parAcmSubsidyCode As String = Nothing _
  , Optional ByVal parAcmPassMoney As Double = 0 _
  , Optional ByVal parAcmPassMemo As String = Nothing _
  , Optional ByVal parAcmEmpNo As String = Nothing _
  , Optional ByVal parAcmAutoBidFlag As String = Nothing _
  , Optional ByVal parAcmDate As String = Nothing _
  , Optional ByVal parAcmUnitPassFlag As String = Nothing _
  , Optional ByVal parAcmUnitPassDate As String = Nothing _
  , Optional ByVal parAcmUnitPassDTime As String = Nothing _
  , Optional ByVal parAcmUnitPassUser As String = Nothing _
  , Optional ByVal parAcmUnitPassMoney As Double = 0 _
  , Optional ByVal parAcmUnitPassMemo As String = Nothing _
  , Optional ByVal parAcmBgtKindSet As String = Nothing _
  , Optional ByVal parInspect As String = Nothing _
  , Optional ByVal parFK_VisaNo As Integer = 0 _
  , Optional ByVal parAcmEtcPayment As String = Nothing _
  , Optional ByVal parAcmAutoPrePayFlag As String = Nothing _
  , Optional ByVal parAcmReadyFlag As String = Nothing _
  , Optional ByVal parAcmProdDepCode As String = Nothing _
  , Optional ByVal parAcmVisaKindCode As String = Nothing _
  , Optional ByVal parAcmProdMethodCode As String = Nothing _
  , Optional ByVal parAcmUserModifyDTime As String = Nothing _
  , Optional ByVal parAcmBaseItemsKindCode As String = Nothing _
  , Optional ByVal parAcmPayHour As Integer = 0 _
  , Optional ByVal parAcmReturnDate As String = Nothing _
  , Optional ByVal parAcmPrePayDate As String = Nothing _
  , Optional ByVal parAcmRequireDepCode As String = Nothing _
  , Optional ByVal parAcmRequireUserName As String = Nothing _
  , Optional ByVal parAcmCateGrpFlag As String = Nothing _
  , Optional ByVal parAcmRequireDate As String = Nothing _
  , Optional ByVal parAcmSelfProdFlag As String = Nothing _
  , Optional ByVal parAcmReserveWordNum As String = Nothing _
  , Optional ByVal parAcmReserveFlag As String = Nothing _
  , Optional ByVal parAcmBatchMemo As String = Nothing _
  , Optional ByVal parOldAcmYear As Integer = 0 _
  , Optional ByVal parOldAcmNo As Integer = 0 _
  , Optional ByRef parSqlCm As SqlCommand = Nothing _
  , Optional ByRef parSqlCn As SqlConnection = Nothing _
  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
  ) As String

        ' Parameters are added in column order, but SQL Server binds @-named parameters by name.
        ' Only the set of names has to match GetEditSql, not their order.
        Dim Params As New ParameterCollection
        Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        ' The WHERE key falls back to the new key when no old key is given. Example: to move row
        ' (5, 12) to number 13, pass parAcmYear 5, parAcmNo 13 and parOldAcmNo 12. SET then writes
        ' acmNo 13 to the row whose acmNo is 12, and the old year, left at 0, falls back to 5. If
        ' parOldAcmNo were left out, WHERE would look for 13 and row 12 would stay unchanged.
        Params.Add(TableDBParameter.OldacmYear(IIf(Not parOldAcmYear = 0, parOldAcmYear, parAcmYear))) '轉入年度
        Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號
        ' The same fallback applies to the number, so 0 can never act as an old key: it is always
        ' read as "not given".
        Params.Add(TableDBParameter.OldacmNo(IIf(Not parOldAcmNo = 0, parOldAcmNo, parAcmNo)))
        Params.Add(TableDBParameter.acmKidNum(parAcmKidNum)) '子單號
        Params.Add(TableDBParameter.acmMonth(parAcmMonth)) '月份
        Params.Add(TableDBParameter.acmDay(parAcmDay)) '日期
        Params.Add(TableDBParameter.acmBgtKind(parAcmBgtKind)) '預算別
        Params.Add(TableDBParameter.acmBgtYear(parAcmBgtYear)) '預算年度
        Params.Add(TableDBParameter.acmBgtMonth(parAcmBgtMonth)) '預算月份
        Params.Add(TableDBParameter.acmBgtAcmNo(parAcmBgtAcmNo)) '預算單號
        Params.Add(TableDBParameter.acmBgtUnitNo(parAcmBgtUnitNo)) '預算單位號
        Params.Add(TableDBParameter.acmBgtUnitSubNo(parAcmBgtUnitSubNo)) '預算單位副號
        Params.Add(TableDBParameter.acmWord(parAcmWord)) '文別
        Params.Add(TableDBParameter.acmWordNum(parAcmWordNum)) '文號
        Params.Add(TableDBParameter.acmWordNumSubNo(parAcmWordNumSubNo)) '文號副號
        Params.Add(TableDBParameter.acmSourWordNum(parAcmSourWordNum)) '來文號
        Params.Add(TableDBParameter.acmTopWordNum(parAcmTopWordNum)) '上層文號
        Params.Add(TableDBParameter.acmMarkDate(parAcmMarkDate)) ' 校稿日期
        Params.Add(TableDBParameter.acmTeaCode(parAcmTeaCode)) '打字人員
        Params.Add(TableDBParameter.acmMarkUnitNo(parAcmMarkUnitNo)) '承辦單位號
        Params.Add(TableDBParameter.acmMarkUnitSubNo(parAcmMarkUnitSubNo)) '承辦單位副號
        Params.Add(TableDBParameter.acmMarkUserNo(parAcmMarkUserNo)) '承辦人號
        Params.Add(TableDBParameter.acmWorkUnitNo(parAcmWorkUnitNo)) '分文單位號
        Params.Add(TableDBParameter.acmWorkUnitSubNo(parAcmWorkUnitSubNo)) '分文單位副號
        Params.Add(TableDBParameter.acmWorkUserNo(parAcmWorkUserNo)) '分文人員號
        Params.Add(TableDBParameter.acmWorkRankNo(parAcmWorkRankNo)) '職稱號
        Params.Add(TableDBParameter.acmWorkLevelNo(parAcmWorkLevelNo)) '官職等號
        Params.Add(TableDBParameter.acmWorkLevelName(parAcmWorkLevelName)) '官職等名
        Params.Add(TableDBParameter.acmWorkRankKind(parAcmWorkRankKind)) '職稱類別
        Params.Add(TableDBParameter.acmWorkLevelKind(parAcmWorkLevelKind)) '官職等類別
        Params.Add(TableDBParameter.acmWorkMapNo(parAcmWorkMapNo)) '職務代碼
        ' Amounts arrive as Double, and the acmMoney builder decides how they are typed for SQL
        ' Server. The same holds for the other money columns below.
        Params.Add(TableDBParameter.acmMoney(parAcmMoney)) '金額
        Params.Add(TableDBParameter.acmMemo(parAcmMemo)) '摘要
        Params.Add(TableDBParameter.acmSubMemo(parAcmSubMemo)) '附註
        Params.Add(TableDBParameter.acmBillCnt(parAcmBillCnt)) '筆數
        Params.Add(TableDBParameter.acmRepayKind(parAcmRepayKind)) '先付後空類別
        Params.Add(TableDBParameter.acmDtlMoney(parAcmDtlMoney)) '明細總金額
        Params.Add(TableDBParameter.acmProdLevelKind(parAcmProdLevelKind)) '職務層級類別
        Params.Add(TableDBParameter.acmProdVisaKind(parAcmProdVisaKind)) '提敘事由類別
        Params.Add(TableDBParameter.acmProdKind(parAcmProdKind)) '出差事由類別
        Params.Add(TableDBParameter.acmPayName(parAcmPayName)) '匯款戶名
        Params.Add(TableDBParameter.acmPayReMoney(parAcmPayReMoney)) '核付金額
        Params.Add(TableDBParameter.acmPayReMemo(parAcmPayReMemo)) '核付金額說明
        Params.Add(TableDBParameter.acmCreateDTime(parAcmCreateDTime)) '建立時間
        Params.Add(TableDBParameter.acmCreateUser(parAcmCreateUser)) '建立人員
        Params.Add(TableDBParameter.acmModifyDTime(parAcmModifyDTime)) '最後修改時間
        Params.Add(TableDBParameter.acmModifyUser(parAcmModifyUser)) '最後修改人員
        Params.Add(TableDBParameter.acmPassFlag(parAcmPassFlag)) '是否核定旗號
        Params.Add(TableDBParameter.acmPassDate(parAcmPassDate)) '核定日期
        Params.Add(TableDBParameter.acmPassDTime(parAcmPassDTime)) '核定時間
        Params.Add(TableDBParameter.acmPassUser(parAcmPassUser)) '核定人員
        Params.Add(TableDBParameter.acmFinalKind(parAcmFinalKind)) '簽函結案旗號
        Params.Add(TableDBParameter.acmFinalDate(parAcmFinalDate)) '簽函結案日期
        Params.Add(TableDBParameter.acmSubsidyCode(parAcmSubsidyCode)) '補助代號
        Params.Add(TableDBParameter.acmPassMoney(parAcmPassMoney)) '核定金額
        Params.Add(TableDBParameter.acmPassMemo(parAcmPassMemo)) '核定金額說明
        Params.Add(TableDBParameter.acmEmpNo(parAcmEmpNo)) '說明員號
        Params.Add(TableDBParameter.acmAutoBidFlag(parAcmAutoBidFlag)) '是否要自動標案旗號
        Params.Add(TableDBParameter.acmDate(parAcmDate)) '單據日期
        Params.Add(TableDBParameter.acmUnitPassFlag(parAcmUnitPassFlag)) '單位主管核章旗號
        Params.Add(TableDBParameter.acmUnitPassDate(parAcmUnitPassDate)) '單位主管核章日期
        Params.Add(TableDBParameter.acmUnitPassDTime(parAcmUnitPassDTime)) '單位主管核章時間
        Params.Add(TableDBParameter.acmUnitPassUser(parAcmUnitPassUser)) '單位主管核章人員
        Params.Add(TableDBParameter.acmUnitPassMoney(parAcmUnitPassMoney)) '單位主管核章金額
        Params.Add(TableDBParameter.acmUnitPassMemo(parAcmUnitPassMemo)) '單位主管核章說明欄
        Params.Add(TableDBParameter.acmBgtKindSet(parAcmBgtKindSet)) '預算別分攤
        Params.Add(TableDBParameter.inspect(parInspect)) '視察
        Params.Add(TableDBParameter.FK_VisaNo(parFK_VisaNo)) '提敘函號
        Params.Add(TableDBParameter.acmEtcPayment(parAcmEtcPayment)) '其他費用
        Params.Add(TableDBParameter.acmAutoPrePayFlag(parAcmAutoPrePayFlag)) '是否要自動請算
        Params.Add(TableDBParameter.acmReadyFlag(parAcmReadyFlag)) '是否已完成檢查
        Params.Add(TableDBParameter.acmProdDepCode(parAcmProdDepCode)) '派查機關代碼
        Params.Add(TableDBParameter.acmVisaKindCode(parAcmVisaKindCode)) '提敘資格代碼
        Params.Add(TableDBParameter.acmProdMethodCode(parAcmProdMethodCode)) '派查方式代碼
        Params.Add(TableDBParameter.acmUserModifyDTime(parAcmUserModifyDTime)) '使用者更新時間
        Params.Add(TableDBParameter.acmBaseItemsKindCode(parAcmBaseItemsKindCode)) '計價項目類別代碼
        ' The hours argument is an Integer, so a fractional value cannot reach this column through
        ' this method.
        Params.Add(TableDBParameter.acmPayHour(parAcmPayHour)) '補休小時
        Params.Add(TableDBParameter.acmReturnDate(parAcmReturnDate)) '退文／補件日期
        Params.Add(TableDBParameter.acmPrePayDate(parAcmPrePayDate)) '總預市日期
        Params.Add(TableDBParameter.acmRequireDepCode(parAcmRequireDepCode)) '申請機關代碼
        Params.Add(TableDBParameter.acmRequireUserName(parAcmRequireUserName)) '申請人員姓名
        Params.Add(TableDBParameter.acmCateGrpFlag(parAcmCateGrpFlag)) '是否為先取後付分案旗號
        Params.Add(TableDBParameter.acmRequireDate(parAcmRequireDate)) '申請日期
        Params.Add(TableDBParameter.acmSelfProdFlag(parAcmSelfProdFlag)) '是否自行派查旗號
        Params.Add(TableDBParameter.acmReserveWordNum(parAcmReserveWordNum)) '預留文號
        Params.Add(TableDBParameter.acmReserveFlag(parAcmReserveFlag)) '保留文號旗號
        Params.Add(TableDBParameter.acmBatchMemo(parAcmBatchMemo)) '批次處理註記

        ' CheckConnection receives the command, transaction, connection, parameters and UPDATE
        ' text, and its result decides who finishes the work. When it returns True, this call
        ' commits or rolls back and then disposes the command and closes the connection. When it
        ' returns False, none of that happens here, so a caller can chain several writes under its
        ' own transaction.
        Dim LocalTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetEditSql)

        Try

            ' GetDBVal runs the prepared command and its return value is discarded. Success
            ' therefore means only that no exception was thrown; the code does not check whether
            ' any row matched the old key.
            GetDBVal(parSqlCm)

            ' The commit comes before the Return, so with a local transaction the "Y" is only
            ' returned after the data is committed.
            If LocalTrans Then parSqlTrans.Commit()

            Return "Y"

        Catch ex As Exception

            ' Rollback happens only when the transaction is local. With a caller's transaction the
            ' exception propagates and the caller decides whether to roll back the whole unit of
            ' work.
            If LocalTrans Then parSqlTrans.Rollback()

            Throw ex
        Finally
            ' Finally runs on both the success and the failure path, after the Return value is
            ' set. It disposes the command and closes the connection only when this call owns
            ' them, so a connection the caller passed in stays open for reuse.
            If LocalTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row through GetInsertSql. It takes the same arguments as UpdateData except the
    ''' old-key pair and returns "Y" on success. The key is used exactly as given, so a caller that
    ''' needs a new number can get one from GetMaxPKCode first. Omitted optional arguments are
    ''' inserted as whatever their parameter builders make of Nothing or 0.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer _
  , ByVal parAcmNo As Integer _
  , Optional ByVal parAcmKidNum As String = Nothing _
  , Optional ByVal parAcmMonth As Integer = 0 _
  , Optional ByVal parAcmDay As Integer = 0 _
  , Optional ByVal parAcmBgtKind As String = Nothing _
  , Optional ByVal parAcmBgtYear As Integer = 0 _
  , Optional ByVal parAcmBgtMonth As Integer = 0 _
  , Optional ByVal parAcmBgtAcmNo As Integer = 0 _
  , Optional ByVal parAcmBgtUnitNo As String = Nothing _
  , Optional ByVal parAcmBgtUnitSubNo As String = Nothing _
  , Optional ByVal parAcmWord As String = Nothing _
  , Optional ByVal parAcmWordNum As String = Nothing _
  , Optional ByVal parAcmWordNumSubNo As Integer = 0 _
  , Optional ByVal parAcmSourWordNum As String = Nothing _
  , Optional ByVal parAcmTopWordNum As String = Nothing _
  , Optional ByVal parAcmMarkDate As String = Nothing _
  , Optional ByVal parAcmTeaCode As String = Nothing _
  , Optional ByVal parAcmMarkUnitNo As String = Nothing _
  , Optional ByVal parAcmMarkUnitSubNo As String = Nothing _
  , Optional ByVal parAcmMarkUserNo As String = Nothing _
  , Optional ByVal parAcmWorkUnitNo As String = Nothing _
  , Optional ByVal parAcmWorkUnitSubNo As String = Nothing _
  , Optional ByVal parAcmWorkUserNo As String = Nothing _
  , Optional ByVal parAcmWorkRankNo As String = Nothing _
  , Optional ByVal parAcmWorkLevelNo As String = Nothing _
  , Optional ByVal parAcmWorkLevelName As String = Nothing _
  , Optional ByVal parAcmWorkRankKind As String = Nothing _
  , Optional ByVal parAcmWorkLevelKind As String = Nothing _
  , Optional ByVal parAcmWorkMapNo As String = Nothing _
  , Optional ByVal parAcmMoney As Double = 0 _
  , Optional ByVal parAcmMemo As String = Nothing _
  , Optional ByVal parAcmSubMemo As String = Nothing _
  , Optional ByVal parAcmBillCnt As Integer = 0 _
  , Optional ByVal parAcmRepayKind As String = Nothing _
  , Optional ByVal parAcmDtlMoney As Double = 0 _
  , Optional ByVal parAcmProdLevelKind As String = Nothing _
  , Optional ByVal parAcmProdVisaKind As String = Nothing _
  , Optional ByVal parAcmProdKind As String = Nothing _
  , Optional ByVal parAcmPayName As String = Nothing _
  , Optional ByVal parAcmPayReMoney As Double = 0 _
  , Optional ByVal parAcmPayReMemo As String = Nothing _
  , Optional ByVal parAcmCreateDTime As String = Nothing _
  , Optional ByVal parAcmCreateUser As String = Nothing _
  , Optional ByVal parAcmModifyDTime As String = Nothing _
  , Optional ByVal parAcmModifyUser As String = Nothing _
  , Optional ByVal parAcmPassFlag As String = Nothing _
  , Optional ByVal parAcmPassDate As String = Nothing _
  , Optional ByVal parAcmPassDTime As String = Nothing _
  , Optional ByVal parAcmPassUser As String = Nothing _
  , Optional ByVal parAcmFinalKind As String = Nothing _
  , Optional ByVal parAcmFinalDate As String = Nothing _
  , Optional ByVal parAcmSubsidyCode As String = Nothing _
  , Optional ByVal parAcmPassMoney As Double = 0 _
  , Optional ByVal parAcmPassMemo As String = Nothing _
  , Optional ByVal parAcmEmpNo As String = Nothing _
  , Optional ByVal parAcmAutoBidFlag As String = Nothing _
  , Optional ByVal parAcmDate As String = Nothing _
  , Optional ByVal parAcmUnitPassFlag As String = Nothing _
  , Optional ByVal parAcmUnitPassDate As String = Nothing _
  , Optional ByVal parAcmUnitPassDTime As String = Nothing _
  , Optional ByVal parAcmUnitPassUser As String = Nothing _
  , Optional ByVal parAcmUnitPassMoney As Double = 0 _
  , Optional ByVal parAcmUnitPassMemo As String = Nothing _
  , Optional ByVal parAcmBgtKindSet As String = Nothing _
  , Optional ByVal parInspect As String = Nothing _
  , Optional ByVal parFK_VisaNo As Integer = 0 _
  , Optional ByVal parAcmEtcPayment As String = Nothing _
  , Optional ByVal parAcmAutoPrePayFlag As String = Nothing _
  , Optional ByVal parAcmReadyFlag As String = Nothing _
  , Optional ByVal parAcmProdDepCode As String = Nothing _
  , Optional ByVal parAcmVisaKindCode As String = Nothing _
  , Optional ByVal parAcmProdMethodCode As String = Nothing _
  , Optional ByVal parAcmUserModifyDTime As String = Nothing _
  , Optional ByVal parAcmBaseItemsKindCode As String = Nothing _
  , Optional ByVal parAcmPayHour As Integer = 0 _
  , Optional ByVal parAcmReturnDate As String = Nothing _
  , Optional ByVal parAcmPrePayDate As String = Nothing _
  , Optional ByVal parAcmRequireDepCode As String = Nothing _
  , Optional ByVal parAcmRequireUserName As String = Nothing _
  , Optional ByVal parAcmCateGrpFlag As String = Nothing _
  , Optional ByVal parAcmRequireDate As String = Nothing _
  , Optional ByVal parAcmSelfProdFlag As String = Nothing _
  , Optional ByVal parAcmReserveWordNum As String = Nothing _
  , Optional ByVal parAcmReserveFlag As String = Nothing _
  , Optional ByVal parAcmBatchMemo As String = Nothing _
  , Optional ByRef parSqlCm As SqlCommand = Nothing _
  , Optional ByRef parSqlCn As SqlConnection = Nothing _
  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
  ) As String


        ' No Old parameters are added, because GetInsertSql has no WHERE clause that would use
        ' them.
        Dim Params As New ParameterCollection
        Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號
        Params.Add(TableDBParameter.acmKidNum(parAcmKidNum)) '子單號
        Params.Add(TableDBParameter.acmMonth(parAcmMonth)) '月份
        Params.Add(TableDBParameter.acmDay(parAcmDay)) '日期
        Params.Add(TableDBParameter.acmBgtKind(parAcmBgtKind)) '預算別
        Params.Add(TableDBParameter.acmBgtYear(parAcmBgtYear)) '預算年度
        Params.Add(TableDBParameter.acmBgtMonth(parAcmBgtMonth)) '預算月份
        Params.Add(TableDBParameter.acmBgtAcmNo(parAcmBgtAcmNo)) '預算單號
        Params.Add(TableDBParameter.acmBgtUnitNo(parAcmBgtUnitNo)) '預算單位號
        Params.Add(TableDBParameter.acmBgtUnitSubNo(parAcmBgtUnitSubNo)) '預算單位副號
        Params.Add(TableDBParameter.acmWord(parAcmWord)) '文別
        Params.Add(TableDBParameter.acmWordNum(parAcmWordNum)) '文號
        Params.Add(TableDBParameter.acmWordNumSubNo(parAcmWordNumSubNo)) '文號副號
        Params.Add(TableDBParameter.acmSourWordNum(parAcmSourWordNum)) '來文號
        Params.Add(TableDBParameter.acmTopWordNum(parAcmTopWordNum)) '上層文號
        Params.Add(TableDBParameter.acmMarkDate(parAcmMarkDate)) ' 校稿日期
        Params.Add(TableDBParameter.acmTeaCode(parAcmTeaCode)) '打字人員
        Params.Add(TableDBParameter.acmMarkUnitNo(parAcmMarkUnitNo)) '承辦單位號
        Params.Add(TableDBParameter.acmMarkUnitSubNo(parAcmMarkUnitSubNo)) '承辦單位副號
        Params.Add(TableDBParameter.acmMarkUserNo(parAcmMarkUserNo)) '承辦人號
        Params.Add(TableDBParameter.acmWorkUnitNo(parAcmWorkUnitNo)) '分文單位號
        Params.Add(TableDBParameter.acmWorkUnitSubNo(parAcmWorkUnitSubNo)) '分文單位副號
        Params.Add(TableDBParameter.acmWorkUserNo(parAcmWorkUserNo)) '分文人員號
        Params.Add(TableDBParameter.acmWorkRankNo(parAcmWorkRankNo)) '職稱號
        Params.Add(TableDBParameter.acmWorkLevelNo(parAcmWorkLevelNo)) '官職等號
        Params.Add(TableDBParameter.acmWorkLevelName(parAcmWorkLevelName)) '官職等名
        Params.Add(TableDBParameter.acmWorkRankKind(parAcmWorkRankKind)) '職稱類別
        Params.Add(TableDBParameter.acmWorkLevelKind(parAcmWorkLevelKind)) '官職等類別
        Params.Add(TableDBParameter.acmWorkMapNo(parAcmWorkMapNo)) '職務代碼
        Params.Add(TableDBParameter.acmMoney(parAcmMoney)) '金額
        Params.Add(TableDBParameter.acmMemo(parAcmMemo)) '摘要
        Params.Add(TableDBParameter.acmSubMemo(parAcmSubMemo)) '附註
        Params.Add(TableDBParameter.acmBillCnt(parAcmBillCnt)) '筆數
        Params.Add(TableDBParameter.acmRepayKind(parAcmRepayKind)) '先付後空類別
        Params.Add(TableDBParameter.acmDtlMoney(parAcmDtlMoney)) '明細總金額
        Params.Add(TableDBParameter.acmProdLevelKind(parAcmProdLevelKind)) '職務層級類別
        Params.Add(TableDBParameter.acmProdVisaKind(parAcmProdVisaKind)) '提敘事由類別
        Params.Add(TableDBParameter.acmProdKind(parAcmProdKind)) '出差事由類別
        Params.Add(TableDBParameter.acmPayName(parAcmPayName)) '匯款戶名
        Params.Add(TableDBParameter.acmPayReMoney(parAcmPayReMoney)) '核付金額
        Params.Add(TableDBParameter.acmPayReMemo(parAcmPayReMemo)) '核付金額說明
        Params.Add(TableDBParameter.acmCreateDTime(parAcmCreateDTime)) '建立時間
        Params.Add(TableDBParameter.acmCreateUser(parAcmCreateUser)) '建立人員
        Params.Add(TableDBParameter.acmModifyDTime(parAcmModifyDTime)) '最後修改時間
        Params.Add(TableDBParameter.acmModifyUser(parAcmModifyUser)) '最後修改人員
        Params.Add(TableDBParameter.acmPassFlag(parAcmPassFlag)) '是否核定旗號
        Params.Add(TableDBParameter.acmPassDate(parAcmPassDate)) '核定日期
        Params.Add(TableDBParameter.acmPassDTime(parAcmPassDTime)) '核定時間
        Params.Add(TableDBParameter.acmPassUser(parAcmPassUser)) '核定人員
        Params.Add(TableDBParameter.acmFinalKind(parAcmFinalKind)) '簽函結案旗號
        Params.Add(TableDBParameter.acmFinalDate(parAcmFinalDate)) '簽函結案日期
        Params.Add(TableDBParameter.acmSubsidyCode(parAcmSubsidyCode)) '補助代號
        Params.Add(TableDBParameter.acmPassMoney(parAcmPassMoney)) '核定金額
        Params.Add(TableDBParameter.acmPassMemo(parAcmPassMemo)) '核定金額說明
        Params.Add(TableDBParameter.acmEmpNo(parAcmEmpNo)) '說明員號
        Params.Add(TableDBParameter.acmAutoBidFlag(parAcmAutoBidFlag)) '是否要自動標案旗號
        Params.Add(TableDBParameter.acmDate(parAcmDate)) '單據日期
        Params.Add(TableDBParameter.acmUnitPassFlag(parAcmUnitPassFlag)) '單位主管核章旗號
        Params.Add(TableDBParameter.acmUnitPassDate(parAcmUnitPassDate)) '單位主管核章日期
        Params.Add(TableDBParameter.acmUnitPassDTime(parAcmUnitPassDTime)) '單位主管核章時間
        Params.Add(TableDBParameter.acmUnitPassUser(parAcmUnitPassUser)) '單位主管核章人員
        Params.Add(TableDBParameter.acmUnitPassMoney(parAcmUnitPassMoney)) '單位主管核章金額
        Params.Add(TableDBParameter.acmUnitPassMemo(parAcmUnitPassMemo)) '單位主管核章說明欄
        Params.Add(TableDBParameter.acmBgtKindSet(parAcmBgtKindSet)) '預算別分攤
        Params.Add(TableDBParameter.inspect(parInspect)) '視察
        Params.Add(TableDBParameter.FK_VisaNo(parFK_VisaNo)) '提敘函號
        Params.Add(TableDBParameter.acmEtcPayment(parAcmEtcPayment)) '其他費用
        Params.Add(TableDBParameter.acmAutoPrePayFlag(parAcmAutoPrePayFlag)) '是否要自動請算
        Params.Add(TableDBParameter.acmReadyFlag(parAcmReadyFlag)) '是否已完成檢查
        Params.Add(TableDBParameter.acmProdDepCode(parAcmProdDepCode)) '派查機關代碼
        Params.Add(TableDBParameter.acmVisaKindCode(parAcmVisaKindCode)) '提敘資格代碼
        Params.Add(TableDBParameter.acmProdMethodCode(parAcmProdMethodCode)) '派查方式代碼
        Params.Add(TableDBParameter.acmUserModifyDTime(parAcmUserModifyDTime)) '使用者更新時間
        Params.Add(TableDBParameter.acmBaseItemsKindCode(parAcmBaseItemsKindCode)) '計價項目類別代碼
        Params.Add(TableDBParameter.acmPayHour(parAcmPayHour)) '補休小時
        Params.Add(TableDBParameter.acmReturnDate(parAcmReturnDate)) '退文／補件日期
        Params.Add(TableDBParameter.acmPrePayDate(parAcmPrePayDate)) '總預市日期
        Params.Add(TableDBParameter.acmRequireDepCode(parAcmRequireDepCode)) '申請機關代碼
        Params.Add(TableDBParameter.acmRequireUserName(parAcmRequireUserName)) '申請人員姓名
        Params.Add(TableDBParameter.acmCateGrpFlag(parAcmCateGrpFlag)) '是否為先取後付分案旗號
        Params.Add(TableDBParameter.acmRequireDate(parAcmRequireDate)) '申請日期
        Params.Add(TableDBParameter.acmSelfProdFlag(parAcmSelfProdFlag)) '是否自行派查旗號
        Params.Add(TableDBParameter.acmReserveWordNum(parAcmReserveWordNum)) '預留文號
        Params.Add(TableDBParameter.acmReserveFlag(parAcmReserveFlag)) '保留文號旗號
        Params.Add(TableDBParameter.acmBatchMemo(parAcmBatchMemo)) '批次處理註記

        ' Same ownership rule as in UpdateData: only when CheckConnection returns True does this
        ' call commit or roll back and then dispose the command and close the connection.
        Dim LocalTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetInsertSql)

        Try

            ' Runs through GetDBVal like the other writes, so constraint violations reported by
            ' SQL Server surface here as exceptions and reach the Catch below.
            GetDBVal(parSqlCm)

            If LocalTrans Then parSqlTrans.Commit()

            Return "Y"

        Catch ex As Exception

            If LocalTrans Then parSqlTrans.Rollback()

            Throw ex
        Finally
            ' The cleanup matches UpdateData's: the command and connection are released only when
            ' they were prepared for this call alone.
            If LocalTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Stamps and deletes one row by key through the two-statement batch from GetDeleteSql. The
    ''' modify time, modify user and user-modify time are written to the row just before it is
    ''' removed, in the same command and, when the transaction is local, in the same transaction. No
    ''' return type is declared, so "Y" comes back typed as Object; failures are rethrown.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer _
  , ByVal parAcmNo As Integer _
  , Optional ByVal parAcmModifyDTime As String = Nothing _
  , Optional ByVal parAcmModifyUser As String = Nothing _
  , Optional ByVal parAcmUserModifyDTime As String = Nothing _
  , Optional ByRef parSqlCm As SqlCommand = Nothing _
  , Optional ByRef parSqlCn As SqlConnection = Nothing _
  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
  )

        ' Only the five parameters named in GetDeleteSql are added, and both statements in the
        ' batch share the key pair.
        Dim Params As New ParameterCollection
        Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號
        Params.Add(TableDBParameter.acmModifyDTime(parAcmModifyDTime)) '最後修改時間
        Params.Add(TableDBParameter.acmModifyUser(parAcmModifyUser)) '最後修改人員
        Params.Add(TableDBParameter.acmUserModifyDTime(parAcmUserModifyDTime)) '使用者更新時間

        ' Ownership works as in the other writes. Under a caller's transaction the delete can be
        ' rolled back together with related changes the caller made.
        Dim LocalTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, GetDeleteSql)

        Try

            ' The UPDATE and the DELETE run in this single call. Under a local transaction, a
            ' failure in the DELETE also undoes the stamp through the rollback below.
            GetDBVal(parSqlCm)

            If LocalTrans Then parSqlTrans.Commit()

            Return "Y"

        Catch ex As Exception

            If LocalTrans Then parSqlTrans.Rollback()

            Throw ex
        Finally
            If LocalTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    Public Shared Function GetSelectData _
                          (Optional ByVal parAcmYear As Integer = 0 _
                         , Optional ByVal parAcmNo As Integer = 0 _
              , Optional ByVal parSelectTxt As String = Nothing _
              , Optional ByVal parWhereTxt As String = Nothing _
              , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        ) As DataTable

        Dim Params As New ParameterCollection

        ' A zero key adds neither the parameter nor the filter, so GetSelectData() with no
        ' arguments reads the whole table.
        If parAcmYear <> 0 Then Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        If parAcmNo <> 0 Then Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號

        Try

            ' The SQL is built inside the Try, so a failure while building or running it still
            ' reaches the Finally that closes the connection.
            Dim Str As String = GetSelectSql(parAcmYear, parAcmNo, parSelectTxt, parWhereTxt, parOrderTxt)

            ' CreateSqlCommand receives the text, the parameters and the caller's command,
            ' connection and transaction, and returns the command that GetDBTable reads into a
            ' DataTable.
            Dim dt As DataTable = GetDBTable(CreateSqlCommand(Str, Params, parSqlCm, parSqlCn, parSqlTrans))
            ' Naming the table lets AutoUpdateDataToDBSrv write it back without any extra setup.
            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex

        Finally
            ' With no caller transaction, the connection is closed after every read, even when the
            ' read fails. Inside a transaction it stays open so the transaction's later statements
            ' can still use it.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same query path and connection handling as GetSelectData. GetEmptyDT and
    ''' GetSelectDataForDDL both call this method.
    ''' </summary>
    Public Shared Function GetSelectDT _
(Optional ByVal parAcmYear As Integer = 0 _
             , Optional ByVal parAcmNo As Integer = 0 _
              , Optional ByVal parSelectTxt As String = Nothing _
              , Optional ByVal parWhereTxt As String = Nothing _
              , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        ) As DataTable

        Dim Params As New ParameterCollection

        If parAcmYear <> 0 Then Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        If parAcmNo <> 0 Then Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號

        Try

            Dim Str As String = GetSelectSql(parAcmYear, parAcmNo, parSelectTxt, parWhereTxt, parOrderTxt)

            Dim dt As DataTable = GetDBTable(CreateSqlCommand(Str, Params, parSqlCm, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex

        Finally
            ' The close rule is the same as GetSelectData's: the connection is closed here only
            ' when no transaction is in progress.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the table's column layout with no rows. Keys of 0 add no filter and " And 1=2 " is
    ''' never true, so Select * matches nothing but still yields every column with its database
    ''' type. Unlike GetEmptyDTByStringType, this costs a database round trip.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable

        Return GetSelectDT(0, 0, parWhereTxt:=" And 1=2 ")

    End Function

    ''' <summary>
    ''' Builds a table without touching the database; every column has string type and is named
    ''' after a table column, plus OldacmYear and OldacmNo. That extra pair matches UpdateData's
    ''' old-key arguments, so one row can carry both a new key and the key it replaces. Values such
    ''' as acmYear or acmMoney are held as text and must be converted before they are passed to the
    ''' typed arguments.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dt As New DataTable

        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmYear", DataColumnTool.DataColumnDataType.TypeString)) '轉入年度
        ' Placed right after acmYear, as OldacmNo is after acmNo, following the parameter order in
        ' UpdateData.
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmYear", DataColumnTool.DataColumnDataType.TypeString)) '轉入年度
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo", DataColumnTool.DataColumnDataType.TypeString)) ' 單號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmKidNum", DataColumnTool.DataColumnDataType.TypeString)) '子單號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMonth", DataColumnTool.DataColumnDataType.TypeString)) '月份
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmDay", DataColumnTool.DataColumnDataType.TypeString)) '日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtKind", DataColumnTool.DataColumnDataType.TypeString)) '預算別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtYear", DataColumnTool.DataColumnDataType.TypeString)) '預算年度
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtMonth", DataColumnTool.DataColumnDataType.TypeString)) '預算月份
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtAcmNo", DataColumnTool.DataColumnDataType.TypeString)) '預算單號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtUnitNo", DataColumnTool.DataColumnDataType.TypeString)) '預算單位號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtUnitSubNo", DataColumnTool.DataColumnDataType.TypeString)) '預算單位副號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWord", DataColumnTool.DataColumnDataType.TypeString)) '文別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWordNum", DataColumnTool.DataColumnDataType.TypeString)) '文號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWordNumSubNo", DataColumnTool.DataColumnDataType.TypeString)) '文號副號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmSourWordNum", DataColumnTool.DataColumnDataType.TypeString)) '來文號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmTopWordNum", DataColumnTool.DataColumnDataType.TypeString)) '上層文號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMarkDate", DataColumnTool.DataColumnDataType.TypeString)) ' 校稿日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmTeaCode", DataColumnTool.DataColumnDataType.TypeString)) '打字人員
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMarkUnitNo", DataColumnTool.DataColumnDataType.TypeString)) '承辦單位號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMarkUnitSubNo", DataColumnTool.DataColumnDataType.TypeString)) '承辦單位副號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMarkUserNo", DataColumnTool.DataColumnDataType.TypeString)) '承辦人號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUnitNo", DataColumnTool.DataColumnDataType.TypeString)) '分文單位號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUnitSubNo", DataColumnTool.DataColumnDataType.TypeString)) '分文單位副號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkUserNo", DataColumnTool.DataColumnDataType.TypeString)) '分文人員號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkRankNo", DataColumnTool.DataColumnDataType.TypeString)) '職稱號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkLevelNo", DataColumnTool.DataColumnDataType.TypeString)) '官職等號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkLevelName", DataColumnTool.DataColumnDataType.TypeString)) '官職等名
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkRankKind", DataColumnTool.DataColumnDataType.TypeString)) '職稱類別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkLevelKind", DataColumnTool.DataColumnDataType.TypeString)) '官職等類別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmWorkMapNo", DataColumnTool.DataColumnDataType.TypeString)) '職務代碼
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMoney", DataColumnTool.DataColumnDataType.TypeString)) '金額
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmMemo", DataColumnTool.DataColumnDataType.TypeString)) '摘要
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmSubMemo", DataColumnTool.DataColumnDataType.TypeString)) '附註
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBillCnt", DataColumnTool.DataColumnDataType.TypeString)) '筆數
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmRepayKind", DataColumnTool.DataColumnDataType.TypeString)) '先付後空類別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmDtlMoney", DataColumnTool.DataColumnDataType.TypeString)) '明細總金額
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdLevelKind", DataColumnTool.DataColumnDataType.TypeString)) '職務層級類別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdVisaKind", DataColumnTool.DataColumnDataType.TypeString)) '提敘事由類別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdKind", DataColumnTool.DataColumnDataType.TypeString)) '出差事由類別
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPayName", DataColumnTool.DataColumnDataType.TypeString)) '匯款戶名
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPayReMoney", DataColumnTool.DataColumnDataType.TypeString)) '核付金額
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPayReMemo", DataColumnTool.DataColumnDataType.TypeString)) '核付金額說明
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmCreateDTime", DataColumnTool.DataColumnDataType.TypeString)) '建立時間
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmCreateUser", DataColumnTool.DataColumnDataType.TypeString)) '建立人員
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmModifyDTime", DataColumnTool.DataColumnDataType.TypeString)) '最後修改時間
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmModifyUser", DataColumnTool.DataColumnDataType.TypeString)) '最後修改人員
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPassFlag", DataColumnTool.DataColumnDataType.TypeString)) '是否核定旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPassDate", DataColumnTool.DataColumnDataType.TypeString)) '核定日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPassDTime", DataColumnTool.DataColumnDataType.TypeString)) '核定時間
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPassUser", DataColumnTool.DataColumnDataType.TypeString)) '核定人員
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmFinalKind", DataColumnTool.DataColumnDataType.TypeString)) '簽函結案旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmFinalDate", DataColumnTool.DataColumnDataType.TypeString)) '簽函結案日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmSubsidyCode", DataColumnTool.DataColumnDataType.TypeString)) '補助代號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPassMoney", DataColumnTool.DataColumnDataType.TypeString)) '核定金額
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPassMemo", DataColumnTool.DataColumnDataType.TypeString)) '核定金額說明
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmEmpNo", DataColumnTool.DataColumnDataType.TypeString)) '說明員號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmAutoBidFlag", DataColumnTool.DataColumnDataType.TypeString)) '是否要自動標案旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmDate", DataColumnTool.DataColumnDataType.TypeString)) '單據日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUnitPassFlag", DataColumnTool.DataColumnDataType.TypeString)) '單位主管核章旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUnitPassDate", DataColumnTool.DataColumnDataType.TypeString)) '單位主管核章日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUnitPassDTime", DataColumnTool.DataColumnDataType.TypeString)) '單位主管核章時間
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUnitPassUser", DataColumnTool.DataColumnDataType.TypeString)) '單位主管核章人員
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUnitPassMoney", DataColumnTool.DataColumnDataType.TypeString)) '單位主管核章金額
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUnitPassMemo", DataColumnTool.DataColumnDataType.TypeString)) '單位主管核章說明欄
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBgtKindSet", DataColumnTool.DataColumnDataType.TypeString)) '預算別分攤
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("inspect", DataColumnTool.DataColumnDataType.TypeString)) '視察
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("FK_VisaNo", DataColumnTool.DataColumnDataType.TypeString)) '提敘函號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmEtcPayment", DataColumnTool.DataColumnDataType.TypeString)) '其他費用
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmAutoPrePayFlag", DataColumnTool.DataColumnDataType.TypeString)) '是否要自動請算
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmReadyFlag", DataColumnTool.DataColumnDataType.TypeString)) '是否已完成檢查
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdDepCode", DataColumnTool.DataColumnDataType.TypeString)) '派查機關代碼
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmVisaKindCode", DataColumnTool.DataColumnDataType.TypeString)) '提敘資格代碼
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmProdMethodCode", DataColumnTool.DataColumnDataType.TypeString)) '派查方式代碼
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmUserModifyDTime", DataColumnTool.DataColumnDataType.TypeString)) '使用者更新時間
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBaseItemsKindCode", DataColumnTool.DataColumnDataType.TypeString)) '計價項目類別代碼
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPayHour", DataColumnTool.DataColumnDataType.TypeString)) '補休小時
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmReturnDate", DataColumnTool.DataColumnDataType.TypeString)) '退文／補件日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmPrePayDate", DataColumnTool.DataColumnDataType.TypeString)) '總預市日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmRequireDepCode", DataColumnTool.DataColumnDataType.TypeString)) '申請機關代碼
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmRequireUserName", DataColumnTool.DataColumnDataType.TypeString)) '申請人員姓名
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmCateGrpFlag", DataColumnTool.DataColumnDataType.TypeString)) '是否為先取後付分案旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmRequireDate", DataColumnTool.DataColumnDataType.TypeString)) '申請日期
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmSelfProdFlag", DataColumnTool.DataColumnDataType.TypeString)) '是否自行派查旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmReserveWordNum", DataColumnTool.DataColumnDataType.TypeString)) '預留文號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmReserveFlag", DataColumnTool.DataColumnDataType.TypeString)) '保留文號旗號
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmBatchMemo", DataColumnTool.DataColumnDataType.TypeString)) '批次處理註記
        ' Given the same name as every other table returned here, so that code expecting the table
        ' name finds it.
        dt.TableName = TableName
        Return dt

    End Function

    ''' <summary>
    ''' Returns only acmYear and acmNo for rows that match the optional keys, extra WHERE text and
    ''' sort list. The select list is fixed to the two key columns, so the default sort by 1 orders
    ''' by year. Example: GetPrimaryKeyDataDT(5) lists the key of every row in year 5.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = 0 _
                         , Optional ByVal parAcmNo As Integer = 0 _
                       , Optional ByVal parSelectTxt As String = Nothing _
                      , Optional ByVal parWhereTxt As String = Nothing _
                      , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Dim Params As New ParameterCollection

        If parAcmYear <> 0 Then Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        If parAcmNo <> 0 Then Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號
        Dim Str As String = " Select acmYear, acmNo"

        Try

            ' Building and running happen in one expression. GetSelectSql receives the fixed key
            ' list in place of any caller select list.
            Dim dt As DataTable = GetDBTable(CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, Str, parWhereTxt, parOrderTxt), Params, parSqlCm, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            Return dt

        Catch ex As Exception
            Throw ex

        Finally
            ' Same rule as the other reads: the connection is closed here unless a transaction is
            ' in progress.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Builds an empty table with only the two key columns, typed Int32, without running a query;
    ''' GetEmptyDTByStringType uses strings instead. The column names come from TablePKColName, and
    ''' this table gets no TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim ReDt As New DataTable
        Dim Dc As DataColumn


        Dc = New DataColumn()
        Dc.ColumnName = TablePKColName.acmYear
        ' The full type name resolves to Int32, which matches the Integer key arguments used
        ' throughout the class.
        Dc.DataType = System.Type.GetType("System.Int32")
        ReDt.Columns.Add(Dc)

        Dc = New DataColumn()
        Dc.ColumnName = TablePKColName.acmNo
        Dc.DataType = System.Type.GetType("System.Int32")
        ReDt.Columns.Add(Dc)


        Return ReDt
    End Function

    Public Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = 0 _
                         , Optional ByVal parAcmNo As Integer = 0 _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        ) As String

        Dim Params As New ParameterCollection
        Dim Str As String = Nothing
        If parAcmYear <> 0 Then Params.Add(TableDBParameter.acmYear(parAcmYear)) '轉入年度
        If parAcmNo <> 0 Then Params.Add(TableDBParameter.acmNo(parAcmNo)) ' 單號
        ' Each branch adds ", " only when an aggregate is already in the list. With both keys at 0
        ' the list becomes "Max(acmYear) As acmYear, Max(acmNo) As acmNo".
        If parAcmYear = 0 Then
            If Str <> Nothing Then Str = Str & ", "
            Str = Str & "Max(acmYear) As acmYear"
        End If
        If parAcmNo = 0 Then
            If Str <> Nothing Then Str = Str & ", "
            Str = Str & "Max(acmNo) As acmNo"
        End If

        ' The Select keyword is added last so the branches above could build just the column list.
        ' GetSelectSql then adds the FROM clause, the key filters and the sort by 1.
        Str = " Select " & Str
        Try

            Dim SqlCm As SqlCommand
            ' No WHERE or sort text is passed, so the aggregate is limited only by the key filters
            ' from the given arguments.
            SqlCm = CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, Str), Params, parSqlCm, parSqlCn, parSqlTrans)
            ' Concatenating with "" turns a null or Nothing result into an empty string. That
            ' empty string is how a table or year with no rows is detected.
            Dim StrResult As String = GetDBVal(SqlCm) & ""
            If StrResult = "" Then
                ' An empty result starts the numbering at 1.
                StrResult = "1"
            Else
                If IsNumeric(StrResult) Then
                    ' In Visual Basic, String + Integer adds numerically when the string holds a
                    ' number, so "12" becomes 13 and is stored back as "13".
                    StrResult = StrResult + 1
                Else
                    StrResult = StrResult + 1
                End If
            End If

            Return StrResult

        Catch ex As Exception

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns key-only rows by calling GetSelectDT with the select list fixed to acmYear, acmNo.
    ''' The keys, WHERE text, sort list and connection arguments pass straight through, and
    ''' GetSelectDT closes the connection when no transaction is given.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL _
                          (Optional ByVal parAcmYear As Integer = 0 _
                         , Optional ByVal parAcmNo As Integer = 0 _
                          , Optional ByVal parSelectTxt As String = Nothing _
              , Optional ByVal parWhereTxt As String = Nothing _
              , Optional ByVal parOrderTxt As String = Nothing _
                        , Optional ByRef parParams As ParameterCollection = Nothing _
                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                        , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                        ) As DataTable

        Dim Str As String = " Select acmYear, acmNo"

        Try

            ' The empty argument slot skips parParams, so GetSelectDT uses its default for that
            ' argument.
            Return GetSelectDT(parAcmYear, parAcmNo, Str, parWhereTxt, parOrderTxt, , parSqlCm, parSqlCn, parSqlTrans)

        Catch ex As Exception
            Throw ex

        End Try
    End Function

#End Region

#Region "AutoUpdateDataToDBSrv"

    ''' <summary>
    ''' Writes a whole DataTable back by handing it to SqlDmlPreparation together with the requested
    ''' DML type. The target table is taken from parDT.TableName, so tables from this class's
    ''' readers arrive already named. The two-argument CheckConnection decides, as in the single-row
    ''' writes, whether this call finishes the transaction.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType _
           , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' Only the transaction and connection are checked here. SqlDmlPreparation receives the
        ' table and the DML type instead of SQL text and parameters.
        Dim LocalTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try

            Dim USQL As New SqlDmlPreparation

            With USQL
                ' The data source, connection, transaction, DML type and table name are all set
                ' before UpdateData is called, and UpdateData is the call that acts on them.
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The DataTable must already carry its database table name before this call; the
                ' readers in this class set it from TableName.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            ' The commit follows UpdateData directly, so under a local transaction all of the
            ' table's changes are committed together.
            If LocalTrans Then parSqlTrans.Commit()

        Catch ex As Exception
            If LocalTrans Then parSqlTrans.Rollback()
            Throw ex

        Finally
            ' Local cleanup here closes the connection through CloseCn and disposes the
            ' transaction, whereas the single-row writes dispose the command and close the
            ' connection.
            If LocalTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes every table of a DataSet with one DML type, reusing the same connection and
    ''' transaction for each table. When this call owns the transaction, all tables are committed
    ''' together or all are rolled back. Tables are handled in the DataSet's collection order, which
    ''' matters when one table's rows depend on another's.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType, _
            Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim LocalTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)

        Try


            For Each DT As DataTable In parDS.Tables
                ' The connection and transaction, possibly just set up by CheckConnection above,
                ' are passed down so every table is written through the same connection and
                ' transaction.
                AutoUpdateDataToDBSrv(DT, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next

            ' The commit waits until the loop has finished, so a failure on any table reaches the
            ' Catch before anything is committed at this level.
            If LocalTrans Then parSqlTrans.Commit()

        Catch ex As Exception
            If LocalTrans Then parSqlTrans.Rollback()
            Throw ex

        Finally
            ' Same cleanup as the DataTable overload, done once for the whole DataSet.
            If LocalTrans Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
