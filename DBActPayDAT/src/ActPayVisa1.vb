Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool

''' <summary>
''' Static helpers for the ActPayVisa1 table. Three methods return fixed parameterised SQL text, and
''' GetSelectSql assembles a filtered query. The data methods build SqlParameter collections whose
''' names must match the placeholders in that text, then hand both to the shared DB tool helpers.
''' Twelve columns, acmYear through acvSubNo1, together identify a row in every delete and update
''' and are all written on insert.
''' </summary>
Public Class ActPayVisa1
    ''' <summary>
    ''' Deletes the rows whose twelve key columns all equal the supplied parameters. Every key
    ''' column is tested with "=", so a key bound as SQL NULL never compares true and the statement
    ''' removes nothing. DeleteData binds 0 rather than NULL for acmNo1, acvNo1, acmNo2 and acvNo2
    ''' when they are not positive, so rows holding 0 in those columns still match.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        ' The leading "1=1" lets every real condition begin with "And", so conditions can be
        ' added, removed or reordered without treating the first one differently.
        Return " Delete From  ActPayVisa1
               Where 1=1 
                   And acmYear = @paracmYear
                   And acmNo = @paracmNo
                   And acpPayYear = @paracpPayYear
                   And acpPayNo = @paracpPayNo
                   And acvNo = @paracvNo
                   And acmNo1 = @paracmNo1
                   And acvNo1 = @paracvNo1
                   And acmNo2 = @paracmNo2
                   And acvNo2 = @paracvNo2
                   And acvSubNo = @paracvSubNo
                   And acpPayNo1 = @paracpPayNo1
                   And acvSubNo1 = @paracvSubNo1
"
    End Function

    Public Shared Function GetEditSql() As String
        ' Every non-key column is assigned here, so a column the caller leaves out is not
        ' preserved. UpdateData turns an omitted optional argument into NULL, and this statement
        ' writes that NULL over whatever was stored.
        Return " Update ActPayVisa1 Set 
               acmYear = @paracmYear, acmNo = @paracmNo 
, acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo 
, acvNo = @paracvNo, acmNo1 = @paracmNo1 
, acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 
, acvNo2 = @paracvNo2, acvSubNo = @paracvSubNo 
, acpPayNo1 = @paracpPayNo1, acvSubNo1 = @paracvSubNo1 
, acvPlanCode = @paracvPlanCode, acvOutlayYear = @paracvOutlayYear 
, acvOutlayCode = @paracvOutlayCode, acvBgtSourceCode = @paracvBgtSourceCode 
, acvAccKind = @paracvAccKind, acvBizCode = @paracvBizCode 
, acvPrePayFlag = @paracvPrePayFlag, acvVisaMoney = @paracvVisaMoney 
, acvMoney = @paracvMoney, acvMemo = @paracvMemo 
, acvFinalKind = @paracvFinalKind, acvFinalDate = @paracvFinalDate 
, acvAdjustMoney = @paracvAdjustMoney, acvRePayNo = @paracvRePayNo 
, acvTranID = @paracvTranID, acvTranBNo = @paracvTranBNo 
, acvTranDTime = @paracvTranDTime, acvTranUser = @paracvTranUser 
, acvExchNo = @paracvExchNo, acvTranID1 = @paracvTranID1 
, acvExchNo1 = @paracvExchNo1, inspect = @parinspect 
, acvPassAdjustMoney = @paracvPassAdjustMoney, acmNoPrv = @paracmNoPrv 
, acvPassMoney = @paracvPassMoney, acpPayNoPrv = @paracpPayNoPrv 
, acvMemo1 = @paracvMemo1, acvBgtDepCode = @paracvBgtDepCode 
, acvCostKind = @paracvCostKind, acvPlanCateCode = @paracvPlanCateCode 
                    Where 1=1 
                And acmYear = @parOldacmYear And acmNo = @parOldacmNo
                And acpPayYear = @parOldacpPayYear And acpPayNo = @parOldacpPayNo
                And acvNo = @parOldacvNo And acmNo1 = @parOldacmNo1
                And acvNo1 = @parOldacvNo1 And acmNo2 = @parOldacmNo2
                And acvNo2 = @parOldacvNo2 And acvSubNo = @parOldacvSubNo
                And acpPayNo1 = @parOldacpPayNo1 And acvSubNo1 = @parOldacvSubNo1
"
    End Function

    ''' <summary>
    ''' Inserts one complete row. The column list and the Values list are in the same order, three
    ''' per line. A new column must go at the same position in both lists, and it also needs a place
    ''' in GetEditSql and in the parameter lists of InsertData and UpdateData.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Return " Insert Into ActPayVisa1 ( 
acmYear , acmNo , acpPayYear
 , acpPayNo , acvNo , acmNo1
 , acvNo1 , acmNo2 , acvNo2
 , acvSubNo , acpPayNo1 , acvSubNo1
 , acvPlanCode , acvOutlayYear , acvOutlayCode
 , acvBgtSourceCode , acvAccKind , acvBizCode
 , acvPrePayFlag , acvVisaMoney , acvMoney
 , acvMemo , acvFinalKind , acvFinalDate
 , acvAdjustMoney , acvRePayNo , acvTranID
 , acvTranBNo , acvTranDTime , acvTranUser
 , acvExchNo , acvTranID1 , acvExchNo1
 , inspect , acvPassAdjustMoney , acmNoPrv
 , acvPassMoney , acpPayNoPrv , acvMemo1
 , acvBgtDepCode , acvCostKind , acvPlanCateCode
                                  ) Values (
@paracmYear , @paracmNo , @paracpPayYear
 , @paracpPayNo , @paracvNo , @paracmNo1
 , @paracvNo1 , @paracmNo2 , @paracvNo2
 , @paracvSubNo , @paracpPayNo1 , @paracvSubNo1
 , @paracvPlanCode , @paracvOutlayYear , @paracvOutlayCode
 , @paracvBgtSourceCode , @paracvAccKind , @paracvBizCode
 , @paracvPrePayFlag , @paracvVisaMoney , @paracvMoney
 , @paracvMemo , @paracvFinalKind , @paracvFinalDate
 , @paracvAdjustMoney , @paracvRePayNo , @paracvTranID
 , @paracvTranBNo , @paracvTranDTime , @paracvTranUser
 , @paracvExchNo , @paracvTranID1 , @paracvExchNo1
 , @parinspect , @paracvPassAdjustMoney , @paracmNoPrv
 , @paracvPassMoney , @paracpPayNoPrv , @paracvMemo1
 , @paracvBgtDepCode , @paracvCostKind , @paracvPlanCateCode
                            )"
    End Function

    ''' <summary>
    ''' Builds the select text without running it. acmYear is always filtered; each other key filter
    ''' is appended only when its argument is positive, so 0 (the default) means any value.
    ''' GetSelectData must add a parameter under exactly the same conditions, or the text will name
    ''' a placeholder that was never supplied.
    ''' </summary>
    Public Shared Function GetSelectSql(ByVal parAcmYear As Integer, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNoPrv As Integer = 0, Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        Dim strCmd As String
        ' A caller-supplied column list replaces the default and must itself begin with "Select".
        ' VB compares a Nothing string as equal to "", so an empty string also falls back to
        ' "Select *".
        If Nothing <> parSelectTxt Then
            strCmd = parSelectTxt
        Else
            strCmd = " Select * "
        End If

        ' The year filter is written unconditionally. When GetSelectData receives a non-positive
        ' year it binds NULL, and "acmYear = NULL" matches no rows, so a positive year is needed
        ' to get any result.
        strCmd = strCmd & "  From  ActPayVisa1
      Where 1=1 And acmYear =  @paracmYear 
"


        ' Example: with parAcmNo = 5, parAcvNo = 3 and every other filter at 0, the text becomes
        ' "Select * From ActPayVisa1 Where 1=1 And acmYear = @paracmYear And acmNo = @paracmNo And
        ' acvNo = @paracvNo Order By 1".
        If parAcmNo > 0 Then
            strCmd = strCmd & " And acmNo =  @paracmNo"
        End If

        If parAcpPayYear > 0 Then
            strCmd = strCmd & " And acpPayYear =  @parAcpPayYear"
        End If

        If parAcpPayNo > 0 Then
            strCmd = strCmd & " And acpPayNo = @paracpPayNo"
        End If

        ' acpPayNoPrv is not among the twelve key columns. It is offered as a filter only here;
        ' the delete and update conditions never test it.
        If parAcpPayNoPrv > 0 Then
            strCmd = strCmd & " And acpPayNoPrv = @parAcpPayNoPrv"
        End If

        If parAcvNo > 0 Then
            strCmd = strCmd & " And acvNo =  @paracvNo"
        End If

        If parAcmNo1 > 0 Then
            strCmd = strCmd & " And acmNo1 =  @paracmNo1"
        End If

        If parAcvNo1 > 0 Then
            strCmd = strCmd & " And acvNo1 =  @paracvNo1"
        End If

        If parAcmNo2 > 0 Then
            strCmd = strCmd & " And acmNo2 =  @paracmNo2"
        End If

        If parAcvNo2 > 0 Then
            strCmd = strCmd & " And acvNo2 =  @paracvNo2"
        End If

        If parAcvSubNo > 0 Then
            strCmd = strCmd & " And acvSubNo =  @paracvSubNo"
        End If

        If parAcpPayNo1 > 0 Then
            strCmd = strCmd & " And acpPayNo1 =  @paracpPayNo1"
        End If

        If parAcvSubNo1 > 0 Then
            strCmd = strCmd & " And acvSubNo1 =  @paracvSubNo1"
        End If


        ' parWhereTxt is appended verbatim with no separator after the key filters and before
        ' Order By. It must therefore start with its own space and "And", as in " And acvMoney >
        ' 0". Any placeholder it names has to be supplied through the command the caller passes.
        If Nothing <> parWhereTxt Then
            strCmd = strCmd & parWhereTxt
        End If

        ' "Order By" is always emitted, so parOrderTxt must be a bare column list such as "acvNo,
        ' acvSubNo" without the keywords.
        strCmd = strCmd & "  Order By  "
        If Nothing <> parOrderTxt Then
            strCmd = strCmd & parOrderTxt
        Else
            ' "1" orders by the first column of the select list. With a custom parSelectTxt, the
            ' sort therefore follows whichever column that text lists first.
            strCmd = strCmd & "  1  "

        End If

        ' The returned text holds only placeholders; every value is bound separately by the caller
        ' of this method.
        Return strCmd
    End Function

    ''' <summary>
    ''' Updates one row and returns "Y". Every failure is rethrown, so "Y" is the only value it ever
    ''' returns. The key arguments carry the new key, and the parOld... arguments identify the row
    ''' to change. The three ByRef arguments go to CheckConnection, whose answer decides whether
    ''' this method commits and cleans up.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, _
                                      ByVal parAcmNo As Integer, _
                                      ByVal parAcpPayYear As Integer, _
                                      ByVal parAcpPayNo As Integer, _
                                      ByVal parAcvNo As Integer, _
                                      ByVal parAcmNo1 As Integer, _
                                      ByVal parAcvNo1 As Integer, _
                                      ByVal parAcmNo2 As Integer, _
                                      ByVal parAcvNo2 As Integer, _
                                      ByVal parAcvSubNo As Integer, _
                                      ByVal parAcpPayNo1 As Integer, _
                                      ByVal parAcvSubNo1 As Integer, _
                                      Optional ByVal parAcvPlanCode As String = Nothing, _
                                      Optional ByVal parAcvOutlayYear As Integer = Nothing, _
                                      Optional ByVal parAcvOutlayCode As String = Nothing, _
                                      Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                                      Optional ByVal parAcvAccKind As String = Nothing, _
                                      Optional ByVal parAcvBizCode As String = Nothing, _
                                      Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                      Optional ByVal parAcvVisaMoney As Double = Nothing, _
                                      Optional ByVal parAcvMoney As Double = Nothing, _
                                      Optional ByVal parAcvMemo As String = Nothing, _
                                      Optional ByVal parAcvFinalKind As String = Nothing, _
                                      Optional ByVal parAcvFinalDate As String = Nothing, _
                                      Optional ByVal parAcvAdjustMoney As Double = Nothing, _
                                      Optional ByVal parAcvRePayNo As String = Nothing, _
                                      Optional ByVal parAcvTranID As String = Nothing, _
                                      Optional ByVal parAcvTranBNo As String = Nothing, _
                                      Optional ByVal parAcvTranDTime As String = Nothing, _
                                      Optional ByVal parAcvTranUser As String = Nothing, _
                                      Optional ByVal parAcvExchNo As String = Nothing, _
                                      Optional ByVal parAcvTranID1 As String = Nothing, _
                                      Optional ByVal parAcvExchNo1 As String = Nothing, _
                                      Optional ByVal parInspect As String = Nothing, _
                                      Optional ByVal parAcvPassAdjustMoney As Double = Nothing, _
                                      Optional ByVal parAcmNoPrv As Integer = Nothing, _
                                      Optional ByVal parAcvPassMoney As Double = Nothing, _
                                      Optional ByVal parAcpPayNoPrv As Integer = Nothing, _
                                      Optional ByVal parAcvMemo1 As String = Nothing, _
                                      Optional ByVal parAcvBgtDepCode As String = Nothing, _
                                      Optional ByVal parAcvCostKind As String = Nothing, _
                                      Optional ByVal parAcvPlanCateCode As String = Nothing, _
                                      Optional ByVal parOldAcmYear As Integer = Nothing, _
                                      Optional ByVal parOldAcmNo As Integer = Nothing, _
                                      Optional ByVal parOldAcpPayYear As Integer = Nothing, _
                                      Optional ByVal parOldAcpPayNo As Integer = Nothing, _
                                      Optional ByVal parOldAcvNo As Integer = Nothing, _
                                      Optional ByVal parOldAcmNo1 As Integer = Nothing, _
                                      Optional ByVal parOldAcvNo1 As Integer = Nothing, _
                                      Optional ByVal parOldAcmNo2 As Integer = Nothing, _
                                      Optional ByVal parOldAcvNo2 As Integer = Nothing, _
                                      Optional ByVal parOldAcvSubNo As Integer = Nothing, _
                                      Optional ByVal parOldAcpPayNo1 As Integer = Nothing, _
                                      Optional ByVal parOldAcvSubNo1 As Integer = Nothing, _
                                      Optional ByRef parSqlCm As SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        ' Holds CheckConnection's result. When True, this method commits or rolls back, then
        ' disposes the command and closes the connection. When False, it leaves all three to the
        ' caller.
        Dim blnMainTans As Boolean
        ' Each name added here must match a placeholder in GetEditSql. Every key column gets two
        ' entries: the old key for the Where clause and the new key for the Set list.
        Dim Params As New ParameterCollection()
        Dim objParam As SqlParameter

        ' Old-key rule: use the parOld value if it is positive, else the new value if it is
        ' positive, else NULL. Example: parOldAcmYear = 0 and parAcmYear = 12 give @parOldAcmYear
        ' = 12, so the row is found by its current key and that key stays unchanged. A NULL here
        ' would match no row at all.
        objParam = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        ' New values follow a simpler rule: positive values pass through, and zero or negative
        ' values become SQL NULL. Passing 0 for a key therefore writes NULL into that key column
        ' of the updated row.
        objParam = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        ' acmNo is bound as Int, while the other numeric key columns are SmallInt. SmallInt values
        ' must lie between -32768 and 32767 when the command runs.
        objParam = New SqlParameter("@parOldAcmNo", SqlDbType.Int, 0)
        objParam.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        objParam.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcvNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcvNo > 0, parOldAcvNo, IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        ' Unlike the other key columns, acmNo1, acvNo1, acmNo2 and acvNo2 fall back to 0 rather
        ' than NULL, for both the new value and the old-key lookup. When nothing positive is
        ' passed, these four columns are written as 0 and matched against 0.
        objParam = New SqlParameter("@parOldAcmNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcmNo1 > 0, parOldAcmNo1, IIf(parAcmNo1 > 0, parAcmNo1, 0))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmNo1 > 0, parAcmNo1, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcvNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcvNo1 > 0, parOldAcvNo1, IIf(parAcvNo1 > 0, parAcvNo1, 0))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo1 > 0, parAcvNo1, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcmNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcmNo2 > 0, parOldAcmNo2, IIf(parAcmNo2 > 0, parAcmNo2, 0))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmNo2 > 0, parAcmNo2, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcvNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcvNo2 > 0, parOldAcvNo2, IIf(parAcvNo2 > 0, parAcvNo2, 0))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo2 > 0, parAcvNo2, 0)
        Params.Add(objParam)
        ' acvSubNo, acpPayNo1 and acvSubNo1 return to the NULL fallback used by the first four key
        ' columns.
        objParam = New SqlParameter("@parOldAcvSubNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcvSubNo > 0, parOldAcvSubNo, IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcpPayNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcpPayNo1 > 0, parOldAcpPayNo1, IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parOldAcvSubNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parOldAcvSubNo1 > 0, parOldAcvSubNo1, IIf(parAcvSubNo1 > 0, parAcvSubNo1, SqlTypes.SqlInt16.Null))
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvSubNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvSubNo1 > 0, parAcvSubNo1, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        ' String columns: a value equal to Nothing becomes DBNull. Because VB compares "" as equal
        ' to Nothing, an empty string is also stored as NULL.
        objParam = New SqlParameter("@parAcvPlanCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvPlanCode = Nothing, parAcvPlanCode, DBNull.Value)
        Params.Add(objParam)
        ' acvOutlayYear is an Optional Integer defaulting to Nothing, which for Integer is 0.
        ' Omitting it therefore writes NULL.
        objParam = New SqlParameter("@parAcvOutlayYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvOutlayYear > 0, parAcvOutlayYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvOutlayCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvOutlayCode = Nothing, parAcvOutlayCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvBgtSourceCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvBgtSourceCode = Nothing, parAcvBgtSourceCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvAccKind", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvAccKind = Nothing, parAcvAccKind, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvBizCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvBizCode = Nothing, parAcvBizCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPrePayFlag", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvPrePayFlag = Nothing, parAcvPrePayFlag, DBNull.Value)
        Params.Add(objParam)
        ' Money amounts use "> 0", so zero and negative amounts both become NULL. For example,
        ' parAcvVisaMoney = -20 stores NULL rather than -20.
        objParam = New SqlParameter("@parAcvVisaMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvVisaMoney > 0, parAcvVisaMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvMoney > 0, parAcvMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvMemo", SqlDbType.NVarChar, 0)
        objParam.Value = IIf(Not parAcvMemo = Nothing, parAcvMemo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvFinalKind", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvFinalKind = Nothing, parAcvFinalKind, DBNull.Value)
        Params.Add(objParam)
        ' The date arrives as a String but is bound to a DateTime parameter. Its conversion
        ' therefore happens when the command executes, not while the parameter is built.
        objParam = New SqlParameter("@parAcvFinalDate", SqlDbType.DateTime, 0)
        objParam.Value = IIf(Not parAcvFinalDate = Nothing, parAcvFinalDate, DBNull.Value)
        Params.Add(objParam)
        ' The adjustment uses "<> 0" instead of "> 0". A negative adjustment such as -50 is kept,
        ' and only exactly 0 becomes NULL.
        objParam = New SqlParameter("@parAcvAdjustMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvAdjustMoney <> 0, parAcvAdjustMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvRePayNo", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvRePayNo = Nothing, parAcvRePayNo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranID", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvTranID = Nothing, parAcvTranID, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranBNo", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvTranBNo = Nothing, parAcvTranBNo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranDTime", SqlDbType.DateTime, 0)
        objParam.Value = IIf(Not parAcvTranDTime = Nothing, parAcvTranDTime, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranUser", SqlDbType.NVarChar, 0)
        objParam.Value = IIf(Not parAcvTranUser = Nothing, parAcvTranUser, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvExchNo", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvExchNo = Nothing, parAcvExchNo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranID1", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvTranID1 = Nothing, parAcvTranID1, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvExchNo1", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvExchNo1 = Nothing, parAcvExchNo1, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parInspect", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parInspect = Nothing, parInspect, DBNull.Value)
        Params.Add(objParam)
        ' Pass-adjust money goes back to "> 0", so unlike acvAdjustMoney a negative value here is
        ' stored as NULL.
        objParam = New SqlParameter("@parAcvPassAdjustMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvPassAdjustMoney > 0, parAcvPassAdjustMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        ' acmNoPrv and acpPayNoPrv are ordinary data columns in this statement: they are written
        ' by the Set list but never used to find the row.
        objParam = New SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0)
        objParam.Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlTypes.SqlInt32.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPassMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvPassMoney > 0, parAcvPassMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvMemo1", SqlDbType.NVarChar, 0)
        objParam.Value = IIf(Not parAcvMemo1 = Nothing, parAcvMemo1, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvBgtDepCode = Nothing, parAcvBgtDepCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvCostKind", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvCostKind = Nothing, parAcvCostKind, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPlanCateCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvPlanCateCode = Nothing, parAcvPlanCateCode, DBNull.Value)
        Params.Add(objParam)
        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and the update text. Its Boolean result alone decides the commit,
        ' rollback and cleanup below.
        blnMainTans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, ActPayVisa1.GetEditSql)
        Try
            ' Runs the command that CheckConnection prepared in parSqlCm; the value GetDBVal
            ' returns is not used.
            GetDBVal(parSqlCm)
            ' Commits only when this call owns the transaction; otherwise the caller decides
            ' whether to commit or roll back.
            If blnMainTans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' On failure an owned transaction is rolled back before the rethrow. This happens in
            ' Catch, ahead of Finally, so the connection is still open. In both branches the
            ' exception reaches the caller.
            If blnMainTans Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Cleanup runs after the commit or rollback and only for resources this call owns. A
            ' command or connection belonging to the caller's transaction is left untouched.
            If blnMainTans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row with every column set and returns "Y", or throws. Values follow the same
    ''' NULL and 0 rules as UpdateData, but there is a single key set and no parOld arguments.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, _
                                      ByVal parAcmNo As Integer, _
                                      ByVal parAcpPayYear As Integer, _
                                      ByVal parAcpPayNo As Integer, _
                                      ByVal parAcvNo As Integer, _
                                      ByVal parAcmNo1 As Integer, _
                                      ByVal parAcvNo1 As Integer, _
                                      ByVal parAcmNo2 As Integer, _
                                      ByVal parAcvNo2 As Integer, _
                                      ByVal parAcvSubNo As Integer, _
                                      ByVal parAcpPayNo1 As Integer, _
                                      ByVal parAcvSubNo1 As Integer, _
                        Optional ByVal parAcvPlanCode As String = Nothing, _
                                      Optional ByVal parAcvOutlayYear As Integer = Nothing, _
                                      Optional ByVal parAcvOutlayCode As String = Nothing, _
                                      Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                                      Optional ByVal parAcvAccKind As String = Nothing, _
                                      Optional ByVal parAcvBizCode As String = Nothing, _
                                      Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                      Optional ByVal parAcvVisaMoney As Double = Nothing, _
                                      Optional ByVal parAcvMoney As Double = Nothing, _
                                      Optional ByVal parAcvMemo As String = Nothing, _
                                      Optional ByVal parAcvFinalKind As String = Nothing, _
                                      Optional ByVal parAcvFinalDate As String = Nothing, _
                                      Optional ByVal parAcvAdjustMoney As Double = Nothing, _
                                      Optional ByVal parAcvRePayNo As String = Nothing, _
                                      Optional ByVal parAcvTranID As String = Nothing, _
                                      Optional ByVal parAcvTranBNo As String = Nothing, _
                                      Optional ByVal parAcvTranDTime As String = Nothing, _
                                      Optional ByVal parAcvTranUser As String = Nothing, _
                                      Optional ByVal parAcvExchNo As String = Nothing, _
                                      Optional ByVal parAcvTranID1 As String = Nothing, _
                                      Optional ByVal parAcvExchNo1 As String = Nothing, _
                                      Optional ByVal parInspect As String = Nothing, _
                                      Optional ByVal parAcvPassAdjustMoney As Double = Nothing, _
                                      Optional ByVal parAcmNoPrv As Integer = Nothing, _
                                      Optional ByVal parAcvPassMoney As Double = Nothing, _
                                      Optional ByVal parAcpPayNoPrv As Integer = Nothing, _
                                      Optional ByVal parAcvMemo1 As String = Nothing, _
                                      Optional ByVal parAcvBgtDepCode As String = Nothing, _
                                      Optional ByVal parAcvCostKind As String = Nothing, _
                                      Optional ByVal parAcvPlanCateCode As String = Nothing, _
                            Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        Dim blnMainTans As Boolean
        ' Each name matches a placeholder in GetInsertSql. The insert names every column, so every
        ' parameter is always added, carrying NULL or 0 for absent values.
        Dim Params As New ParameterCollection()
        Dim objParam As SqlParameter

        ' Positive key values are kept; others become NULL. For example, parAcvSubNo = 0 puts NULL
        ' into acvSubNo. DeleteData and UpdateData compare that column with "=", and NULL never
        ' compares true.
        objParam = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        objParam.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        ' Same 0 fallback for these four columns as in UpdateData. A row inserted without them
        ' holds 0, which the delete and update conditions can still match.
        objParam = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmNo1 > 0, parAcmNo1, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo1 > 0, parAcvNo1, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmNo2 > 0, parAcmNo2, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo2 > 0, parAcvNo2, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvSubNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvSubNo1 > 0, parAcvSubNo1, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPlanCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvPlanCode = Nothing, parAcvPlanCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvOutlayYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvOutlayYear > 0, parAcvOutlayYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvOutlayCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvOutlayCode = Nothing, parAcvOutlayCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvBgtSourceCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvBgtSourceCode = Nothing, parAcvBgtSourceCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvAccKind", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvAccKind = Nothing, parAcvAccKind, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvBizCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvBizCode = Nothing, parAcvBizCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPrePayFlag", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvPrePayFlag = Nothing, parAcvPrePayFlag, DBNull.Value)
        Params.Add(objParam)
        ' Zero or negative visa and payment amounts are inserted as NULL, while acvAdjustMoney
        ' below keeps negatives.
        objParam = New SqlParameter("@parAcvVisaMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvVisaMoney > 0, parAcvVisaMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvMoney > 0, parAcvMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvMemo", SqlDbType.NVarChar, 0)
        objParam.Value = IIf(Not parAcvMemo = Nothing, parAcvMemo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvFinalKind", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvFinalKind = Nothing, parAcvFinalKind, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvFinalDate", SqlDbType.DateTime, 0)
        objParam.Value = IIf(Not parAcvFinalDate = Nothing, parAcvFinalDate, DBNull.Value)
        Params.Add(objParam)
        ' Only an exactly zero adjustment becomes NULL; -50 is inserted as -50.
        objParam = New SqlParameter("@parAcvAdjustMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvAdjustMoney <> 0, parAcvAdjustMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvRePayNo", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvRePayNo = Nothing, parAcvRePayNo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranID", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvTranID = Nothing, parAcvTranID, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranBNo", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvTranBNo = Nothing, parAcvTranBNo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranDTime", SqlDbType.DateTime, 0)
        objParam.Value = IIf(Not parAcvTranDTime = Nothing, parAcvTranDTime, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranUser", SqlDbType.NVarChar, 0)
        objParam.Value = IIf(Not parAcvTranUser = Nothing, parAcvTranUser, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvExchNo", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvExchNo = Nothing, parAcvExchNo, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvTranID1", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvTranID1 = Nothing, parAcvTranID1, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvExchNo1", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvExchNo1 = Nothing, parAcvExchNo1, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parInspect", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parInspect = Nothing, parInspect, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPassAdjustMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvPassAdjustMoney > 0, parAcvPassAdjustMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0)
        objParam.Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlTypes.SqlInt32.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPassMoney", SqlDbType.Money, 0)
        objParam.Value = IIf(parAcvPassMoney > 0, parAcvPassMoney, SqlTypes.SqlMoney.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvMemo1", SqlDbType.NVarChar, 0)
        objParam.Value = IIf(Not parAcvMemo1 = Nothing, parAcvMemo1, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvBgtDepCode = Nothing, parAcvBgtDepCode, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvCostKind", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvCostKind = Nothing, parAcvCostKind, DBNull.Value)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvPlanCateCode", SqlDbType.VarChar, 0)
        objParam.Value = IIf(Not parAcvPlanCateCode = Nothing, parAcvPlanCateCode, DBNull.Value)
        Params.Add(objParam)
        ' Same ownership handshake as UpdateData, this time with the insert text: a True result
        ' makes this method commit, roll back and dispose.
        blnMainTans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, ActPayVisa1.GetInsertSql)
        Try
            ' Runs the prepared insert through GetDBVal; its return value is discarded and success
            ' is reported as "Y".
            GetDBVal(parSqlCm)
            If blnMainTans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back before the exception leaves; a caller's
            ' transaction is left for the caller to roll back.
            If blnMainTans Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Disposes the command and closes the connection only when this call opened the
            ' transaction.
            If blnMainTans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows matching all twelve key values and returns "Y", or throws. No non-key
    ''' arguments are accepted.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, _
                      ByVal parAcmNo As Integer, _
                      ByVal parAcpPayYear As Integer, _
                      ByVal parAcpPayNo As Integer, _
                      ByVal parAcvNo As Integer, _
                      ByVal parAcmNo1 As Integer, _
                      ByVal parAcvNo1 As Integer, _
                      ByVal parAcmNo2 As Integer, _
                      ByVal parAcvNo2 As Integer, _
                      ByVal parAcvSubNo As Integer, _
                      ByVal parAcpPayNo1 As Integer, _
                      ByVal parAcvSubNo1 As Integer, _
                      Optional ByRef parSqlCm As SqlCommand = Nothing, _
                      Optional ByRef parSqlCn As SqlConnection = Nothing, _
                      Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim blnMainTans As Boolean
        Dim Params As New ParameterCollection()
        Dim objParam As SqlParameter

        ' The key binding matches InsertData's, so a row inserted through this class is found
        ' again with the same arguments. Non-positive values become NULL, except the four columns
        ' below.
        objParam = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        objParam.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        ' The 0 fallback mirrors InsertData and UpdateData, so a row stored with 0 in acmNo1,
        ' acvNo1, acmNo2 or acvNo2 is still deleted when the caller passes 0.
        objParam = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmNo1 > 0, parAcmNo1, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo1 > 0, parAcvNo1, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcmNo2 > 0, parAcmNo2, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvNo2 > 0, parAcvNo2, 0)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        objParam = New SqlParameter("@parAcvSubNo1", SqlDbType.SmallInt, 0)
        objParam.Value = IIf(parAcvSubNo1 > 0, parAcvSubNo1, SqlTypes.SqlInt16.Null)
        Params.Add(objParam)
        ' CheckConnection prepares the delete command. Its result decides whether this method
        ' commits and cleans up or leaves that to the caller.
        blnMainTans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Params, ActPayVisa1.GetDeleteSql)
        Try
            GetDBVal(parSqlCm)
            If blnMainTans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is undone before rethrowing, so a failed delete leaves no
            ' partial change in it.
            If blnMainTans Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Cleanup of owned resources runs after Try or Catch, whichever finished.
            If blnMainTans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the query built by GetSelectSql and returns the result of GetDBTable as a DataTable.
    ''' Every argument is optional, and an omitted Integer arrives as 0, which disables its filter.
    ''' The year is the exception: 0 becomes NULL and yields no rows. Unlike the write methods, this
    ''' one takes the transaction as parTrans.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing, _
                          Optional ByVal parAcmNo As Integer = Nothing, _
                          Optional ByVal parAcpPayYear As Integer = Nothing, _
                          Optional ByVal parAcpPayNo As Integer = Nothing, _
                          Optional ByVal parAcpPayNoPrv As Integer = Nothing, _
                          Optional ByVal parAcvNo As Integer = Nothing, _
                          Optional ByVal parAcmNo1 As Integer = Nothing, _
                          Optional ByVal parAcvNo1 As Integer = Nothing, _
                          Optional ByVal parAcmNo2 As Integer = Nothing, _
                          Optional ByVal parAcvNo2 As Integer = Nothing, _
                          Optional ByVal parAcvSubNo As Integer = Nothing, _
                          Optional ByVal parAcpPayNo1 As Integer = Nothing, _
                          Optional ByVal parAcvSubNo1 As Integer = Nothing, _
                          Optional ByVal parSelectTxt As String = Nothing, _
                          Optional ByVal parWhereTxt As String = Nothing, _
                          Optional ByVal parOrderTxt As String = Nothing, _
                           Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                      Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
        Dim objParam As SqlParameter
        Dim Params As ParameterCollection
        Dim strCMD As String
        ' Evaluated before parSqlCn is passed by reference to CreateSqlCommand, so the decision
        ' reflects what the caller supplied. Only when neither a connection nor a transaction came
        ' in does Finally close the connection.
        Dim isOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing

        Try
            Params = New ParameterCollection

            ' The year is always bound, because GetSelectSql always writes its placeholder; a
            ' non-positive year becomes NULL.
            objParam = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
            objParam.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
            Params.Add(objParam)

            ' Each filter parameter is added under exactly the "> 0" condition that makes
            ' GetSelectSql write its placeholder. Changing one condition without the other leaves
            ' a placeholder with no value, or a parameter the text never uses.
            If parAcmNo > 0 Then
                objParam = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
                objParam.Value = parAcmNo
                Params.Add(objParam)
            End If

            If parAcpPayYear > 0 Then
                objParam = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
                objParam.Value = parAcpPayYear
                Params.Add(objParam)
            End If

            If parAcpPayNo > 0 Then
                objParam = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
                objParam.Value = parAcpPayNo
                Params.Add(objParam)
            End If

            ' acpPayNoPrv is bound as SmallInt, matching its SmallInt binding in InsertData and
            ' UpdateData.
            If parAcpPayNoPrv > 0 Then
                objParam = New SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
                objParam.Value = parAcpPayNoPrv
                Params.Add(objParam)
            End If

            If parAcvNo > 0 Then
                objParam = New SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
                objParam.Value = parAcvNo
                Params.Add(objParam)
            End If

            If parAcmNo1 > 0 Then
                objParam = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
                objParam.Value = parAcmNo1
                Params.Add(objParam)
            End If

            If parAcvNo1 > 0 Then
                objParam = New SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
                objParam.Value = parAcvNo1
                Params.Add(objParam)
            End If

            If parAcmNo2 > 0 Then
                objParam = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
                objParam.Value = parAcmNo2
                Params.Add(objParam)
            End If

            If parAcvNo2 > 0 Then
                objParam = New SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
                objParam.Value = parAcvNo2
                Params.Add(objParam)
            End If

            If parAcvSubNo > 0 Then
                objParam = New SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
                objParam.Value = parAcvSubNo
                Params.Add(objParam)
            End If

            If parAcpPayNo1 > 0 Then
                objParam = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
                objParam.Value = parAcpPayNo1
                Params.Add(objParam)
            End If

            If parAcvSubNo1 > 0 Then
                objParam = New SqlParameter("@parAcvSubNo1", SqlDbType.SmallInt, 0)
                objParam.Value = parAcvSubNo1
                Params.Add(objParam)
            End If

            ' Arguments are passed by position in GetSelectSql's order, which puts parAcpPayNoPrv
            ' fifth, after parAcpPayNo. Adding a parameter to either signature shifts every later
            ' position.
            strCMD = GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNoPrv, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parAcpPayNo1, parAcvSubNo1, parSelectTxt, parWhereTxt, parOrderTxt)
            ' CreateSqlCommand receives the text, the parameters and the caller's command,
            ' connection and transaction. Whatever GetDBTable returns for that command becomes
            ' this method's result.
            GetSelectData = GetDBTable(CreateSqlCommand(strCMD, Params, parSqlCm, parSqlCn, parTrans))

        Catch ex As Exception
            ' The exception is only rethrown. Finally still runs, so a connection opened for this
            ' call is closed whether or not the query failed.
            Throw ex
        Finally
            ' CloseCn gets parSqlCn as it stands after the call, the same variable that was passed
            ' by reference to CreateSqlCommand.
            If isOwnCn Then CloseCn(parSqlCn)
        End Try
    End Function
End Class
