' Builds the SQL text for the ActPayVisa table and runs insert, update, delete and select against
' it through the DBSQLTool and DBBaseTool helpers. Every member is Shared and no state is kept
' between calls. Each write method turns its arguments into named SqlParameter objects, mapping
' zero, Nothing or empty values to NULL (or to 0 for four key parts), then passes them with the
' text from the matching Get...Sql builder to DBSQLTool.CheckConnection and runs the command. A
' row is found by ten key columns, the same ten in every WHERE clause of the write statements.
' When CheckConnection returns True, the write method commits or rolls back and closes the
' connection itself; otherwise a caller-supplied command, connection and transaction let several
' calls share one transaction. GetSelectSql and GetSelectData must stay in step: a filter is
' written into the SQL only when its argument is above zero, and its parameter is added under the
' same test.
Imports MyDBTools

''' <summary>
''' Callers share only the command, connection and transaction objects they pass in, since the class
''' has no fields.
''' </summary>
Public Class ActPayVisa

#Region "Public Fucntion"
    ''' <summary>
    ''' 刪除預付款 支用(實付金) 動態SQL指令
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        ' Deletes by the full ten-part key; each part is compared with '=', so a part bound as
        ' NULL makes its comparison unknown and removes nothing. 'Where 1=1' lets every condition
        ' start with And. The placeholders are bound by name to the parameters DeleteData adds.
        Return " Delete From  ActPayVisa" & vbCrLf & _
                               "               Where 1=1 " & vbCrLf & _
                               "                   And acmYear = @paracmYear" & vbCrLf & _
                               "                   And acmNo = @paracmNo" & vbCrLf & _
                               "                   And acpPayYear = @paracpPayYear" & vbCrLf & _
                               "                   And acpPayNo = @paracpPayNo" & vbCrLf & _
                               "                   And acvNo = @paracvNo" & vbCrLf & _
                               "                   And acmNo1 = @paracmNo1" & vbCrLf & _
                               "                   And acvNo1 = @paracvNo1" & vbCrLf & _
                               "                   And acmNo2 = @paracmNo2" & vbCrLf & _
                               "                   And acvNo2 = @paracvNo2" & vbCrLf & _
                               "                   And acvSubNo = @paracvSubNo" & vbCrLf
    End Function

    ''' <summary>
    ''' 依傳入條件 更新預付款 支用(實付金) 動態SQL指令
    ''' </summary>
    Public Shared Function GetEditSql() As String
        ' Writes every listed column, key columns included, from the @par... values and finds the
        ' row by the @parOld... values, so a row can receive a new key in the same statement.
        ' Because every column is written, any column whose argument UpdateData leaves at its
        ' default is overwritten with NULL (or 0 for acmNo1, acvNo1, acmNo2 and acvNo2) rather
        ' than kept as it was.
        Return " Update ActPayVisa Set " & vbCrLf & _
                                "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
                                ", acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo " & vbCrLf & _
                                ", acvNo = @paracvNo, acmNo1 = @paracmNo1 " & vbCrLf & _
                                ", acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 " & vbCrLf & _
                                ", acvNo2 = @paracvNo2, acvSubNo = @paracvSubNo " & vbCrLf & _
                                ", acmNoPrv = @paracmNoPrv, acvPlanCode = @paracvPlanCode " & vbCrLf & _
                                ", acvOutlayYear = @paracvOutlayYear, acvOutlayCode = @paracvOutlayCode " & vbCrLf & _
                                ", acvBgtSourceCode = @paracvBgtSourceCode, acvAccKind = @paracvAccKind " & vbCrLf & _
                                ", acvBizCode = @paracvBizCode, acvPrePayFlag = @paracvPrePayFlag " & vbCrLf & _
                                ", acvVisaMoney = @paracvVisaMoney, acvMoney = @paracvMoney " & vbCrLf & _
                                ", acvDateMemo = @paracvDateMemo, acvMemo = @paracvMemo " & vbCrLf & _
                                ", acvFinalKind = @paracvFinalKind, acvFinalDate = @paracvFinalDate " & vbCrLf & _
                                ", acvAdjustMoney = @paracvAdjustMoney, acvTranID = @paracvTranID " & vbCrLf & _
                                ", acvTranBNo = @paracvTranBNo, acvTranDTime = @paracvTranDTime " & vbCrLf & _
                                ", acvTranUser = @paracvTranUser, acvExchNo = @paracvExchNo " & vbCrLf & _
                                ", acvPassMoney = @paracvPassMoney, acvPassAdjustMoney = @paracvPassAdjustMoney " & vbCrLf & _
                                ", inspect = @parinspect, FK_VisaNo = @parFK_VisaNo " & vbCrLf & _
                                ", FK_DetailNo = @parFK_DetailNo, acvBgtDepCode = @paracvBgtDepCode " & vbCrLf & _
                                ", acvAccPayFlag = @paracvAccPayFlag, acvAccPayDate = @paracvAccPayDate " & vbCrLf & _
                                ", acvPlanCateCode = @paracvPlanCateCode, acvCostKind = @paracvCostKind, acpPayNoPrv = @paracpPayNoPrv " & vbCrLf & _
                                "                    Where 1=1 " & vbCrLf & _
                                "                And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbCrLf & _
                                "                And acpPayYear = @parOldacpPayYear And acpPayNo = @parOldacpPayNo" & vbCrLf & _
                                "                And acvNo = @parOldacvNo And acmNo1 = @parOldacmNo1" & vbCrLf & _
                                "                And acvNo1 = @parOldacvNo1 And acmNo2 = @parOldacmNo2" & vbCrLf & _
                                "                And acvNo2 = @parOldacvNo2 And acvSubNo = @parOldacvSubNo" & vbCrLf
    End Function

    ''' <summary>
    ''' 新增預付款 支用(實付金) 動態SQL指令
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        ' Column list and Values list run in the same order, each column paired with the
        ' placeholder of its own name. Adding a column means adding it to both lists here, to
        ' GetEditSql, and to the parameters built in InsertData and UpdateData.
        Return " Insert Into ActPayVisa ( " & vbCrLf & _
                                "acmYear , acmNo , acpPayYear" & vbCrLf & _
                                " , acpPayNo , acvNo , acmNo1" & vbCrLf & _
                                " , acvNo1 , acmNo2 , acvNo2" & vbCrLf & _
                                " , acvSubNo , acmNoPrv , acvPlanCode" & vbCrLf & _
                                " , acvOutlayYear , acvOutlayCode , acvBgtSourceCode" & vbCrLf & _
                                " , acvAccKind , acvBizCode , acvPrePayFlag" & vbCrLf & _
                                " , acvVisaMoney , acvMoney , acvDateMemo" & vbCrLf & _
                                " , acvMemo , acvFinalKind , acvFinalDate" & vbCrLf & _
                                " , acvAdjustMoney , acvTranID , acvTranBNo" & vbCrLf & _
                                " , acvTranDTime , acvTranUser , acvExchNo" & vbCrLf & _
                                " , acvPassMoney , acvPassAdjustMoney , inspect" & vbCrLf & _
                                " , FK_VisaNo , FK_DetailNo , acvBgtDepCode" & vbCrLf & _
                                " , acvAccPayFlag , acvAccPayDate , acvPlanCateCode" & vbCrLf & _
                                " , acvCostKind , acpPayNoPrv                       " & vbCrLf & _
                                "                                  ) Values (" & vbCrLf & _
                                "@paracmYear , @paracmNo , @paracpPayYear" & vbCrLf & _
                                " , @paracpPayNo , @paracvNo , @paracmNo1" & vbCrLf & _
                                " , @paracvNo1 , @paracmNo2 , @paracvNo2" & vbCrLf & _
                                " , @paracvSubNo , @paracmNoPrv , @paracvPlanCode" & vbCrLf & _
                                " , @paracvOutlayYear , @paracvOutlayCode , @paracvBgtSourceCode" & vbCrLf & _
                                " , @paracvAccKind , @paracvBizCode , @paracvPrePayFlag" & vbCrLf & _
                                " , @paracvVisaMoney , @paracvMoney , @paracvDateMemo" & vbCrLf & _
                                " , @paracvMemo , @paracvFinalKind , @paracvFinalDate" & vbCrLf & _
                                " , @paracvAdjustMoney , @paracvTranID , @paracvTranBNo" & vbCrLf & _
                                " , @paracvTranDTime , @paracvTranUser , @paracvExchNo" & vbCrLf & _
                                " , @paracvPassMoney , @paracvPassAdjustMoney , @parinspect" & vbCrLf & _
                                " , @parFK_VisaNo , @parFK_DetailNo , @paracvBgtDepCode" & vbCrLf & _
                                " , @paracvAccPayFlag , @paracvAccPayDate , @paracvPlanCateCode" & vbCrLf & _
                                " , @paracvCostKind , @paracpPayNoPrv                       " & vbCrLf & _
                                "                            )"
    End Function

    ''' <summary>
    ''' 依傳入條件取得預付款 支用(實付金) 動態SQL指令
    ''' </summary>
    Public Shared Function GetSelectSql(paracmYear As Integer, Optional paracmNo As Integer = 0, Optional paracpPayYear As Integer = 0, Optional paracpPayNo As Integer = 0, Optional paracpPayNoPrv As Integer = 0, Optional paracvNo As Integer = 0, _
                                        Optional paracmNo1 As Integer = 0, Optional paracvNo1 As Integer = 0, Optional paracmNo2 As Integer = 0, Optional paracvNo2 As Integer = 0, Optional paracvSubNo As Integer = 0, _
                                        Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String
        ' Builds text only; values are bound later by GetSelectData, which must add one parameter
        ' for each placeholder written here. The year condition is always written, the other
        ' filters only for arguments above zero, so a zero or negative argument means any value
        ' for that column.
        Dim strSQL As String
        ' A String compared with Nothing in Visual Basic treats Nothing as an empty string, so
        ' both Nothing and "" take the default select list.
        If parSelectTxt <> Nothing Then
            ' The caller's text is used as given and is followed directly by '  From', so it must
            ' contain the Select keyword and the column list.
            strSQL = parSelectTxt
        Else
            '預設傳回欄位
            strSQL = " Select * "
        End If

        ' 'Where 1=1' gives every later condition, including the caller's parWhereTxt, a fixed
        ' place to begin with ' And'.
        strSQL += "  From  ActPayVisa" & vbCrLf & _
                  "      Where 1=1 And acmYear = " & " @paracmYear " & vbCrLf
        ' Example: paracmNo = 5 with every other optional key at 0 gives the year condition, then
        ' ' And acmNo =  @paracmNo', then '  Order By    1  '. Each condition carries its own
        ' leading space, so the pieces never run together.
        If paracmNo > 0 Then
            strSQL += " And acmNo = " & " @paracmNo"
        End If
        If paracpPayYear > 0 Then
            strSQL += " And acpPayYear = " & " @paracpPayYear"
        End If
        If paracpPayNo > 0 Then
            strSQL += " And acpPayNo = " & " @paracpPayNo"
        End If
        ' acpPayNoPrv is not one of the ten key columns used by the write statements, yet it is
        ' filtered here under the same above-zero rule.
        If paracpPayNoPrv > 0 Then
            strSQL += " And acpPayNoprv = " & " @paracpPayNoPrv"
        End If
        If paracvNo > 0 Then
            strSQL += " And acvNo = " & " @paracvNo"
        End If
        ' The write methods store 0 in acmNo1, acvNo1, acmNo2 and acvNo2 when they are unset, but
        ' a 0 argument adds no filter here, so rows holding 0 in these columns cannot be picked
        ' out through these arguments; parWhereTxt can express that test.
        If paracmNo1 > 0 Then
            strSQL += " And acmNo1 = " & " @paracmNo1"
        End If
        If paracvNo1 > 0 Then
            strSQL += " And acvNo1 = " & " @paracvNo1"
        End If
        If paracmNo2 > 0 Then
            strSQL += " And acmNo2 = " & " @paracmNo2"
        End If
        If paracvNo2 > 0 Then
            strSQL += " And acvNo2 = " & " @paracvNo2"
        End If
        If paracvSubNo > 0 Then
            strSQL += " And acvSubNo = " & " @paracvSubNo"
        End If

        ' Appended with nothing in between, so the text must start with its own space and
        ' connector, for example ' And acvMoney > 0'. It enters the statement verbatim, after the
        ' key filters and before the sort.
        If parWhereTxt <> Nothing Then
            strSQL += parWhereTxt
        End If
        ' Order By is always written, so parOrderTxt holds only the sort list and must not repeat
        ' the keywords.
        strSQL += "  Order By  "
        If parOrderTxt <> Nothing Then
            strSQL += parOrderTxt
        Else
            ' Without parOrderTxt the rows are sorted by ordinal 1, the first column of the select
            ' list.
            strSQL += "  1  "
        End If
        ' The result still has placeholders; it is only runnable with the parameter set that
        ' GetSelectData builds from the same arguments.
        Return strSQL
    End Function

#Region " Insert Update Delete InsertOrUpdate Function"
    ''' <summary>
    ''' 更新 預付款-支用(實付金) 資料資料內容
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, _
                    Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0, Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                    Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing, Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvVisaMoney As Double = 0, Optional ByVal parAcvMoney As Double = 0, _
                    Optional ByVal parAcvDateMemo As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvFinalKind As String = Nothing, Optional ByVal parAcvFinalDate As String = Nothing, Optional ByVal parAcvAdjustMoney As Double = 0, _
                    Optional ByVal parAcvTranID As String = Nothing, Optional ByVal parAcvTranBNo As String = Nothing, Optional ByVal parAcvTranDTime As String = Nothing, Optional ByVal parAcvTranUser As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing, _
                    Optional ByVal parAcvPassMoney As Double = 0, Optional ByVal parAcvPassAdjustMoney As Double = 0, Optional ByVal parInspect As String = Nothing, Optional ByVal parFK_VisaNo As Integer = 0, Optional ByVal parFK_DetailNo As Integer = 0, _
                    Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parAcvAccPayFlag As String = Nothing, Optional ByVal parAcvAccPayDate As String = Nothing, Optional ByVal parAcvPlanCateCode As String = Nothing, Optional ByVal parAcvCostKind As String = Nothing, _
                    Optional ByVal parAcpPayNoPrv As Integer = 0, Optional ByVal parOldAcmYear As Integer = 0, Optional ByVal parOldAcmNo As Integer = 0, Optional ByVal parOldAcpPayYear As Integer = 0, Optional ByVal parOldAcpPayNo As Integer = 0, _
                    Optional ByVal parOldAcvNo As Integer = 0, Optional ByVal parOldAcmNo1 As Integer = 0, Optional ByVal parOldAcvNo1 As Integer = 0, Optional ByVal parOldAcmNo2 As Integer = 0, Optional ByVal parOldAcvNo2 As Integer = 0, _
                    Optional ByVal parOldAcvSubNo As Integer = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Old-key arguments choose the row and new values overwrite it. Example: to move a row
        ' from acvSubNo 1 to 2, pass parAcvSubNo = 2 and parOldAcvSubNo = 1; the statement sets
        ' acvSubNo = 2 where acvSubNo = 1. When an old-key argument is left at 0, the new value is
        ' used in the WHERE clause too, so that key part stays unchanged.
        Dim myPars As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection

        Dim myPra As SqlClient.SqlParameter

        ' Each @parOld... value falls back in order: the old argument if above zero, else the new
        ' argument if above zero, else NULL. Example: parOldAcmYear = 0, parAcmYear = 7 gives 7;
        ' both 0 gives NULL, and acmYear = NULL matches no row, so nothing is updated.
        myPra = New SqlClient.SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null))
        myPars.Add(myPra)

        ' A new key part of zero or less is sent as NULL; acmNo1, acvNo1, acmNo2 and acvNo2 as 0.
        myPra = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcmNo", SqlDbType.Int, 0)
        ' acmNo is bound as Int while the other key parts are SmallInt; an Integer above 32767
        ' passed for a SmallInt part does not fit that type and the command fails when it runs.
        myPra.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        myPra.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcvNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcvNo > 0, parOldAcvNo, IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcmNo1", SqlDbType.SmallInt, 0)
        ' These four parts fall back to 0 rather than NULL. A row stored with 0 here, as
        ' InsertData writes when the part is unset, is still found by the equality test in
        ' GetEditSql, which a NULL would never satisfy.
        myPra.Value = IIf(parOldAcmNo1 > 0, parOldAcmNo1, IIf(parAcmNo1 > 0, parAcmNo1, 0))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmNo1 > 0, parAcmNo1, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcvNo1", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcvNo1 > 0, parOldAcvNo1, IIf(parAcvNo1 > 0, parAcvNo1, 0))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo1 > 0, parAcvNo1, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcmNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcmNo2 > 0, parOldAcmNo2, IIf(parAcmNo2 > 0, parAcmNo2, 0))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmNo2 > 0, parAcmNo2, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcvNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parOldAcvNo2 > 0, parOldAcvNo2, IIf(parAcvNo2 > 0, parAcvNo2, 0))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo2 > 0, parAcvNo2, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parOldAcvSubNo", SqlDbType.SmallInt, 0)
        ' acvSubNo returns to the NULL fallback of the other key parts, so an unset sub-number
        ' with no old value updates nothing.
        myPra.Value = IIf(parOldAcvSubNo > 0, parOldAcvSubNo, IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null))
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0)
        ' Non-key integers follow the same rule as the key: zero or negative is written as NULL.
        myPra.Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPlanCode", SqlDbType.VarChar, 0)
        ' A string argument that is Nothing or "" writes NULL; any other text, spaces included, is
        ' written as given. Size 0 lets the parameter take its length from the value.
        myPra.Value = IIf(parAcvPlanCode <> Nothing, parAcvPlanCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvOutlayYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvOutlayYear > 0, parAcvOutlayYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvOutlayCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvOutlayCode <> Nothing, parAcvOutlayCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvBgtSourceCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvBgtSourceCode <> Nothing, parAcvBgtSourceCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAccKind", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvAccKind <> Nothing, parAcvAccKind, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvBizCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvBizCode <> Nothing, parAcvBizCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPrePayFlag", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvPrePayFlag <> Nothing, parAcvPrePayFlag, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvVisaMoney", SqlDbType.Money, 0)
        ' Amounts are written only when above zero; 0 and negative amounts become NULL. Example:
        ' parAcvMoney = -50 stores NULL, 1200.5 stores 1200.5.
        myPra.Value = IIf(parAcvVisaMoney > 0, parAcvVisaMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvMoney", SqlDbType.Money, 0)
        myPra.Value = IIf(parAcvMoney > 0, parAcvMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvDateMemo", SqlDbType.NVarChar, 0)
        myPra.Value = IIf(parAcvDateMemo <> Nothing, parAcvDateMemo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvMemo", SqlDbType.NVarChar, 0)
        myPra.Value = IIf(parAcvMemo <> Nothing, parAcvMemo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvFinalKind", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvFinalKind <> Nothing, parAcvFinalKind, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvFinalDate", SqlDbType.DateTime, 0)
        ' Dates arrive as strings on a DateTime parameter; the text must convert to a date when
        ' the command runs, or the call raises an exception. Nothing or "" writes NULL.
        myPra.Value = IIf(parAcvFinalDate <> Nothing, parAcvFinalDate, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAdjustMoney", SqlDbType.Money, 0)
        ' This amount is tested with <> 0 rather than > 0, so negative adjustments are kept.
        ' Example: -50 is stored as -50, while 0 becomes NULL.
        myPra.Value = IIf(parAcvAdjustMoney <> 0, parAcvAdjustMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranID", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvTranID <> Nothing, parAcvTranID, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranBNo", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvTranBNo <> Nothing, parAcvTranBNo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranDTime", SqlDbType.DateTime, 0)
        myPra.Value = IIf(parAcvTranDTime <> Nothing, parAcvTranDTime, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranUser", SqlDbType.NVarChar, 0)
        myPra.Value = IIf(parAcvTranUser <> Nothing, parAcvTranUser, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvExchNo", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvExchNo <> Nothing, parAcvExchNo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPassMoney", SqlDbType.Money, 0)
        myPra.Value = IIf(parAcvPassMoney > 0, parAcvPassMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPassAdjustMoney", SqlDbType.Money, 0)
        ' acvPassAdjustMoney uses the > 0 test, so a negative value here becomes NULL, unlike
        ' acvAdjustMoney.
        myPra.Value = IIf(parAcvPassAdjustMoney > 0, parAcvPassAdjustMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parInspect", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parInspect <> Nothing, parInspect, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parFK_VisaNo", SqlDbType.Int, 0)
        ' Foreign-key numbers follow the integer rule: zero or negative stores NULL.
        myPra.Value = IIf(parFK_VisaNo > 0, parFK_VisaNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parFK_DetailNo", SqlDbType.Int, 0)
        myPra.Value = IIf(parFK_DetailNo > 0, parFK_DetailNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvBgtDepCode <> Nothing, parAcvBgtDepCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAccPayFlag", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvAccPayFlag <> Nothing, parAcvAccPayFlag, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAccPayDate", SqlDbType.DateTime, 0)
        myPra.Value = IIf(parAcvAccPayDate <> Nothing, parAcvAccPayDate, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPlanCateCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvPlanCateCode <> Nothing, parAcvPlanCateCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvCostKind", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvCostKind <> Nothing, parAcvCostKind, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        ' CheckConnection receives the parameters and the update text. Command, connection and
        ' transaction are passed ByRef, so whatever it leaves in them is what the following lines
        ' use. Its result decides who finishes the work: True means this method commits or rolls
        ' back and closes, False leaves that to the caller.
        Dim isOK As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myPars, GetEditSql)
        Try
            ' Runs the statement; the value returned by GetDBVal is not used.
            DBSQLTool.GetDBVal(parSqlCm)

            ' The commit happens only for a transaction this method owns, so a caller's
            ' transaction stays open for later calls.
            If isOK = True Then : parSqlTrans.Commit() : End If

            ' "Y" only reports that no exception was raised; failure never comes back as another
            ' string.
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back before the exception is raised again; with a
            ' caller's transaction, rollback is left to the caller.
            If isOK = True Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Runs on success and failure alike; only owned objects are released, so a caller's
            ' command and connection remain usable.
            If isOK = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 新增 預付款-支用(實付金) 資料資料內容
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, _
                    Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcvPlanCode As String = Nothing, Optional ByVal parAcvOutlayYear As Integer = 0, Optional ByVal parAcvOutlayCode As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                    Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing, Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcvVisaMoney As Double = 0, Optional ByVal parAcvMoney As Double = 0, _
                    Optional ByVal parAcvDateMemo As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvFinalKind As String = Nothing, Optional ByVal parAcvFinalDate As String = Nothing, Optional ByVal parAcvAdjustMoney As Double = 0, _
                    Optional ByVal parAcvTranID As String = Nothing, Optional ByVal parAcvTranBNo As String = Nothing, Optional ByVal parAcvTranDTime As String = Nothing, Optional ByVal parAcvTranUser As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing, _
                    Optional ByVal parAcvPassMoney As Double = 0, Optional ByVal parAcvPassAdjustMoney As Double = 0, Optional ByVal parInspect As String = Nothing, Optional ByVal parFK_VisaNo As Integer = 0, Optional ByVal parFK_DetailNo As Integer = 0, _
                    Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parAcvAccPayFlag As String = Nothing, Optional ByVal parAcvAccPayDate As String = Nothing, Optional ByVal parAcvPlanCateCode As String = Nothing, Optional ByVal parAcvCostKind As String = Nothing, _
                    Optional ByVal parAcpPayNoPrv As Integer = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Inserts one row and returns "Y", raising an exception on failure. Parameters bind by
        ' name, so their order here need not match the column order. Key parts of zero are sent as
        ' NULL (acmNo1, acvNo1, acmNo2 and acvNo2 as 0), the same as in UpdateData.
        Dim myPars As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection

        Dim myPra As SqlClient.SqlParameter

        ' Value rules match UpdateData: key parts and other integers at zero become NULL, empty
        ' strings and dates become NULL, and amounts not above zero become NULL. If the table
        ' refuses NULL in a column, the database rejects the row and the exception reaches the
        ' caller.
        myPra = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        myPra.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        ' Written as 0, not NULL, when unset. DeleteData and UpdateData also send 0 for these
        ' parts, so their equality tests still find the row.
        myPra.Value = IIf(parAcmNo1 > 0, parAcmNo1, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo1 > 0, parAcvNo1, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmNo2 > 0, parAcmNo2, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo2 > 0, parAcvNo2, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0)
        myPra.Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPlanCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvPlanCode <> Nothing, parAcvPlanCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvOutlayYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvOutlayYear > 0, parAcvOutlayYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvOutlayCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvOutlayCode <> Nothing, parAcvOutlayCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvBgtSourceCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvBgtSourceCode <> Nothing, parAcvBgtSourceCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAccKind", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvAccKind <> Nothing, parAcvAccKind, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvBizCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvBizCode <> Nothing, parAcvBizCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPrePayFlag", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvPrePayFlag <> Nothing, parAcvPrePayFlag, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvVisaMoney", SqlDbType.Money, 0)
        myPra.Value = IIf(parAcvVisaMoney > 0, parAcvVisaMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvMoney", SqlDbType.Money, 0)
        myPra.Value = IIf(parAcvMoney > 0, parAcvMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvDateMemo", SqlDbType.NVarChar, 0)
        myPra.Value = IIf(parAcvDateMemo <> Nothing, parAcvDateMemo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvMemo", SqlDbType.NVarChar, 0)
        myPra.Value = IIf(parAcvMemo <> Nothing, parAcvMemo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvFinalKind", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvFinalKind <> Nothing, parAcvFinalKind, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvFinalDate", SqlDbType.DateTime, 0)
        myPra.Value = IIf(parAcvFinalDate <> Nothing, parAcvFinalDate, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAdjustMoney", SqlDbType.Money, 0)
        ' The adjustment amount keeps negative values through its <> 0 test, unlike the other
        ' amounts.
        myPra.Value = IIf(parAcvAdjustMoney <> 0, parAcvAdjustMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranID", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvTranID <> Nothing, parAcvTranID, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranBNo", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvTranBNo <> Nothing, parAcvTranBNo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranDTime", SqlDbType.DateTime, 0)
        myPra.Value = IIf(parAcvTranDTime <> Nothing, parAcvTranDTime, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvTranUser", SqlDbType.NVarChar, 0)
        myPra.Value = IIf(parAcvTranUser <> Nothing, parAcvTranUser, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvExchNo", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvExchNo <> Nothing, parAcvExchNo, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPassMoney", SqlDbType.Money, 0)
        myPra.Value = IIf(parAcvPassMoney > 0, parAcvPassMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPassAdjustMoney", SqlDbType.Money, 0)
        myPra.Value = IIf(parAcvPassAdjustMoney > 0, parAcvPassAdjustMoney, SqlTypes.SqlMoney.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parInspect", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parInspect <> Nothing, parInspect, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parFK_VisaNo", SqlDbType.Int, 0)
        myPra.Value = IIf(parFK_VisaNo > 0, parFK_VisaNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parFK_DetailNo", SqlDbType.Int, 0)
        myPra.Value = IIf(parFK_DetailNo > 0, parFK_DetailNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvBgtDepCode <> Nothing, parAcvBgtDepCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAccPayFlag", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvAccPayFlag <> Nothing, parAcvAccPayFlag, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvAccPayDate", SqlDbType.DateTime, 0)
        myPra.Value = IIf(parAcvAccPayDate <> Nothing, parAcvAccPayDate, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvPlanCateCode", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvPlanCateCode <> Nothing, parAcvPlanCateCode, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvCostKind", SqlDbType.VarChar, 0)
        myPra.Value = IIf(parAcvCostKind <> Nothing, parAcvCostKind, DBNull.Value)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        ' Same ownership rule as UpdateData: a True result means this method commits or rolls back
        ' and disposes the command and connection it used.
        Dim isOK As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myPars, GetInsertSql)
        Try
            ' Runs the insert; any database error surfaces as an exception from this line and goes
            ' to the Catch block.
            DBSQLTool.GetDBVal(parSqlCm)

            If isOK = True Then : parSqlTrans.Commit() : End If

            ' "Y" is the only value returned; every failure is reported through the exception.
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is undone first, so a failed insert leaves no partial work
            ' behind in it.
            If isOK = True Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' A caller's objects are left untouched so they can carry further statements in the
            ' same transaction.
            If isOK = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 依傳入主鍵刪除資料
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' Deletes the row matching all ten key parts. A key part of zero is sent as NULL and
        ' matches nothing (acmNo1, acvNo1, acmNo2 and acvNo2 are sent as 0). In that case no row
        ' is deleted, and the method still returns "Y".
        Dim myPars As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection

        Dim myPra As SqlClient.SqlParameter

        ' Key parts are bound exactly as in InsertData, so a row written there is deleted by
        ' passing the same ten arguments.
        myPra = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        myPra.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo > 0, parAcvNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
        ' Sent as 0, not NULL, when unset, matching the 0 that InsertData stores for these parts.
        myPra.Value = IIf(parAcmNo1 > 0, parAcmNo1, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo1 > 0, parAcvNo1, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcmNo2 > 0, parAcmNo2, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvNo2 > 0, parAcvNo2, 0)
        myPars.Add(myPra)

        myPra = New SqlClient.SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
        myPra.Value = IIf(parAcvSubNo > 0, parAcvSubNo, SqlTypes.SqlInt16.Null)
        myPars.Add(myPra)

        ' Pairs the key parameters with the delete text; the ByRef objects hold the command that
        ' runs below.
        Dim isOK As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myPars, GetDeleteSql)
        Try
            DBSQLTool.GetDBVal(parSqlCm)

            ' Committed only when this method owns the transaction; a caller's transaction can
            ' still undo the delete.
            If isOK = True Then : parSqlTrans.Commit() : End If

            Return "Y"
        Catch ex As Exception
            If isOK = True Then
                ' The owned transaction is rolled back before the exception is raised again.
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Owned command and connection are released on every path; a caller's remain open.
            If isOK = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' 依傳入條件取得 預付款-支用(實付金) 資料內容
    ''' </summary>
    Public Shared Function GetSelectData(Optional parAcmYear As Integer = 0, Optional parAcmNo As Integer = 0, Optional parAcpPayYear As Integer = 0, Optional parAcpPayNo As Integer = 0, Optional parAcpPayNoPrv As Integer = 0, Optional parAcvNo As Integer = 0, Optional parAcmNo1 As Integer = 0, _
                                         Optional parAcvNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcvNo2 As Integer = 0, Optional parAcvSubNo As Integer = 0, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing, _
                                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        ' Returns the matching rows as a DataTable. parAcmYear defaults to 0 here, but
        ' GetSelectSql always references @paracmYear. The year parameter is therefore always
        ' supplied; a year of zero is sent as NULL and matches no row.
        Dim isOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        ' isOwnCn is taken before any helper can fill parSqlCn through ByRef, so it records
        ' whether the caller supplied a connection or transaction.
        Try
            Dim myPars As DBBaseTool.ParameterCollection = New DBBaseTool.ParameterCollection
            Dim myPra As SqlClient.SqlParameter

            ' Apart from the year, each parameter is added under the same "greater than zero" test
            ' that GetSelectSql uses for the matching condition. Changing one test without the other
            ' leaves a placeholder without a value, or a value without a placeholder.
            myPra = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
            myPra.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
            myPars.Add(myPra)
            ' Example: parAcmYear = 7, parAcvNo = 3, the rest 0: two parameters are added, and
            ' GetSelectSql writes exactly the two matching conditions.
            If parAcmNo > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0)
                myPra.Value = parAcmNo
                myPars.Add(myPra)
            End If
            If parAcpPayYear > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
                myPra.Value = parAcpPayYear
                myPars.Add(myPra)
            End If
            If parAcpPayNo > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
                myPra.Value = parAcpPayNo
                myPars.Add(myPra)
            End If
            ' acpPayNoPrv is not part of the row key but follows the same above-zero rule as the
            ' key filters.
            If parAcpPayNoPrv > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
                myPra.Value = parAcpPayNoPrv
                myPars.Add(myPra)
            End If
            If parAcvNo > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
                myPra.Value = parAcvNo
                myPars.Add(myPra)
            End If
            If parAcmNo1 > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
                myPra.Value = parAcmNo1
                myPars.Add(myPra)
            End If
            If parAcvNo1 > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
                myPra.Value = parAcvNo1
                myPars.Add(myPra)
            End If
            If parAcmNo2 > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
                myPra.Value = parAcmNo2
                myPars.Add(myPra)
            End If
            If parAcvNo2 > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
                myPra.Value = parAcvNo2
                myPars.Add(myPra)
            End If
            If parAcvSubNo > 0 Then
                myPra = New SqlClient.SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
                myPra.Value = parAcvSubNo
                myPars.Add(myPra)
            End If


            ' Receives the same arguments that decided which parameters were added above, keeping
            ' placeholders and values in step. parSelectTxt, parWhereTxt and parOrderTxt pass
            ' through untouched, and any placeholder they contain needs a parameter that this
            ' method does not add.
            Dim mySql As String = GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNoPrv, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' The command runs on the caller's command, connection and transaction when they are passed.
            Dim myCmd As SqlClient.SqlCommand = DBSQLTool.CreateSqlCommand(mySql, myPars, parSqlCm, parSqlCn, parTrans)
            ' The whole result is read into the DataTable before the Finally block runs and closes
            ' an owned connection.
            Return DBSQLTool.GetDBTable(myCmd)
        Catch ex As Exception
            ' Raised again to the caller; the Finally block still runs first, so an owned
            ' connection is closed on failure too.
            Throw ex
        Finally
            ' Only a connection the method made itself is closed; the caller's stays open.
            If isOwnCn Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

#End Region

End Class
