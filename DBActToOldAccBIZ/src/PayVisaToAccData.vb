Imports System.Text
Imports MyDBTools.DBBaseTool
Imports MyDBTools
Imports ToolsFun

''' <summary>
''' Moves payment-visa lines from the budget tables (actPayVisa, actPayVisa1, actPay, actMain) into
''' the year's accounting tables, whose names carry a Y### prefix, and takes them out again. The two
''' send methods read lines through GetPayVisaDT or GetPayVisaDT_BELBERA, then reuse or reserve a
''' header number. They write a detail row, an exchange row and a relation row for each line and
''' stamp FK_VisaNo and FK_DetailNo back on actPayVisa. The two delete methods follow those same
''' links in reverse and clear the stamps last. Every public entry point takes an optional command,
''' connection and transaction from the caller.
''' </summary>
Public Class PayVisaToAccData


    ''' <summary>
    ''' This removes the accounting visa detail, exchange and abate rows linked to the matching
    ''' actPayVisa lines, drops the linked header once it is empty, and then clears FK_VisaNo
    ''' and FK_DetailNo. It throws before deleting anything if an exchange entry already abates
    ''' one of the lines, and returns "" on success.
    ''' </summary>
    Public Shared Function DeleteAccVisaData(ByVal parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcpPayYear As Integer = 0, Optional parAcpPayNo As Integer = 0, Optional parAcpPayNoPrv As Integer = 0, Optional ByVal parCsmNo As Integer = 0 _
                                            , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) _
                                            As String
        ' strExec is put in front of every SQL text this method sends, on both the caller's
        ' command and the separate accounting connection. The XACT_ABORT choice therefore applies
        ' to each batch, not only to the first one.
        Dim strExec As String = ""
        ' Only the value "1" turns on XACT_ABORT. SQL Server then rolls back the whole
        ' transaction on any runtime error in the batch and does not continue with the next
        ' statement.
        Dim strSetXactAbort As String = Configuration.ConfigurationManager.AppSettings("SentToAccByXACT") & ""
        ' Any other value leaves strExec empty, including a missing setting, which the & "" turns
        ' into text. Each batch then runs with the session's default XACT_ABORT state.
        If strSetXactAbort = "1" Then strExec = "SET XACT_ABORT ON ;"

        Dim strSQL As String
        Dim dtVisa As DataTable
        ' This stays 0 when none of the selected lines carries an FK_VisaNo. The final _VisaMain
        ' delete then looks for PK_VisaNo 0 and normally removes nothing.
        Dim intMaxVisaMainNo As Integer = 0

        ' This names accounting tables such as Y113_VisaDetail. On the budget side they resolve
        ' through the links that AccSysDB.CheckTMAccTable creates.
        Dim strAccYear As String
        ' The same text is appended to the guard query, the max lookup, all four deletes and the
        ' final update. They all refer to the alias PV for actPayVisa, so they address one and the
        ' same set of lines.
        Dim strSqlWhere As String

        ' This gates every Commit, Rollback and Dispose below. When it is False, the caller keeps
        ' full control of its command, connection and transaction.
        Dim blnChkConnect As Boolean = False


        ' With a cash batch number, only the cash batch selects the lines. parAcmYear serves
        ' as the cash year, and the payment arguments are ignored.
        If parCsmNo > 0 Then
            ' The Exists matches the full line key: apply, visa, both sub-levels, pay year, pay
            ' number and sub number. A line counts only when the batch holds that exact line. It
            ' compares CD1.acmNo with PV.acmNo itself and not with acmNoPrv.
            strSqlWhere = " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo &
                        "
                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
              ) 
"
        Else
            ' parAcmNoPrv is compared with acmNoPrv when that is set, and with acmNo
            ' otherwise.
            strSqlWhere = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & "
"

            ' A pay number of 0 or less adds no filter. For example, apply 12 with pay year 113
            ' and pay number 0 affects the lines of every payment in year 113 under that apply.
            If parAcpPayNo > 0 Then
                strSqlWhere = strSqlWhere & " And PV.acpPayNo = " & parAcpPayNo
            End If
            ' Because of IsNull(...,0), a positive parAcpPayNoPrv never matches a line whose
            ' acpPayNoPrv is null.
            If parAcpPayNoPrv > 0 Then
                strSqlWhere = strSqlWhere & " And IsNull(PV.acpPayNoPrv,0) = " & parAcpPayNoPrv
            End If
        End If

        ' The year prefix is the last three digits of the padded year. For example, 113 gives
        ' Y113 and 99 gives Y099.
        strAccYear = "Y" & Right("0" & parAcmYear, 3)

        ' When this returns True, this method owns the command, connection and transaction. It
        ' commits or rolls back and disposes them below; otherwise the caller keeps them.
        blnChkConnect = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        ' The join also requires the line's pay year to equal parAcmYear. With parAcmYear 113 and
        ' parAcpPayYear 112, strSqlWhere selects lines of 112 but this join rejects them, so the
        ' guard finds nothing. The deletes below use the same condition. The _AccMain join only
        ' supplies F_MakeCode for the message.
        strSQL = " SELECT TOP 1 PV.*, M.F_MakeCode 
       FROM actPayVisa PV   
               Join " & strAccYear & "_AccExch D ON D.F_AbatedVouKind=1 AND D.F_AbatedMainNo=PV.FK_VisaNo  
                               AND D.F_AbatedDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo)  
                               AND PV.acpPayYear=" & parAcmYear & "
               Join " & strAccYear & "_AccMain M ON D.PFK_MainNo=M.PK_MainNo AND D.F_VouKind=M.F_VouKind  
       Where 1=1 " & strSqlWhere
        ' The shared parSqlCm runs this query, so it takes part in parSqlTrans. The XACT_ABORT
        ' prefix and the query go to the server as one batch.
        parSqlCm.CommandText = strExec & vbCrLf & strSQL

        ' Only this first query is wrapped for error 208. It is the first statement here that
        ' touches the year's accounting tables, and it fails before anything has changed.
        Try
            dtVisa = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As SqlClient.SqlException
            ' The query is retried once after AccSysDB.CheckTMAccTable. A second SqlException
            ' propagates.
            If ex.Number = 208 Then  '208 is MS Object not found. / the self-defined error is set to 100000 (TM001)
                ' CheckTMAccTable is given the same year that built strAccYear. The links it
                ' creates therefore carry exactly the Y### names this query uses.
                AccSysDB.CheckTMAccTable(parAcmYear)
                ' The retry runs parSqlCm again with its text unchanged.
                dtVisa = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
            Else
                ' Any other SQL error number goes straight to the caller. At this point nothing
                ' has been deleted and actPayVisa is untouched.
                Throw ex
            End If
        End Try

        ' Only the first abating entry found is reported. The message gives its pay number, visa
        ' line and sub number, the voucher make code, the header and the apply, so the user can
        ' trace the blocking voucher.
        If dtVisa.Rows.Count > 0 Then
            Throw (New Exception("[傳送至會計系統訊息]本報支(" & dtVisa.Rows(0)("acpPayNo") & ")明細(" & dtVisa.Rows(0)("acvNo") & "-" & dtVisa.Rows(0)("acvSubNo") & ")科目已開立傳票(" & dtVisa.Rows(0)("F_MakeCode") & ")(" & dtVisa.Rows(0)("FK_VisaNo") & ")作業,無法變更(" & dtVisa.Rows(0)("acmYear") & "-" & dtVisa.Rows(0)("acmNo") & ")!!"))
        End If


        ' The maximum picks the highest header among the selected lines. When the lines sit on two
        ' headers, say 40 and 41, only 41 becomes a candidate for removal. Header 40 keeps its
        ' _VisaMain row even if its details are all gone.
        strSQL = " SELECT Max(FK_VisaNo) As FK_VisaNo  
       FROM actPayVisa PV   
       Where 1=1 " & strSqlWhere
        parSqlCm.CommandText = strExec & vbCrLf & strSQL
        ' This query reads only actPayVisa, so it needs no retry for missing accounting tables.
        dtVisa = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
        If dtVisa.Rows.Count > 0 Then
            ' An aggregate query returns one row even when nothing matches. A null maximum,
            ' meaning no line is linked yet, becomes 0 through Val.
            intMaxVisaMainNo = Val(dtVisa.Rows(0)("FK_VisaNo") & "")
        End If

        ' The four accounting deletes are chained into one text with semicolons, and that text
        ' runs as one batch on the accounting connection below.
        strSQL = ""
        ' The deletes rebuild the same detail key the inserts used: FK_DetailNo, or
        ' acvSubNo*100+acpPayNo when it is null. For example, sub 3 and pay 5 give 305. The
        ' key stays distinct per pair only while acpPayNo is under 100.
        strSQL = strSQL & " Delete " & strAccYear & "_VisaDetail From actPayVisa PV 
                   Join " & strAccYear & "_VisaDetail D ON D.PFK_VisaNo=PV.FK_VisaNo and D.F_VouKind<=2 
                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) 
                           AND PV.acpPayYear=" & parAcmYear & "
       Where 1=1 " & strSqlWhere
        strSQL = strSQL & ";"
        ' Exchange rows are matched on PFK_MainNo and PK_DetailNo, the keys that ChkAccExchNo
        ' writes. The F_Abated columns play no part here. F_VouKind<=2 leaves exchange rows of
        ' other voucher kinds alone.
        strSQL = strSQL & " Delete " & strAccYear & "_AccExch From actPayVisa PV 
                   Join  " & strAccYear & "_AccExch D ON D.PFK_MainNo=PV.FK_VisaNo and D.F_VouKind<=2  
                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND PV.acpPayYear=" & parAcmYear & "
       Where 1=1 " & strSqlWhere
        strSQL = strSQL & ";"
        ' Both the group key and the own key must equal the visa detail. This matches the
        ' self-referencing rows written in ChkAccExchNo.
        strSQL = strSQL & " Delete " & strAccYear & "_AbateRelation FROM actPayVisa PV  
                   Join " & strAccYear & "_AbateRelation D ON D.PFK_MainNo=PV.FK_VisaNo  
                           AND D.PFK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND D.PFK_VouKind=1 AND PV.acpPayYear=" & parAcmYear & "
                           AND D.PFK_GroupMainNo=PV.FK_VisaNo AND D.PFK_GroupDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) 
                           AND D.PFK_GroupVouKind=1 
       Where 1=1 " & strSqlWhere
        strSQL = strSQL & ";"
        ' Only the highest header linked to the lines is a candidate. It is dropped only when
        ' no _VisaDetail row still points at it, so this statement has to stay after the
        ' _VisaDetail delete in the same batch.
        strSQL = strSQL & " Delete " & strAccYear & "_VisaMain  
             From " & strAccYear & "_VisaMain D WHERE D.PK_VisaNo=" & intMaxVisaMainNo & "
                       AND D.PK_VisaNo NOT IN (SELECT PFK_VisaNo From " & strAccYear & "_VisaDetail) "

        ' The deletes go through a connection opened with the name AccSysDbCn, not through the
        ' caller's connection or parSqlCm.
        Dim cn As SqlClient.SqlConnection = MyDBTools.DBSQLTool.NewCn("AccSysDbCn")
        Try
            ' These deletes run on their own connection and do not use parSqlTrans. A later
            ' rollback of parSqlTrans leaves them in place.
            MyDBTools.DBSQLTool.GetDBExec(strExec & vbCrLf & strSQL, Nothing, cn)
        Catch ex As Exception
            ' The catch only passes the error on, and the Finally closes cn either way. A failure
            ' here leaves actPayVisa with its FK links, because the reset below has not run yet.
            Throw (ex)
        Finally
            MyDBTools.DBSQLTool.CloseCn(cn)
        End Try

        strSQL = ""
        strSQL = strSQL & ";"
        ' This runs after the deletes because every delete joins on FK_VisaNo. Clearing it
        ' first would make them match nothing.
        strSQL = strSQL & " Update actPayVisa Set FK_VisaNo=Null, FK_DetailNo=Null    
          From actPayVisa PV  Where 1=1 " & strSqlWhere

        Try
            parSqlCm.CommandText = strExec & vbCrLf & strSQL
            ' The FK reset runs on parSqlCm under parSqlTrans. It commits or rolls back together
            ' with the caller's other budget-side work.
            ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans)
            ' The caller's transaction is only committed, rolled back or closed here when this
            ' method opened it.
            If blnChkConnect = True Then
                parSqlTrans.Commit()
            End If
            ' The empty string is the only value this method returns. Every failure leaves through
            ' an exception.
            Return ""
        Catch ex As Exception
            If blnChkConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw (ex)
        Finally
            If blnChkConnect = True Then
                ' These are the caller's ByRef variables. They are disposed but not set to
                ' Nothing, so after the call the caller still holds references to closed objects.
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This follows the same steps as DeleteAccVisaData, but acpPayNo must match exactly, so a
    ''' 0 matches only pay number 0. There is no parAcpPayNoPrv filter, and deletes plus update
    ''' go out as one batch on parSqlCm under parSqlTrans.
    ''' </summary>
    Public Shared Function DeleteAccVisaData_BELBERA(ByVal parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcpPayYear As Integer = 0, Optional parAcpPayNo As Integer = 0 _
                                            , Optional ByVal parCsmNo As Integer = 0 _
                                            , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) _
                                            As String
        ' XACT_ABORT matters most here, because all deletes and the update share one batch. With
        ' it on, an error in any statement rolls back the whole of parSqlTrans.
        Dim strExec As String = ""
        Dim strSetXactAbort As String = Configuration.ConfigurationManager.AppSettings("SentToAccByXACT") & ""
        If strSetXactAbort = "1" Then strExec = "SET XACT_ABORT ON ;"

        Dim strSQL As String
        Dim dtVisa As DataTable
        Dim intMaxVisaMainNo As Integer = 0

        Dim strAccYear As String
        Dim strSqlWhere As String

        Dim blnChkConnect As Boolean = False


        ' Same cash batch filter as in DeleteAccVisaData. parAcmYear again serves as csmYear, and
        ' the payment arguments are ignored.
        If parCsmNo > 0 Then
            strSqlWhere = " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo &
                        "
                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
              ) 
"
        Else
            ' The payment number is always part of the filter here, with no above-zero test.
            strSqlWhere = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & "
"
        End If

        strAccYear = "Y" & Right("0" & parAcmYear, 3)

        ' The connection check has to come before the guard query, because that query is run
        ' through parSqlCm.
        blnChkConnect = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        ' Same abate guard as in DeleteAccVisaData, including the rule that the line's pay year
        ' must equal parAcmYear for any match.
        strSQL = " SELECT TOP 1 PV.*, M.F_MakeCode 
       FROM actPayVisa PV   
               Join " & strAccYear & "_AccExch D ON D.F_AbatedVouKind=1 AND D.F_AbatedMainNo=PV.FK_VisaNo  
                               AND D.F_AbatedDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo)  
                               AND PV.acpPayYear=" & parAcmYear & "
               Join " & strAccYear & "_AccMain M ON D.PFK_MainNo=M.PK_MainNo AND D.F_VouKind=M.F_VouKind  
       Where 1=1 " & strSqlWhere
        parSqlCm.CommandText = strExec & vbCrLf & strSQL

        Try
            dtVisa = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As SqlClient.SqlException
            If ex.Number = 208 Then  '208 is MS Object not found. / the self-defined error is set to 100000 (TM001)
                ' The retry serves the later statements too. Here the deletes run on parSqlCn, so
                ' the Y### names must resolve on the caller's database as well.
                AccSysDB.CheckTMAccTable(parAcmYear)
                dtVisa = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
            Else
                Throw ex
            End If
        End Try

        If dtVisa.Rows.Count > 0 Then
            ' Throwing here leaves everything untouched, both the accounting rows and actPayVisa.
            Throw (New Exception("[傳送至會計系統訊息]本報支(" & dtVisa.Rows(0)("acpPayNo") & ")明細(" & dtVisa.Rows(0)("acvNo") & "-" & dtVisa.Rows(0)("acvSubNo") & ")科目已開立傳票(" & dtVisa.Rows(0)("F_MakeCode") & ")(" & dtVisa.Rows(0)("FK_VisaNo") & ")作業,無法變更(" & dtVisa.Rows(0)("acmYear") & "-" & dtVisa.Rows(0)("acmNo") & ")!!"))
        End If

        strSQL = " SELECT Max(FK_VisaNo) As FK_VisaNo  
       FROM actPayVisa PV   
       Where 1=1 " & strSqlWhere
        parSqlCm.CommandText = strExec & vbCrLf & strSQL
        dtVisa = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
        If dtVisa.Rows.Count > 0 Then
            ' This feeds the _VisaMain delete below. It is 0 when no selected line has a header.
            intMaxVisaMainNo = Val(dtVisa.Rows(0)("FK_VisaNo") & "")
        End If

        ' Deletes and update are collected into one text here. They are not split across two
        ' connections as in DeleteAccVisaData.
        strSQL = ""
        strSQL = strSQL & " Delete " & strAccYear & "_VisaDetail From actPayVisa PV 
                   Join " & strAccYear & "_VisaDetail D ON D.PFK_VisaNo=PV.FK_VisaNo and D.F_VouKind<=2 
                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) 
                           AND PV.acpPayYear=" & parAcmYear & "
       Where 1=1 " & strSqlWhere
        strSQL = strSQL & ";"
        strSQL = strSQL & " Delete " & strAccYear & "_AccExch From actPayVisa PV 
                   Join  " & strAccYear & "_AccExch D ON D.PFK_MainNo=PV.FK_VisaNo and D.F_VouKind<=2  
                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND PV.acpPayYear=" & parAcmYear & "
       Where 1=1 " & strSqlWhere
        strSQL = strSQL & ";"
        strSQL = strSQL & " Delete " & strAccYear & "_AbateRelation FROM actPayVisa PV  
                   Join " & strAccYear & "_AbateRelation D ON D.PFK_MainNo=PV.FK_VisaNo  
                           AND D.PFK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND D.PFK_VouKind=1 AND PV.acpPayYear=" & parAcmYear & "
                           AND D.PFK_GroupMainNo=PV.FK_VisaNo AND D.PFK_GroupDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) 
                           AND D.PFK_GroupVouKind=1 
       Where 1=1 " & strSqlWhere
        strSQL = strSQL & ";"
        ' The NOT IN subquery reads _VisaDetail after the detail delete earlier in the same batch.
        ' A header that this call has just emptied therefore qualifies.
        strSQL = strSQL & " Delete " & strAccYear & "_VisaMain  
             From " & strAccYear & "_VisaMain D WHERE D.PK_VisaNo=" & intMaxVisaMainNo & "
                       AND D.PK_VisaNo NOT IN (SELECT PFK_VisaNo From " & strAccYear & "_VisaDetail) "
        ' Here the FK reset runs in the same batch after the deletes, so one rollback of
        ' parSqlTrans undoes both.
        strSQL = strSQL & ";"
        strSQL = strSQL & " Update actPayVisa Set FK_VisaNo=Null, FK_DetailNo=Null    
          From actPayVisa PV  Where 1=1 " & strSqlWhere

        Try
            parSqlCm.CommandText = strExec & vbCrLf & strSQL
            ' A single call runs the whole batch on parSqlCn. Every Y### table named in it must be
            ' reachable from the caller's database.
            ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans)
            If blnChkConnect = True Then
                parSqlTrans.Commit()
            End If
            Return ""
        Catch ex As Exception
            If blnChkConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw (ex)
        Finally
            If blnChkConnect = True Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' This sends the DataKind 1 rows of GetPayVisaDT to the year's accounting tables. It
    ''' reuses or creates one _VisaMain header, links each actPayVisa line to it, and writes one
    ''' _VisaDetail, _AccExch and _AbateRelation row per line.
    ''' </summary>
    Public Shared Sub ChkAccExchNo(ByVal parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcvNo As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parAcvNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcvNo2 As Integer = 0 _
                                        , Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0 _
                                        , Optional parAcvSubNo As Integer = 0, Optional parAcpPayNoPrv As Integer = 0 _
                                        , Optional ByVal parCsmNo As Integer = 0, Optional parAcpProdVisaKind As String = Nothing, Optional ByVal parSendBgtDepFlag As String = "1" _
                                        , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                        , Optional ByRef parNewVisaNo As Integer = 0)

        Dim strExec As String = ""
        Dim strSetXactAbort As String = Configuration.ConfigurationManager.AppSettings("SentToAccByXACT") & ""
        If strSetXactAbort = "1" Then strExec = "SET XACT_ABORT ON ;"

        Dim strSQL As String
        ' This holds the SELECT that gathers the header values. It is built only when a new header
        ' number is allocated.
        Dim strSQLVisaMain As String

        Dim strAccYear As String
        ' dtR holds every kind that GetPayVisaDT returns. dt is the DataKind 1 copy that the loop
        ' below walks and edits.
        Dim dtR, dt, dtVisaMain As DataTable
        Dim blnChkConnect As Boolean = False
        ' This filter is used only to look for a header already linked to the lines. The lines
        ' themselves come from GetPayVisaDT, which applies its own filter.
        Dim strSQLWhere_NoProdVisa As String


        strSQL = ""
        ' With a cash batch, the header lookup covers exactly the lines the batch lists, and
        ' parAcmYear serves as csmYear.
        If parCsmNo > 0 Then
            strSQLWhere_NoProdVisa = " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo &
                        "
                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
              ) 
"
            ' With a cash batch, lines whose payment has acpProdVisaKind '0' (null counts as
            ' '0') are left out.
            strSQLWhere_NoProdVisa = strSQLWhere_NoProdVisa & " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='0' )"
        Else
            ' Kind "0" selects the whole pay year, minus payments of kind '1'. Any other kind
            ' narrows to the single acpPayNo.
            If parAcpProdVisaKind & "" = "0" Then
                strSQLWhere_NoProdVisa = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & "
"
                ' The Not Exists checks each line's own payment. A payment whose kind is null
                ' counts as '0' and stays in.
                strSQLWhere_NoProdVisa = strSQLWhere_NoProdVisa & " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='1' )"
            Else
                ' For any other kind, including Nothing, the exact acpPayNo is required, because
                ' Nothing & "" is not "0". A pay number of 0 then matches only payment 0.
                strSQLWhere_NoProdVisa = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & "
"
            End If
        End If

        strAccYear = "Y" & Right("0" & parAcmYear, 3)

        ' This must run first, because GetPayVisaDT and the header lookups need parSqlCn, parSqlCm
        ' and parSqlTrans.
        blnChkConnect = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        ' The header counter, the header insert and the three accounting inserts for each line all
        ' run on this connection.
        Dim cnSys As SqlClient.SqlConnection = MyDBTools.DBSQLTool.NewCn("AccSysDbCn")
        Dim cnSysTrans As SqlClient.SqlTransaction = Nothing
        ' This is kept apart from blnChkConnect because the two connections are owned
        ' independently. Each flag gates its own rollback and close.
        Dim blnChecMSDbCon As Boolean = MyDBTools.DBSQLTool.CheckConnection(cnSys, cnSysTrans)

        ' parDataKind is passed as Nothing, so all three kinds come back and are filtered in
        ' memory just below. The read runs on parSqlCn under parSqlTrans.
        dtR = GetPayVisaDT(parAcmYear, parAcmNoPrv, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo, parAcpPayNoPrv, parCsmNo, parAcpProdVisaKind,
                           Nothing, parSqlCm, parSqlCn, parSqlTrans)

        ' Only rows from actPayVisa itself (DataKind 1) are sent. The actPayVisa1 rows
        ' returned by GetPayVisaDT are ignored here.
        dtR.DefaultView.RowFilter = " DataKind =1 "
        ' ToTable returns a separate table. The FK_DetailNo edits in the loop change neither dtR
        ' nor the database.
        dt = dtR.DefaultView.ToTable()
        ' When there is nothing to send, the method exits before any header is reserved. It
        ' commits the caller's transaction only when this method owns it, and rolls back and
        ' closes the accounting connection whenever CheckConnection set it up here.
        If dt.Rows.Count = 0 Then
            If blnChkConnect = True Then
                parSqlTrans.Commit()
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)
            End If
            If blnChecMSDbCon = True Then
                If cnSysTrans IsNot Nothing Then cnSysTrans.Rollback()
                MyDBTools.DBSQLTool.CloseCn(cnSys, cnSysTrans)
            End If
            Exit Sub
        End If
        ' This is the header the lines end up linked to. intMaxVisaMainNo holds an existing header
        ' found by the lookups.
        Dim intNewMaxVisaMainNo As Integer
        Dim intMaxVisaMainNo As Integer
        ' Everything that writes happens inside this Try. On a failure, each side is rolled back
        ' wherever this method owns it.
        Try
            ' This first looks for a header already linked to the selected lines, so that
            ' re-sending reuses it and does not create a second one.
            strSQL = " Select Top 1 IsNull(FK_VisaNo,0) FROM actPayVisa PV 
                   Join " & strAccYear & "_VisaMain ON FK_VisaNo=PK_VisaNo 
           Where 1=1 And IsNull(FK_VisaNo,0)>0 " & strSQLWhere_NoProdVisa
            parSqlCm.CommandText = strExec & vbCrLf & strSQL
            ' The Val test below treats any result of 0 or less as not found.
            intMaxVisaMainNo = ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans)
            If Val(intMaxVisaMainNo & "") <= 0 Then
                ' The fallback drops the payment-number filter. Any existing header in the
                ' same pay year, or in the same cash batch, is reused for these lines.
                strSQL = " Select Max(IsNull(FK_VisaNo,0)) From actPayVisa PV  
               Join " & strAccYear & "_VisaMain ON FK_VisaNo=PK_VisaNo  
"
                ' With a cash batch, this join limits the search to headers already used by lines
                ' of that batch.
                If parCsmNo > 0 Then
                    strSQL = strSQL & " Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo 
                           And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  
                           And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo 
                           And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo & "
"
                End If


                ' The cash path has no further Where filter. It relies on the _VisaMain join alone
                ' to skip lines without a header.
                strSQL = strSQL & "           Where 1=1 "
                If parCsmNo = 0 Then
                    strSQL = strSQL & "  And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & "
                   And PV.acpPayYear=" & parAcpPayYear & " And IsNull(FK_VisaNo,0)>0 "
                    ' Kind '0' keeps the exclusion of kind '1' payments used above. Other kinds
                    ' add nothing here, so a line of payment 3 can reuse a header that a line of
                    ' payment 2 in the same pay year already holds.
                    If parAcpProdVisaKind & "" = "0" Then
                        strSQL = strSQL & " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='1' )"
                    End If
                End If
                parSqlCm.CommandText = strExec & vbCrLf & strSQL
                ' A maximum over no rows gives null, which Val turns into 0 and which leads to
                ' allocating a new header below.
                intMaxVisaMainNo = Val(ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans) & "")
            End If
            intNewMaxVisaMainNo = 0
            ' A new header number is drawn only when neither lookup found one.
            If Val(intMaxVisaMainNo & "") <= 0 Then
                Try
                    ' The counter table holds the next free header number. It lives on the
                    ' accounting connection and is read under cnSysTrans.
                    intNewMaxVisaMainNo = Val(MyDBTools.DBSQLTool.GetDBVal(strExec & vbCrLf & " Select Max(ISNULL(F_CurNewNo,0)) From " & strAccYear & "_VisaNewMainNo ", Nothing, cnSys, cnSysTrans) & "")
                Catch ex As SqlClient.SqlException
                    ' Error 208 here means the counter table does not exist yet. It is created
                    ' without cnSysTrans, on its own accounting connection, and the zero result
                    ' then falls through to seeding from _VisaDetail.
                    If ex.Number = 208 Then
                        Dim strCreateTable As String
                        strCreateTable = "  CREATE TABLE [dbo].[" & strAccYear & "_VisaNewMainNo]( " & vbCrLf &
                       "           " & vbTab & "[F_CurNewNo] [int] NOT NULL  " & vbCrLf &
                      "         ) ON [PRIMARY]  " & vbCrLf
                        MyDBTools.DBSQLTool.GetDBExec(strExec & vbCrLf & strCreateTable, MyDBTools.DBSQLTool.NewCn("AccSysDbCn"), Nothing)
                    End If
                End Try
                If intNewMaxVisaMainNo < 1 Then
                    ' Seeding only happens when the counter is empty or was just created. It
                    ' starts from the highest header number in _VisaDetail. For example, a max
                    ' PFK_VisaNo of 40 gives header 41, and the counter row is inserted as 42,
                    ' the next free number.
                    intNewMaxVisaMainNo = ToolsFun.MsDbFun.GetDbVal(strExec & vbCrLf & " Select IsNull(MAX(IsNull(PFK_VisaNo,0)),0)+1 From " & strAccYear & "_VisaDetail", Nothing, cnSys, cnSysTrans)
                    ' The update just below writes the same number again, so the freshly inserted
                    ' row and the updated value agree.
                    ToolsFun.MsDbFun.GetDbVal(strExec & vbCrLf & "Insert " & strAccYear & "_VisaNewMainNo (F_CurNewNo) VALUES (" & intNewMaxVisaMainNo + 1 & ") ", Nothing, cnSys, cnSysTrans)
                End If
                ' The update has no WHERE clause, so every counter row is set to the next free
                ' number. For example, a counter reading of 42 gives this call header 42 and
                ' leaves 43.
                ToolsFun.MsDbFun.GetDbExec(strExec & vbCrLf & " Update " & strAccYear & "_VisaNewMainNo Set F_CurNewNo =" & intNewMaxVisaMainNo + 1, Nothing, cnSys, cnSysTrans)
                If parCsmNo > 0 Then
                    ' With a cash batch, the header takes its memo and batch number from
                    ' cashMain1. Top 1 picks a single row when the batch spans several lines.
                    strSQLVisaMain = " Select Top 1 " & intNewMaxVisaMainNo & " As PK_VisaNo  
       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  
"
                    If parSendBgtDepFlag = "1" Then
                        ' This gives 'U-' plus the department alias, or the budget unit and
                        ' then the work unit when the alias is empty or missing.
                        strSQLVisaMain = strSQLVisaMain & "      , 'U-'+ IsNull(NullIF(BD.dptAliasNo,''), IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo)) as F_ApplyUnit  
"
                    Else
                        ' The empty unit keeps the F_ApplyUnit alias, because the insert below
                        ' reads that column by name when it adds its parameters.
                        strSQLVisaMain = strSQLVisaMain & "      , '' as F_ApplyUnit 
"
                    End If
                    ' The header memo prefers the batch memo, then the payment memo, then the
                    ' apply memo, and is cut to 60 characters.
                    strSQLVisaMain = strSQLVisaMain & "      , Left(IsNull(CM1.csmMemo,IsNull(P.acpMemo,M.acmMemo)),60) as F_MainMemo  
       , P.acpCreateUser as F_CreateUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  
       , P.acpModifyUser as F_ModifyUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  
       , CM1.csmBatchNo As F_DepanNo  
       , M.acmWorkUserNo As F_Worker,0 as F_BudgetMoney  
       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  
"
                    ' cashDtl1 drives this query. Because of the left joins, a batch line with no
                    ' matching actPayVisa or actPay row still yields a row, and its nulls later
                    ' become '' through the parameters.
                    strSQLVisaMain = strSQLVisaMain & " From cashMain1 CM1 Join cashDtl1 CD1 On CM1.csmYear=CD1.csmYear And CM1.csmNo=CD1.csmNo And CM1.csmYear=" & parAcmYear & " And CM1.csmNo=" & parCsmNo & "
               Left Join actPayVisa PV On PV.acmYear=CD1.acmYear And PV.acmNo=CD1.acmNo And PV.acvNo=CD1.acvNo
                                           And PV.acmNo1=CD1.acmNo1 And PV.acvNo1=CD1.acvNo1 
                                           And PV.acmNo2=CD1.acmNo2 And PV.acvNo2=CD1.acvNo2
                                           And PV.acpPayYear=CD1.acpPayYear And PV.acpPayNo=CD1.acpPayNo And PV.acvSubNo=CD1.acvSubNo 
           Left Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) 
                                   And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo  
           Left Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  
               Left Join codDepartName BD On BD.dptCode =PV.acvBgtDepCode 
"
                Else
                    ' Without a cash batch, F_DepanNo takes the first non-empty of
                    ' acmTopWordNum and acmSourWordNum, else acmWordNum.
                    strSQLVisaMain = " Select Top 1 " & intNewMaxVisaMainNo & " As PK_VisaNo  
       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  
"
                    If parSendBgtDepFlag = "1" Then
                        strSQLVisaMain = strSQLVisaMain & "      , 'U-'+ IsNull(NullIF(BD.dptAliasNo,''), IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo)) as F_ApplyUnit  
"
                    Else
                        strSQLVisaMain = strSQLVisaMain & "      , '' as F_ApplyUnit 
"
                    End If
                    ' Without a batch, the memo falls back from the payment memo to the apply memo
                    ' and is cut to 60 characters.
                    strSQLVisaMain = strSQLVisaMain & "      , Left(IsNull(P.acpMemo,M.acmMemo),60) as F_MainMemo  
       , P.acpCreateUser as F_CreateUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  
       , P.acpModifyUser as F_ModifyUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  
       , IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) as F_DepanNo  
       , M.acmWorkUserNo as F_Worker,0 as F_BudgetMoney  
       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  
   FROM actPay P  
               Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  
               Join actPayVisa PV On P.acmYear=PV.acmYear and P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo 
               Left Join codDepartName BD On BD.dptCode =PV.acvBgtDepCode 
       Where 1=1 
"
                    ' The source row is narrowed only by apply, pay year and the optional pay
                    ' numbers. Top 1 has no Order By, so it takes whichever matching row the
                    ' server returns first.
                    strSQLVisaMain = strSQLVisaMain & " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & "
"
                    ' As in DeleteAccVisaData, a value of 0 or less adds no pay-number filter.
                    If parAcpPayNo > 0 Then
                        strSQLVisaMain = strSQLVisaMain & " And PV.acpPayNo=" & parAcpPayNo
                    End If
                    ' Here acpPayNoPrv is compared directly, without IsNull, so a null acpPayNoPrv
                    ' never matches a positive value.
                    If parAcpPayNoPrv > 0 Then
                        strSQLVisaMain = strSQLVisaMain & " And PV.acpPayNoPrv=" & parAcpPayNoPrv
                    End If
                End If
                ' The header values are read from the budget-side connection, but the insert
                ' below goes to the accounting connection.
                dtVisaMain = MyDBTools.DBSQLTool.GetDBTable(strExec & vbCrLf & strSQLVisaMain, Nothing, parSqlCn, parSqlTrans)
                ' When the source query finds no row, no header row is inserted, but the loop
                ' below still links the lines to the new number.
                If dtVisaMain.Rows.Count > 0 Then
                    strSQL = " Insert into " & strAccYear & "_VisaMain  
               (PK_VisaNo, F_MakeDate, F_ApplyUnit  
                  , F_MainMemo, F_CreateUser, F_CreateDate  
               , F_ModifyUser, F_ModifyDate, F_DepanNo  
               , F_Worker, F_BudgetMoney, F_VisaKind)  
"
                    ' PK_VisaNo and F_BudgetMoney are written inline as numbers. All other
                    ' fields go in as VarChar parameters, so nulls become ''.
                    strSQL = strSQL & " Values (" & Val(dtVisaMain.Rows(0)("PK_VisaNo") & "") & ", @F_MakeDate, @F_ApplyUnit" & vbCrLf &
                        ", @F_MainMemo, @F_CreateUser, @F_CreateDate" & vbCrLf &
                        ", @F_ModifyUser, @F_ModifyDate, @F_DepanNo" & vbCrLf &
                        ", @F_Worker, " & dtVisaMain.Rows(0)("F_BudgetMoney") & ", @F_VisaKind"
                    strSQL = strSQL & ") ;"
                    ' The insert runs under cnSysTrans, the same transaction that advanced the
                    ' counter. One rollback there undoes both.
                    Using cmVisaMain As New SqlClient.SqlCommand(strExec & vbCrLf & strSQL, cnSys, cnSysTrans)
                        AddVarCharParameters(cmVisaMain, dtVisaMain.Rows(0), "F_MakeDate", "F_ApplyUnit", "F_MainMemo", "F_CreateUser", "F_CreateDate",
                                             "F_ModifyUser", "F_ModifyDate", "F_DepanNo", "F_Worker", "F_VisaKind")
                        cmVisaMain.ExecuteNonQuery()
                    End Using
                End If
            Else
                ' A reused header keeps its existing _VisaMain row. Nothing in it is updated.
                intNewMaxVisaMainNo = intMaxVisaMainNo
            End If
            ' The caller gets the header number actually used, whether it was reused or newly
            ' allocated.
            parNewVisaNo = intNewMaxVisaMainNo
            Dim strSQL_VAccExchUpdate As String = ""
            Dim strdtAbateRelation As String = ""
            Dim strdtAccExch As String = ""
            Dim strVisaDetailInsert As String = ""
            ' Each line is handled in turn. It is linked on actPayVisa, its detail key is
            ' corrected in memory, and then its three accounting rows are written in one command.
            For i = 0 To dt.Rows.Count - 1
                ' This treats a stored 0 the same as null when filling FK_DetailNo. The update
                ' matches on acmYear, acmNo, acvNo, acvSubNo, acpPayYear and acpPayNo only.
                strSQL = " Update actPayVisa SET FK_VisaNo= " & intNewMaxVisaMainNo & "
                   , FK_DetailNo=IsNull(NullIF(actPayVisa.FK_DetailNo,0),actPayVisa.acvSubNo*100+actPayVisa.acpPayNo) 
           WHERE acmYear=" & dt.Rows(i)("acmYear") & " And acmNo=" & dt.Rows(i)("acmNo") & " AND acvSubNo=" & dt.Rows(i)("acvSubNo") & " AND acpPayNo=" & dt.Rows(i)("acpPayNo") & " AND acpPayYear=" & dt.Rows(i)("acpPayYear") & " AND acvNo=" & dt.Rows(i)("acvNo") & ";"

                ' The link is written on the budget side before the accounting inserts. If an
                ' insert then fails, the catch rolls back each transaction that is owned here.
                MyDBTools.DBSQLTool.GetDBExec(strExec & vbCrLf & strSQL, parSqlCn, parSqlTrans)

                ' This mirrors the NullIF(...,0) rule of the update above. Without it, the
                ' accounting rows would carry a detail number different from the one saved on
                ' actPayVisa.
                If Val(dt.Rows(i)("FK_DetailNo").ToString & "") = 0 Then
                    ' acpPayNo goes through Val of its text, while acvSubNo is multiplied
                    ' directly. For example, sub 2 and pay 7 give 207.
                    dt.Rows(i)("FK_DetailNo") = dt.Rows(i)("acvSubNo") * 100 + Val(dt.Rows(i)("acpPayNo").ToString)
                End If

                ' The detail row carries the header number, the detail key and voucher kind 1.
                ' F_ApplyMoney and F_PassMoney are written into the text as numbers, and the rest
                ' go in as parameters.
                strSQL = " Insert Into " & strAccYear & "_VisaDetail 
                   ( PFK_VisaNo, PK_DetailNo, F_VouKind 
                       , F_TopSubject 
                       , F_DetailSubject, F_OtherSubject, F_ApplyMoney  
                       , F_MakeDate, F_IsPass, F_PassMoney, F_PassDate 
                       , F_Memo, F_Payee, F_PaySource  
                       , F_AdjustMoney, F_Worker, F_OrderNo 
                       , F_PayStyle, F_APaySubject 
                   ) 
           Values 
               ( 
"
                ' The key comes from the in-memory row corrected above. It therefore matches the
                ' FK_DetailNo just saved on actPayVisa.
                strSQL = strSQL & intNewMaxVisaMainNo & ", " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & ", 1 " & vbCrLf &
                    ", @F_TopSubject" & vbCrLf &
                ", @F_DetailSubject, @F_OtherSubject, " & dt.Rows(i)("F_ApplyMoney") & vbCrLf &
                ", @F_MakeDate, @F_IsPass, " & dt.Rows(i)("F_PassMoney") & ", @F_PassDate" & vbCrLf &
                ", @F_Memo, @F_Payee, @F_PaySource" & vbCrLf &
                ", @F_AdjustMoney, @F_Worker, @F_OrderNo" & vbCrLf &
                ", @F_PayStyle, @F_APaySubject" & vbCrLf
                strSQL = strSQL & "               ) ;"

                ' The exchange entry posts the passed amount, which is 0 while the payment is
                ' not passed. F_APaySubject goes into F_DetailSubject, and the word number
                ' serves as both F_MakeNo and F_PassNo.
                strSQL = strSQL & " Insert Into " & strAccYear & "_AccExch 
                   ( 
                      PFK_MainNo, PK_DetailNo, F_VouKind 
                      , F_DC, F_MakeDate, F_MakeNo 
                      , F_IsPass, F_PassDate, F_PassNo  
                      , F_TopSubject  
                      , F_DetailSubject, F_OtherSubject  
                      , F_Money, F_Memo  
                   ) 
           Values 
               ( 
"
                ' F_DC is fixed at '0'. With a cash batch, @acmWordNum holds the batch number that
                ' GetPayVisaDT placed in acmWordNum.
                strSQL = strSQL & "                  " & intNewMaxVisaMainNo & ", " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & ", 1 " & vbCrLf &
                    "                   , '0' , @F_MakeDate, @acmWordNum" & vbCrLf &
                "                   , @F_IsPass, @F_PassDate, @acmWordNum" & vbCrLf &
                "                   , @F_TopSubject" & vbCrLf &
                "                   , @F_APaySubject, @F_OtherSubject" & vbCrLf &
                "                   ,  " & dt.Rows(i)("F_PassMoney") & ", @F_Memo" & vbCrLf &
                "               ) ; " & vbCrLf

                ' The relation row names the same header and detail as both group and member.
                ' DeleteAccVisaData matches on exactly that pairing.
                strSQL = strSQL & " Insert Into " & strAccYear & "_AbateRelation 
                   ( 
                      PFK_GroupMainNo, PFK_GroupVouKind, PFK_GroupDetailNo 
                      , PFK_MainNo, PFK_VouKind, PFK_DetailNo 
                      , F_Money, F_IncurDate, F_PlanOverDate 
                   ) 
           Values 
               ( 
"
                ' F_IncurDate takes the pass date, which is blank for unpassed lines.
                ' F_PlanOverDate is always the blank 10-character date text.
                strSQL = strSQL & "                  " & intNewMaxVisaMainNo & ", 1 ,  " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & vbCrLf &
                    "                   , " & intNewMaxVisaMainNo & ", 1 , " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & vbCrLf &
                    "                   , " & dt.Rows(i)("F_PassMoney") & ", @F_PassDate, '    /  /  '" & vbCrLf &
                    "               ) ; " & vbCrLf
                ' All three accounting inserts for a line go in one command under cnSysTrans.
                ' The actPayVisa update above is under parSqlTrans instead.
                Using cmDetail As New SqlClient.SqlCommand(strExec & vbCrLf & strSQL, cnSys, cnSysTrans)
                    ' Parameters are named after the row's columns. The aliases in GetPayVisaDT
                    ' must therefore keep these exact names, or the lookup by name fails.
                    AddVarCharParameters(cmDetail, dt.Rows(i), "F_DetailSubject", "F_OtherSubject", "F_MakeDate", "F_IsPass", "F_PassDate",
                                         "F_Memo", "F_Payee", "F_PaySource", "F_AdjustMoney", "F_Worker", "F_OrderNo", "F_PayStyle", "F_APaySubject", "acmWordNum")
                    ' When parSendBgtDepFlag is "1", this uses the budget unit or falls back
                    ' to the work unit when that is empty. Otherwise it sends an empty string.
                    cmDetail.Parameters.Add("@F_TopSubject", SqlDbType.VarChar).Value = IIf(parSendBgtDepFlag = "1", IIf(dt.Rows(i)("acmBgtUnitNo") & "" = "", dt.Rows(i)("acmWorkUnitNo"), dt.Rows(i)("acmBgtUnitNo")), "") & ""
                    cmDetail.ExecuteNonQuery()
                End Using

            Next
            ' There are two separate transactions, committed in this order: the budget-side
            ' one first (only if owned here), then the accounting one.
            If blnChkConnect = True Then
                parSqlTrans.Commit()
            End If
            cnSysTrans.Commit()

        Catch ex As Exception
            If blnChkConnect = True Then
                parSqlTrans.Rollback()
            End If
            ' The accounting transaction is rolled back only when CheckConnection reported the
            ' connection as set up here.
            If blnChecMSDbCon = True Then
                cnSysTrans.Rollback()
            End If
            Throw (ex)
        Finally
            If blnChkConnect = True Then
                ' CloseCn receives all three caller objects only when this call created them.
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)
            End If
            If blnChecMSDbCon = True Then
                MyDBTools.DBSQLTool.CloseCn(cnSys, cnSysTrans)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This variant runs every step on parSqlCn under parSqlTrans, including the header counter
    ''' and the accounting inserts. It sends every row from GetPayVisaDT_BELBERA without a
    ''' DataKind filter.
    ''' </summary>
    Public Shared Function ChkAccExchNo_BELBERA(ByVal parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcvNo As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parAcvNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcvNo2 As Integer = 0 _
                                        , Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0 _
                                        , Optional parAcvSubNo As Integer = 0 _
                                        , Optional ByVal parCsmNo As Integer = 0, Optional parAcpProdVisaKind As String = Nothing, Optional ByVal parSendBgtDepFlag As String = "1" _
                                        , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                        , Optional ByRef parNewVisaNo As Integer = 0) As String

        ' On success this variant returns an empty string, and any failure leaves through an
        ' exception.
        Dim strExec As String = ""
        Dim strSetXactAbort As String = Configuration.ConfigurationManager.AppSettings("SentToAccByXACT") & ""
        If strSetXactAbort = "1" Then strExec = "SET XACT_ABORT ON ;"

        Dim strSQL As String

        Dim strAccYear As String
        Dim dt As DataTable
        Dim blnChkConnect As Boolean = False
        Dim strSQLWhere_NoProdVisa As String


        strSQL = ""
        ' Same filter as in ChkAccExchNo. Batch lines whose payment kind is '0', or null, are left
        ' out of the header lookup.
        If parCsmNo > 0 Then
            strSQLWhere_NoProdVisa = " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo &
                        "
                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
              ) 
"
            strSQLWhere_NoProdVisa = strSQLWhere_NoProdVisa & " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='0' )"
        Else
            If parAcpProdVisaKind & "" = "0" Then
                strSQLWhere_NoProdVisa = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & "
"
                strSQLWhere_NoProdVisa = strSQLWhere_NoProdVisa & " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='1' )"
            Else
                strSQLWhere_NoProdVisa = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & "
"
            End If

        End If

        strAccYear = "Y" & Right("0" & parAcmYear, 3)
        ' No second connection is opened here. The caller's transaction covers the counter, the
        ' header and every line.
        blnChkConnect = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        ' This read goes through parSqlCm, so it has to follow the connection check. When it
        ' returns no rows, the method still looks up or allocates a header below.
        dt = GetPayVisaDT_BELBERA(parAcmYear, parAcmNoPrv, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo,
                           parAcvSubNo, parCsmNo, parAcpProdVisaKind, parSqlCm, parSqlCn, parSqlTrans)
        Dim intNewMaxVisaMainNo As Integer
        Dim intMaxVisaMainNo As Integer
        Try
            strSQL = " Select Top 1 IsNull(FK_VisaNo,0) FROM actPayVisa PV 
                   Join " & strAccYear & "_VisaMain ON FK_VisaNo=PK_VisaNo 
           Where 1=1 And IsNull(FK_VisaNo,0)>0 " & strSQLWhere_NoProdVisa
            parSqlCm.CommandText = strSQL
            intMaxVisaMainNo = ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans)
            If Val(intMaxVisaMainNo & "") <= 0 Then
                strSQL = " Select Max(IsNull(FK_VisaNo,0)) From actPayVisa PV  
               Join " & strAccYear & "_VisaMain ON FK_VisaNo=PK_VisaNo  
"
                If parCsmNo > 0 Then
                    strSQL = strSQL & " Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo 
                           And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  
                           And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo 
                           And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo & "
"
                End If
                strSQL = strSQL & "           Where 1=1 "
                If parCsmNo = 0 Then
                    strSQL = strSQL & "  And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & "
                   And PV.acpPayYear=" & parAcpPayYear & " And IsNull(FK_VisaNo,0)>0 "
                    If parAcpProdVisaKind & "" = "0" Then
                        strSQL = strSQL & " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='1' )"
                    End If
                End If
                parSqlCm.CommandText = strSQL
                intMaxVisaMainNo = Val(ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans) & "")
            End If
            intNewMaxVisaMainNo = 0
            If Val(intMaxVisaMainNo & "") <= 0 Then
                Try
                    ' The counter is read and advanced on the caller's connection and
                    ' transaction, not on a separate accounting connection.
                    intNewMaxVisaMainNo = Val(ToolsFun.MsDbFun.GetDbVal(" Select Max(ISNULL(F_CurNewNo,0)) From " & strAccYear & "_VisaNewMainNo ", Nothing, parSqlCn, parSqlTrans) & "")
                Catch ex As SqlClient.SqlException
                    If ex.Number = 208 Then
                        Dim strCreateTable As String
                        strCreateTable = "  CREATE TABLE [dbo].[" & strAccYear & "_VisaNewMainNo]( " & vbCrLf &
                       "           " & vbTab & "[F_CurNewNo] [int] NOT NULL  " & vbCrLf &
                      "         ) ON [PRIMARY]  " & vbCrLf
                        ToolsFun.MsDbFun.GetDbExec(strCreateTable, Nothing, Nothing, Nothing)
                    End If
                End Try
                ' With an empty _VisaDetail, IsNull yields 0 + 1. The first header of a year is
                ' then 1, and the counter starts at 2.
                If intNewMaxVisaMainNo < 1 Then
                    intNewMaxVisaMainNo = ToolsFun.MsDbFun.GetDbVal(" Select IsNull(MAX(IsNull(PFK_VisaNo,0)),0)+1 From " & strAccYear & "_VisaDetail", Nothing, parSqlCn, parSqlTrans)
                    ToolsFun.MsDbFun.GetDbVal(" Insert " & strAccYear & "_VisaNewMainNo (F_CurNewNo) VALUES (" & intNewMaxVisaMainNo + 1 & ") ", Nothing, parSqlCn, parSqlTrans)
                End If
                ' The counter moves under parSqlTrans. A later rollback of that transaction takes
                ' the counter back along with the header and lines.
                ToolsFun.MsDbFun.GetDbExec(" Update " & strAccYear & "_VisaNewMainNo Set F_CurNewNo =" & intNewMaxVisaMainNo + 1, Nothing, parSqlCn, parSqlTrans)
                ' The header is filled by INSERT ... SELECT, so the values go by column
                ' position rather than by alias.
                strSQL = " Insert into " & strAccYear & "_VisaMain  
               (PK_VisaNo, F_MakeDate, F_ApplyUnit, F_MainMemo, F_CreateUser, F_CreateDate  
               , F_ModifyUser, F_ModifyDate, F_DepanNo, F_Worker, F_BudgetMoney, F_VisaKind)  
"
                ' In the batch case, F_ApplyUnit here is 'U-' plus the budget unit or the work
                ' unit itself. No department alias is looked up.
                If parCsmNo > 0 Then
                    strSQL = strSQL & " Select Top 1 " & intNewMaxVisaMainNo & " As PK_VisaNo  
       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  
"
                    If parSendBgtDepFlag = "1" Then
                        strSQL = strSQL & "      , 'U-'+ IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo) as F_ApplyUnit  
"
                    Else
                        ' This column has no alias, but that is harmless here, because the INSERT
                        ' ... SELECT fills columns by position and nothing reads it by name.
                        strSQL = strSQL & "      , '' 
"
                    End If
                    strSQL = strSQL & "      , Left(IsNull(CM1.csmMemo,IsNull(P.acpMemo,M.acmMemo)),60) as F_MainMemo  
       , P.acpCreateUser as F_CreateUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  
       , P.acpModifyUser as F_ModifyUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  
       , CM1.csmBatchNo As F_DepanNo  
       , M.acmWorkUserNo As F_Worker,0 as F_BudgetMoney  
       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  
"
                    ' A batch with no lines in cashDtl1 gives no source row, and then no header is
                    ' inserted.
                    strSQL = strSQL & " From cashMain1 CM1 Join cashDtl1 CD1 On CM1.csmYear=CD1.csmYear And CM1.csmNo=CD1.csmNo And CM1.csmYear=" & parAcmYear & " And CM1.csmNo=" & parCsmNo & "
               Left Join actPayVisa PV On PV.acmYear=CD1.acmYear And PV.acmNo=CD1.acmNo And PV.acvNo=CD1.acvNo
                                           And PV.acmNo1=CD1.acmNo1 And PV.acvNo1=CD1.acvNo1 
                                           And PV.acmNo2=CD1.acmNo2 And PV.acvNo2=CD1.acvNo2
                                           And PV.acpPayYear=CD1.acpPayYear And PV.acpPayNo=CD1.acpPayNo And PV.acvSubNo=CD1.acvSubNo 
           Left Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) 
                                   And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo  
           Left Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  
"
                Else
                    strSQL = strSQL & " Select Top 1 " & intNewMaxVisaMainNo & " As PK_VisaNo  
       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  
"
                    If parSendBgtDepFlag = "1" Then
                        strSQL = strSQL & "      , 'U-'+ IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo) as F_ApplyUnit  
"
                    Else
                        strSQL = strSQL & "      , '' 
"
                    End If
                    strSQL = strSQL & "      , Left(IsNull(P.acpMemo,M.acmMemo),60) as F_MainMemo  
       , P.acpCreateUser as F_CreateUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  
       , P.acpModifyUser as F_ModifyUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  
       , IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) as F_DepanNo  
       , M.acmWorkUserNo as F_Worker,0 as F_BudgetMoney  
       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  
   FROM actPay P  
               Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  
               Join actPayVisa PV On P.acmYear=PV.acmYear and P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo 
       Where 1=1 
"
                    ' The exact acpPayNo is required here, in line with the filter in
                    ' GetPayVisaDT_BELBERA.
                    strSQL = strSQL & " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & "
"
                End If
                strSQL = strSQL & ";"

                parSqlCm.CommandText = strSQL
                ' An INSERT ... SELECT that finds no source row inserts nothing and raises no
                ' error.
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans)
            Else
                intNewMaxVisaMainNo = intMaxVisaMainNo
            End If
            ' This is set before the lines are written. If a later step fails, the caller's
            ' variable may hold a header number whose rows were rolled back.
            parNewVisaNo = intNewMaxVisaMainNo
            Dim strSQL_VAccExchUpdate As String = ""
            Dim strdtAbateRelation As String = ""
            Dim strdtAccExch As String = ""
            Dim strVisaDetailInsert As String = ""
            ' Each line gets one command that holds its update and its three inserts, all under
            ' parSqlTrans.
            For i = 0 To dt.Rows.Count - 1
                ' Unlike ChkAccExchNo, only null is replaced, so a stored FK_DetailNo of 0
                ' stays 0.
                strSQL = " Update actPayVisa SET FK_VisaNo= " & intNewMaxVisaMainNo & "
                   , FK_DetailNo=IsNull(actPayVisa.FK_DetailNo,actPayVisa.acvSubNo*100+actPayVisa.acpPayNo) 
           WHERE acmYear=" & dt.Rows(i)("acmYear") & " And acmNo=" & dt.Rows(i)("acmNo") & " AND acvSubNo=" & dt.Rows(i)("acvSubNo") & " AND acpPayNo=" & dt.Rows(i)("acpPayNo") & " AND acpPayYear=" & dt.Rows(i)("acpPayYear") & " AND acvNo=" & dt.Rows(i)("acvNo") & ";"

                ' GetPayVisaDT_BELBERA derives FK_DetailNo with the same IsNull rule as this
                ' update. The saved link and the accounting key therefore agree, including a
                ' stored 0.
                strSQL = strSQL & " Insert Into " & strAccYear & "_VisaDetail 
                   ( PFK_VisaNo, PK_DetailNo, F_VouKind 
                       , F_TopSubject 
                       , F_DetailSubject, F_OtherSubject, F_ApplyMoney  
                       , F_MakeDate, F_IsPass, F_PassMoney, F_PassDate 
                       , F_Memo, F_Payee, F_PaySource  
                       , F_AdjustMoney, F_Worker, F_OrderNo 
                       , F_PayStyle, F_APaySubject 
                   ) 
           Values 
               ( 
"
                strSQL = strSQL & intNewMaxVisaMainNo & ", " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & ", 1 " & vbCrLf &
                    ", @F_TopSubject" & vbCrLf &
                ", @F_DetailSubject, @F_OtherSubject, " & dt.Rows(i)("F_ApplyMoney") & vbCrLf &
                ", @F_MakeDate, @F_IsPass, " & dt.Rows(i)("F_PassMoney") & ", @F_PassDate" & vbCrLf &
                ", @F_Memo, @F_Payee, @F_PaySource" & vbCrLf &
                ", @F_AdjustMoney, @F_Worker, @F_OrderNo" & vbCrLf &
                ", @F_PayStyle, @F_APaySubject" & vbCrLf
                strSQL = strSQL & "               ) ;"

                strSQL = strSQL & " Insert Into " & strAccYear & "_AccExch 
                   ( 
                      PFK_MainNo, PK_DetailNo, F_VouKind 
                      , F_DC, F_MakeDate, F_MakeNo 
                      , F_IsPass, F_PassDate, F_PassNo  
                      , F_TopSubject  
                      , F_DetailSubject, F_OtherSubject  
                      , F_Money, F_Memo  
                   ) 
           Values 
               ( 
"
                strSQL = strSQL & "                  " & intNewMaxVisaMainNo & ", " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & ", 1 " & vbCrLf &
                    "                   , '0' , @F_MakeDate, @acmWordNum" & vbCrLf &
                "                   , @F_IsPass, @F_PassDate, @acmWordNum" & vbCrLf &
                "                   , @F_TopSubject" & vbCrLf &
                "                   , @F_APaySubject, @F_OtherSubject" & vbCrLf &
                "                   ,  " & dt.Rows(i)("F_PassMoney") & ", @F_Memo" & vbCrLf &
                "               ) ; " & vbCrLf

                strSQL = strSQL & " Insert Into " & strAccYear & "_AbateRelation 
                   ( 
                      PFK_GroupMainNo, PFK_GroupVouKind, PFK_GroupDetailNo 
                      , PFK_MainNo, PFK_VouKind, PFK_DetailNo 
                      , F_Money, F_IncurDate, F_PlanOverDate 
                   ) 
           Values 
               ( 
"
                strSQL = strSQL & "                  " & intNewMaxVisaMainNo & ", 1 ,  " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & vbCrLf &
                    "                   , " & intNewMaxVisaMainNo & ", 1 , " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & vbCrLf &
                    "                   , " & dt.Rows(i)("F_PassMoney") & ", @F_PassDate, '    /  /  '" & vbCrLf &
                    "               ) ; " & vbCrLf

                ' The command joins parSqlTrans explicitly, because SqlClient refuses to run a
                ' command on a connection with an open local transaction unless the command
                ' carries that transaction.
                Using cmDetail As New SqlClient.SqlCommand(strSQL, parSqlCn, parSqlTrans)
                    AddVarCharParameters(cmDetail, dt.Rows(i), "F_DetailSubject", "F_OtherSubject", "F_MakeDate", "F_IsPass", "F_PassDate",
                                         "F_Memo", "F_Payee", "F_PaySource", "F_AdjustMoney", "F_Worker", "F_OrderNo", "F_PayStyle", "F_APaySubject", "acmWordNum")
                    ' GetPayVisaDT_BELBERA returns unit codes without a prefix, so 'U-' is added
                    ' here. A budget unit 'A10' is sent as 'U-A10', and the work unit is used when
                    ' the budget unit is empty.
                    cmDetail.Parameters.Add("@F_TopSubject", SqlDbType.VarChar).Value = IIf(parSendBgtDepFlag = "1", "U-" & IIf(dt.Rows(i)("acmBgtUnitNo") & "" = "", dt.Rows(i)("acmWorkUnitNo"), dt.Rows(i)("acmBgtUnitNo")), "") & ""
                    cmDetail.ExecuteNonQuery()
                End Using
            Next
            If blnChkConnect = True Then
                parSqlTrans.Commit()
            End If
            Return ""

        Catch ex As Exception
            If blnChkConnect = True Then
                parSqlTrans.Rollback()
            End If
            Throw (ex)
        Finally
            ' Disposing a SqlConnection also closes it.
            If blnChkConnect = True Then
                parSqlCm.Dispose()
                parSqlTrans.Dispose()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This returns the lines to send. DataKind 1 comes from actPayVisa, 2 from actPayVisa1
    ''' using acvMoney, and 3 from actPayVisa1 with acvAdjustMoney used as acvMoney. Column
    ''' aliases match accounting field names so callers can bind parameters by name.
    ''' </summary>
    Public Shared Function GetPayVisaDT(ByVal parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcvNo As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parAcvNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcvNo2 As Integer = 0 _
                                        , Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0 _
                                        , Optional parAcvSubNo As Integer = 0, Optional parAcpPayNoPrv As Integer = 0 _
                                        , Optional ByVal parCsmNo As Integer = 0, Optional parAcpProdVisaKind As String = Nothing _
                                        , Optional ByVal parDataKind As String = Nothing _
                                        , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        ' The outer SELECT maps a union of three line sources to the accounting column names. The
        ' builder assembles it line by line.
        Dim strSQL As New StringBuilder
        ' Only the two optional filters go in as parameters. Years, apply and pay numbers are
        ' written into the text as numbers.
        Dim parCollect As New ParameterCollection
        With strSQL
            .AppendLine("")
            ' PFK_VisaNo is always 0 here. The callers supply the real header number themselves.
            .AppendLine(" SELECT 0 As  PFK_VisaNo ")
            ' This uses the same fallback key as the deletes. For example, sub 12 and pay 3 give
            ' 1203.
            .AppendLine("       , IsNull(PV.FK_DetailNo, PV.acvSubNo*100+PV.acpPayNo) As FK_DetailNo  ")
            .AppendLine("       , 1 As  F_VouKind  ")
            ' This is null when the department has no alias, because '+' with a null gives null
            ' under the server's default setting.
            .AppendLine("       , 'U-' + BD.dptAliasNo as F_TopSubject ")
            ' This is characters 5-6 of the plan code plus an optional outlay part. For
            ' example, a plan code 'ABCD12XY' with outlay '7' gives '0-5.1-12.3-7'; an empty
            ' outlay drops the '.3-' part.
            .AppendLine("       , '0-5.1-' + SUBSTRING(acvPlanCode,5,2) +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')    As F_DetailSubject ")
            ' Plan codes that start with 'P-02' are not sent as the other subject.
            .AppendLine("        , (Case When PV.acvPlanCode Like 'P-02%' Then Null Else PV.acvPlanCode End) As F_OtherSubject")
            .AppendLine("       , PV.acvMoney As F_ApplyMoney ")
            ' The date is formatted as zero-padded yyyy/MM/dd text, for example '2024/03/05'.
            .AppendLine("       , (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  ")
            ' The passed amount stays 0 until acpPassFlag is something other than '0' or null.
            .AppendLine("       , P.acpPassFlag As F_IsPass,(CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN 0 ELSE PV.acvMoney END) as F_PassMoney  ")
            ' An unpassed line gets a blank date of the same 10-character width, '    /  /  '.
            .AppendLine("       , (CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN '    /  /  ' ELSE (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) END) as F_PassDate ")
            ' The memo falls back from the line to the payment to the apply and is cut to 120
            ' characters.
            .AppendLine("       , Left(ISNULL(PV.acvMemo,ISNULL(P.acpMemo,M.acmMemo)),120) as F_Memo  ")
            ' The payee comes from the most specific level that has one: actMain2, then
            ' actMain1, then actMain.
            .AppendLine("       , ISNULL(M2.acmPayName,ISNULL(M1.acmPayName,M.acmPayName)) as F_Payee  ")
            ' Only the first character of the budget source code is sent.
            .AppendLine("       , Left(PV.acvBgtSourceCode,1) as F_PaySource  ")
            ' F_AdjustMoney is always 0, even for kind 3 rows whose money came from
            ' acvAdjustMoney.
            .AppendLine("       , 0 as F_AdjustMoney,M.acmWorkUserNo as F_Worker  ")
            ' F_OrderNo repeats the detail key, so its order follows sub number, then pay number.
            .AppendLine("       , IsNull(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) as F_OrderNo  ")
            .AppendLine("       , acvPrePayFlag as F_PayStyle  ")
            ' Prepaid lines (flag '1') get the '0-1154.1-' prefix; all others get '0-5.1-'.
            .AppendLine("       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' Then '0-1154.1-' ")
            .AppendLine("       " & vbTab & vbTab & "Else")
            ' The '--' starts a SQL comment that runs to the end of this line. Anything added
            ' after it on the same line is ignored by the server.
            .AppendLine("                   '0-5.1-' " & "--+  SUBSTRING(PV.acvPlanCode,5,30) ")
            .AppendLine("               End)")
            ' Both branches then append characters 5-6 of the plan code and the optional outlay
            ' part. A prepaid line with plan 'ABCD12XY' and outlay '7' gives '0-1154.1-12.3-7'.
            .AppendLine("               + SUBSTRING(acvPlanCode,5,2) +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')")
            .AppendLine("           As F_APaySubject ")
            ' These key columns let ChkAccExchNo address the matching actPayVisa row in its
            ' update.
            .AppendLine("       , PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo ")
            ' Both values already carry 'U-' plus the department alias. ChkAccExchNo builds
            ' @F_TopSubject from these two and does not bind the F_TopSubject column above.
            .AppendLine("       , 'U-' + BD.dptAliasNo   As acmBgtUnitNo, 'U-'+ WD.dptAliasNo As acmWorkUnitNo ")
            .AppendLine("       , PV.acvShouldPayFlag ")
            ' DataKind lets a caller pick kinds, either in memory or through parDataKind.
            ' ChkAccExchNo keeps only kind 1.
            .AppendLine("       , PV.DataKind ")
            ' This subquery refers to CD, which exists only because the cash join below is added
            ' under the same condition.
            If parCsmNo > 0 Then
                .AppendLine("       , (Select Top 1 csmBatchNo From cashMain1 CM1 Where CM1.csmYear=CD.csmYear And CM1.csmNo=CD.csmNo ) As acmWordNum ")
            Else
                ' CONVERT(int, ...) makes the whole query fail if the chosen word number is
                ' not numeric.
                .AppendLine("       , CONVERT(int,IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum)) As acmWordNum ")
            End If
            .AppendLine("   From")
            .AppendLine("   (")
            ' The first branch reads actPayVisa lines as kind 1. Its inner join to actPay drops
            ' lines that have no payment row.
            .AppendLine("       Select ")
            .AppendLine("           PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2")
            ' Kind 1 rows report 0 for acpPayNo1 and acvSubNo1, so all three branches have
            ' matching columns for UNION ALL.
            .AppendLine("           , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, 0 As acpPayNo1, 0 As acvSubNo1")
            .AppendLine("           , PV.acmNoPrv, PV.acpPayNoPrv")
            .AppendLine("           , PV.acvBgtDepCode")
            .AppendLine("           , PV.acvBgtSourceCode")
            .AppendLine("           , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode")
            .AppendLine("           , PV.acvMoney ")
            .AppendLine("           , PV.acvPrePayFlag")
            .AppendLine("           , PV.acvMemo")
            .AppendLine("           , PV.FK_DetailNo")
            .AppendLine("           , PV.acvExchNo, PV.acvExchMakeDate, PV.acvExchPassDate")
            ' Kind 1 has no second exchange set or earlier exchange number, so these columns are
            ' null to keep the column count equal.
            .AppendLine("           , Null As acvExchNo1, Null As acvExchMakeDate1, Null As acvExchPassDate1")
            .AppendLine("           , Null As acvExchNoPrv")
            .AppendLine("           , P.acpProdVisaKind")
            .AppendLine("           , PV.acvShouldPayFlag ")
            .AppendLine("           , 1 As DataKind")
            .AppendLine("       FROM actPayVisa PV")
            .AppendLine("           Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo ")
            .AppendLine("   Union All")
            ' The second branch reads actPayVisa1 lines as kind 2, with acvMoney taken as it is.
            .AppendLine("       Select ")
            .AppendLine("           PV1.acmYear, PV1.acmNo, PV1.acvNo, PV1.acmNo1, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2")
            .AppendLine("           , PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1")
            .AppendLine("           , PV1.acmNoPrv, PV1.acpPayNoPrv")

            ' Kinds 2 and 3 take their own codes when set and otherwise fall back to those of
            ' the matching actPayVisa line.
            .AppendLine("           , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode")
            .AppendLine("           , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode")
            .AppendLine("           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear")
            .AppendLine("           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode")
            .AppendLine("           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode")

            .AppendLine("           , PV1.acvMoney ")
            .AppendLine("           , PV1.acvPrePayFlag")
            .AppendLine("           , PV1.acvMemo")
            .AppendLine("           , PV1.FK_DetailNo")
            .AppendLine("           , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate")
            .AppendLine("           , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1")
            .AppendLine("           , PV.acvExchNo As acvExchNoPrv")
            .AppendLine("           , P1.acpProdVisaKind")
            ' Kind 2 and kind 3 rows always report '0' for the should-pay flag.
            .AppendLine("           , '0' As acvShouldPayFlag ")
            .AppendLine("           , 2 As DataKind")
            .AppendLine("       FROM actPayVisa1 PV1")
            ' The actPay1 join includes acpPayNo1, so each actPayVisa1 line matches only its own
            ' actPay1 row.
            .AppendLine("       Join actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) ")
            .AppendLine("       " & vbTab & "And P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo")
            .AppendLine("       " & vbTab & "And P1.acpPayNo1= PV1.acpPayNo1 ")
            ' The money test sits inside this Left Join's ON clause. A zero or null acvMoney does
            ' not drop the row; it only leaves the PV fallback columns null.
            .AppendLine("       " & vbTab & "Left Join actPayVisa PV On PV1.acmYear= PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo")
            .AppendLine("       " & vbTab & "And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1")
            .AppendLine("       " & vbTab & "And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2")
            .AppendLine("       " & vbTab & "And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo")
            .AppendLine("       " & vbTab & "And IsNull(PV1.acvMoney, 0) <>0")
            .AppendLine("   Union All")
            .AppendLine("       Select ")
            .AppendLine("           PV1.acmYear, PV1.acmNo, PV1.acvNo, PV1.acmNo1, PV1.acvNo1, PV1.acmNo2, PV1.acvNo2")
            .AppendLine("           , PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1")
            .AppendLine("           , PV1.acmNoPrv, PV1.acpPayNoPrv")
            .AppendLine("           , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode")
            .AppendLine("           , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode")
            .AppendLine("           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear")
            .AppendLine("           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode")
            .AppendLine("           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode")
            ' Kind 3 sends the adjustment amount in the money column.
            .AppendLine("           , PV1.acvAdjustMoney As acvMoney ")
            .AppendLine("           , PV1.acvPrePayFlag")
            .AppendLine("           , PV1.acvMemo")
            .AppendLine("           , PV1.FK_DetailNo")
            .AppendLine("           , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate")
            .AppendLine("           , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1")
            .AppendLine("           , PV.acvExchNo As acvExchNoPrv")
            .AppendLine("           , P1.acpProdVisaKind")
            .AppendLine("           , '0' As acvShouldPayFlag ")
            .AppendLine("           , 3 As DataKind")
            .AppendLine("       FROM actPayVisa1 PV1")
            .AppendLine("            Join actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) ")
            .AppendLine("            And P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo")
            .AppendLine("            And P1.acpPayNo1= PV1.acpPayNo1 ")
            .AppendLine("            Left Join actPayVisa PV On PV1.acmYear= PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo")
            .AppendLine("            And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1")
            .AppendLine("            And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2")
            .AppendLine("            And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo")
            .AppendLine("            And IsNull(PV1.acvAdjustMoney, 0) <>0" & vbTab)
            ' The union is aliased PV, so the outer joins and filters treat all three kinds alike.
            .AppendLine("       ) PV")

            ' The cash batch join replaces the payment filters below. Every line in the batch
            ' is returned.
            If parCsmNo > 0 Then
                ' With a batch, only lines listed in that batch remain, across all three kinds.
                .AppendLine("        Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo ")
                .AppendLine("                                 And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  ")
                .AppendLine("                                 And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo ")
                .AppendLine("                                 And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo)
            End If
            ' actPay is joined on the base pay number only. For kinds 2 and 3, the outer P is
            ' therefore the base payment, and pass flags, dates and the kind filter all come from
            ' it.
            .AppendLine("                      Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo ")
            ' The inner join to actMain drops any line without an apply row.
            .AppendLine("                     Join actMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)  ")
            .AppendLine("                     Left Join actMain1 M1 ON M1.acmYear=PV.acmYear AND M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=PV.acmNo1 ")
            .AppendLine("                     Left Join actMain2 M2 ON M2.acmYear=PV.acmYear AND M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo ) AND M2.acmNo1=PV.acmNo1 AND M2.acmNo2=PV.acmNo2 ")
            ' The budget department falls back from the line's code to the apply's budget unit and
            ' then to its work unit.
            .AppendLine("                    Left Join codDepartName BD On BD.dptCode=IsNull(PV.acvBgtDepCode, ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo))")
            .AppendLine("                    Left Join codDepartName WD On WD.dptCode= M.acmWorkUnitNo")

            .AppendLine("             Where 1=1 ")
            If parCsmNo = 0 Then
                ' This filter applies to the union as a whole, so every kind is narrowed the same
                ' way.
                .AppendLine("       And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv)
                .AppendLine("         And PV.acpPayYear=" & parAcpPayYear)
                If parAcpPayNo > 0 Then
                    .AppendLine("         And PV.acpPayNo=" & parAcpPayNo)
                End If
                If parAcpPayNoPrv > 0 Then
                    ' acpPayNoPrv is compared directly, so a null value never matches a positive
                    ' filter.
                    .AppendLine("         And PV.acpPayNoPrv=" & parAcpPayNoPrv)
                End If
            End If
            ' In VB, Nothing and "" compare equal for String, so an empty kind also skips this
            ' filter.
            If parAcpProdVisaKind <> Nothing Then
                ' The kind is checked on the outer base payment, with null counting as '0'.
                .AppendLine(" And  IsNull(P.acpProdVisaKind,'0') = @parAcpProdVisaKind")
                parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcpProdVisaKind", parAcpProdVisaKind, SqlDbType.VarChar))
            End If
            ' Lines whose payment has acpEtcPayment '1' are never returned.
            .AppendLine(" And Not  IsNull(P.acpEtcPayment,'0') = '1'")
            ' As above, Nothing and "" both skip this filter.
            If parDataKind <> Nothing Then
                .AppendLine(" And DataKind=@parDataKind ")
                ' DataKind is passed as SmallInt, so parDataKind must hold a number.
                parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parDataKind", parDataKind, SqlDbType.SmallInt))
            End If
        End With
        ' parSqlCm is not used; the query runs on parSqlCn under parSqlTrans.
        Return MyDBTools.DBSQLTool.GetDBTable(strSQL.ToString, parCollect, parSqlCn, parSqlTrans)
    End Function
    ''' <summary>
    ''' This reads only actPayVisa and runs through parSqlCm, which must therefore be set.
    ''' Without a cash batch, acpPayNo must match exactly.
    ''' </summary>
    Public Shared Function GetPayVisaDT_BELBERA(ByVal parAcmYear As Integer, Optional parAcmNoPrv As Integer = 0, Optional parAcvNo As Integer = 0, Optional parAcmNo1 As Integer = 0, Optional parAcvNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0, Optional parAcvNo2 As Integer = 0 _
                                    , Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0 _
                                    , Optional parAcvSubNo As Integer = 0 _
                                    , Optional ByVal parCsmNo As Integer = 0, Optional parAcpProdVisaKind As String = Nothing _
                                    , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Dim strSQL As String
        ' The lines inside the string that start with '--' are SQL comments and each ends at its
        ' newline, so the column that follows still counts. F_DetailSubject and F_APaySubject are
        ' both '0-' plus the whole plan code plus the outlay part; plan 'X1' with outlay '4' gives
        ' '0-X1.3-4'.
        strSQL = " SELECT 0 As  PFK_VisaNo 
       , IsNull(PV.FK_DetailNo, PV.acvSubNo*100+PV.acpPayNo) As FK_DetailNo  
       , 1 As  F_VouKind  
       , 'U-'+ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo) as F_TopSubject  
       --, '0-'+(Case When PV.acvPlanCode Like '321%' And PV.acvOutlayYear < PV.acmYear THEN (CASE ISNULL((SELECT TOP 1 acvBgtKindSet FROM actVisa Z WHERE Z.acmYear=PV.acmYear AND Z.acmNo=PV.acmNo AND Z.acvNo=PV.acvNo),'0') WHEN '2' THEN '421.W-' ELSE '416.Y-' END)+LTRIM(acvOutlayYear)+SUBSTRING(acvPlanCode,4,30) ELSE acvPlanCode END)+ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')  as F_DetailSubject 
       , '0-'+ acvPlanCode +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')  as F_DetailSubject 
       , 'P-'+NULLIF(PV.acvBizCode,'') As  F_OtherSubject  
       , PV.acvMoney as F_ApplyMoney 
       , (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  
       , P.acpPassFlag As F_IsPass,(CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN 0 ELSE PV.acvMoney END) as F_PassMoney  
       , (CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN '    /  /  ' ELSE (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) END) as F_PassDate 
       , Left(ISNULL(PV.acvMemo,ISNULL(P.acpMemo,M.acmMemo)),120) as F_Memo  
       , ISNULL(M2.acmPayName,ISNULL(M1.acmPayName,M.acmPayName)) as F_Payee  
       , Left(PV.acvBgtSourceCode,1) as F_PaySource  
       , 0 as F_AdjustMoney,M.acmWorkUserNo as F_Worker  
       , IsNull(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) as F_OrderNo  
       , acvPrePayFlag as F_PayStyle  
       --, '0-'+(CASE WHEN PV.acvPlanCode LIKE '321%' AND PV.acvOutlayYear<PV.acmYear THEN (CASE WHEN ISNULL((SELECT TOP 1 acvBgtKindSet FROM actVisa Z WHERE Z.acmYear=PV.acmYear AND Z.acmNo=PV.acmNo AND Z.acvNo=PV.acvNo),'0')='2' THEN (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' THEN '312' ELSE '421' END) +'.W-' ELSE (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' THEN '312' ELSE '416' END)+'.Y-' END)+LTRIM(acvOutlayYear)+SUBSTRING(acvPlanCode,4,30) ELSE (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' THEN '312'+SUBSTRING(acvPlanCode,4,30) ELSE acvPlanCode END) END)+ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')  as F_APaySubject  
       , '0-'+ acvPlanCode+ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')  as F_APaySubject  
       , PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo 
       , P.acpBgtUnitNo As acmBgtUnitNo, M.acmWorkUnitNo 
"
        ' With a batch, acmWordNum is the batch number, read through the CD alias joined further
        ' down.
        If parCsmNo > 0 Then
            strSQL = strSQL & "       , (Select Top 1 csmBatchNo From cashMain1 CM1 Where CM1.csmYear=CD.csmYear And CM1.csmNo=CD.csmNo ) As acmWordNum 
"
        Else
            ' Without a batch, the first non-empty word number is converted to int, and a
            ' non-numeric value makes the query fail.
            strSQL = strSQL & "       , CONVERT(int,IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum)) As acmWordNum 
"
        End If
        ' Only actPayVisa is read, so no DataKind column is returned, and ChkAccExchNo_BELBERA
        ' needs none.
        strSQL = strSQL & "   FROM actPayVisa PV  
"
        If parCsmNo > 0 Then
            ' The batch join replaces the apply and payment filters that follow.
            strSQL = strSQL & " Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo 
                           And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  
                           And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo 
                           And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo & "
"
        End If
        ' Inner joins to actPay and actMain drop any line that lacks them.
        strSQL = strSQL & "               Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo 
               Join actMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)  
               Left Join actMain1 M1 ON M1.acmYear=PV.acmYear AND M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=PV.acmNo1 
               Left Join actMain2 M2 ON M2.acmYear=PV.acmYear AND M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo ) AND M2.acmNo1=PV.acmNo1 AND M2.acmNo2=PV.acmNo2 
       Where 1=1 
"
        If parCsmNo = 0 Then
            ' Unlike GetPayVisaDT, no acpPayNoPrv filter is applied, and acpPayNo is always part
            ' of it.
            strSQL = strSQL & "       And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & "
         And PV.acpPayYear=" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo
        End If
        If parAcpProdVisaKind <> Nothing Then
            ' Single quotes are doubled because the kind is placed in the SQL as a literal.
            strSQL = strSQL & " And IsNull(P.acpProdVisaKind,'0') = '" & Replace(parAcpProdVisaKind, "'", "''") & "'"
        End If

        ' This overwrites the CommandText of the caller's shared command, replacing whatever query
        ' ran on it before.
        parSqlCm.CommandText = strSQL
        Return ToolsFun.MsDbFun.GetDbTable(parSqlCm, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' This adds one VarChar parameter per field, named '@' plus the column name. DBNull values
    ''' become '', so these fields are stored empty rather than NULL.
    ''' </summary>
    Private Shared Sub AddVarCharParameters(ByVal parCm As SqlClient.SqlCommand, ByVal parRow As DataRow, ByVal ParamArray parFields() As String)
        For Each strField As String In parFields
            ' Looking up a field name that is not a column of parRow throws. Every listed name
            ' must exist in the row, for example F_ApplyUnit even when the unit is sent empty.
            parCm.Parameters.Add("@" & strField, SqlDbType.VarChar).Value = parRow(strField) & ""
        Next
    End Sub

End Class
