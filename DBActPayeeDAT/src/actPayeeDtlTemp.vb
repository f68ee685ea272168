' Moves payee detail rows between two work tables that share a caller-given name prefix.
' SelectData copies rows whose acnInputSourFlag is '2' from the prefix+"UnSelect" table into the
' prefix+"Select" table and then deletes them from the source. RemoveData does the same in the
' opposite direction. Each method builds one two-statement batch in which the insert and the
' delete carry identical optional key filters. It binds only the parameters those filters
' reference and hands the batch to GetDBExec with the caller's connection and transaction, if any.
Imports MyDBTools
Imports MyDBTools.DBBaseTool 
Imports MyDBTools.DBSQLTool


Partial Public Class actPayeeDtlTemp


    Public Shared Sub SelectData(ByVal parTableName As String _
                               , Optional ByVal parAceYear As Int32 = Nothing _
                               , Optional ByVal parAceNo As Int32 = Nothing _
                               , Optional ByVal parAcdNo As Int32 = Nothing _
                               , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                               , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        '--------------------------------------------------------------------------------
        Dim myDBParams As DBBaseTool.ParameterCollection
        '--------------------------------------------------------------------------------
        Dim sbSql As New System.Text.StringBuilder
        With sbSql
            ' The target name is the prefix with "Select" appended directly, so prefix X gives
            ' XSelect. parTableName must therefore be the bare prefix, and it is written into the
            ' SQL text rather than bound as a parameter.
            .Append("   Insert Into " & parTableName & "Select (" & vbCrLf)
            ' The insert column list and the select list below match values by position. They must
            ' name the same columns in the same order, so a column added to one must be added to
            ' the other.
            .Append("            AutoDataNo, aceYear, aceNo, acdNo, acnDepositor, acnDepositorNo" & vbCrLf)
            .Append("           , acnBankName, acnBankCode, acnBranchCode, acnPayName, acnMoney " & vbCrLf)
            .Append("           , acnTransferMoney, acnPayFeeFlag, acnPayFeeMoney, acnPayTaxMoney" & vbCrLf)
            .Append("           , acnDepositorType, acnPayCode, acnPayMethod, acnPayID, acnPayKind  " & vbCrLf)
            .Append("           , acnInvoiceNo, acnEMail, acnAddress, acnAreaCode, acnTel, acnDepCode  " & vbCrLf)
            .Append("           , acnDepName, acnEmpCode, acnEmpName, acnMemo, acnDesc, acvPlanCode  " & vbCrLf)
            .Append("           , acvOutlayCode, acvPlanCodePN, acvOutlayCodePN, acvOutlayYear  " & vbCrLf)
            .Append("           , acnCateCode, mmsMailCode, acnSourKeys, acnSortNo, acnRejectFlag  " & vbCrLf)
            .Append("           , acnRejectMemo, acnSubKind, acnInputSourFlag" & vbCrLf)
            .Append("           ) " & vbCrLf)
            .Append("   SELECT " & vbCrLf)
            .Append("           AutoDataNo, aceYear, aceNo, acdNo, acnDepositor, acnDepositorNo" & vbCrLf)
            .Append("           , acnBankName, acnBankCode, acnBranchCode, acnPayName, acnMoney " & vbCrLf)
            .Append("           , acnTransferMoney, acnPayFeeFlag, acnPayFeeMoney, acnPayTaxMoney" & vbCrLf)
            .Append("           , acnDepositorType, acnPayCode, acnPayMethod, acnPayID, acnPayKind  " & vbCrLf)
            .Append("           , acnInvoiceNo, acnEMail, acnAddress, acnAreaCode, acnTel, acnDepCode  " & vbCrLf)
            .Append("           , acnDepName, acnEmpCode, acnEmpName, acnMemo, acnDesc, acvPlanCode  " & vbCrLf)
            .Append("           , acvOutlayCode, acvPlanCodePN, acvOutlayCodePN, acvOutlayYear  " & vbCrLf)
            .Append("           , acnCateCode, mmsMailCode, acnSourKeys, acnSortNo, acnRejectFlag  " & vbCrLf)
            .Append("           , acnRejectMemo, acnSubKind, acnInputSourFlag" & vbCrLf)
            .Append("  FROM " & parTableName & "UnSelect " & vbCrLf)
            ' 1=1 lets every following condition begin with And, whether or not any optional key
            ' filter is present.
            .Append("  Where 1=1 " & vbCrLf)
            ' Only rows marked '2' in acnInputSourFlag are moved; rows with any other flag stay in
            ' the source table.
            .Append("       And acnInputSourFlag='2' " & vbCrLf)
            If parAceYear > 0 Then .Append(" And aceYear=@parAceYear " & vbCrLf)
            If parAceNo > 0 Then .Append(" And aceNo=@parAceNo " & vbCrLf)
            If parAcdNo > 0 Then .Append(" And acdNo=@parAcdNo " & vbCrLf)
            ' The semicolon separates the two statements of the batch. The delete repeats the same
            ' flag and key conditions, so it removes the rows the insert has just copied.
            .Append("  ; " & vbCrLf)
            .Append("  Delete From " & parTableName & "UnSelect " & vbCrLf)
            .Append("  Where 1=1 " & vbCrLf)
            .Append("       And acnInputSourFlag='2' " & vbCrLf)
            If parAceYear > 0 Then .Append(" And aceYear=@parAceYear " & vbCrLf)
            If parAceNo > 0 Then .Append(" And aceNo=@parAceNo " & vbCrLf)
            If parAcdNo > 0 Then .Append(" And acdNo=@parAcdNo " & vbCrLf)
        End With


        ' Parameters are added under exactly the same >0 tests used for the SQL conditions. That
        ' way every placeholder in the text has a value and no unreferenced parameter is sent;
        ' changing one test without the other breaks the command.
        myDBParams = New DBBaseTool.ParameterCollection
        If parAceYear > 0 Then
            ' aceYear and acdNo are bound as SmallInt, aceNo as Int, matching the bindings used in
            ' RemoveData and the delete overloads.
            myDBParams.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        End If
        If parAceNo > 0 Then
            myDBParams.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        End If
        If parAcdNo > 0 Then
            myDBParams.Add(GetSqlParameter("@parAcdNo", parAcdNo, SqlDbType.SmallInt))
        End If

        ' When parSqlTrans is supplied, the insert and the delete run inside the caller's
        ' transaction and are committed or rolled back with it.
        GetDBExec(sbSql.ToString, myDBParams, parSqlCn, parSqlTrans)
    End Sub


    ''' <summary>
    ''' Mirror of SelectData with the same optional filters and flag-'2' restriction, but rows
    ''' travel from the Select table back into the UnSelect table.
    ''' </summary>
    Public Shared Sub RemoveData(ByVal parTableName As String _
                   , Optional ByVal parAceYear As Int32 = Nothing _
                   , Optional ByVal parAceNo As Int32 = Nothing _
                   , Optional ByVal parAcdNo As Int32 = Nothing _
                   , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                   , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        '--------------------------------------------------------------------------------
        Dim myDBParams As DBBaseTool.ParameterCollection
        '--------------------------------------------------------------------------------
        Dim sbSql As New System.Text.StringBuilder
        With sbSql
            ' The destination is now the UnSelect table. Because both methods use identical column
            ' lists, a row moved out by SelectData and back by RemoveData keeps all listed
            ' columns, AutoDataNo included.
            .Append("   Insert Into " & parTableName & "UnSelect (" & vbCrLf)
            .Append("            AutoDataNo, aceYear, aceNo, acdNo, acnDepositor, acnDepositorNo" & vbCrLf)
            .Append("           , acnBankName, acnBankCode, acnBranchCode, acnPayName, acnMoney " & vbCrLf)
            .Append("           , acnTransferMoney, acnPayFeeFlag, acnPayFeeMoney, acnPayTaxMoney" & vbCrLf)
            .Append("           , acnDepositorType, acnPayCode, acnPayMethod, acnPayID, acnPayKind  " & vbCrLf)
            .Append("           , acnInvoiceNo, acnEMail, acnAddress, acnAreaCode, acnTel, acnDepCode  " & vbCrLf)
            .Append("           , acnDepName, acnEmpCode, acnEmpName, acnMemo, acnDesc, acvPlanCode  " & vbCrLf)
            .Append("           , acvOutlayCode, acvPlanCodePN, acvOutlayCodePN, acvOutlayYear  " & vbCrLf)
            .Append("           , acnCateCode, mmsMailCode, acnSourKeys, acnSortNo, acnRejectFlag  " & vbCrLf)
            .Append("           , acnRejectMemo, acnSubKind, acnInputSourFlag " & vbCrLf)
            .Append("           ) " & vbCrLf)
            .Append("   SELECT " & vbCrLf)
            .Append("           AutoDataNo, aceYear, aceNo, acdNo, acnDepositor, acnDepositorNo" & vbCrLf)
            .Append("           , acnBankName, acnBankCode, acnBranchCode, acnPayName, acnMoney " & vbCrLf)
            .Append("           , acnTransferMoney, acnPayFeeFlag, acnPayFeeMoney, acnPayTaxMoney" & vbCrLf)
            .Append("           , acnDepositorType, acnPayCode, acnPayMethod, acnPayID, acnPayKind  " & vbCrLf)
            .Append("           , acnInvoiceNo, acnEMail, acnAddress, acnAreaCode, acnTel, acnDepCode  " & vbCrLf)
            .Append("           , acnDepName, acnEmpCode, acnEmpName, acnMemo, acnDesc, acvPlanCode  " & vbCrLf)
            .Append("           , acvOutlayCode, acvPlanCodePN, acvOutlayCodePN, acvOutlayYear  " & vbCrLf)
            .Append("           , acnCateCode, mmsMailCode, acnSourKeys, acnSortNo, acnRejectFlag  " & vbCrLf)
            .Append("           , acnRejectMemo, acnSubKind, acnInputSourFlag" & vbCrLf)
            .Append("  FROM " & parTableName & "Select " & vbCrLf)
            .Append("  Where 1=1 " & vbCrLf)
            .Append("       And acnInputSourFlag='2' " & vbCrLf)
            If parAceYear > 0 Then .Append(" And aceYear=@parAceYear " & vbCrLf)
            If parAceNo > 0 Then .Append(" And aceNo=@parAceNo " & vbCrLf)
            If parAcdNo > 0 Then .Append(" And acdNo=@parAcdNo " & vbCrLf)
            .Append("  ; " & vbCrLf)
            ' The delete targets the Select table with the same conditions as the insert above,
            ' completing the move.
            .Append("  Delete From " & parTableName & "Select " & vbCrLf)
            .Append("  Where 1=1 " & vbCrLf)
            .Append("       And acnInputSourFlag='2' " & vbCrLf)
            If parAceYear > 0 Then .Append(" And aceYear=@parAceYear " & vbCrLf)
            If parAceNo > 0 Then .Append(" And aceNo=@parAceNo " & vbCrLf)
            If parAcdNo > 0 Then .Append(" And acdNo=@parAcdNo " & vbCrLf)
        End With

        ' These conditions must stay in step with the placeholders appended to both statements
        ' above.
        myDBParams = New DBBaseTool.ParameterCollection
        If parAceYear > 0 Then
            myDBParams.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        End If
        If parAceNo > 0 Then
            myDBParams.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        End If
        If parAcdNo > 0 Then
            myDBParams.Add(GetSqlParameter("@parAcdNo", parAcdNo, SqlDbType.SmallInt))
        End If

        GetDBExec(sbSql.ToString, myDBParams, parSqlCn, parSqlTrans)
    End Sub

End Class
