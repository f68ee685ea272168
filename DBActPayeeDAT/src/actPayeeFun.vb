' Keeps payee batch headers in actPayeeMain and their detail rows in actPayeeDtl up to date
' through shared static SQL helpers. Batch word numbers are drawn as the year's numeric maximum
' plus one. ChkAceWordNum redraws them until ChkExistAceWordNum stops reporting a clash, and can
' write each new number back. Detail rows can be copied into a working table named by the caller
' plus "Select", and GetMaxAcdNoInEditStatus reads that same table to find the next detail number.
' Other routines set approval, transfer, reject and department fields;
' UpdteActPayeeMainDataCntAndMoney rebuilds the header count and total from the detail rows, so it
' belongs after any reject-flag change. Most methods take an optional connection and transaction
' and pass them straight to the DB helpers.
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlTypes
Imports MyExtensionsTools
Imports DB.ActPayee.DAT.DataModule

Public Class actPayeeFun
    ''' <summary>
    ''' Returns the next batch word number for parAceYear as text. It does not check the number for
    ''' clashes; ChkAceWordNum calls it inside its loop for that.
    ''' </summary>
    Public Shared Function GetNewCsmBatchNo(ByVal parAceYear As Integer, Optional ByVal parWithYearFlag As Boolean = False _
                                           , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As String
        ' CAST to int makes the maximum numeric, so '010' outranks '9'; every aceWordNum of that
        ' year must therefore hold digits only, or the query fails.
        Dim strSQL As String = "SELECT MAX(CAST(aceWordNum As int)) From actPayeeMain A WHERE aceYear=" & parAceYear
        Dim strRetVal As String = GetDBVal(strSQL, Nothing, Conn, Transaction) & ""
        ' MAX over no rows yields NULL, which the & "" above turns into an empty string. The seed
        ' then makes the first number 001, or the year followed by 001 when the year flag is set.
        If strRetVal = "" Then
            If parWithYearFlag Then
                strRetVal = parAceYear & "000"
            Else
                strRetVal = "000"
            End If
        End If
        If parWithYearFlag Then
            ' With the year flag the result has at least six digits: seed 113000 gives 113001, and
            ' a stored maximum of 113005 gives 113006.
            Return Format(Val(strRetVal) + 1, "0#####")
        Else
            ' Without the flag the pattern only sets a minimum width of three: maximum 17 gives
            ' 018, and maximum 999 gives 1000.
            Return Format(Val(strRetVal) + 1, "00#")
        End If

    End Function

    ''' <summary>
    ''' Replaces parAceWordNum while ChkExistAceWordNum reports a clash; the argument is ByRef, so
    ''' the caller sees the final number. Returns the number of replacements converted to the String
    ''' return type, "0" when the original number was free.
    ''' </summary>
    Public Shared Function ChkAceWordNum(ByRef parAceWordNum As String, ByVal parAceYear As Integer _
                                         , Optional ByVal parAceNo As Integer = 0, Optional ByVal AutoSaveFlag As Boolean = True _
                                         , Optional ByVal parWithYearFlag As Boolean = False, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As String
        Dim busCnt As Integer = 0
        Dim oldAceWordNum As String

        ' The loop ends only when the check returns Nothing. An empty or Nothing number gets ""
        ' back, which is not Nothing, so it is always replaced by a drawn one.
        Do While Not ChkExistAceWordNum(parAceWordNum, parAceNo, parAceYear, parCn, parTrans) Is Nothing
            busCnt = busCnt + 1
            ' Caps the attempts at 100, so a number that keeps clashing raises an error instead of
            ' looping forever.
            If busCnt > 100 Then
                Throw New Exception("無法自動編立" & parAceYear & "年度(" & parAceNo & ")差旅批號!!(" & parAceWordNum & ")")
            End If
            oldAceWordNum = parAceWordNum
            parAceWordNum = GetNewCsmBatchNo(parAceYear, parWithYearFlag, parCn, parTrans)
            ' With AutoSaveFlag the drawn number is stored on the record at once, which raises the
            ' year's maximum so the next draw moves on. Without it, repeated draws return the same
            ' value unless other rows change.
            If AutoSaveFlag Then
                GetDBVal("UPDATE actPayeeMain SET aceWordNum='" & parAceWordNum & "' WHERE aceYear=" & parAceYear & " AND aceNo=" & parAceNo, Nothing, parCn, parTrans)
            End If
        Loop
        Return busCnt
    End Function

#Region "==== 取得關鍵值(不重覆) ===="
    '取得關鍵值(不重覆)        
    ''' <summary>
    ''' 取得關鍵值(不重覆)
    ''' </summary>
    ''' <param name="parAceWordNum"></param>
    ''' <param name="Not_AceNo"></param>
    ''' <param name="parAceYear"></param>
    ''' <param name="parCn"></param>
    ''' <param name="parTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ChkExistAceWordNum(ByVal parAceWordNum As String, Optional ByVal Not_AceNo As Integer = 0 _
                             , Optional ByVal parAceYear As Integer = 0, Optional ByRef parCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As Object
        ' VB compares an empty string as equal to Nothing, so both return an empty string, which
        ' ChkAceWordNum reads as a clash.
        If parAceWordNum = Nothing Then Return ""
        ' A year of zero or less is replaced by the value from GetWorkCYear before it is used in
        ' the lookup and in the clause below.
        If parAceYear <= 0 Then parAceYear = ToolsFun.WebDateFun.GetWorkCYear(parAceYear, 0)
        Dim Not_CoditionSql, Not_CodKeySql As String
        Not_CoditionSql = ""
        Not_CodKeySql = ""
        ' The clause selecting the word number currently held by record Not_AceNo is built only
        ' for a positive Not_AceNo. It is handed to ChkExistNo together with the aceNo key column
        ' and value.
        If Not_AceNo > 0 Then Not_CodKeySql = " aceWordNum IN (SELECT aceWordNum FROM actPayeeMain WHERE aceYear=" & parAceYear & " AND aceNo=" & Not_AceNo & ")"
        ' The result of ChkExistNo is returned unchanged; callers treat Nothing as meaning the
        ' number is free.
        Return ToolsFun.MsDbFun.ChkExistNo("actPayeeMain", "aceWordNum", parAceWordNum, "aceYear", parAceYear, Not_CoditionSql, "aceNo", Not_AceNo, Not_CodKeySql, parCn, parTrans)
    End Function

#End Region


    ''' <summary>
    ''' 更新.批核作業
    ''' </summary>
    ''' <param name="parAceYear">年度</param>
    ''' <param name="parAceNo">系統號</param>
    ''' <param name="parAcePassFlag">批核旗標(0:無作用,1:已批核,9:作廢)</param>
    ''' <param name="parAcePassDate">批核日期</param>
    ''' <param name="parAcePassUser">批核員工</param>
    ''' <param name="parAcePassDTime">批核完整日時GetToDateTimeString</param>
    ''' <param name="parAcePassMemo">作廢原因</param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateActPayeeMainAcePassFlag(ByVal parAceYear As Integer _
                                                  , ByVal parAceNo As Integer _
                                                  , ByVal parAcePassFlag As String _
                                                  , ByVal parAcePassDate As String _
                                                  , ByVal parAcePassUser As String _
                                                  , ByVal parAcePassDTime As String _
                                                  , ByVal parAcePassMemo As String _
                                                  , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                  , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSQL As String = ""
        ' All five approval columns are overwritten together for the one record keyed by year and
        ' system number. A caller changing only the flag must still pass the current date, user,
        ' time and memo.
        strSQL = " Update actPayeeMain Set 
         acePassDate  =@parAcePassDate  
       , acePassDTime =@parAcePassDTime 
       , acePassFlag  =@parAcePassFlag  
       , acePassMemo  =@parAcePassMemo	
       , acePassUser  =@parAcePassUser	
   Where aceYear=@parAceYear And aceNo=@parAceNo 
"
        ' Each placeholder in the statement above needs a matching parameter; these seven cover
        ' all of them.
        Dim parCollection As New ParameterCollection
        parCollection.Add(actPayeeMain.TableDBParameter.aceYear(parAceYear))
        parCollection.Add(actPayeeMain.TableDBParameter.aceNo(parAceNo))
        parCollection.Add(actPayeeMain.TableDBParameter.acePassFlag(parAcePassFlag))
        parCollection.Add(actPayeeMain.TableDBParameter.acePassDate(parAcePassDate))
        parCollection.Add(actPayeeMain.TableDBParameter.acePassUser(parAcePassUser))
        parCollection.Add(actPayeeMain.TableDBParameter.acePassDTime(parAcePassDTime))
        parCollection.Add(actPayeeMain.TableDBParameter.acePassMemo(parAcePassMemo))
        Try
            Dim intCnt As Integer = GetDBExec(strSQL, parCollection, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 先取目前最大序號+1
    ''' </summary>
    ''' <param name="parDT">
    ''' 主檔先儲存後[zzzzTempActPayeeDtl],
    ''' 明細檔[zzzzTempActPayeeDtl]
    ''' </param>
    ''' <param name="parTableName">如未指定則以ActPayeeDtl處理</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNewMaxAcdNoInEditStatus(ByRef parDT As DataTable, ByVal parTableName As String) As Integer
        ' Example: a highest acdNo of 5 in parDT and 7 in the working table gives 8; with no rows
        ' anywhere the first number is 1.
        Dim newAcdNo As Integer = GetMaxAcdNoInEditStatus(parDT, parTableName)
        Return newAcdNo + 1
    End Function

    ''' <summary>
    ''' 取目前資料表最大之序號
    ''' </summary>
    ''' <param name="parDT">
    ''' 主檔先儲存後[zzzzTempActPayeeDtl],
    ''' 明細檔[zzzzTempActPayeeDtl]
    ''' </param>
    ''' <param name="parTableName">如未指定則以ActPayeeDtl處理</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaxAcdNoInEditStatus(ByRef parDT As DataTable, ByVal parTableName As String) As Integer
        ' An empty or Nothing name falls back to ZTempActPayeeDtl, so the queried table becomes
        ' ZTempActPayeeDtlSelect, the same suffix SaveActPayeeDtlToTempTable writes to.
        If parTableName & "" = "" Then parTableName = "ZTempActPayeeDtl"
        Dim parTempActPayeeDtlName As String = parTableName & "Select"
        Dim parActPayeeDtlName As String = parTableName & "Select"
        Dim MaxNo, MaxNoInTables, MaxNoInDT As Integer
        MaxNo = 0 : MaxNoInDT = 0
        If parDT.Rows.Count > 0 Then
            ' Sorting the default view descending puts the highest acdNo first. The sort stays on
            ' parDT's DefaultView afterwards, so anything bound to that view sees the new order.
            parDT.DefaultView.Sort = " acdNo Desc "
            ' Val of the text form reads a DBNull acdNo as 0.
            MaxNoInDT = Val(parDT.DefaultView(0).Item("acdNo") & "")
        End If
        Dim strSQL As String = ""
        strSQL = " Select Max(acdNo) From 
   (
       Select acdNo From " & parTempActPayeeDtlName & "
   Union All 
       Select acdNo From " & parActPayeeDtlName & "
   ) Ds "
        MaxNoInTables = 0
        ' MAX over no rows returns NULL, which Val also turns into 0.
        MaxNoInTables = Val(GetDBVal(strSQL) & "")
        ' Taking the larger value covers both rows added to parDT but not yet saved and rows
        ' already in the table. For example, parDT rows 3, 9 and 4 with a table maximum of 12 give
        ' 12.
        MaxNo = Math.Max(MaxNoInDT, MaxNoInTables)
        Return MaxNo
    End Function

    ''' <summary>
    ''' 儲存.差旅及轉開支明細檔
    ''' </summary>
    ''' <param name="parTableName"></param>
    ''' <param name="parAceYear"></param>
    ''' <param name="parAceNo"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveActPayeeDtlToTempTable(ByVal parTableName As String, ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .Append(vbCrLf)
            ' The target is parTableName plus "Select", the table GetMaxAcdNoInEditStatus reads.
            ' The insert list and the select list must stay in the same column order, because
            ' values are matched by position.
            .Append(" Insert Into  " & parTableName & "Select (" & vbCrLf)
            .Append("       aceYear, aceNo, acdNo, acnDepositor, acnDepositorNo, acnBankName " & vbCrLf)
            .Append("       , acnBankCode, acnBranchCode, acnPayName, acnMoney, acnTransferMoney " & vbCrLf)
            .Append("       , acnPayFeeFlag, acnPayFeeMoney, acnPayTaxMoney, acnDepositorType " & vbCrLf)
            .Append("       , acnPayCode, acnPayMethod, acnPayID, acnPayKind, acnInvoiceNo, acnEMail " & vbCrLf)
            .Append("       , acnAddress, acnAreaCode, acnTel, acnDepCode, acnDepName, acnEmpCode" & vbCrLf)
            .Append("       , acnEmpName, acnMemo, acnDesc, acvPlanCode, acvOutlayCode " & vbCrLf)
            .Append("       , acvPlanCodePN, acvOutlayCodePN, acvOutlayYear, acnCateCode " & vbCrLf)
            .Append("       , mmsMailCode, acnSourKeys, acnSortNo, acnRejectFlag, acnRejectMemo " & vbCrLf)
            .Append("       , acnSubKind, acnInputSourFlag" & vbCrLf)
            .Append("   )" & vbCrLf)
            .Append(" SELECT  " & vbCrLf)
            .Append("       aceYear, aceNo, acdNo, acnDepositor, acnDepositorNo, acnBankName " & vbCrLf)
            .Append("       , acnBankCode, acnBranchCode, acnPayName, acnMoney, acnTransferMoney " & vbCrLf)
            .Append("       , acnPayFeeFlag, acnPayFeeMoney, acnPayTaxMoney, acnDepositorType " & vbCrLf)
            .Append("       , acnPayCode, acnPayMethod, acnPayID, acnPayKind, acnInvoiceNo, acnEMail " & vbCrLf)
            .Append("       , acnAddress, acnAreaCode, acnTel, acnDepCode, acnDepName, acnEmpCode" & vbCrLf)
            .Append("       , acnEmpName, acnMemo, acnDesc, acvPlanCode, acvOutlayCode " & vbCrLf)
            .Append("       , acvPlanCodePN, acvOutlayCodePN, acvOutlayYear, acnCateCode " & vbCrLf)
            .Append("       , mmsMailCode, acnSourKeys, acnSortNo, acnRejectFlag, acnRejectMemo " & vbCrLf)
            .Append("       , acnSubKind, acnInputSourFlag" & vbCrLf)
            .Append(" FROM actPayeeDtl" & vbCrLf)
            ' Every detail row of one header is copied with no delete beforehand, so running this
            ' twice for the same header inserts the rows again.
            .Append(" Where 1=1 " & vbCrLf)
            .Append("       And aceYear=@parAceYear " & vbCrLf)
            .Append("       And aceNo=@parAceNo " & vbCrLf)
            Dim parCollection As New ParameterCollection
            parCollection.Add(actPayeeDtl.TableDBParameter.aceYear(parAceYear))
            parCollection.Add(actPayeeDtl.TableDBParameter.aceNo(parAceNo))
            GetDBExec(.ToString, parCollection, parSqlCn, parSqlTrans)
        End With
    End Sub

    ''' <summary>
    ''' Completes department data on the detail rows of one header, filling a blank code or name
    ''' from the other.
    ''' </summary>
    Public Shared Sub UpdateActPayeeDtlDepartData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSQL As String
        ' Both CASE expressions read the row's values from before the update. So a row with a name
        ' but no code gets its code and keeps its name, and a row with both blank is left as is.
        ' TOP 1 picks one match when a name or code appears more than once, and a missing match
        ' yields NULL.
        strSQL = " UPDATE actPayeeDtl Set
       acnDepCode = (CASE WHEN ISNULL(acnDepCode, '') ='' AND ISNULL(acnDepName, '')<>'' THEN 
                               (SELECT TOP 1 dptCode FROM codDepartName WHERE codDepartName.dptName=acnDepName)
                           ELSE
                               acnDepCode 
                       END)
   , acnDepName =  (CASE WHEN ISNULL(acnDepName, '') ='' AND ISNULL(acnDepCode, '')<>'' THEN 
			                    (SELECT TOP 1 dptName FROM codDepartName WHERE codDepartName.dptCode=acnDepCode)
                          ELSE
                           acnDepName 
                       END)
      WHERE aceYear =@parAceYear
               And aceNo = @parAceNo
"
        Dim parCollection As New ParameterCollection
        parCollection.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        parCollection.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        GetDBExec(strSQL, parCollection, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' Rebuilds the header's row count and total from its detail rows; call it after reject flags
    ''' change so the header matches them.
    ''' </summary>
    Public Shared Sub UpdteActPayeeMainDataCntAndMoney(ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSQL As String
        ' Only detail rows whose reject flag is NULL or '0' are counted. For example, rows of 100
        ' and 200 plus a rejected 50 give count 2 and money 300. With no rows left, aceDataCnt
        ' becomes 0 while SUM leaves aceMoney NULL.
        strSQL = " Update actPayeeMain Set 
   aceDataCnt=(Select Count(*)      From actPayeeDtl PD Where PD.aceYear=actPayeeMain.aceYear And PD.aceNo=actPayeeMain.aceNo And IsNull(PD.acnRejectFlag, '0') ='0' )
   , aceMoney=(Select Sum(acnMoney) From actPayeeDtl PD Where PD.aceYear=actPayeeMain.aceYear And PD.aceNo=actPayeeMain.aceNo And IsNull(PD.acnRejectFlag, '0') ='0' )
 Where aceYear=@parAceYear And aceNo=@parAceNo
"
        Dim parCollection As New ParameterCollection
        parCollection.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        parCollection.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        GetDBExec(strSQL, parCollection, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' 更新.轉出納訊息拒絕付款旗標
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateActPayeeDtlAcnRejectFlag(ByRef parDT As DataTable _
                                                 , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                                 , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                                 , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSQL As String = ""


        Dim r As DataRow
        strSQL = ""
        ' One UPDATE runs per row, keyed by year, system number and detail number; only the two
        ' reject columns change.
        strSQL = " Update actPayeeDtl Set 
         acnRejectFlag =@parAcnRejectFlag  
       , acnRejectMemo =@parAcnRejectMemo  
   Where aceYear=@parAceYear And aceNo=@parAceNo And acdNo=@parAcdNo 
"
        Try
            ' Every row of parDT must carry aceYear, aceNo, acdNo, acnRejectFlag and
            ' acnRejectMemo, or Item throws; an empty table runs nothing. Statements run one by
            ' one, so a failure partway leaves earlier rows written unless the caller's
            ' transaction is rolled back.
            For Each r In parDT.Rows
                Dim parCollection As New ParameterCollection
                parCollection.Add(GetSqlParameter("@parAceYear", r.Item("aceYear"), SqlDbType.SmallInt))
                parCollection.Add(GetSqlParameter("@parAceNo", r.Item("aceNo"), SqlDbType.Int))
                parCollection.Add(GetSqlParameter("@parAcdNo", r.Item("acdNo"), SqlDbType.SmallInt))
                parCollection.Add(GetSqlParameter("@parAcnRejectFlag", r.Item("acnRejectFlag"), SqlDbType.VarChar))
                parCollection.Add(GetSqlParameter("@parAcnRejectMemo", r.Item("acnRejectMemo"), SqlDbType.VarChar))
                Dim intCnt As Integer = GetDBExec(strSQL, parCollection, parSqlCn, parSqlTrans)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub UpdateAceTransferData(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                                            , ByVal parAceTransferFlag As String, ByVal parAceTransferDate As String _
                        , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Only flag "1" keeps a date. The given date is reformatted with slashes by
        ' ToMyWesternDate, and today's date is used if that yields empty text. Any other flag
        ' clears the date.
        If parAceTransferFlag = "1" Then
            parAceTransferDate = parAceTransferDate.ToMyWesternDate(MyEnumTools.EnumDate.DateSplitSymbol.Slash)
            If parAceTransferDate = "" Then parAceTransferDate = Now.Date.ToString("yyyy/MM/dd")
        Else
            parAceTransferDate = ""
        End If
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .Append(vbCrLf)
            .Append(" UPDATE actPayeeMain Set " & vbCrLf)
            .Append("       aceTransferFlag =@parAceTransferFlag  " & vbCrLf)
            .Append("       , aceTransferDate =@parAceTransferDate " & vbCrLf)
            .Append("   Where 1=1 And actPayeeMain.aceYear=@parAceYear" & vbCrLf)
            .Append(" And actPayeeMain.aceNo=@parAceNo " & vbCrLf)
            Dim parCollection As New ParameterCollection
            parCollection.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
            parCollection.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
            parCollection.Add(GetSqlParameter("@parAceTransferFlag", parAceTransferFlag, SqlDbType.VarChar))
            ' A cleared date is sent as SqlDateTime.Null, so the column becomes NULL rather than
            ' an empty string.
            parCollection.Add(GetSqlParameter("@parAceTransferDate", IIf(parAceTransferDate <> "", parAceTransferDate, SqlDateTime.Null), SqlDbType.DateTime))
            GetDBExec(.ToString, parCollection, parSqlCn, parSqlTrans)
        End With
    End Sub

End Class
