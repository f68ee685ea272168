Imports MyAutoUpdateDBData.EnumClass
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyDataTableTool
Imports TableDBParameter = DB.ActMixPay.DAT.DataModule.actPayVisa1.TableDBParameter
Imports TablePKColName = DB.ActMixPay.DAT.DataModule.actPayVisa1.TablePKColName
Namespace DAL
''' <summary>
''' Shared data-access members for table ActPayVisa1. Its rows are identified by twelve Integer key
''' columns, acmYear through acvSubNo1, in the order every method here lists them.
''' </summary>
Public Class ActPayVisa1
    ''' <summary>
    ''' The Where uses IsNull(acmNoPrv, acmNo). A row that has acmNoPrv set is found by that value,
    ''' not by its own acmNo. acpPayNoPrv is compared with plain equality, so with ANSI_NULLS on, a
    ''' row whose acpPayNoPrv is NULL is never matched.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        ' Fixed text with exactly four placeholders: @parAcmYear, @parAcmNo, @parAcpPayYear and
        ' @parAcpPayNoPrv. DeleteData supplies one parameter for each of them. Because only four
        ' conditions are tested, every row sharing these four values is removed by one execution,
        ' whatever its other eight key columns hold.
        Dim DeleteSql As String = _
" Delete From " & " ActPayVisa1" & vbNewLine & _
" Where 1=1 " & vbNewLine & _
" And acmYear = @parAcmYear" & vbNewLine & _
" And IsNull(acmNoPrv, acmNo) = @parAcmNo" & vbNewLine & _
" And acpPayYear = @parAcpPayYear" & vbNewLine & _
" And acpPayNoPrv = @parAcpPayNoPrv" & vbNewLine & _
"" & "; "
        ' The text has no optional parts and ignores all arguments, so each DeleteData call sends
        ' the same statement.
        Return DeleteSql
    End Function

    Public Shared Function GetEditSql() As String
        ' Set and Where use different placeholder names for each key column, and that is what lets
        ' a key column be changed. When a new value equals its old value, the key column is simply
        ' rewritten with the value it already holds.
        Dim EditSql As String = _
" Update ActPayVisa1 Set " & vbNewLine & _
"               acmYear = @paracmYear, acmNo = @paracmNo " & vbNewLine & _
", acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo " & vbNewLine & _
", acvNo = @paracvNo, acmNo1 = @paracmNo1 " & vbNewLine & _
", acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 " & vbNewLine & _
", acvNo2 = @paracvNo2, acvSubNo = @paracvSubNo " & vbNewLine & _
", acpPayNo1 = @paracpPayNo1, acvSubNo1 = @paracvSubNo1 " & vbNewLine & _
", acvPlanCode = @paracvPlanCode, acvOutlayYear = @paracvOutlayYear " & vbNewLine & _
", acvOutlayCode = @paracvOutlayCode, acvBgtSourceCode = @paracvBgtSourceCode " & vbNewLine & _
", acvAccKind = @paracvAccKind, acvBizCode = @paracvBizCode " & vbNewLine & _
", acvPrePayFlag = @paracvPrePayFlag, acvVisaMoney = @paracvVisaMoney " & vbNewLine & _
", acvMoney = @paracvMoney, acvMemo = @paracvMemo " & vbNewLine & _
", acvFinalKind = @paracvFinalKind, acvFinalDate = @paracvFinalDate " & vbNewLine & _
", acvAdjustMoney = @paracvAdjustMoney, acvRePayNo = @paracvRePayNo " & vbNewLine & _
", acvTranID = @paracvTranID, acvTranBNo = @paracvTranBNo " & vbNewLine & _
", acvTranDTime = @paracvTranDTime, acvTranUser = @paracvTranUser " & vbNewLine & _
", acvExchNo = @paracvExchNo, acvTranID1 = @paracvTranID1 " & vbNewLine & _
", acvExchNo1 = @paracvExchNo1, inspect = @parinspect " & vbNewLine & _
", acvPassAdjustMoney = @paracvPassAdjustMoney, acmNoPrv = @paracmNoPrv " & vbNewLine & _
", acvPassMoney = @paracvPassMoney, acpPayNoPrv = @paracpPayNoPrv " & vbNewLine & _
", acvMemo1 = @paracvMemo1, acvBgtDepCode = @paracvBgtDepCode " & vbNewLine & _
", acvCostKind = @paracvCostKind, acvPlanCateCode = @paracvPlanCateCode " & vbNewLine & _
", acvWTranID = @paracvWTranID, acvWTranBNo = @paracvWTranBNo " & vbNewLine & _
", acvWTranDTime = @paracvWTranDTime, acvWTranUser = @paracvWTranUser " & vbNewLine & _
", acvWExchNo = @paracvWExchNo, acvWTranID1 = @paracvWTranID1 " & vbNewLine & _
", acvWExchNo1 = @paracvWExchNo1, acvBgtKindSet = @paracvBgtKindSet " & vbNewLine & _
", acvAutoTRFlag = @paracvAutoTRFlag, acvDesc = @paracvDesc " & vbNewLine & _
", acvPlanCodePN = @paracvPlanCodePN, acvOutlayCodePN = @paracvOutlayCodePN " & vbNewLine & _
", acvPrePayKind = @paracvPrePayKind, acvMixPayGrpNo = @paracvMixPayGrpNo " & vbNewLine & _
"                    Where 1=1 " & vbNewLine & _
"                And acmYear = @parOldacmYear" & vbNewLine & _
"                And acmNo = @parOldacmNo" & vbNewLine & _
"                And acpPayYear = @parOldacpPayYear" & vbNewLine & _
"                And acpPayNo = @parOldacpPayNo" & vbNewLine & _
"                And acvNo = @parOldacvNo" & vbNewLine & _
"                And acmNo1 = @parOldacmNo1" & vbNewLine & _
"                And acvNo1 = @parOldacvNo1" & vbNewLine & _
"                And acmNo2 = @parOldacmNo2" & vbNewLine & _
"                And acvNo2 = @parOldacvNo2" & vbNewLine & _
"                And acvSubNo = @parOldacvSubNo" & vbNewLine & _
"                And acpPayNo1 = @parOldacpPayNo1" & vbNewLine & _
"                And acvSubNo1 = @parOldacvSubNo1" & vbNewLine & _
""
        ' No semicolon ends this text, unlike the Delete text, and no line of it depends on
        ' arguments, so the same string is built on each call.
        Return EditSql
    End Function

    ''' <summary>
    ''' The column list and the Values list pair up by position. Both hold the same 56 names in the
    ''' same order, so a column added or moved must change both lists and InsertData's parameters.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        ' The 56 placeholders carry the same names as the 56 in GetEditSql's Set list. That lets
        ' InsertData and UpdateData build their non-key parameters with the same TableDBParameter
        ' calls. The Insert has no Where clause and no @parOld... names, so the Old parameters
        ' UpdateData adds are not wanted here.
        Dim InsertSql As String = _
" Insert Into ActPayVisa1 ( " & vbNewLine & _
"acmYear , acmNo , acpPayYear" & vbNewLine & _
" , acpPayNo , acvNo , acmNo1" & vbNewLine & _
" , acvNo1 , acmNo2 , acvNo2" & vbNewLine & _
" , acvSubNo , acpPayNo1 , acvSubNo1" & vbNewLine & _
" , acvPlanCode , acvOutlayYear , acvOutlayCode" & vbNewLine & _
" , acvBgtSourceCode , acvAccKind , acvBizCode" & vbNewLine & _
" , acvPrePayFlag , acvVisaMoney , acvMoney" & vbNewLine & _
" , acvMemo , acvFinalKind , acvFinalDate" & vbNewLine & _
" , acvAdjustMoney , acvRePayNo , acvTranID" & vbNewLine & _
" , acvTranBNo , acvTranDTime , acvTranUser" & vbNewLine & _
" , acvExchNo , acvTranID1 , acvExchNo1" & vbNewLine & _
" , inspect , acvPassAdjustMoney , acmNoPrv" & vbNewLine & _
" , acvPassMoney , acpPayNoPrv , acvMemo1" & vbNewLine & _
" , acvBgtDepCode , acvCostKind , acvPlanCateCode" & vbNewLine & _
" , acvWTranID , acvWTranBNo , acvWTranDTime" & vbNewLine & _
" , acvWTranUser , acvWExchNo , acvWTranID1" & vbNewLine & _
" , acvWExchNo1 , acvBgtKindSet , acvAutoTRFlag" & vbNewLine & _
" , acvDesc , acvPlanCodePN , acvOutlayCodePN" & vbNewLine & _
" , acvPrePayKind , acvMixPayGrpNo                       " & vbNewLine & _
"                                  ) Values (" & vbNewLine & _
"@paracmYear , @paracmNo , @paracpPayYear" & vbNewLine & _
" , @paracpPayNo , @paracvNo , @paracmNo1" & vbNewLine & _
" , @paracvNo1 , @paracmNo2 , @paracvNo2" & vbNewLine & _
" , @paracvSubNo , @paracpPayNo1 , @paracvSubNo1" & vbNewLine & _
" , @paracvPlanCode , @paracvOutlayYear , @paracvOutlayCode" & vbNewLine & _
" , @paracvBgtSourceCode , @paracvAccKind , @paracvBizCode" & vbNewLine & _
" , @paracvPrePayFlag , @paracvVisaMoney , @paracvMoney" & vbNewLine & _
" , @paracvMemo , @paracvFinalKind , @paracvFinalDate" & vbNewLine & _
" , @paracvAdjustMoney , @paracvRePayNo , @paracvTranID" & vbNewLine & _
" , @paracvTranBNo , @paracvTranDTime , @paracvTranUser" & vbNewLine & _
" , @paracvExchNo , @paracvTranID1 , @paracvExchNo1" & vbNewLine & _
" , @parinspect , @paracvPassAdjustMoney , @paracmNoPrv" & vbNewLine & _
" , @paracvPassMoney , @paracpPayNoPrv , @paracvMemo1" & vbNewLine & _
" , @paracvBgtDepCode , @paracvCostKind , @paracvPlanCateCode" & vbNewLine & _
" , @paracvWTranID , @paracvWTranBNo , @paracvWTranDTime" & vbNewLine & _
" , @paracvWTranUser , @paracvWExchNo , @paracvWTranID1" & vbNewLine & _
" , @paracvWExchNo1 , @paracvBgtKindSet , @paracvAutoTRFlag" & vbNewLine & _
" , @paracvDesc , @paracvPlanCodePN , @paracvOutlayCodePN" & vbNewLine & _
" , @paracvPrePayKind , @paracvMixPayGrpNo                       " & vbNewLine & _
"                            )"
        ' The text is fixed, so InsertData must add exactly the 56 parameters named in it. One
        ' left out leaves its placeholder undeclared, and the statement then fails when run.
        Return InsertSql
    End Function

    ''' <summary>
    ''' Builds the Select text used by GetSelectDT, GetPrimaryKeyDataDT and GetMaxPKCode. For the
    ''' twelve key arguments it writes only placeholders, never values, so the caller must add a
    ''' parameter for each key argument it filters on. Those three callers do this with their own
    ''' nonzero checks. A filter is written only for an argument above 0, so both 0 and negative
    ''' values mean no filter on that column.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, Optional ByVal paracmNo As Integer = 0, Optional ByVal paracpPayYear As Integer = 0, Optional ByVal paracpPayNo As Integer = 0, Optional ByVal paracvNo As Integer = 0, Optional ByVal paracmNo1 As Integer = 0, Optional ByVal paracvNo1 As Integer = 0, Optional ByVal paracmNo2 As Integer = 0, Optional ByVal paracvNo2 As Integer = 0, Optional ByVal paracvSubNo As Integer = 0, Optional ByVal paracpPayNo1 As Integer = 0, Optional ByVal paracvSubNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim SelectSql As String
        ' In VB a String compares equal to Nothing when it is Nothing or empty, so "" also falls
        ' back to " Select * ". A supplied text replaces the whole select clause and must include
        ' the Select keyword.
        If parSelectTxt <> Nothing Then SelectSql = parSelectTxt : Else : SelectSql = " Select * "
        ' "Where 1=1" lets every later filter, parWhereTxt included, start with "And".
        SelectSql &= "  From " & " ActPayVisa1" & vbNewLine & "                                Where 1=1 " & vbNewLine
        ' Each filter is appended straight after the previous one with no line break, and each
        ' starts with its own " And ", so the text stays valid. Example: paracmYear = 7 and
        ' paracvNo = 3 with the rest 0 gives "... Where 1=1 And acmYear = @paracmYear And acvNo =
        ' @paracvNo Order By 1". The caller must then supply parameters for exactly those two
        ' placeholders.
        If paracmYear > 0 Then SelectSql &= " And acmYear = " & " @paracmYear"
        If paracmNo > 0 Then SelectSql &= " And acmNo = " & " @paracmNo"
        If paracpPayYear > 0 Then SelectSql &= " And acpPayYear = " & " @paracpPayYear"
        If paracpPayNo > 0 Then SelectSql &= " And acpPayNo = " & " @paracpPayNo"
        If paracvNo > 0 Then SelectSql &= " And acvNo = " & " @paracvNo"
        If paracmNo1 > 0 Then SelectSql &= " And acmNo1 = " & " @paracmNo1"
        If paracvNo1 > 0 Then SelectSql &= " And acvNo1 = " & " @paracvNo1"
        If paracmNo2 > 0 Then SelectSql &= " And acmNo2 = " & " @paracmNo2"
        If paracvNo2 > 0 Then SelectSql &= " And acvNo2 = " & " @paracvNo2"
        If paracvSubNo > 0 Then SelectSql &= " And acvSubNo = " & " @paracvSubNo"
        If paracpPayNo1 > 0 Then SelectSql &= " And acpPayNo1 = " & " @paracpPayNo1"
        ' The twelve checks run in the key-column order, so the filters appear in that order in
        ' the text. The order has no effect on which rows match.
        If paracvSubNo1 > 0 Then SelectSql &= " And acvSubNo1 = " & " @paracvSubNo1"
        ' parWhereTxt is appended as it is, straight after the last key filter. It must start with
        ' a space and a connective such as " And ". Values written into it become part of the SQL
        ' text, not parameters.
        If parWhereTxt <> Nothing Then SelectSql &= parWhereTxt
        ' The colon makes the If a separate statement, so Order By is always added. With no
        ' parOrderTxt the rows are ordered by the first selected column. A supplied text goes
        ' after "Order By" and must not repeat the keyword.
        SelectSql &= "  Order By  " : If parOrderTxt <> Nothing Then SelectSql &= parOrderTxt : Else : SelectSql &= "  1  "
        ' Full example: parSelectTxt = " Select acvNo ", parWhereTxt = " And acvMoney > 0 " and
        ' parOrderTxt = "acvNo Desc", with all keys 0, gives " Select acvNo From ActPayVisa1 Where
        ' 1=1 And acvMoney > 0 Order By acvNo Desc", with whitespace and line breaks between the
        ' parts.
        Return SelectSql
    End Function

    ''' <summary>
    ''' Returned tables carry this name. AutoUpdateDataToDBSrv writes to the table named by
    ''' DataTable.TableName.
    ''' </summary>
    Public Overloads Shared ReadOnly Property TableName() As String
        Get
            ' The SQL texts above name the table directly and do not read this property. Only the
            ' returned DataTables carry it.
            Return "actPayVisa1"
        End Get
    End Property


    ''' <summary>
    ''' Finds the row by the old key values and rewrites every column, key columns included. Non-key
    ''' arguments that are left out are still sent. They overwrite the stored values with 0 or with
    ''' whatever the parameter factory builds from Nothing, so callers must pass every field they
    ''' mean to keep. Returns "Y" on success.
    ''' </summary>
    Public Overloads Shared Function UpdateData(ByVal parAcmYear As Integer _
, ByVal parAcmNo As Integer _
, ByVal parAcpPayYear As Integer _
, ByVal parAcpPayNo As Integer _
, ByVal parAcvNo As Integer _
, ByVal parAcmNo1 As Integer _
, ByVal parAcvNo1 As Integer _
, ByVal parAcmNo2 As Integer _
, ByVal parAcvNo2 As Integer _
, ByVal parAcvSubNo As Integer _
, ByVal parAcpPayNo1 As Integer _
, ByVal parAcvSubNo1 As Integer _
, Optional ByVal parAcvPlanCode As String = Nothing _
, Optional ByVal parAcvOutlayYear As Integer = 0 _
, Optional ByVal parAcvOutlayCode As String = Nothing _
, Optional ByVal parAcvBgtSourceCode As String = Nothing _
, Optional ByVal parAcvAccKind As String = Nothing _
, Optional ByVal parAcvBizCode As String = Nothing _
, Optional ByVal parAcvPrePayFlag As String = Nothing _
, Optional ByVal parAcvVisaMoney As Double = 0 _
, Optional ByVal parAcvMoney As Double = 0 _
, Optional ByVal parAcvMemo As String = Nothing _
, Optional ByVal parAcvFinalKind As String = Nothing _
, Optional ByVal parAcvFinalDate As String = Nothing _
, Optional ByVal parAcvAdjustMoney As Double = 0 _
, Optional ByVal parAcvRePayNo As String = Nothing _
, Optional ByVal parAcvTranID As String = Nothing _
, Optional ByVal parAcvTranBNo As String = Nothing _
, Optional ByVal parAcvTranDTime As String = Nothing _
, Optional ByVal parAcvTranUser As String = Nothing _
, Optional ByVal parAcvExchNo As String = Nothing _
, Optional ByVal parAcvTranID1 As String = Nothing _
, Optional ByVal parAcvExchNo1 As String = Nothing _
, Optional ByVal parInspect As String = Nothing _
, Optional ByVal parAcvPassAdjustMoney As Double = 0 _
, Optional ByVal parAcmNoPrv As Integer = 0 _
, Optional ByVal parAcvPassMoney As Double = 0 _
, Optional ByVal parAcpPayNoPrv As Integer = 0 _
, Optional ByVal parAcvMemo1 As String = Nothing _
, Optional ByVal parAcvBgtDepCode As String = Nothing _
, Optional ByVal parAcvCostKind As String = Nothing _
, Optional ByVal parAcvPlanCateCode As String = Nothing _
, Optional ByVal parAcvWTranID As String = Nothing _
, Optional ByVal parAcvWTranBNo As String = Nothing _
, Optional ByVal parAcvWTranDTime As String = Nothing _
, Optional ByVal parAcvWTranUser As String = Nothing _
, Optional ByVal parAcvWExchNo As String = Nothing _
, Optional ByVal parAcvWTranID1 As String = Nothing _
, Optional ByVal parAcvWExchNo1 As String = Nothing _
, Optional ByVal parAcvBgtKindSet As String = Nothing _
, Optional ByVal parAcvAutoTRFlag As String = Nothing _
, Optional ByVal parAcvDesc As String = Nothing _
, Optional ByVal parAcvPlanCodePN As String = Nothing _
, Optional ByVal parAcvOutlayCodePN As String = Nothing _
, Optional ByVal parAcvPrePayKind As String = Nothing _
, Optional ByVal parAcvMixPayGrpNo As Integer = 0 _
, Optional ByVal parOldAcmYear As Integer = 0 _
, Optional ByVal parOldAcmNo As Integer = 0 _
, Optional ByVal parOldAcpPayYear As Integer = 0 _
, Optional ByVal parOldAcpPayNo As Integer = 0 _
, Optional ByVal parOldAcvNo As Integer = 0 _
, Optional ByVal parOldAcmNo1 As Integer = 0 _
, Optional ByVal parOldAcvNo1 As Integer = 0 _
, Optional ByVal parOldAcmNo2 As Integer = 0 _
, Optional ByVal parOldAcvNo2 As Integer = 0 _
, Optional ByVal parOldAcvSubNo As Integer = 0 _
, Optional ByVal parOldAcpPayNo1 As Integer = 0 _
, Optional ByVal parOldAcvSubNo1 As Integer = 0 _
, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
        ) As String
        ' CheckTrans is set once by CheckConnection below and then read in the Try, Catch and
        ' Finally blocks. All three must see the same value, so nothing changes it after that
        ' call.
        Dim CheckTrans As Boolean
        ' Each key column gets two parameters, one for the new value and one Old. GetEditSql sets
        ' the key columns from @par... and finds the row with @parOld..., and every placeholder
        ' there needs a parameter here.
        Dim pcll As New ParameterCollection
        ' Each new key value goes in just before its Old partner. The twelve pairs come first,
        ' then the 44 non-key values in the order of GetEditSql's Set list, making 68 parameters
        ' for its 68 placeholders.
        pcll.Add(TableDBParameter.acmYear(parAcmYear))
        ' An old key argument of 0 falls back to the new value. Example: parAcvNo = 3 with
        ' parOldAcvNo left at 0 updates the row whose acvNo is 3 in place. parOldAcvNo = 2 moves
        ' the row from acvNo 2 to acvNo 3. A row whose key part is 0 can only be targeted when the
        ' new value is also 0.
        pcll.Add(TableDBParameter.OldacmYear(IIf(parOldAcmYear <> 0, parOldAcmYear, parAcmYear)))
        ' The same fallback is applied to each key part on its own. A caller can move one part by
        ' passing its Old argument and leave the other Old arguments at 0, so those parts keep the
        ' row in place.
        pcll.Add(TableDBParameter.acmNo(parAcmNo))
        pcll.Add(TableDBParameter.OldacmNo(IIf(parOldAcmNo <> 0, parOldAcmNo, parAcmNo)))
        pcll.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        pcll.Add(TableDBParameter.OldacpPayYear(IIf(parOldAcpPayYear <> 0, parOldAcpPayYear, parAcpPayYear)))
        pcll.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        pcll.Add(TableDBParameter.OldacpPayNo(IIf(parOldAcpPayNo <> 0, parOldAcpPayNo, parAcpPayNo)))
        pcll.Add(TableDBParameter.acvNo(parAcvNo))
        pcll.Add(TableDBParameter.OldacvNo(IIf(parOldAcvNo <> 0, parOldAcvNo, parAcvNo)))
        pcll.Add(TableDBParameter.acmNo1(parAcmNo1))
        pcll.Add(TableDBParameter.OldacmNo1(IIf(parOldAcmNo1 <> 0, parOldAcmNo1, parAcmNo1)))
        pcll.Add(TableDBParameter.acvNo1(parAcvNo1))
        pcll.Add(TableDBParameter.OldacvNo1(IIf(parOldAcvNo1 <> 0, parOldAcvNo1, parAcvNo1)))
        pcll.Add(TableDBParameter.acmNo2(parAcmNo2))
        pcll.Add(TableDBParameter.OldacmNo2(IIf(parOldAcmNo2 <> 0, parOldAcmNo2, parAcmNo2)))
        pcll.Add(TableDBParameter.acvNo2(parAcvNo2))
        pcll.Add(TableDBParameter.OldacvNo2(IIf(parOldAcvNo2 <> 0, parOldAcvNo2, parAcvNo2)))
        pcll.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        pcll.Add(TableDBParameter.OldacvSubNo(IIf(parOldAcvSubNo <> 0, parOldAcvSubNo, parAcvSubNo)))
        pcll.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        pcll.Add(TableDBParameter.OldacpPayNo1(IIf(parOldAcpPayNo1 <> 0, parOldAcpPayNo1, parAcpPayNo1)))
        pcll.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        ' IIf evaluates both of its arguments whichever one it returns. Here both are plain
        ' Integer variables, so no extra work or side effect comes from that.
        pcll.Add(TableDBParameter.OldacvSubNo1(IIf(parOldAcvSubNo1 <> 0, parOldAcvSubNo1, parAcvSubNo1)))
        ' From here the 44 non-key values go in exactly as received, with no fallback to the
        ' stored row. Example: a call giving the twelve keys and parAcvMoney = 150 only stores 150
        ' in acvMoney, 0 in acvVisaMoney, acvAdjustMoney, acvPassMoney and acvPassAdjustMoney, and
        ' Nothing-based values in every String column.
        pcll.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        pcll.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        pcll.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        pcll.Add(TableDBParameter.acvBgtSourceCode(parAcvBgtSourceCode))
        pcll.Add(TableDBParameter.acvAccKind(parAcvAccKind))
        pcll.Add(TableDBParameter.acvBizCode(parAcvBizCode))
        pcll.Add(TableDBParameter.acvPrePayFlag(parAcvPrePayFlag))
        ' Money arguments are typed Double, so amounts reach the parameter factory as binary
        ' floating-point values. Any rounding to the column's scale happens after this method.
        pcll.Add(TableDBParameter.acvVisaMoney(parAcvVisaMoney))
        pcll.Add(TableDBParameter.acvMoney(parAcvMoney))
        pcll.Add(TableDBParameter.acvMemo(parAcvMemo))
        pcll.Add(TableDBParameter.acvFinalKind(parAcvFinalKind))
        ' Date and time columns such as acvFinalDate, acvTranDTime and acvWTranDTime are taken as
        ' String here. Any conversion to a date type happens after this method, in the factory or
        ' the database.
        pcll.Add(TableDBParameter.acvFinalDate(parAcvFinalDate))
        pcll.Add(TableDBParameter.acvAdjustMoney(parAcvAdjustMoney))
        pcll.Add(TableDBParameter.acvRePayNo(parAcvRePayNo))
        pcll.Add(TableDBParameter.acvTranID(parAcvTranID))
        pcll.Add(TableDBParameter.acvTranBNo(parAcvTranBNo))
        pcll.Add(TableDBParameter.acvTranDTime(parAcvTranDTime))
        pcll.Add(TableDBParameter.acvTranUser(parAcvTranUser))
        pcll.Add(TableDBParameter.acvExchNo(parAcvExchNo))
        pcll.Add(TableDBParameter.acvTranID1(parAcvTranID1))
        pcll.Add(TableDBParameter.acvExchNo1(parAcvExchNo1))
        pcll.Add(TableDBParameter.inspect(parInspect))
        pcll.Add(TableDBParameter.acvPassAdjustMoney(parAcvPassAdjustMoney))
        ' acmNoPrv and acpPayNoPrv are the two columns GetDeleteSql matches on. Whatever value is
        ' written here decides which later DeleteData calls reach this row.
        pcll.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
        pcll.Add(TableDBParameter.acvPassMoney(parAcvPassMoney))
        pcll.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        pcll.Add(TableDBParameter.acvMemo1(parAcvMemo1))
        pcll.Add(TableDBParameter.acvBgtDepCode(parAcvBgtDepCode))
        pcll.Add(TableDBParameter.acvCostKind(parAcvCostKind))
        pcll.Add(TableDBParameter.acvPlanCateCode(parAcvPlanCateCode))
        pcll.Add(TableDBParameter.acvWTranID(parAcvWTranID))
        pcll.Add(TableDBParameter.acvWTranBNo(parAcvWTranBNo))
        pcll.Add(TableDBParameter.acvWTranDTime(parAcvWTranDTime))
        pcll.Add(TableDBParameter.acvWTranUser(parAcvWTranUser))
        pcll.Add(TableDBParameter.acvWExchNo(parAcvWExchNo))
        pcll.Add(TableDBParameter.acvWTranID1(parAcvWTranID1))
        pcll.Add(TableDBParameter.acvWExchNo1(parAcvWExchNo1))
        pcll.Add(TableDBParameter.acvBgtKindSet(parAcvBgtKindSet))
        pcll.Add(TableDBParameter.acvAutoTRFlag(parAcvAutoTRFlag))
        pcll.Add(TableDBParameter.acvDesc(parAcvDesc))
        pcll.Add(TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
        pcll.Add(TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
        pcll.Add(TableDBParameter.acvPrePayKind(parAcvPrePayKind))
        ' acvMixPayGrpNo closes the list, as it closes GetEditSql's Set list. A column added to
        ' the table needs a new argument, a new Add line here and a new Set entry there.
        pcll.Add(TableDBParameter.acvMixPayGrpNo(parAcvMixPayGrpNo))
        ' parSqlCm, parSqlTrans and parSqlCn are ByRef. The command GetDBVal runs below is
        ' whatever CheckConnection leaves in parSqlCm after it receives the parameters and the
        ' Update text.
        CheckTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pcll, GetEditSql())
        ' Only execution and commit sit inside Try. An exception raised by CheckConnection itself
        ' happens before the Try, so it reaches the caller without the rollback and without the
        ' cleanup in Finally.
        Try
            ' The value GetDBVal returns is not used. Success is reported only by returning "Y",
            ' which happens whenever GetDBVal and the commit finish without an exception.
            GetDBVal(parSqlCm)
            ' Commit, rollback and release happen only when CheckConnection returned True. When it
            ' returned False, the transaction and connection stay with the caller, who must commit
            ' or roll back.
            If CheckTrans = True Then parSqlTrans.Commit()
            ' Return inside Try still runs the Finally block before the caller receives "Y", so
            ' the release below happens on success as well.
            Return "Y"
        Catch ex As Exception
            ' Rollback runs before the rethrow, so by the time the caller sees the exception, a
            ' transaction owned by this call has already been undone.
            If CheckTrans = True Then parSqlTrans.Rollback()
            ' The caller gets the same exception object. Because Throw ex is used rather than
            ' Throw, its stack trace restarts at this line.
            Throw ex
        Finally
            ' The command and connection are disposed and closed only in the True case. A
            ' connection that stays with the caller is not closed here.
            If CheckTrans = True Then
                ' The order is: dispose the command, then close and dispose the connection. The
                ' transaction object is not disposed here, while AutoUpdateDataToDBSrv disposes
                ' it.
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row with all 56 columns. Optional arguments left out are still written, as 0 or
    ''' as whatever the parameter factory builds from Nothing. Commit and release follow the same
    ''' rules as UpdateData. Returns "Y" on success.
    ''' </summary>
    Public Overloads Shared Function InsertData(ByVal parAcmYear As Integer _
, ByVal parAcmNo As Integer _
, ByVal parAcpPayYear As Integer _
, ByVal parAcpPayNo As Integer _
, ByVal parAcvNo As Integer _
, ByVal parAcmNo1 As Integer _
, ByVal parAcvNo1 As Integer _
, ByVal parAcmNo2 As Integer _
, ByVal parAcvNo2 As Integer _
, ByVal parAcvSubNo As Integer _
, ByVal parAcpPayNo1 As Integer _
, ByVal parAcvSubNo1 As Integer _
, Optional ByVal parAcvPlanCode As String = Nothing _
, Optional ByVal parAcvOutlayYear As Integer = 0 _
, Optional ByVal parAcvOutlayCode As String = Nothing _
, Optional ByVal parAcvBgtSourceCode As String = Nothing _
, Optional ByVal parAcvAccKind As String = Nothing _
, Optional ByVal parAcvBizCode As String = Nothing _
, Optional ByVal parAcvPrePayFlag As String = Nothing _
, Optional ByVal parAcvVisaMoney As Double = 0 _
, Optional ByVal parAcvMoney As Double = 0 _
, Optional ByVal parAcvMemo As String = Nothing _
, Optional ByVal parAcvFinalKind As String = Nothing _
, Optional ByVal parAcvFinalDate As String = Nothing _
, Optional ByVal parAcvAdjustMoney As Double = 0 _
, Optional ByVal parAcvRePayNo As String = Nothing _
, Optional ByVal parAcvTranID As String = Nothing _
, Optional ByVal parAcvTranBNo As String = Nothing _
, Optional ByVal parAcvTranDTime As String = Nothing _
, Optional ByVal parAcvTranUser As String = Nothing _
, Optional ByVal parAcvExchNo As String = Nothing _
, Optional ByVal parAcvTranID1 As String = Nothing _
, Optional ByVal parAcvExchNo1 As String = Nothing _
, Optional ByVal parInspect As String = Nothing _
, Optional ByVal parAcvPassAdjustMoney As Double = 0 _
, Optional ByVal parAcmNoPrv As Integer = 0 _
, Optional ByVal parAcvPassMoney As Double = 0 _
, Optional ByVal parAcpPayNoPrv As Integer = 0 _
, Optional ByVal parAcvMemo1 As String = Nothing _
, Optional ByVal parAcvBgtDepCode As String = Nothing _
, Optional ByVal parAcvCostKind As String = Nothing _
, Optional ByVal parAcvPlanCateCode As String = Nothing _
, Optional ByVal parAcvWTranID As String = Nothing _
, Optional ByVal parAcvWTranBNo As String = Nothing _
, Optional ByVal parAcvWTranDTime As String = Nothing _
, Optional ByVal parAcvWTranUser As String = Nothing _
, Optional ByVal parAcvWExchNo As String = Nothing _
, Optional ByVal parAcvWTranID1 As String = Nothing _
, Optional ByVal parAcvWExchNo1 As String = Nothing _
, Optional ByVal parAcvBgtKindSet As String = Nothing _
, Optional ByVal parAcvAutoTRFlag As String = Nothing _
, Optional ByVal parAcvDesc As String = Nothing _
, Optional ByVal parAcvPlanCodePN As String = Nothing _
, Optional ByVal parAcvOutlayCodePN As String = Nothing _
, Optional ByVal parAcvPrePayKind As String = Nothing _
, Optional ByVal parAcvMixPayGrpNo As Integer = 0 _
, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
        ) As String
        ' Works like UpdateData, with the Insert text and no Old parameters.
        Dim CheckTrans As Boolean
        ' Exactly 56 parameters go in, one for each placeholder in GetInsertSql. The Insert has no
        ' Where clause, so no Old partners are needed.
        Dim pcll As New ParameterCollection
        ' Key values are written exactly as given, 0 included, and nothing here checks for an
        ' existing row with the same twelve values. Any duplicate check is left to the database.
        pcll.Add(TableDBParameter.acmYear(parAcmYear))
        pcll.Add(TableDBParameter.acmNo(parAcmNo))
        pcll.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        pcll.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        pcll.Add(TableDBParameter.acvNo(parAcvNo))
        pcll.Add(TableDBParameter.acmNo1(parAcmNo1))
        pcll.Add(TableDBParameter.acvNo1(parAcvNo1))
        pcll.Add(TableDBParameter.acmNo2(parAcmNo2))
        pcll.Add(TableDBParameter.acvNo2(parAcvNo2))
        pcll.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        pcll.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        pcll.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        ' Non-key parameters follow in the same order and through the same factory calls as in
        ' UpdateData. A change to one list normally needs the same change in the other.
        pcll.Add(TableDBParameter.acvPlanCode(parAcvPlanCode))
        pcll.Add(TableDBParameter.acvOutlayYear(parAcvOutlayYear))
        pcll.Add(TableDBParameter.acvOutlayCode(parAcvOutlayCode))
        pcll.Add(TableDBParameter.acvBgtSourceCode(parAcvBgtSourceCode))
        pcll.Add(TableDBParameter.acvAccKind(parAcvAccKind))
        pcll.Add(TableDBParameter.acvBizCode(parAcvBizCode))
        pcll.Add(TableDBParameter.acvPrePayFlag(parAcvPrePayFlag))
        pcll.Add(TableDBParameter.acvVisaMoney(parAcvVisaMoney))
        pcll.Add(TableDBParameter.acvMoney(parAcvMoney))
        pcll.Add(TableDBParameter.acvMemo(parAcvMemo))
        pcll.Add(TableDBParameter.acvFinalKind(parAcvFinalKind))
        pcll.Add(TableDBParameter.acvFinalDate(parAcvFinalDate))
        pcll.Add(TableDBParameter.acvAdjustMoney(parAcvAdjustMoney))
        pcll.Add(TableDBParameter.acvRePayNo(parAcvRePayNo))
        pcll.Add(TableDBParameter.acvTranID(parAcvTranID))
        pcll.Add(TableDBParameter.acvTranBNo(parAcvTranBNo))
        pcll.Add(TableDBParameter.acvTranDTime(parAcvTranDTime))
        pcll.Add(TableDBParameter.acvTranUser(parAcvTranUser))
        pcll.Add(TableDBParameter.acvExchNo(parAcvExchNo))
        pcll.Add(TableDBParameter.acvTranID1(parAcvTranID1))
        pcll.Add(TableDBParameter.acvExchNo1(parAcvExchNo1))
        pcll.Add(TableDBParameter.inspect(parInspect))
        pcll.Add(TableDBParameter.acvPassAdjustMoney(parAcvPassAdjustMoney))
        ' The acmNoPrv and acpPayNoPrv values set here are what a later DeleteData compares
        ' against. A row inserted with them left at their defaults is reached by DeleteData only
        ' through whatever those defaults become in the table.
        pcll.Add(TableDBParameter.acmNoPrv(parAcmNoPrv))
        pcll.Add(TableDBParameter.acvPassMoney(parAcvPassMoney))
        pcll.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        pcll.Add(TableDBParameter.acvMemo1(parAcvMemo1))
        pcll.Add(TableDBParameter.acvBgtDepCode(parAcvBgtDepCode))
        pcll.Add(TableDBParameter.acvCostKind(parAcvCostKind))
        pcll.Add(TableDBParameter.acvPlanCateCode(parAcvPlanCateCode))
        pcll.Add(TableDBParameter.acvWTranID(parAcvWTranID))
        pcll.Add(TableDBParameter.acvWTranBNo(parAcvWTranBNo))
        pcll.Add(TableDBParameter.acvWTranDTime(parAcvWTranDTime))
        pcll.Add(TableDBParameter.acvWTranUser(parAcvWTranUser))
        pcll.Add(TableDBParameter.acvWExchNo(parAcvWExchNo))
        pcll.Add(TableDBParameter.acvWTranID1(parAcvWTranID1))
        pcll.Add(TableDBParameter.acvWExchNo1(parAcvWExchNo1))
        pcll.Add(TableDBParameter.acvBgtKindSet(parAcvBgtKindSet))
        pcll.Add(TableDBParameter.acvAutoTRFlag(parAcvAutoTRFlag))
        pcll.Add(TableDBParameter.acvDesc(parAcvDesc))
        pcll.Add(TableDBParameter.acvPlanCodePN(parAcvPlanCodePN))
        pcll.Add(TableDBParameter.acvOutlayCodePN(parAcvOutlayCodePN))
        pcll.Add(TableDBParameter.acvPrePayKind(parAcvPrePayKind))
        pcll.Add(TableDBParameter.acvMixPayGrpNo(parAcvMixPayGrpNo))
        ' The Insert text and all 56 parameters go to CheckConnection together. From here on,
        ' execution, commit, rollback and release follow the same CheckTrans rules as UpdateData.
        CheckTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pcll, GetInsertSql())
        Try
            ' As in UpdateData, GetDBVal's result is not used. "Y" is returned once it and the
            ' commit finish without an exception.
            GetDBVal(parSqlCm)
            If CheckTrans = True Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' A failed insert rolls back only a transaction this call owns. In the False case the
            ' caller's transaction stays open and undecided, and the caller must end it.
            If CheckTrans = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Command and connection are released only in the True case, in the same order as in
            ' UpdateData.
            If CheckTrans = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes by four values, not by the twelve-column key, so one call can remove several rows.
    ''' parAcmNo matches acmNoPrv where that column is set and acmNo where it is NULL.
    ''' parAcpPayNoPrv is matched only against acpPayNoPrv. Returns "Y" as an Object on success and
    ''' rethrows any error.
    ''' </summary>
    Public Overloads Shared Function DeleteData(ByVal parAcmYear As Integer _
, ByVal parAcmNo As Integer _
, ByVal parAcpPayYear As Integer _
, ByVal parAcpPayNoPrv As Integer _
, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
        ) As Object
        ' CheckTrans follows the same rules as in UpdateData: True means this method commits or
        ' rolls back and then releases the command and connection.
        Dim CheckTrans As Boolean
        Dim pcll As New ParameterCollection
        ' Exactly four parameters, one for each placeholder in GetDeleteSql. None is optional, so
        ' each call always filters on all four values.
        pcll.Add(TableDBParameter.acmYear(parAcmYear))
        ' parAcmNo goes in through the acmNo factory, but the SQL compares it with acmNoPrv first
        ' and falls back to acmNo only where acmNoPrv is NULL. Example: a row with acmNo 5 and
        ' acmNoPrv 9 is deleted by parAcmNo = 9, not by 5.
        pcll.Add(TableDBParameter.acmNo(parAcmNo))
        pcll.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        ' The fourth argument is compared with acpPayNoPrv, never with acpPayNo. Example: a row
        ' with acpPayNo 4 and acpPayNoPrv 2 is reached by parAcpPayNoPrv = 2 and not by 4.
        pcll.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        CheckTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pcll, GetDeleteSql())
        Try
            ' How many rows were removed is not reported. The result of GetDBVal is not used, so a
            ' call that matched nothing ends the same way as one that removed rows.
            GetDBVal(parSqlCm)
            If CheckTrans = True Then parSqlTrans.Commit()
            ' The declared type is Object, but the value is the String "Y". Callers comparing the
            ' result should compare it as a String.
            Return "Y"
        Catch ex As Exception
            If CheckTrans = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If CheckTrans = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows matching the nonzero key arguments and any extra where text. The table is
    ''' named TableName so it can be handed back to AutoUpdateDataToDBSrv.
    ''' </summary>
    Public Overloads Shared Function GetSelectDT(Optional ByVal parAcmYear As Integer = 0 _
, Optional ByVal parAcmNo As Integer = 0 _
, Optional ByVal parAcpPayYear As Integer = 0 _
, Optional ByVal parAcpPayNo As Integer = 0 _
, Optional ByVal parAcvNo As Integer = 0 _
, Optional ByVal parAcmNo1 As Integer = 0 _
, Optional ByVal parAcvNo1 As Integer = 0 _
, Optional ByVal parAcmNo2 As Integer = 0 _
, Optional ByVal parAcvNo2 As Integer = 0 _
, Optional ByVal parAcvSubNo As Integer = 0 _
, Optional ByVal parAcpPayNo1 As Integer = 0 _
, Optional ByVal parAcvSubNo1 As Integer = 0 _
, Optional ByVal parSelectTxt As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing _
, Optional ByRef parParams As ParameterCollection = Nothing _
, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
             ) As DataTable
        ' When a collection is passed, that same object receives the key parameters. A caller can
        ' therefore add parameters for placeholders it writes in parWhereTxt before the call.
        ' Reusing one collection for a second call adds the key parameters to it again.
        Dim pcll As ParameterCollection = parParams
        ' With no collection passed, a new one is created, so the key filters still get their
        ' parameters.
        If pcll Is Nothing Then pcll = New ParameterCollection
        ' A key argument of 0 adds no parameter, in step with GetSelectSql, which adds no filter
        ' for it.
        If parAcmYear <> 0 Then pcll.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> 0 Then pcll.Add(TableDBParameter.acmNo(parAcmNo))
        If parAcpPayYear <> 0 Then pcll.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        If parAcpPayNo <> 0 Then pcll.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        If parAcvNo <> 0 Then pcll.Add(TableDBParameter.acvNo(parAcvNo))
        If parAcmNo1 <> 0 Then pcll.Add(TableDBParameter.acmNo1(parAcmNo1))
        If parAcvNo1 <> 0 Then pcll.Add(TableDBParameter.acvNo1(parAcvNo1))
        If parAcmNo2 <> 0 Then pcll.Add(TableDBParameter.acmNo2(parAcmNo2))
        If parAcvNo2 <> 0 Then pcll.Add(TableDBParameter.acvNo2(parAcvNo2))
        If parAcvSubNo <> 0 Then pcll.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        If parAcpPayNo1 <> 0 Then pcll.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        If parAcvSubNo1 <> 0 Then pcll.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        Dim sqlStr As String
        Dim dt As DataTable
        Try
            ' The twelve keys and the three text arguments are passed by position, in
            ' GetSelectSql's order. The filters written there and the parameters added above come
            ' from the same argument values.
            sqlStr = GetSelectSql(parAcmYear _
             , parAcmNo _
             , parAcpPayYear _
             , parAcpPayNo _
             , parAcvNo _
             , parAcmNo1 _
             , parAcvNo1 _
             , parAcmNo2 _
             , parAcvNo2 _
             , parAcvSubNo _
             , parAcpPayNo1 _
             , parAcvSubNo1 _
             , parSelectTxt _
             , parWhereTxt _
             , parOrderTxt _
        )
            ' The text and pcll go to CreateSqlCommand, and GetDBTable runs the command it
            ' returns. parSqlCm, parSqlCn and parSqlTrans are passed ByRef, so whatever
            ' CreateSqlCommand puts in them is seen by the caller and by the Finally block below.
            dt = GetDBTable(CreateSqlCommand(sqlStr, pcll, parSqlCm, parSqlCn, parSqlTrans))
            ' The name is set after the fill, so it comes from TableName whatever the select text
            ' contained.
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            ' Nothing else happens before the rethrow. The Finally block still runs before the
            ' exception reaches the caller.
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function
    ''' <summary>
    ''' The fourteenth positional argument is parWhereTxt. " And 1=2 " is never true, so the table
    ''' gets the Select * columns and types with no rows. A parameter inserted before parWhereTxt in
    ''' GetSelectDT would shift this call.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        ' All key arguments stay 0, so no filter and no parameter is added. parSelectTxt is
        ' skipped as well, so the text is " Select * From ActPayVisa1 Where 1=1 And 1=2 Order By
        ' 1". The connection closing in GetSelectDT applies here too, since no transaction is
        ' passed.
        Return GetSelectDT(, , , , , , , , , , , , , " And 1=2 ")
    End Function
    ''' <summary>
    ''' Builds a row-less table by hand, with no database call. Every column is typed String, and
    ''' each of the twelve key columns has an Old partner to carry the values UpdateData takes as
    ''' old keys.
    ''' </summary>
    Public Overloads Shared Function GetEmptyDTByStringType() As DataTable
        ' Yields 68 columns: each key column directly followed by its Old partner, then the 44
        ' non-key columns in the order of GetInsertSql's list.
        Dim dt As New DataTable
        ' Every column is given the TypeString setting, money and counters included, so values put
        ' into this table are held as text until something converts them.
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacpPayYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacpPayNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacvNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacvNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNo2", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacmNo2", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvNo2", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacvNo2", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvSubNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacvSubNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacpPayNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvSubNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldacvSubNo1", DataColumnTool.DataColumnDataType.TypeString))
        ' From acvPlanCode on there are no Old columns. Only the twelve key columns have one,
        ' matching the twelve Old arguments UpdateData takes.
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayYear", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtSourceCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvAccKind", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBizCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPrePayFlag", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvVisaMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvMemo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvFinalKind", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvFinalDate", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvAdjustMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvRePayNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvTranID", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvTranBNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvTranDTime", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvTranUser", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvExchNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvTranID1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvExchNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("inspect", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPassAdjustMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acmNoPrv", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPassMoney", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acpPayNoPrv", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvMemo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtDepCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvCostKind", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCateCode", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWTranID", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWTranBNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWTranDTime", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWTranUser", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWExchNo", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWTranID1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvWExchNo1", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvBgtKindSet", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvAutoTRFlag", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvDesc", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPlanCodePN", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvOutlayCodePN", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvPrePayKind", DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(DataColumnTool.GetNewDataColumnObj("acvMixPayGrpNo", DataColumnTool.DataColumnDataType.TypeString))
        ' The same name as the tables GetSelectDT returns, so a table filled from this template
        ' carries the name AutoUpdateDataToDBSrv uses as its target.
        dt.TableName = TableName
        Return dt
    End Function
    ''' <summary>
    ''' Works like GetSelectDT, but the select list is fixed to the twelve key columns.
    ''' </summary>
    Public Overloads Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = 0 _
                          , Optional ByVal parAcmNo As Integer = 0 _
                          , Optional ByVal parAcpPayYear As Integer = 0 _
                          , Optional ByVal parAcpPayNo As Integer = 0 _
                          , Optional ByVal parAcvNo As Integer = 0 _
                          , Optional ByVal parAcmNo1 As Integer = 0 _
                          , Optional ByVal parAcvNo1 As Integer = 0 _
                          , Optional ByVal parAcmNo2 As Integer = 0 _
                          , Optional ByVal parAcvNo2 As Integer = 0 _
                          , Optional ByVal parAcvSubNo As Integer = 0 _
                          , Optional ByVal parAcpPayNo1 As Integer = 0 _
                          , Optional ByVal parAcvSubNo1 As Integer = 0 _
                          , Optional ByVal parSelectTxt As String = Nothing _
                          , Optional ByVal parWhereTxt As String = Nothing _
                          , Optional ByVal parOrderTxt As String = Nothing _
                          , Optional ByRef parParams As ParameterCollection = Nothing _
                          , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                          , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                          , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                 ) As DataTable
        ' Same parameter handling as GetSelectDT: the caller's collection is used if one is given,
        ' and each nonzero key argument adds its parameter to it.
        Dim pcll As ParameterCollection = parParams
        If pcll Is Nothing Then pcll = New ParameterCollection
        ' Nonzero arguments add both a parameter here and a filter in GetSelectSql, so the query
        ' returns key values only for rows matching every given part.
        If parAcmYear <> 0 Then pcll.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> 0 Then pcll.Add(TableDBParameter.acmNo(parAcmNo))
        If parAcpPayYear <> 0 Then pcll.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        If parAcpPayNo <> 0 Then pcll.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        If parAcvNo <> 0 Then pcll.Add(TableDBParameter.acvNo(parAcvNo))
        If parAcmNo1 <> 0 Then pcll.Add(TableDBParameter.acmNo1(parAcmNo1))
        If parAcvNo1 <> 0 Then pcll.Add(TableDBParameter.acvNo1(parAcvNo1))
        If parAcmNo2 <> 0 Then pcll.Add(TableDBParameter.acmNo2(parAcmNo2))
        If parAcvNo2 <> 0 Then pcll.Add(TableDBParameter.acvNo2(parAcvNo2))
        If parAcvSubNo <> 0 Then pcll.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        If parAcpPayNo1 <> 0 Then pcll.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        If parAcvSubNo1 <> 0 Then pcll.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        ' This text goes to GetSelectSql as parSelectTxt, so it replaces " Select * ".
        Dim sqlStr As String = " Select acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1"
        Dim dt As DataTable
        Try
            ' parSelectTxt is accepted but not passed on. The fixed key list in sqlStr always
            ' takes its place, while parWhereTxt and parOrderTxt pass through unchanged.
            sqlStr = GetSelectSql(parAcmYear _
             , parAcmNo _
             , parAcpPayYear _
             , parAcpPayNo _
             , parAcvNo _
             , parAcmNo1 _
             , parAcvNo1 _
             , parAcmNo2 _
             , parAcvNo2 _
             , parAcvSubNo _
             , parAcpPayNo1 _
             , parAcvSubNo1 _
             , sqlStr _
             , parWhereTxt _
             , parOrderTxt _
        )
            ' Runs and closes like GetSelectDT. The table is named TableName, and the connection
            ' is closed in Finally unless a transaction was passed.
            dt = GetDBTable(CreateSqlCommand(sqlStr, pcll, parSqlCm, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            ' Rethrown unchanged. The Finally block still runs first.
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function
    ''' <summary>
    ''' Row-less table with the twelve key columns typed Int32 and named from TablePKColName, built
    ''' without a database call.
    ''' </summary>
    Public Overloads Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' One DataColumn variable is reused, but each New creates a fresh column object, so the
        ' twelve Add calls add twelve distinct columns.
        Dim dc As DataColumn
        Dim dt As New DataTable
        dc = New DataColumn
        dc.ColumnName = TablePKColName.acmYear
        ' Type.GetType with the full name "System.Int32" returns the Int32 type, the same type as
        ' Integer. The columns therefore take whole numbers, unlike the String columns of
        ' GetEditSql's companion table GetEmptyDTByStringType.
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acmNo
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acpPayYear
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acpPayNo
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acvNo
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acmNo1
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acvNo1
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acmNo2
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acvNo2
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acvSubNo
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acpPayNo1
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = TablePKColName.acvSubNo1
        dc.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(dc)
        ' TableName is not set here, unlike in the other empty-table builders, so the table keeps
        ' the default name a new DataTable gets.
        Return dt
    End Function
    ''' <summary>
    ''' Works out the next value for a key part. Columns whose argument is 0 are read as Max(...),
    ''' and columns with a nonzero argument filter the rows. Example: all parts nonzero except
    ''' acvNo, with stored acvNo values 1, 4 and 7 for that key, gives "8". The caller's command,
    ''' connection and transaction are passed on, and nothing is closed here.
    ''' </summary>
    Public Overloads Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = 0 _
                , Optional ByVal parAcmNo As Integer = 0 _
                , Optional ByVal parAcpPayYear As Integer = 0 _
                , Optional ByVal parAcpPayNo As Integer = 0 _
                , Optional ByVal parAcvNo As Integer = 0 _
                , Optional ByVal parAcmNo1 As Integer = 0 _
                , Optional ByVal parAcvNo1 As Integer = 0 _
                , Optional ByVal parAcmNo2 As Integer = 0 _
                , Optional ByVal parAcvNo2 As Integer = 0 _
                , Optional ByVal parAcvSubNo As Integer = 0 _
                , Optional ByVal parAcpPayNo1 As Integer = 0 _
                , Optional ByVal parAcvSubNo1 As Integer = 0 _
                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                ) As String
        ' The nonzero arguments become parameters and filters. The zero arguments are the columns
        ' the Max list below asks for.
        Dim pcll As New ParameterCollection
        If parAcmYear <> 0 Then pcll.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> 0 Then pcll.Add(TableDBParameter.acmNo(parAcmNo))
        If parAcpPayYear <> 0 Then pcll.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        If parAcpPayNo <> 0 Then pcll.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        If parAcvNo <> 0 Then pcll.Add(TableDBParameter.acvNo(parAcvNo))
        If parAcmNo1 <> 0 Then pcll.Add(TableDBParameter.acmNo1(parAcmNo1))
        If parAcvNo1 <> 0 Then pcll.Add(TableDBParameter.acvNo1(parAcvNo1))
        If parAcmNo2 <> 0 Then pcll.Add(TableDBParameter.acmNo2(parAcmNo2))
        If parAcvNo2 <> 0 Then pcll.Add(TableDBParameter.acvNo2(parAcvNo2))
        If parAcvSubNo <> 0 Then pcll.Add(TableDBParameter.acvSubNo(parAcvSubNo))
        If parAcpPayNo1 <> 0 Then pcll.Add(TableDBParameter.acpPayNo1(parAcpPayNo1))
        If parAcvSubNo1 <> 0 Then pcll.Add(TableDBParameter.acvSubNo1(parAcvSubNo1))
        ' sqlStr starts as Nothing, and Nothing compares equal to Nothing, so the first Max item
        ' gets no leading comma. At least one key argument must be 0, or the select list comes out
        ' empty.
        Dim sqlStr As String
        ' Example: parAcmYear = 7 and parAcmNo = 2 with the rest 0 gives ten items,
        ' "Max(acpPayYear) As acpPayYear, Max(acpPayNo) As acpPayNo, ...", read from the rows
        ' where acmYear is 7 and acmNo is 2.
        If parAcmYear = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acmYear) As acmYear"
        End If
        If parAcmNo = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acmNo) As acmNo"
        End If
        If parAcpPayYear = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acpPayYear) As acpPayYear"
        End If
        If parAcpPayNo = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acpPayNo) As acpPayNo"
        End If
        If parAcvNo = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acvNo) As acvNo"
        End If
        If parAcmNo1 = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acmNo1) As acmNo1"
        End If
        If parAcvNo1 = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acvNo1) As acvNo1"
        End If
        If parAcmNo2 = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acmNo2) As acmNo2"
        End If
        If parAcvNo2 = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acvNo2) As acvNo2"
        End If
        If parAcvSubNo = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acvSubNo) As acvSubNo"
        End If
        If parAcpPayNo1 = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acpPayNo1) As acpPayNo1"
        End If
        If parAcvSubNo1 = 0 Then
            If sqlStr <> Nothing Then sqlStr &= ", "
            sqlStr &= "Max(acvSubNo1) As acvSubNo1"
        End If
        ' " Select " is prefixed only after the list is complete. The result then goes to
        ' GetSelectSql as parSelectTxt, replacing " Select * ".
        sqlStr = " Select " & sqlStr
        Dim MaxID As String
        Dim sqlCmd As SqlClient.SqlCommand
        ' No Finally follows, so any connection CreateSqlCommand opens through the ByRef arguments
        ' stays open for the caller, transaction or not.
        Try
            ' No parWhereTxt or parOrderTxt is passed, so only the key filters apply and the Max
            ' row is ordered by "1".
            sqlCmd = CreateSqlCommand(GetSelectSql(parAcmYear _
             , parAcmNo _
             , parAcpPayYear _
             , parAcpPayNo _
             , parAcvNo _
             , parAcmNo1 _
             , parAcvNo1 _
             , parAcmNo2 _
             , parAcvNo2 _
             , parAcvSubNo _
             , parAcpPayNo1 _
             , parAcvSubNo1 _
             , sqlStr _
             ), pcll, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a missing or NULL result into "". Max returns NULL when no row
            ' matches.
            MaxID = GetDBVal(sqlCmd) & ""
            ' No matching rows means this is the first value for the key, "1".
            If MaxID = "" Then
                MaxID = "1"
            ElseIf IsNumeric(MaxID) Then
                ' VB's + with a String and an Integer converts the text to a number and adds. "7"
                ' becomes 8, which is stored back in MaxID as "8".
                MaxID = MaxID + 1
            Else
                ' This branch is reached when IsNumeric rejects the text. The same addition then
                ' has to convert that text to a number, and VB raises InvalidCastException when it
                ' cannot, which the Catch below rethrows.
                MaxID = MaxID + 1
            End If
            Return MaxID
        Catch ex As Exception
            ' The same exception is rethrown. The connection is not closed here, so a failure
            ' leaves it as CreateSqlCommand left it.
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Selects the twelve key columns only, through GetSelectDT, so the same filtering, ordering
    ''' and table name apply there. The parameter and connection arguments are forwarded by name,
    ''' and parSqlCn reaches CloseCn in GetSelectDT unless a transaction comes with it.
    ''' </summary>
    Public Overloads Shared Function GetSelectDataForDDL(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parParams As ParameterCollection = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        ' The fixed key list replaces the caller's parSelectTxt, which is accepted but not
        ' forwarded. The returned table therefore always has just the twelve key columns.
        Dim sqlStr As String = " Select acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1"
        Try
            ' The first fifteen values fill GetSelectDT's first fifteen parameters in order: the
            ' twelve keys, then sqlStr as parSelectTxt, then parWhereTxt and parOrderTxt.
            ' Inserting a parameter among those fifteen in GetSelectDT would shift this call.
            Return GetSelectDT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parAcpPayNo1, parAcvSubNo1, sqlStr, parWhereTxt, parOrderTxt, parParams:=parParams, parSqlCm:=parSqlCm, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
        Catch ex As Exception
            ' Rethrown unchanged. Any connection closing has already happened in GetSelectDT's
            ' Finally.
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Passes parDT to SqlDmlPreparation, which writes to the database table named by
    ''' parDT.TableName. The connection, transaction and parSqlDMLType are set before UpdateData
    ''' runs so that it has them.
    ''' </summary>
    Public Overloads Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' This CheckConnection overload takes only the transaction and connection, with no SQL
        ' text or parameters. Its result decides commit, rollback and cleanup below, as in the
        ' other methods. parSqlCm is accepted but not used in this overload.
        Dim CheckTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            ' A new SqlDmlPreparation is created on each call, so no settings carry over from one
            ' table to the next.
            Dim dmlPre As New MyAutoUpdateDBData.SqlDmlPreparation
            With dmlPre
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                ' parSqlDMLType is passed on unchanged. Which kind of statement it leads to is
                ' decided inside SqlDmlPreparation.
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With
            ' Commits or rolls back only when CheckConnection returned True; otherwise the caller
            ' owns the transaction.
            If CheckTrans = True Then parSqlTrans.Commit()
        Catch ex As Exception
            ' Rollback happens only for a transaction this call owns. Otherwise the caller's
            ' transaction stays open and undecided, and the caller must end it.
            If CheckTrans = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' In the True case the connection goes to CloseCn and the transaction is disposed.
            If CheckTrans = True Then
                ' Here CloseCn handles the connection and the transaction is disposed. The
                ' command-based methods above instead dispose the command and close the connection
                ' directly.
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs the single-table overload for each table of parDS, in the DataSet's table order, with
    ''' one shared connection and transaction. The outer commit and rollback cover all tables only
    ''' if the inner CheckConnection calls return False for the shared transaction.
    ''' </summary>
    Public Overloads Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As SqlDMLType, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' CheckConnection runs first on the outer arguments. Each inner call then receives
        ' whatever connection and transaction this call leaves in parSqlCn and parSqlTrans.
        Dim CheckTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            ' For Each visits the tables in collection order. If one table throws, the loop stops
            ' and the tables after it are not written.
            For Each dt As DataTable In parDS.Tables
                ' Nothing is passed as the command, which the inner overload does not use. Each
                ' DataTable's own TableName picks its target table, so tables with different names
                ' go to different database tables.
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If CheckTrans = True Then parSqlTrans.Commit()
        Catch ex As Exception
            ' When CheckTrans is True, this rollback undoes the tables already written in the
            ' loop, since they all ran in the shared transaction.
            If CheckTrans = True Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Cleanup runs once, after all tables, and only when this outer call owns the
            ' connection and transaction.
            If CheckTrans = True Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
