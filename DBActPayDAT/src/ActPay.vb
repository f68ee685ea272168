Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

Public Class ActPay
    ''' <summary>
    ''' Returns fixed DELETE text for DeleteData. It has no optional parts, so all four key
    ''' placeholders must be bound on every call. Because the text uses only placeholders, the same
    ''' string works for any key values.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim strSql As String
        strSql = " Delete From  ActPay" & vbNewLine
        strSql &= "               Where 1=1" & " " & vbNewLine
        strSql &= "                   And acmYear = @parAcmYear" & vbNewLine
        strSql &= "                   And acmNo = @parAcmNo" & vbNewLine
        strSql &= "                   And acpPayYear = @parAcpPayYear" & vbNewLine
        ' The pay number is matched against acpPayNoPrv when that column holds a value, and
        ' against acpPayNo only when it is NULL. A row with acpPayNo 7 and acpPayNoPrv 3 is
        ' deleted when @parAcpPayNo is 3, not 7. A row with acpPayNoPrv NULL and acpPayNo 7 is
        ' deleted when it is 7.
        strSql &= "                   And IsNull(acpPayNoPrv, acpPayNo) = @parAcpPayNo" & vbNewLine
        Return strSql
    End Function
    Public Shared Function GetEditSql() As String
        Dim strSql As String
        strSql = " Update ActPay Set " & vbNewLine
        ' The key columns are rewritten from the new values while the WHERE below reads the old
        ' ones. With @parOldacpPayNo 3 and @paracpPayNo 5, the row numbered 3 becomes 5. With both
        ' set to 5, the key stays as it was.
        strSql &= "               acmYear = @paracmYear, acmNo = @paracmNo " & vbNewLine
        strSql &= ", acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo " & vbNewLine
        strSql &= ", acpPayMonth = @paracpPayMonth, acpPayDay = @paracpPayDay " & vbNewLine
        strSql &= ", acpPayKind = @paracpPayKind, acpBgtUnitNo = @paracpBgtUnitNo " & vbNewLine
        strSql &= ", acpMarkDate = @paracpMarkDate, acpTeaCode = @paracpTeaCode " & vbNewLine
        strSql &= ", acpMarkUnitNo = @paracpMarkUnitNo, acpMarkUnitSubNo = @paracpMarkUnitSubNo " & vbNewLine
        strSql &= ", acpMarkUserNo = @paracpMarkUserNo, acpMoney = @paracpMoney " & vbNewLine
        strSql &= ", acpMemo = @paracpMemo, acpDtlMoney = @paracpDtlMoney " & vbNewLine
        strSql &= ", acpPayCnt = @paracpPayCnt, acpProdVisaKind = @paracpProdVisaKind " & vbNewLine
        strSql &= ", acpGroupNo = @paracpGroupNo, acpCreateDTime = @paracpCreateDTime " & vbNewLine
        strSql &= ", acpCreateUser = @paracpCreateUser, acpModifyDTime = @paracpModifyDTime " & vbNewLine
        strSql &= ", acpModifyUser = @paracpModifyUser, acpPassFlag = @paracpPassFlag " & vbNewLine
        strSql &= ", acpPassDate = @paracpPassDate, acpPassMoney = @paracpPassMoney " & vbNewLine
        strSql &= ", acpPassBat = @paracpPassBat, acpPassMemo = @paracpPassMemo " & vbNewLine
        strSql &= ", acpPassDTime = @paracpPassDTime, acpPassUser = @paracpPassUser " & vbNewLine
        strSql &= ", acpBasePrice = @paracpBasePrice, acmno1 = @paracmno1 " & vbNewLine
        strSql &= ", acpPayName = @paracpPayName, acmDate = @paracmDate " & vbNewLine
        strSql &= ", acpUnitPassFlag = @paracpUnitPassFlag, acpUnitPassDate = @paracpUnitPassDate " & vbNewLine
        strSql &= ", acpUnitPassDTime = @paracpUnitPassDTime, acpUnitPassUser = @paracpUnitPassUser " & vbNewLine
        strSql &= ", acpUnitPassMoney = @paracpUnitPassMoney, acpUnitPassMemo = @paracpUnitPassMemo " & vbNewLine
        strSql &= ", FK_VisaNo = @parFK_VisaNo, acpAutoPrePayFlag = @paracpAutoPrePayFlag " & vbNewLine
        strSql &= ", acpEtcPayment = @paracpEtcPayment, acpSubMemo = @paracpSubMemo " & vbNewLine
        strSql &= ", acpReadyFlag = @paracpReadyFlag, acpUserModifyDTime = @paracpUserModifyDTime " & vbNewLine
        strSql &= ", acpPayHour = @paracpPayHour, acpReturnDate = @paracpReturnDate " & vbNewLine
        ' acpPayNoPrv is written like any other column here. The WHERE below compares acpPayNo
        ' directly, whereas the delete text tests IsNull(acpPayNoPrv, acpPayNo).
        strSql &= ", acpPrePayDate = @paracpPrePayDate, acpEtcPayWordNum = @paracpEtcPayWordNum, acpPayNoPrv = @paracpPayNoPrv " & vbNewLine
        strSql &= "                    Where 1=1" & " " & vbNewLine
        ' These four old-key placeholders are the only row selector. UpdateData fills each one
        ' from its old argument, or from the new key when the old one is not positive.
        strSql &= "                And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbNewLine
        strSql &= "                And acpPayYear = @parOldacpPayYear And acpPayNo = @parOldacpPayNo" & vbNewLine
        Return strSql
    End Function
    ''' <summary>
    ''' The column list and the Values list pair up by position, 51 entries each, in the same order.
    ''' A column added to one list needs its placeholder at the same position in the other, and a
    ''' matching parameter in InsertData.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim strSql As String
        strSql = " Insert Into ActPay ( " & vbNewLine
        strSql &= "acmYear , acmNo , acpPayYear" & vbNewLine
        strSql &= " , acpPayNo , acpPayMonth , acpPayDay" & vbNewLine
        strSql &= " , acpPayKind , acpBgtUnitNo , acpMarkDate" & vbNewLine
        strSql &= " , acpTeaCode , acpMarkUnitNo , acpMarkUnitSubNo" & vbNewLine
        strSql &= " , acpMarkUserNo , acpMoney , acpMemo" & vbNewLine
        strSql &= " , acpDtlMoney , acpPayCnt , acpProdVisaKind" & vbNewLine
        strSql &= " , acpGroupNo , acpCreateDTime , acpCreateUser" & vbNewLine
        strSql &= " , acpModifyDTime , acpModifyUser , acpPassFlag" & vbNewLine
        strSql &= " , acpPassDate , acpPassMoney , acpPassBat" & vbNewLine
        strSql &= " , acpPassMemo , acpPassDTime , acpPassUser" & vbNewLine
        strSql &= " , acpBasePrice , acmno1 , acpPayName" & vbNewLine
        strSql &= " , acmDate , acpUnitPassFlag , acpUnitPassDate" & vbNewLine
        strSql &= " , acpUnitPassDTime , acpUnitPassUser , acpUnitPassMoney" & vbNewLine
        strSql &= " , acpUnitPassMemo , FK_VisaNo , acpAutoPrePayFlag" & vbNewLine
        strSql &= " , acpEtcPayment , acpSubMemo , acpReadyFlag" & vbNewLine
        strSql &= " , acpUserModifyDTime , acpPayHour , acpReturnDate" & vbNewLine
        strSql &= " , acpPrePayDate , acpEtcPayWordNum , acpPayNoPrv" & vbNewLine
        ' Everything above names columns and everything below names placeholders. The nth
        ' placeholder fills the nth column.
        strSql &= "                                  ) Values (" & vbNewLine
        strSql &= "@paracmYear , @paracmNo , @paracpPayYear" & vbNewLine
        strSql &= " , @paracpPayNo , @paracpPayMonth , @paracpPayDay" & vbNewLine
        strSql &= " , @paracpPayKind , @paracpBgtUnitNo , @paracpMarkDate" & vbNewLine
        strSql &= " , @paracpTeaCode , @paracpMarkUnitNo , @paracpMarkUnitSubNo" & vbNewLine
        strSql &= " , @paracpMarkUserNo , @paracpMoney , @paracpMemo" & vbNewLine
        strSql &= " , @paracpDtlMoney , @paracpPayCnt , @paracpProdVisaKind" & vbNewLine
        strSql &= " , @paracpGroupNo , @paracpCreateDTime , @paracpCreateUser" & vbNewLine
        strSql &= " , @paracpModifyDTime , @paracpModifyUser , @paracpPassFlag" & vbNewLine
        strSql &= " , @paracpPassDate , @paracpPassMoney , @paracpPassBat" & vbNewLine
        strSql &= " , @paracpPassMemo , @paracpPassDTime , @paracpPassUser" & vbNewLine
        strSql &= " , @paracpBasePrice , @paracmno1 , @paracpPayName" & vbNewLine
        strSql &= " , @paracmDate , @paracpUnitPassFlag , @paracpUnitPassDate" & vbNewLine
        strSql &= " , @paracpUnitPassDTime , @paracpUnitPassUser , @paracpUnitPassMoney" & vbNewLine
        strSql &= " , @paracpUnitPassMemo , @parFK_VisaNo , @paracpAutoPrePayFlag" & vbNewLine
        strSql &= " , @paracpEtcPayment , @paracpSubMemo , @paracpReadyFlag" & vbNewLine
        strSql &= " , @paracpUserModifyDTime , @paracpPayHour , @paracpReturnDate" & vbNewLine
        strSql &= " , @paracpPrePayDate , @paracpEtcPayWordNum , @paracpPayNoPrv" & vbNewLine
        strSql &= "                            )"
        Return strSql
    End Function
    Public Shared Function GetSelectSql(
            Optional ByVal parAcmYear As Integer = 0,
            Optional ByVal parAcmNo As Integer = 0,
            Optional ByVal parAcpPayYear As Integer = 0,
            Optional ByVal parAcpPayNoPrv As Integer = 0,
            Optional ByVal parAcpPayNo As Integer = 0,
            Optional ByVal parSelectTxt As String = Nothing,
            Optional ByVal parWhereTxt As String = Nothing,
            Optional ByVal parOrderTxt As String = Nothing
    ) As String

        Dim strSql As String

        ' parSelectTxt replaces the default " Select * " entirely, so it must contain the Select
        ' keyword and the column list. The text appended next starts with spaces before From, so
        ' no trailing space is needed. VB compares a string with Nothing as with "", so an empty
        ' parSelectTxt also falls back to Select *.
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If
        ' Where 1=1 is always true, so each optional test can begin with And whether or not an
        ' earlier one was added.
        strSql &= "  From  ActPay" & vbNewLine & "      Where 1=1" & "  " & vbNewLine
        If parAcmYear > 0 Then
            strSql &= " And acmYear = " & " @parAcmYear"
        End If
        If parAcmNo > 0 Then
            strSql &= " And acmNo = " & " @parAcmNo"
        End If
        If parAcpPayYear > 0 Then
            strSql &= " And acpPayYear = " & " @parAcpPayYear"
        End If
        If parAcpPayNo > 0 Then
            strSql &= " And acpPayNo = " & " @parAcpPayNo"
        End If
        If parAcpPayNoPrv > 0 Then
            ' This test reuses the @parAcpPayNo placeholder rather than a name of its own, so the
            ' bound pay number is compared with acpPayNoPrv. If both parAcpPayNo and
            ' parAcpPayNoPrv are positive, both tests compare against that one bound value.
            strSql &= " And acpPayNoPrv = " & " @parAcpPayNo"
        End If
        ' parWhereTxt is appended exactly as given, directly after the last test with no
        ' separator. It must therefore start with a space and its own And or Or, for example " And
        ' acpPayMonth > 6". Any placeholders it names need parameters from the caller.
        If parWhereTxt <> Nothing Then
            strSql &= parWhereTxt
        End If

        ' Order By is always emitted. The default "1" sorts by the first column of the select
        ' list, so with a custom parSelectTxt the order follows whatever column comes first there.
        ' parOrderTxt is appended raw, in the same way as parWhereTxt.
        strSql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            strSql &= "  1  "
        End If
        Return strSql

    End Function

    ''' <summary>
    ''' The four required arguments are the new key values, and the parOld arguments say which row
    ''' to change. Every remaining argument becomes a parameter as well, so all 51 columns plus four
    ''' old keys are bound against GetEditSql. Success returns "Y" and any failure surfaces as an
    ''' exception, so no other string is ever returned.
    ''' </summary>
    Public Shared Function UpdateData(
            ByVal parAcmYear As Integer,
            ByVal parAcmNo As Integer,
            ByVal parAcpPayYear As Integer,
            ByVal parAcpPayNo As Integer,
            Optional ByVal parAcpPayMonth As Integer = 0,
            Optional ByVal parAcpPayDay As Integer = 0,
            Optional ByVal parAcpPayKind As String = Nothing,
            Optional ByVal parAcpBgtUnitNo As String = Nothing,
            Optional ByVal parAcpMarkDate As String = Nothing,
            Optional ByVal parAcpTeaCode As String = Nothing,
            Optional ByVal parAcpMarkUnitNo As String = Nothing,
            Optional ByVal parAcpMarkUnitSubNo As String = Nothing,
            Optional ByVal parAcpMarkUserNo As String = Nothing,
            Optional ByVal parAcpMoney As Double = 0.0,
            Optional ByVal parAcpMemo As String = Nothing,
            Optional ByVal parAcpDtlMoney As Double = 0.0,
            Optional ByVal parAcpPayCnt As Integer = 0,
            Optional ByVal parAcpProdVisaKind As String = Nothing,
            Optional ByVal parAcpGroupNo As String = Nothing,
            Optional ByVal parAcpCreateDTime As String = Nothing,
            Optional ByVal parAcpCreateUser As String = Nothing,
            Optional ByVal parAcpModifyDTime As String = Nothing,
            Optional ByVal parAcpModifyUser As String = Nothing,
            Optional ByVal parAcpPassFlag As String = Nothing,
            Optional ByVal parAcpPassDate As String = Nothing,
            Optional ByVal parAcpPassMoney As Double = 0.0,
            Optional ByVal parAcpPassBat As Integer = 0,
            Optional ByVal parAcpPassMemo As String = Nothing,
            Optional ByVal parAcpPassDTime As String = Nothing,
            Optional ByVal parAcpPassUser As String = Nothing,
            Optional ByVal parAcpBasePrice As Double = 0.0,
            Optional ByVal parAcmno1 As Integer = 0,
            Optional ByVal parAcpPayName As String = Nothing,
            Optional ByVal parAcmDate As String = Nothing,
            Optional ByVal parAcpUnitPassFlag As String = Nothing,
            Optional ByVal parAcpUnitPassDate As String = Nothing,
            Optional ByVal parAcpUnitPassDTime As String = Nothing,
            Optional ByVal parAcpUnitPassUser As String = Nothing,
            Optional ByVal parAcpUnitPassMoney As Double = 0.0,
            Optional ByVal parAcpUnitPassMemo As String = Nothing,
            Optional ByVal parFK_VisaNo As Integer = 0,
            Optional ByVal parAcpAutoPrePayFlag As String = Nothing,
            Optional ByVal parAcpEtcPayment As String = Nothing,
            Optional ByVal parAcpSubMemo As String = Nothing,
            Optional ByVal parAcpReadyFlag As String = Nothing,
            Optional ByVal parAcpUserModifyDTime As String = Nothing,
            Optional ByVal parAcpPayHour As Integer = 0,
            Optional ByVal parAcpReturnDate As String = Nothing,
            Optional ByVal parAcpPrePayDate As String = Nothing,
            Optional ByVal parAcpEtcPayWordNum As String = Nothing,
            Optional ByVal parAcpPayNoPrv As Integer = 0,
            Optional ByVal parOldAcmYear As Integer = 0,
            Optional ByVal parOldAcmNo As Integer = 0,
            Optional ByVal parOldAcpPayYear As Integer = 0,
            Optional ByVal parOldAcpPayNo As Integer = 0,
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing
    ) As String

        ' Holds the result of CheckConnection. True means this method finishes the transaction and
        ' closes the command and connection itself; False leaves all three to the caller.
        Dim boolFlag As Boolean
        ' Every parameter added here is looked up by name, so the order of the Add calls does not
        ' matter, but each name must match a placeholder in GetEditSql.
        Dim sqlPara As New DBBaseTool.ParameterCollection

        '設定資料庫參數
        Dim sqlParOldAcmYear As New SqlClient.SqlParameter("@parOldAcmYear", SqlDbType.SmallInt)
        ' Old-key fallback: the old value if it is positive, otherwise the new value, otherwise
        ' NULL. With parOldAcmYear 0 and parAcmYear 10, the WHERE looks for acmYear 10. To move a
        ' row to another year, pass both values.
        sqlParOldAcmYear.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null))
        sqlPara.Add(sqlParOldAcmYear)
        Dim sqlParAcmYear As New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' Year, pay number and several count fields are SmallInt, so an Integer above 32767 cannot
        ' be converted and fails when the command runs. Zero or negative is sent as SQL NULL,
        ' which writes a NULL key column.
        sqlParAcmYear.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcmYear)
        Dim sqlParOldAcmNo As New SqlClient.SqlParameter("@parOldAcmNo", SqlDbType.Int)
        ' acmNo is bound as Int, unlike the SmallInt year and pay columns, so it accepts the full
        ' Integer range.
        sqlParOldAcmNo.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null))
        sqlPara.Add(sqlParOldAcmNo)
        Dim sqlParAcmNo As New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        sqlParAcmNo.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParAcmNo)
        Dim sqlParOldAcpPayYear As New SqlClient.SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt)
        sqlParOldAcpPayYear.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null))
        sqlPara.Add(sqlParOldAcpPayYear)
        Dim sqlParAcpPayYear As New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        sqlParAcpPayYear.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayYear)
        Dim sqlParOldAcpPayNo As New SqlClient.SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt)
        ' Same fallback for the pay number. parOldAcpPayNo 3 with parAcpPayNo 5 gives WHERE
        ' acpPayNo = 3 and SET acpPayNo = 5. With parOldAcpPayNo left at 0, both sides use 5.
        sqlParOldAcpPayNo.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null))
        sqlPara.Add(sqlParOldAcpPayNo)
        Dim sqlParAcpPayNo As New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        sqlParAcpPayNo.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayNo)

        Dim sqlParAcpPayMonth As New SqlClient.SqlParameter("@parAcpPayMonth", SqlDbType.SmallInt)
        ' Numeric optionals pass through only when greater than zero, so a genuine zero cannot be
        ' stored through this method; parAcpPayMonth 0 writes NULL. IIf evaluates both branches
        ' and returns Object, which is harmless here because both branches are plain values.
        sqlParAcpPayMonth.Value = IIf(parAcpPayMonth > 0, parAcpPayMonth, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayMonth)
        Dim sqlParAcpPayDay As New SqlClient.SqlParameter("@parAcpPayDay", SqlDbType.SmallInt)
        sqlParAcpPayDay.Value = IIf(parAcpPayDay > 0, parAcpPayDay, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayDay)
        Dim sqlParAcpPayKind As New SqlClient.SqlParameter("@parAcpPayKind", SqlDbType.VarChar)
        ' VB's <> against Nothing treats Nothing and "" as equal, so both an omitted argument and
        ' an empty string are sent as DBNull. A string of spaces is not empty and is sent as it
        ' stands.
        sqlParAcpPayKind.Value = IIf(parAcpPayKind <> Nothing, parAcpPayKind, DBNull.Value)
        sqlPara.Add(sqlParAcpPayKind)
        Dim sqlParAcpBgtUnitNo As New SqlClient.SqlParameter("@parAcpBgtUnitNo", SqlDbType.VarChar)
        sqlParAcpBgtUnitNo.Value = IIf(parAcpBgtUnitNo <> Nothing, parAcpBgtUnitNo, DBNull.Value)
        sqlPara.Add(sqlParAcpBgtUnitNo)
        Dim sqlParAcpMarkDate As New SqlClient.SqlParameter("@parAcpMarkDate", SqlDbType.DateTime)
        ' Date fields arrive as strings and are put into a DateTime parameter unchanged. The text
        ' is converted only when the command executes, so an unparseable value fails at that point
        ' rather than at this line.
        sqlParAcpMarkDate.Value = IIf(parAcpMarkDate <> Nothing, parAcpMarkDate, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkDate)
        Dim sqlParAcpTeaCode As New SqlClient.SqlParameter("@parAcpTeaCode", SqlDbType.VarChar)
        sqlParAcpTeaCode.Value = IIf(parAcpTeaCode <> Nothing, parAcpTeaCode, DBNull.Value)
        sqlPara.Add(sqlParAcpTeaCode)
        Dim sqlParAcpMarkUnitNo As New SqlClient.SqlParameter("@parAcpMarkUnitNo", SqlDbType.VarChar)
        sqlParAcpMarkUnitNo.Value = IIf(parAcpMarkUnitNo <> Nothing, parAcpMarkUnitNo, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkUnitNo)
        Dim sqlParAcpMarkUnitSubNo As New SqlClient.SqlParameter("@parAcpMarkUnitSubNo", SqlDbType.VarChar)
        sqlParAcpMarkUnitSubNo.Value = IIf(parAcpMarkUnitSubNo <> Nothing, parAcpMarkUnitSubNo, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkUnitSubNo)
        Dim sqlParAcpMarkUserNo As New SqlClient.SqlParameter("@parAcpMarkUserNo", SqlDbType.NVarChar)
        ' User, memo and name fields are bound as NVarChar, which sends Unicode text. Codes and
        ' flags are bound as VarChar, which sends non-Unicode text.
        sqlParAcpMarkUserNo.Value = IIf(parAcpMarkUserNo <> Nothing, parAcpMarkUserNo, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkUserNo)
        Dim sqlParAcpMoney As New SqlClient.SqlParameter("@parAcpMoney", SqlDbType.Money)
        ' Money fields follow the positive-only rule too. A parAcpMoney of -50 or 0 is written as
        ' NULL, not as that amount.
        sqlParAcpMoney.Value = IIf(parAcpMoney > 0.0, parAcpMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpMoney)
        Dim sqlParAcpMemo As New SqlClient.SqlParameter("@parAcpMemo", SqlDbType.NVarChar)
        sqlParAcpMemo.Value = IIf(parAcpMemo <> Nothing, parAcpMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpMemo)
        Dim sqlParAcpDtlMoney As New SqlClient.SqlParameter("@parAcpDtlMoney", SqlDbType.Money)
        sqlParAcpDtlMoney.Value = IIf(parAcpDtlMoney > 0.0, parAcpDtlMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpDtlMoney)
        Dim sqlParAcpPayCnt As New SqlClient.SqlParameter("@parAcpPayCnt", SqlDbType.SmallInt)
        ' The count is SmallInt, so the 32767 limit applies here as it does to the keys.
        sqlParAcpPayCnt.Value = IIf(parAcpPayCnt > 0, parAcpPayCnt, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayCnt)
        Dim sqlParAcpProdVisaKind As New SqlClient.SqlParameter("@parAcpProdVisaKind", SqlDbType.VarChar)
        sqlParAcpProdVisaKind.Value = IIf(parAcpProdVisaKind <> Nothing, parAcpProdVisaKind, DBNull.Value)
        sqlPara.Add(sqlParAcpProdVisaKind)
        Dim sqlParAcpGroupNo As New SqlClient.SqlParameter("@parAcpGroupNo", SqlDbType.VarChar)
        sqlParAcpGroupNo.Value = IIf(parAcpGroupNo <> Nothing, parAcpGroupNo, DBNull.Value)
        sqlPara.Add(sqlParAcpGroupNo)
        Dim sqlParAcpCreateDTime As New SqlClient.SqlParameter("@parAcpCreateDTime", SqlDbType.DateTime)
        sqlParAcpCreateDTime.Value = IIf(parAcpCreateDTime <> Nothing, parAcpCreateDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpCreateDTime)
        Dim sqlParAcpCreateUser As New SqlClient.SqlParameter("@parAcpCreateUser", SqlDbType.NVarChar)
        sqlParAcpCreateUser.Value = IIf(parAcpCreateUser <> Nothing, parAcpCreateUser, DBNull.Value)
        sqlPara.Add(sqlParAcpCreateUser)
        Dim sqlParAcpModifyDTime As New SqlClient.SqlParameter("@parAcpModifyDTime", SqlDbType.DateTime)
        sqlParAcpModifyDTime.Value = IIf(parAcpModifyDTime <> Nothing, parAcpModifyDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpModifyDTime)
        Dim sqlParAcpModifyUser As New SqlClient.SqlParameter("@parAcpModifyUser", SqlDbType.NVarChar)
        sqlParAcpModifyUser.Value = IIf(parAcpModifyUser <> Nothing, parAcpModifyUser, DBNull.Value)
        sqlPara.Add(sqlParAcpModifyUser)
        Dim sqlParAcpPassFlag As New SqlClient.SqlParameter("@parAcpPassFlag", SqlDbType.VarChar)
        sqlParAcpPassFlag.Value = IIf(parAcpPassFlag <> Nothing, parAcpPassFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpPassFlag)
        Dim sqlParAcpPassDate As New SqlClient.SqlParameter("@parAcpPassDate", SqlDbType.DateTime)
        sqlParAcpPassDate.Value = IIf(parAcpPassDate <> Nothing, parAcpPassDate, DBNull.Value)
        sqlPara.Add(sqlParAcpPassDate)
        Dim sqlParAcpPassMoney As New SqlClient.SqlParameter("@parAcpPassMoney", SqlDbType.Money)
        ' The passed amount is handled like the other money fields: any non-positive value becomes
        ' SqlMoney.Null.
        sqlParAcpPassMoney.Value = IIf(parAcpPassMoney > 0.0, parAcpPassMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpPassMoney)
        Dim sqlParAcpPassBat As New SqlClient.SqlParameter("@parAcpPassBat", SqlDbType.SmallInt)
        sqlParAcpPassBat.Value = IIf(parAcpPassBat > 0, parAcpPassBat, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPassBat)
        Dim sqlParAcpPassMemo As New SqlClient.SqlParameter("@parAcpPassMemo", SqlDbType.NVarChar)
        sqlParAcpPassMemo.Value = IIf(parAcpPassMemo <> Nothing, parAcpPassMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpPassMemo)
        Dim sqlParAcpPassDTime As New SqlClient.SqlParameter("@parAcpPassDTime", SqlDbType.DateTime)
        sqlParAcpPassDTime.Value = IIf(parAcpPassDTime <> Nothing, parAcpPassDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpPassDTime)
        Dim sqlParAcpPassUser As New SqlClient.SqlParameter("@parAcpPassUser", SqlDbType.NVarChar)
        sqlParAcpPassUser.Value = IIf(parAcpPassUser <> Nothing, parAcpPassUser, DBNull.Value)
        sqlPara.Add(sqlParAcpPassUser)
        Dim sqlParAcpBasePrice As New SqlClient.SqlParameter("@parAcpBasePrice", SqlDbType.Float)
        ' The base price is the only Float parameter, so it takes SqlDouble.Null. A Double passes
        ' through without conversion.
        sqlParAcpBasePrice.Value = IIf(parAcpBasePrice > 0.0, parAcpBasePrice, SqlTypes.SqlDouble.Null)
        sqlPara.Add(sqlParAcpBasePrice)
        Dim sqlParAcmno1 As New SqlClient.SqlParameter("@parAcmno1", SqlDbType.Int)
        ' acmno1 is an Int column written from its own argument. It is separate from the acmNo
        ' key, and 0 clears it to NULL.
        sqlParAcmno1.Value = IIf(parAcmno1 > 0, parAcmno1, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParAcmno1)
        Dim sqlParAcpPayName As New SqlClient.SqlParameter("@parAcpPayName", SqlDbType.NVarChar)
        sqlParAcpPayName.Value = IIf(parAcpPayName <> Nothing, parAcpPayName, DBNull.Value)
        sqlPara.Add(sqlParAcpPayName)
        Dim sqlParAcmDate As New SqlClient.SqlParameter("@parAcmDate", SqlDbType.DateTime)
        sqlParAcmDate.Value = IIf(parAcmDate <> Nothing, parAcmDate, DBNull.Value)
        sqlPara.Add(sqlParAcmDate)
        Dim sqlParAcpUnitPassFlag As New SqlClient.SqlParameter("@parAcpUnitPassFlag", SqlDbType.VarChar)
        sqlParAcpUnitPassFlag.Value = IIf(parAcpUnitPassFlag <> Nothing, parAcpUnitPassFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassFlag)
        Dim sqlParAcpUnitPassDate As New SqlClient.SqlParameter("@parAcpUnitPassDate", SqlDbType.DateTime)
        sqlParAcpUnitPassDate.Value = IIf(parAcpUnitPassDate <> Nothing, parAcpUnitPassDate, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassDate)
        Dim sqlParAcpUnitPassDTime As New SqlClient.SqlParameter("@parAcpUnitPassDTime", SqlDbType.DateTime)
        sqlParAcpUnitPassDTime.Value = IIf(parAcpUnitPassDTime <> Nothing, parAcpUnitPassDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassDTime)
        Dim sqlParAcpUnitPassUser As New SqlClient.SqlParameter("@parAcpUnitPassUser", SqlDbType.NVarChar)
        sqlParAcpUnitPassUser.Value = IIf(parAcpUnitPassUser <> Nothing, parAcpUnitPassUser, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassUser)
        Dim sqlParAcpUnitPassMoney As New SqlClient.SqlParameter("@parAcpUnitPassMoney", SqlDbType.Money)
        sqlParAcpUnitPassMoney.Value = IIf(parAcpUnitPassMoney > 0.0, parAcpUnitPassMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpUnitPassMoney)
        Dim sqlParAcpUnitPassMemo As New SqlClient.SqlParameter("@parAcpUnitPassMemo", SqlDbType.VarChar)
        sqlParAcpUnitPassMemo.Value = IIf(parAcpUnitPassMemo <> Nothing, parAcpUnitPassMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassMemo)
        Dim sqlParFK_VisaNo As New SqlClient.SqlParameter("@parFK_VisaNo", SqlDbType.Int)
        ' FK_VisaNo is bound as Int. The default 0 writes NULL, so omitting it removes any
        ' existing link value.
        sqlParFK_VisaNo.Value = IIf(parFK_VisaNo > 0, parFK_VisaNo, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParFK_VisaNo)
        Dim sqlParAcpAutoPrePayFlag As New SqlClient.SqlParameter("@parAcpAutoPrePayFlag", SqlDbType.VarChar)
        sqlParAcpAutoPrePayFlag.Value = IIf(parAcpAutoPrePayFlag <> Nothing, parAcpAutoPrePayFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpAutoPrePayFlag)
        Dim sqlParAcpEtcPayment As New SqlClient.SqlParameter("@parAcpEtcPayment", SqlDbType.VarChar)
        sqlParAcpEtcPayment.Value = IIf(parAcpEtcPayment <> Nothing, parAcpEtcPayment, DBNull.Value)
        sqlPara.Add(sqlParAcpEtcPayment)
        Dim sqlParAcpSubMemo As New SqlClient.SqlParameter("@parAcpSubMemo", SqlDbType.NVarChar)
        sqlParAcpSubMemo.Value = IIf(parAcpSubMemo <> Nothing, parAcpSubMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpSubMemo)
        Dim sqlParAcpReadyFlag As New SqlClient.SqlParameter("@parAcpReadyFlag", SqlDbType.VarChar)
        sqlParAcpReadyFlag.Value = IIf(parAcpReadyFlag <> Nothing, parAcpReadyFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpReadyFlag)
        Dim sqlParAcpUserModifyDTime As New SqlClient.SqlParameter("@parAcpUserModifyDTime", SqlDbType.DateTime)
        sqlParAcpUserModifyDTime.Value = IIf(parAcpUserModifyDTime <> Nothing, parAcpUserModifyDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpUserModifyDTime)
        Dim sqlParAcpPayHour As New SqlClient.SqlParameter("@parAcpPayHour", SqlDbType.SmallInt)
        sqlParAcpPayHour.Value = IIf(parAcpPayHour > 0, parAcpPayHour, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayHour)
        Dim sqlParAcpReturnDate As New SqlClient.SqlParameter("@parAcpReturnDate", SqlDbType.DateTime)
        sqlParAcpReturnDate.Value = IIf(parAcpReturnDate <> Nothing, parAcpReturnDate, DBNull.Value)
        sqlPara.Add(sqlParAcpReturnDate)
        Dim sqlParAcpPrePayDate As New SqlClient.SqlParameter("@parAcpPrePayDate", SqlDbType.DateTime)
        sqlParAcpPrePayDate.Value = IIf(parAcpPrePayDate <> Nothing, parAcpPrePayDate, DBNull.Value)
        sqlPara.Add(sqlParAcpPrePayDate)
        Dim sqlParAcpEtcPayWordNum As New SqlClient.SqlParameter("@parAcpEtcPayWordNum", SqlDbType.VarChar)
        sqlParAcpEtcPayWordNum.Value = IIf(parAcpEtcPayWordNum <> Nothing, parAcpEtcPayWordNum, DBNull.Value)
        sqlPara.Add(sqlParAcpEtcPayWordNum)
        Dim sqlParAcpPayNoPrv As New SqlClient.SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt)
        ' acpPayNoPrv is filled from its own argument. Leaving it at 0 stores NULL, which changes
        ' how the delete text finds this row: it then falls back to acpPayNo.
        sqlParAcpPayNoPrv.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayNoPrv)

        ' The command, transaction and connection are passed by reference together with the
        ' parameters and the edit text, so objects assigned inside CheckConnection are visible
        ' here and to the caller. GetEditSql is called without parentheses and its string is
        ' passed along.
        boolFlag = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, sqlPara, GetEditSql)

        Try
            ' Whatever GetDBVal returns is not used here. "Y" follows as long as the call does not
            ' throw, even if no row matched.
            GetDBVal(parSqlCm)
            If boolFlag = True Then
                ' Commits only when this method owns the transaction. Otherwise the caller's
                ' transaction stays open so more statements can join it before the caller commits.
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' When the transaction is owned here, it is rolled back before the exception is
            ' rethrown. Both branches rethrow, so the caller always sees the failure.
            If boolFlag = True Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Finally runs after the Return or the rethrow. Only objects this method owns are
            ' disposed and closed, so a caller's command and connection survive for later calls in
            ' the same transaction. The transaction object is committed or rolled back above but
            ' not disposed here.
            If boolFlag = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Takes the same column arguments as UpdateData but no old keys, because no existing row is
    ''' located. All 51 placeholders of GetInsertSql are bound, and any argument left at its default
    ''' inserts NULL into its column.
    ''' </summary>
    Public Shared Function InsertData(
            ByVal parAcmYear As Integer,
            ByVal parAcmNo As Integer,
            ByVal parAcpPayYear As Integer,
            ByVal parAcpPayNo As Integer,
            Optional ByVal parAcpPayMonth As Integer = 0,
            Optional ByVal parAcpPayDay As Integer = 0,
            Optional ByVal parAcpPayKind As String = Nothing,
            Optional ByVal parAcpBgtUnitNo As String = Nothing,
            Optional ByVal parAcpMarkDate As String = Nothing,
            Optional ByVal parAcpTeaCode As String = Nothing,
            Optional ByVal parAcpMarkUnitNo As String = Nothing,
            Optional ByVal parAcpMarkUnitSubNo As String = Nothing,
            Optional ByVal parAcpMarkUserNo As String = Nothing,
            Optional ByVal parAcpMoney As Double = 0.0,
            Optional ByVal parAcpMemo As String = Nothing,
            Optional ByVal parAcpDtlMoney As Double = 0.0,
            Optional ByVal parAcpPayCnt As Integer = 0,
            Optional ByVal parAcpProdVisaKind As String = Nothing,
            Optional ByVal parAcpGroupNo As String = Nothing,
            Optional ByVal parAcpCreateDTime As String = Nothing,
            Optional ByVal parAcpCreateUser As String = Nothing,
            Optional ByVal parAcpModifyDTime As String = Nothing,
            Optional ByVal parAcpModifyUser As String = Nothing,
            Optional ByVal parAcpPassFlag As String = Nothing,
            Optional ByVal parAcpPassDate As String = Nothing,
            Optional ByVal parAcpPassMoney As Double = 0.0,
            Optional ByVal parAcpPassBat As Integer = 0,
            Optional ByVal parAcpPassMemo As String = Nothing,
            Optional ByVal parAcpPassDTime As String = Nothing,
            Optional ByVal parAcpPassUser As String = Nothing,
            Optional ByVal parAcpBasePrice As Double = 0.0,
            Optional ByVal parAcmno1 As Integer = 0,
            Optional ByVal parAcpPayName As String = Nothing,
            Optional ByVal parAcmDate As String = Nothing,
            Optional ByVal parAcpUnitPassFlag As String = Nothing,
            Optional ByVal parAcpUnitPassDate As String = Nothing,
            Optional ByVal parAcpUnitPassDTime As String = Nothing,
            Optional ByVal parAcpUnitPassUser As String = Nothing,
            Optional ByVal parAcpUnitPassMoney As Double = 0.0,
            Optional ByVal parAcpUnitPassMemo As String = Nothing,
            Optional ByVal parFK_VisaNo As Integer = 0,
            Optional ByVal parAcpAutoPrePayFlag As String = Nothing,
            Optional ByVal parAcpEtcPayment As String = Nothing,
            Optional ByVal parAcpSubMemo As String = Nothing,
            Optional ByVal parAcpReadyFlag As String = Nothing,
            Optional ByVal parAcpUserModifyDTime As String = Nothing,
            Optional ByVal parAcpPayHour As Integer = 0,
            Optional ByVal parAcpReturnDate As String = Nothing,
            Optional ByVal parAcpPrePayDate As String = Nothing,
            Optional ByVal parAcpEtcPayWordNum As String = Nothing,
            Optional ByVal parAcpPayNoPrv As Integer = 0,
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing
    ) As String

        ' Works like the flag in UpdateData: True makes this method responsible for commit or
        ' rollback and for closing.
        Dim boolFlag As Boolean
        Dim sqlPara As New DBBaseTool.ParameterCollection

        '設定資料庫參數
        Dim sqlParAcmYear As New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' No fallback is needed because nothing is matched. A key argument of 0 puts NULL into the
        ' new row's key column, and whether that is accepted depends on the table definition.
        sqlParAcmYear.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcmYear)
        Dim sqlParAcmNo As New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        sqlParAcmNo.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParAcmNo)
        Dim sqlParAcpPayYear As New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        sqlParAcpPayYear.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayYear)
        Dim sqlParAcpPayNo As New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        ' The pay number is SmallInt here as in the other methods, so the same 32767 ceiling
        ' applies when inserting.
        sqlParAcpPayNo.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayNo)

        Dim sqlParAcpPayMonth As New SqlClient.SqlParameter("@parAcpPayMonth", SqlDbType.SmallInt)
        sqlParAcpPayMonth.Value = IIf(parAcpPayMonth > 0, parAcpPayMonth, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayMonth)
        Dim sqlParAcpPayDay As New SqlClient.SqlParameter("@parAcpPayDay", SqlDbType.SmallInt)
        sqlParAcpPayDay.Value = IIf(parAcpPayDay > 0, parAcpPayDay, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayDay)
        Dim sqlParAcpPayKind As New SqlClient.SqlParameter("@parAcpPayKind", SqlDbType.VarChar)
        sqlParAcpPayKind.Value = IIf(parAcpPayKind <> Nothing, parAcpPayKind, DBNull.Value)
        sqlPara.Add(sqlParAcpPayKind)
        Dim sqlParAcpBgtUnitNo As New SqlClient.SqlParameter("@parAcpBgtUnitNo", SqlDbType.VarChar)
        sqlParAcpBgtUnitNo.Value = IIf(parAcpBgtUnitNo <> Nothing, parAcpBgtUnitNo, DBNull.Value)
        sqlPara.Add(sqlParAcpBgtUnitNo)
        Dim sqlParAcpMarkDate As New SqlClient.SqlParameter("@parAcpMarkDate", SqlDbType.DateTime)
        sqlParAcpMarkDate.Value = IIf(parAcpMarkDate <> Nothing, parAcpMarkDate, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkDate)
        Dim sqlParAcpTeaCode As New SqlClient.SqlParameter("@parAcpTeaCode", SqlDbType.VarChar)
        sqlParAcpTeaCode.Value = IIf(parAcpTeaCode <> Nothing, parAcpTeaCode, DBNull.Value)
        sqlPara.Add(sqlParAcpTeaCode)
        Dim sqlParAcpMarkUnitNo As New SqlClient.SqlParameter("@parAcpMarkUnitNo", SqlDbType.VarChar)
        sqlParAcpMarkUnitNo.Value = IIf(parAcpMarkUnitNo <> Nothing, parAcpMarkUnitNo, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkUnitNo)
        Dim sqlParAcpMarkUnitSubNo As New SqlClient.SqlParameter("@parAcpMarkUnitSubNo", SqlDbType.VarChar)
        sqlParAcpMarkUnitSubNo.Value = IIf(parAcpMarkUnitSubNo <> Nothing, parAcpMarkUnitSubNo, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkUnitSubNo)
        Dim sqlParAcpMarkUserNo As New SqlClient.SqlParameter("@parAcpMarkUserNo", SqlDbType.NVarChar)
        sqlParAcpMarkUserNo.Value = IIf(parAcpMarkUserNo <> Nothing, parAcpMarkUserNo, DBNull.Value)
        sqlPara.Add(sqlParAcpMarkUserNo)
        Dim sqlParAcpMoney As New SqlClient.SqlParameter("@parAcpMoney", SqlDbType.Money)
        ' Traced example: parAcpMoney 1200.5 is sent as Money 1200.5, while leaving the argument
        ' out sends SqlMoney.Null and the new row gets NULL.
        sqlParAcpMoney.Value = IIf(parAcpMoney > 0.0, parAcpMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpMoney)
        Dim sqlParAcpMemo As New SqlClient.SqlParameter("@parAcpMemo", SqlDbType.NVarChar)
        sqlParAcpMemo.Value = IIf(parAcpMemo <> Nothing, parAcpMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpMemo)
        Dim sqlParAcpDtlMoney As New SqlClient.SqlParameter("@parAcpDtlMoney", SqlDbType.Money)
        sqlParAcpDtlMoney.Value = IIf(parAcpDtlMoney > 0.0, parAcpDtlMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpDtlMoney)
        Dim sqlParAcpPayCnt As New SqlClient.SqlParameter("@parAcpPayCnt", SqlDbType.SmallInt)
        sqlParAcpPayCnt.Value = IIf(parAcpPayCnt > 0, parAcpPayCnt, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayCnt)
        Dim sqlParAcpProdVisaKind As New SqlClient.SqlParameter("@parAcpProdVisaKind", SqlDbType.VarChar)
        sqlParAcpProdVisaKind.Value = IIf(parAcpProdVisaKind <> Nothing, parAcpProdVisaKind, DBNull.Value)
        sqlPara.Add(sqlParAcpProdVisaKind)
        Dim sqlParAcpGroupNo As New SqlClient.SqlParameter("@parAcpGroupNo", SqlDbType.VarChar)
        sqlParAcpGroupNo.Value = IIf(parAcpGroupNo <> Nothing, parAcpGroupNo, DBNull.Value)
        sqlPara.Add(sqlParAcpGroupNo)
        Dim sqlParAcpCreateDTime As New SqlClient.SqlParameter("@parAcpCreateDTime", SqlDbType.DateTime)
        ' The creation time is whatever string the caller passes. Nothing here fills in the
        ' current time, so an omitted value inserts NULL.
        sqlParAcpCreateDTime.Value = IIf(parAcpCreateDTime <> Nothing, parAcpCreateDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpCreateDTime)
        Dim sqlParAcpCreateUser As New SqlClient.SqlParameter("@parAcpCreateUser", SqlDbType.NVarChar)
        sqlParAcpCreateUser.Value = IIf(parAcpCreateUser <> Nothing, parAcpCreateUser, DBNull.Value)
        sqlPara.Add(sqlParAcpCreateUser)
        Dim sqlParAcpModifyDTime As New SqlClient.SqlParameter("@parAcpModifyDTime", SqlDbType.DateTime)
        sqlParAcpModifyDTime.Value = IIf(parAcpModifyDTime <> Nothing, parAcpModifyDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpModifyDTime)
        Dim sqlParAcpModifyUser As New SqlClient.SqlParameter("@parAcpModifyUser", SqlDbType.NVarChar)
        sqlParAcpModifyUser.Value = IIf(parAcpModifyUser <> Nothing, parAcpModifyUser, DBNull.Value)
        sqlPara.Add(sqlParAcpModifyUser)
        Dim sqlParAcpPassFlag As New SqlClient.SqlParameter("@parAcpPassFlag", SqlDbType.VarChar)
        sqlParAcpPassFlag.Value = IIf(parAcpPassFlag <> Nothing, parAcpPassFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpPassFlag)
        Dim sqlParAcpPassDate As New SqlClient.SqlParameter("@parAcpPassDate", SqlDbType.DateTime)
        sqlParAcpPassDate.Value = IIf(parAcpPassDate <> Nothing, parAcpPassDate, DBNull.Value)
        sqlPara.Add(sqlParAcpPassDate)
        Dim sqlParAcpPassMoney As New SqlClient.SqlParameter("@parAcpPassMoney", SqlDbType.Money)
        sqlParAcpPassMoney.Value = IIf(parAcpPassMoney > 0.0, parAcpPassMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpPassMoney)
        Dim sqlParAcpPassBat As New SqlClient.SqlParameter("@parAcpPassBat", SqlDbType.SmallInt)
        sqlParAcpPassBat.Value = IIf(parAcpPassBat > 0, parAcpPassBat, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPassBat)
        Dim sqlParAcpPassMemo As New SqlClient.SqlParameter("@parAcpPassMemo", SqlDbType.NVarChar)
        sqlParAcpPassMemo.Value = IIf(parAcpPassMemo <> Nothing, parAcpPassMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpPassMemo)
        Dim sqlParAcpPassDTime As New SqlClient.SqlParameter("@parAcpPassDTime", SqlDbType.DateTime)
        sqlParAcpPassDTime.Value = IIf(parAcpPassDTime <> Nothing, parAcpPassDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpPassDTime)
        Dim sqlParAcpPassUser As New SqlClient.SqlParameter("@parAcpPassUser", SqlDbType.NVarChar)
        sqlParAcpPassUser.Value = IIf(parAcpPassUser <> Nothing, parAcpPassUser, DBNull.Value)
        sqlPara.Add(sqlParAcpPassUser)
        Dim sqlParAcpBasePrice As New SqlClient.SqlParameter("@parAcpBasePrice", SqlDbType.Float)
        sqlParAcpBasePrice.Value = IIf(parAcpBasePrice > 0.0, parAcpBasePrice, SqlTypes.SqlDouble.Null)
        sqlPara.Add(sqlParAcpBasePrice)
        Dim sqlParAcmno1 As New SqlClient.SqlParameter("@parAcmno1", SqlDbType.Int)
        sqlParAcmno1.Value = IIf(parAcmno1 > 0, parAcmno1, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParAcmno1)
        Dim sqlParAcpPayName As New SqlClient.SqlParameter("@parAcpPayName", SqlDbType.NVarChar)
        sqlParAcpPayName.Value = IIf(parAcpPayName <> Nothing, parAcpPayName, DBNull.Value)
        sqlPara.Add(sqlParAcpPayName)
        Dim sqlParAcmDate As New SqlClient.SqlParameter("@parAcmDate", SqlDbType.DateTime)
        sqlParAcmDate.Value = IIf(parAcmDate <> Nothing, parAcmDate, DBNull.Value)
        sqlPara.Add(sqlParAcmDate)
        Dim sqlParAcpUnitPassFlag As New SqlClient.SqlParameter("@parAcpUnitPassFlag", SqlDbType.VarChar)
        sqlParAcpUnitPassFlag.Value = IIf(parAcpUnitPassFlag <> Nothing, parAcpUnitPassFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassFlag)
        Dim sqlParAcpUnitPassDate As New SqlClient.SqlParameter("@parAcpUnitPassDate", SqlDbType.DateTime)
        sqlParAcpUnitPassDate.Value = IIf(parAcpUnitPassDate <> Nothing, parAcpUnitPassDate, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassDate)
        Dim sqlParAcpUnitPassDTime As New SqlClient.SqlParameter("@parAcpUnitPassDTime", SqlDbType.DateTime)
        sqlParAcpUnitPassDTime.Value = IIf(parAcpUnitPassDTime <> Nothing, parAcpUnitPassDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassDTime)
        Dim sqlParAcpUnitPassUser As New SqlClient.SqlParameter("@parAcpUnitPassUser", SqlDbType.NVarChar)
        sqlParAcpUnitPassUser.Value = IIf(parAcpUnitPassUser <> Nothing, parAcpUnitPassUser, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassUser)
        Dim sqlParAcpUnitPassMoney As New SqlClient.SqlParameter("@parAcpUnitPassMoney", SqlDbType.Money)
        sqlParAcpUnitPassMoney.Value = IIf(parAcpUnitPassMoney > 0.0, parAcpUnitPassMoney, SqlTypes.SqlMoney.Null)
        sqlPara.Add(sqlParAcpUnitPassMoney)
        Dim sqlParAcpUnitPassMemo As New SqlClient.SqlParameter("@parAcpUnitPassMemo", SqlDbType.VarChar)
        sqlParAcpUnitPassMemo.Value = IIf(parAcpUnitPassMemo <> Nothing, parAcpUnitPassMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpUnitPassMemo)
        Dim sqlParFK_VisaNo As New SqlClient.SqlParameter("@parFK_VisaNo", SqlDbType.Int)
        sqlParFK_VisaNo.Value = IIf(parFK_VisaNo > 0, parFK_VisaNo, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParFK_VisaNo)
        Dim sqlParAcpAutoPrePayFlag As New SqlClient.SqlParameter("@parAcpAutoPrePayFlag", SqlDbType.VarChar)
        sqlParAcpAutoPrePayFlag.Value = IIf(parAcpAutoPrePayFlag <> Nothing, parAcpAutoPrePayFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpAutoPrePayFlag)
        Dim sqlParAcpEtcPayment As New SqlClient.SqlParameter("@parAcpEtcPayment", SqlDbType.VarChar)
        sqlParAcpEtcPayment.Value = IIf(parAcpEtcPayment <> Nothing, parAcpEtcPayment, DBNull.Value)
        sqlPara.Add(sqlParAcpEtcPayment)
        Dim sqlParAcpSubMemo As New SqlClient.SqlParameter("@parAcpSubMemo", SqlDbType.NVarChar)
        sqlParAcpSubMemo.Value = IIf(parAcpSubMemo <> Nothing, parAcpSubMemo, DBNull.Value)
        sqlPara.Add(sqlParAcpSubMemo)
        Dim sqlParAcpReadyFlag As New SqlClient.SqlParameter("@parAcpReadyFlag", SqlDbType.VarChar)
        sqlParAcpReadyFlag.Value = IIf(parAcpReadyFlag <> Nothing, parAcpReadyFlag, DBNull.Value)
        sqlPara.Add(sqlParAcpReadyFlag)
        Dim sqlParAcpUserModifyDTime As New SqlClient.SqlParameter("@parAcpUserModifyDTime", SqlDbType.DateTime)
        sqlParAcpUserModifyDTime.Value = IIf(parAcpUserModifyDTime <> Nothing, parAcpUserModifyDTime, DBNull.Value)
        sqlPara.Add(sqlParAcpUserModifyDTime)
        Dim sqlParAcpPayHour As New SqlClient.SqlParameter("@parAcpPayHour", SqlDbType.SmallInt)
        sqlParAcpPayHour.Value = IIf(parAcpPayHour > 0, parAcpPayHour, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayHour)
        Dim sqlParAcpReturnDate As New SqlClient.SqlParameter("@parAcpReturnDate", SqlDbType.DateTime)
        sqlParAcpReturnDate.Value = IIf(parAcpReturnDate <> Nothing, parAcpReturnDate, DBNull.Value)
        sqlPara.Add(sqlParAcpReturnDate)
        Dim sqlParAcpPrePayDate As New SqlClient.SqlParameter("@parAcpPrePayDate", SqlDbType.DateTime)
        sqlParAcpPrePayDate.Value = IIf(parAcpPrePayDate <> Nothing, parAcpPrePayDate, DBNull.Value)
        sqlPara.Add(sqlParAcpPrePayDate)
        Dim sqlParAcpEtcPayWordNum As New SqlClient.SqlParameter("@parAcpEtcPayWordNum", SqlDbType.VarChar)
        sqlParAcpEtcPayWordNum.Value = IIf(parAcpEtcPayWordNum <> Nothing, parAcpEtcPayWordNum, DBNull.Value)
        sqlPara.Add(sqlParAcpEtcPayWordNum)
        Dim sqlParAcpPayNoPrv As New SqlClient.SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt)
        ' For a new row, leaving parAcpPayNoPrv at 0 stores NULL. The delete text will then match
        ' this row by acpPayNo.
        sqlParAcpPayNoPrv.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayNoPrv)

        ' Same hand-off as in UpdateData, but with the insert text. The returned flag drives the
        ' commit, rollback and cleanup below.
        boolFlag = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, sqlPara, GetInsertSql)

        Try
            ' An insert that collides with an existing key or breaks a column rule fails inside
            ' this call and goes to the Catch below.
            GetDBVal(parSqlCm)
            If boolFlag = True Then
                parSqlTrans.Commit()
            End If
            ' Reached only after a successful execute and, when owned here, a successful commit.
            Return "Y"
        Catch ex As Exception
            If boolFlag = True Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' The cleanup mirrors UpdateData: caller-supplied objects are left untouched when
            ' boolFlag is False.
            If boolFlag = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' All four keys are required and are bound through GetDeleteSql, where the pay number is
    ''' matched by acpPayNoPrv first. A zero key becomes NULL, and under SQL's default null
    ''' comparison an equality with NULL is never true, so that statement deletes no rows.
    ''' </summary>
    Public Shared Function DeleteData(
            ByVal parAcmYear As Integer,
            ByVal parAcmNo As Integer,
            ByVal parAcpPayYear As Integer,
            ByVal parAcpPayNo As Integer,
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing
    ) As String

        Dim boolFlag As Boolean
        Dim sqlPara As New DBBaseTool.ParameterCollection

        '設定資料庫參數
        Dim sqlParAcmYear As New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' Parameter types match those used by UpdateData and InsertData for the same columns,
        ' SmallInt year and pay number and Int acmNo.
        sqlParAcmYear.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcmYear)
        Dim sqlParAcmNo As New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        sqlParAcmNo.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        sqlPara.Add(sqlParAcmNo)
        Dim sqlParAcpPayYear As New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
        sqlParAcpPayYear.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayYear)
        Dim sqlParAcpPayNo As New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
        sqlParAcpPayNo.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        sqlPara.Add(sqlParAcpPayNo)

        ' Only the four key parameters are needed because the delete text names no other
        ' placeholders.
        boolFlag = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, sqlPara, GetDeleteSql)

        Try
            ' The number of deleted rows is not inspected, so the result gives no indication of
            ' how many rows went.
            GetDBVal(parSqlCm)
            If boolFlag = True Then
                parSqlTrans.Commit()
            End If
            ' "Y" is returned after the delete runs and, when this method owns the transaction,
            ' after the commit.
            Return "Y"
        Catch ex As Exception
            If boolFlag = True Then
                ' A failed delete in an owned transaction is rolled back before the exception
                ' leaves this method.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' As in the other write methods, disposal happens only for objects this method owns.
            If boolFlag = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns the ActPay rows that match the positive keys, with optional custom select, where and
    ''' order text. There is no separate acpPayNoPrv argument; see the GetSelectSql call below for
    ''' how the pay number is applied.
    ''' </summary>
    Public Shared Function GetSelectData(
            Optional ByVal parAcmYear As Integer = 0,
            Optional ByVal parAcmNo As Integer = 0,
            Optional ByVal parAcpPayYear As Integer = 0,
            Optional ByVal parAcpPayNo As Integer = 0,
            Optional ByVal parSelectTxt As String = Nothing,
            Optional ByVal parWhereTxt As String = Nothing,
            Optional ByVal parOrderTxt As String = Nothing,
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
            Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing
    ) As DataTable

        ' Decided before anything is created. It is True only when the caller passed neither a
        ' connection nor a transaction, so a caller that passes only a command still has its
        ' connection closed here.
        Dim isOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try

            Dim strSql As String
            Dim Para As ParameterCollection
            Dim sqlPara As SqlClient.SqlParameter

            ' The inner Catch only rethrows, so every error reaches the caller. Cleanup is left to
            ' the outer Finally.
            Try
                '設定資料庫參數
                Para = New ParameterCollection

                ' Each parameter is added only when its key is positive, the same test
                ' GetSelectSql uses. Every placeholder the text contains therefore has exactly one
                ' parameter, and the collection holds no unused key parameters.
                If parAcmYear > 0 Then
                    sqlPara = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
                    sqlPara.Value = parAcmYear
                    Para.Add(sqlPara)
                End If
                If parAcmNo > 0 Then
                    sqlPara = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
                    sqlPara.Value = parAcmNo
                    Para.Add(sqlPara)
                End If
                If parAcpPayYear > 0 Then
                    sqlPara = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
                    sqlPara.Value = parAcpPayYear
                    Para.Add(sqlPara)
                End If
                If parAcpPayNo > 0 Then
                    sqlPara = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
                    sqlPara.Value = parAcpPayNo
                    Para.Add(sqlPara)
                End If
                ' The arguments are positional. parAcpPayNo lands in the parAcpPayNoPrv slot and
                ' the literal 0 in the parAcpPayNo slot, so the filter built is acpPayNoPrv =
                ' @parAcpPayNo rather than acpPayNo. With parAcpPayNo 4, rows whose acpPayNoPrv is
                ' 4 are returned, and a row with acpPayNoPrv NULL and acpPayNo 4 is not.
                strSql = GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, 0, parSelectTxt, parWhereTxt, parOrderTxt)

                ' The command, connection and transaction are passed by reference into
                ' CreateSqlCommand, and GetDBTable runs the result. The Return inside the Try
                ' still passes through the outer Finally before control leaves.
                Return GetDBTable(CreateSqlCommand(strSql, Para, parSqlCm, parSqlCn, parTrans))

            Catch ex As Exception
                Throw ex
            End Try

        Finally
            ' Runs on both return and exception. The connection variable is closed only when this
            ' call was not given a connection or transaction, so a caller's open connection stays
            ' usable after the table is returned.
            If isOwnCn Then CloseCn(parSqlCn)
        End Try

    End Function
End Class
