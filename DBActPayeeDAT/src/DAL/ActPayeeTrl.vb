' Copies one cash-disbursement batch, identified by year and number, into the payee remittance
' tables. It does this through two INSERT ... SELECT statements that run entirely on the server.
' AutoSaveActPayeeMain writes the header row from cashMain2, and AutoSaveActPayeeDtl writes detail
' rows from cashDtl2. Both methods use the remittance year and number supplied by the caller. Each
' method builds its SQL and parameters, then asks CheckConnection whether it owns the transaction,
' and commits, rolls back and closes only in that case.
Imports System.Text
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyExtensionsTools
Namespace DAL
Public Class ActPayeeTrl
    ''' <summary>
    ''' 依傳票資料內容，自動匯入匯款資料
    ''' </summary>
    Public Shared Sub AutoSaveActPayeeMain(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                                          , ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                          , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' The remittance year and number are placed into the statement text as integer literals,
        ' while the cash batch is selected through parameters. A batch with no cashMain2 row
        ' inserts nothing and raises no error.
        Dim mySBSql As New StringBuilder
        With mySBSql
            .Append(" Insert Into actPayeeMain (" & vbCrLf)
            .Append("       aceYear, aceNo " & vbCrLf)
            .Append("       , aceWordNum, aceSDate, aceEDate  " & vbCrLf)
            .Append("       ,  aceDataCnt, aceMoney, aceMemo   " & vbCrLf)
            .Append("       , aceDataSourCode, aceKind " & vbCrLf)
            .Append("       , aceCreateUser , aceCreateDTime, aceModifyUser, aceModifyDTime" & vbCrLf)
            .Append("           )  " & vbCrLf)
            .Append("   SELECT " & vbCrLf)
            .Append("      " & parAceYear & " As aceYear" & vbCrLf)
            .Append("     , " & parAceNo & " As aceNo" & vbCrLf)
            .Append("     , csmBatchNo As aceWordNum" & vbCrLf)
            .Append("     , csmSDate AS aceSDate" & vbCrLf)
            .Append("     , csmEDate AS aceEDate" & vbCrLf)
            .Append("     , csmCnt AS aceDataCnt" & vbCrLf)
            .Append("     , csmMoney AS aceMoney" & vbCrLf)
            .Append("     , csmMemo AS aceMemo" & vbCrLf)
            ' Builds the source reference from the batch key, so csmYear 112 and csmNo 45 are
            ' stored as '112:45'.
            .Append("     , LTRIM(csmYear) +':'+ LTRIM(csmNo) AS aceDataSourCode" & vbCrLf)
            ' Each header gets kind '1' and a fixed creator and modifier label, stamped with the
            ' server's current time.
            .Append("     , '1' AS aceKind" & vbCrLf)
            .Append("     , '國內差旅自動存檔' As aceCreateUser" & vbCrLf)
            .Append("     , GETDATE() AS aceCreateDTime" & vbCrLf)
            .Append("     , '國內差旅自動存檔' As aceModifyUser" & vbCrLf)
            .Append("     , GETDATE() AS aceModifyDTime" & vbCrLf)

            .Append("   FROM cashMain2 " & vbCrLf)
            .Append("   Where csmYear=@parCsmYear And csmNo =@parCsmNo ")
        End With


        ' Both the cash batch key and the remittance key are added as parameters, but this
        ' statement reads only the cash batch pair.
        Dim myParam As New ParameterCollection
        myParam.Add(GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
        myParam.Add(GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
        myParam.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        myParam.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))

        'database:執行sql指令
        Dim IsInTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        ' When IsInTrans is true, this method commits on success, rolls back on failure and closes
        ' the connection. Otherwise those steps are left to the caller. The exception is rethrown
        ' either way.
        Try
            ''儲存匯款主檔
            GetDBExec(mySBSql.ToString, myParam, parSqlCn, parSqlTrans)
            If IsInTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If IsInTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If IsInTrans Then
                CloseCn(parSqlCn, parSqlTrans)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' 依傳票資料內容，自動匯入匯款明細資料
    ''' </summary>
    Public Shared Sub AutoSaveActPayeeDtl(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                                          , ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                          , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' Inserts one detail row for each pairing of a cashDtl2 line in the batch with a matching
        ' actPayVisa row, taking the remittance year and number from parameters.
        Dim mySBSql As New StringBuilder
        With mySBSql
            .Append(" Insert Into actPayeeDtl (" & vbCrLf)
            .Append("       aceYear, aceNo, acdNo " & vbCrLf)
            .Append("       , acnPayCode, acnBankCode, acnBranchCode  " & vbCrLf)
            .Append("       ,  acnDepositorNo, acnBankName, acnDepositor " & vbCrLf)
            .Append("       , acnPayID, acnMoney, acvOutlayYear, acvPlanCode  " & vbCrLf)
            .Append("       , acvOutlayCode , acnEmpName, acnEmpCode" & vbCrLf)
            .Append("       , acnDepCode, acnDepName, acnSourKeys, acnSubKind  " & vbCrLf)
            .Append("           )  " & vbCrLf)
            .Append("   SELECT " & vbCrLf)
            .Append("      @parAceYear As aceYear" & vbCrLf)
            .Append("     , @parAceNo As aceNo" & vbCrLf)
            .Append("     , csdNo As acdNo" & vbCrLf)
            .Append("   , payCode AS acnPayCode" & vbCrLf)
            .Append("   , paydBankNo AS acnBankCode" & vbCrLf)
            .Append("   , paydBankSubNo AS acnBranchCode" & vbCrLf)
            .Append("   , paydDepositorNo AS acnDepositorNo" & vbCrLf)
            .Append("   , paydBankName AS acnBankName" & vbCrLf)
            .Append("   , paydDepositor AS acnDepositor" & vbCrLf)
            .Append("   , paydDepOfID AS acnPayID" & vbCrLf)
            ' Amount and budget fields come from the visa row. Employee and bank fields come from
            ' outer joins and are NULL when no traveller or bank record matches.
            .Append("   , PV.acvMoney" & vbCrLf)
            .Append("   , PV.acvOutlayYear" & vbCrLf)
            .Append("   , PV.acvPlanCode" & vbCrLf)
            .Append("   , PV.acvOutlayCode" & vbCrLf)
            .Append("   , PT.acpTrlEmpName AS acnEmpName" & vbCrLf)
            .Append("   , PT.acpTrlEmpCode  AS acnEmpCode" & vbCrLf)
            ' When the traveller row has no department code, the department falls back to the work
            ' unit of the actMain voucher with the same year and with acmNoPrv when set, else
            ' acmNo. TOP 1 has no ORDER BY, so with several rows any one may be chosen.
            .Append("   , ISNULL(PT.acpTrlDepCode, (SELECT TOP 1 acmWorkUnitNo " & vbCrLf)
            .Append("               FROM actMain " & vbCrLf)
            .Append("               WHERE(actMain.acmYear = PV.acmYear And actMain.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo))" & vbCrLf)
            .Append("   							)" & vbCrLf)
            .Append("   		) AS acnDepCode" & vbCrLf)
            .Append("   , PT.acpTrlDepName" & vbCrLf)
            ' Every detail row keeps the cash line's source key and is tagged with subkind '11'.
            .Append("   , cd2.csmSourKeys AS acnSourKeys , '11' As acnSubKind " & vbCrLf)
            .Append("   FROM cashDtl2 cd2" & vbCrLf)
            ' The join rebuilds the cash line's source key from the visa row: twelve
            ' colon-separated parts, a literal ':0:0', then acmNoPrv. Under SQL Server's default
            ' setting, a NULL part makes the whole string NULL, so such visa rows never match.
            .Append("   	 JOIN actPayVisa PV ON cd2.csmSourKeys = LTRIM(PV.acmYear) +':' +LTRIM(PV.acmNo) +':'+LTRIM(PV.acvNo)  +':' +LTRIM(PV.acmNo1) +':'+LTRIM(PV.acvNo1)  +':' +LTRIM(PV.acmNo2) +':'+LTRIM(PV.acvNo2)" & vbCrLf)
            .Append("   												+':'+ LTRIM(PV.acpPayYear) +':' +LTRIM(PV.acpPayNo) +':'+LTRIM(PV.acvSubNo) +':0:0'  +':'+LTRIM(PV.acmNoPrv) " & vbCrLf)
            ' ISNULL on acmNo1 on both sides lets a NULL sub-number match another NULL or a zero.
            .Append("   LEFT JOIN actPayTrl PT ON  PT.acmYear=PV.acmYear AND PT.acmNo=PV.acmNo AND IsNull(PT.acmNo1,0) =IsNull(PV.acmNo1,0)" & vbCrLf)
            ' Bank account details are looked up by matching the traveller's employee code against
            ' payCode.
            .Append("   Left JOIN basPayBank PB ON PT.acpTrlEmpCode=PB.payCode" & vbCrLf)
            .Append("   Where csmYear=@parCsmYear And csmNo =@parCsmNo ")

        End With


        Dim myParam As New ParameterCollection
        myParam.Add(GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
        myParam.Add(GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
        myParam.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        myParam.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))

        'database:執行sql指令
        Dim IsInTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        ' Uses the same transaction handling as the header insert: commit, rollback and close
        ' happen only when IsInTrans is true.
        Try
            ''儲存匯款明細檔
            GetDBExec(mySBSql.ToString, myParam, parSqlCn, parSqlTrans)
            If IsInTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If IsInTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If IsInTrans Then
                CloseCn(parSqlCn, parSqlTrans)
            End If
        End Try
    End Sub

End Class
End Namespace
