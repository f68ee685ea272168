' Sends the payment-detail lines of a case, or of a cash batch, to a set of year-prefixed
' accounting tables, and removes them again. GetPayVisaDT builds the source rows from actPayVisa,
' its adjustment table actPayVisa1, the payment, case and department tables. ChkAccExchNo takes
' those rows, reuses or allocates a visa number, inserts one header and then detail, exchange and
' abatement records per row, and writes the number back onto actPayVisa. DeleteAccVisaData undoes
' this, but first refuses if any linked detail is already referenced by a voucher. Both writers
' use the same table prefix rule, the same filter shapes, the optional XACT_ABORT prefix and the
' same transaction-ownership pattern.
Imports System.Text
Imports System.Data.SqlClient
Imports ToolsFun



''' <summary>
''' All members are Shared and keep no state between calls; the only link between the two writers is
''' the FK_VisaNo/FK_DetailNo pair that ChkAccExchNo stores on actPayVisa and DeleteAccVisaData
''' later joins on and clears.
''' </summary>
Public Class PayVisaToAccData

    ''' <summary>
    ''' Removes the accounting records linked to the selected actPayVisa rows and clears their
    ''' links. With parCsmNo &gt; 0 the rows are those of that cash batch; otherwise they are chosen
    ''' by year, case number (acmNoPrv, falling back to acmNo), pay year and pay number. It returns
    ''' "" on success and throws on any failure, including when a linked detail is already used by a
    ''' voucher.
    ''' </summary>
    Public Shared Function DeleteAccVisaData(ByVal parAcmYear As Integer, _
        Optional ByVal parAcmNoPrv As Integer = 0, _
         Optional ByVal parAcmNo1 As Integer = 0, _
         Optional ByVal parAcmNo2 As Integer = 0, _
         Optional ByVal parAcpPayYear As Integer = 0, _
         Optional ByVal parAcpPayNo As Integer = 0, _
         Optional ByVal parCsmNo As Integer = 0, _
         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
         Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim sqlExec As Object = ""
        ' When the "SentToAccByXACT" setting is "1", every batch sent below starts with SET
        ' XACT_ABORT ON, so SQL Server rolls back the whole transaction on a runtime error instead
        ' of only the failing statement.
        Dim tmpSetVal As String = System.Configuration.ConfigurationSettings.AppSettings("SentToAccByXACT")
        If tmpSetVal = "1" Then
            sqlExec = "SET XACT_ABORT ON ;"
        End If

        Dim intPK_VisaNo As Integer = 0
        Dim strAcmYearSys As String

        '''''''''''''''''''''''''''''Del '''''''''''''''''''''''''''''''
        Dim CondSql As String
        ' The cash-batch filter matches a row only when a cashDtl1 line of that batch, looked up
        ' in year parAcmYear, carries the same full key (case, sub-case, sub-sub-case, pay year,
        ' pay number, sub number).
        If parCsmNo > 0 Then
            CondSql = " And Exists (Select * " & _
                "From cashDtl1 CD1 " & _
                "Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo & vbCrLf & _
                      "                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo " & vbCrLf & _
                      "                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 " & vbCrLf & _
                      "                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 " & vbCrLf & _
                      "                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  " & vbCrLf & _
                      "              ) " & vbCrLf
        Else
            ' Without a cash batch, the row must match the case through IsNull(acmNoPrv, acmNo),
            ' so a row with a previous case number is found under that number rather than under
            ' its own acmNo.
            CondSql = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & vbCrLf & _
                "             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & vbCrLf
        End If
        ' Builds the year prefix for the accounting tables from the last three digits of the
        ' zero-padded year: 113 gives "0113" and then "Y113"; 2024 gives "02024" and then "Y024";
        ' 5 gives "05" and then "Y05".
        strAcmYearSys = "Y" & Strings.Right("0" & CStr(parAcmYear), 3)

        ' Only when this flag is True does the method commit, roll back and dispose the command,
        ' transaction and connection itself. Otherwise the caller's transaction is left open for
        ' the caller to finish.
        Dim tmpHasTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)
        ' This guard query looks for an exchange record of voucher kind 1 that offsets one of the
        ' selected details. It matches through the visa number and the detail number, which
        ' defaults to acvSubNo*100+acpPayNo (sub 3, pay 7 gives 307). It joins to the voucher
        ' header so that the voucher's make code can be reported.
        Dim tmpExistDataSql As String = " SELECT TOP 1 PV.*, M.F_MakeCode " & vbCrLf &
               "       FROM actPayVisa PV   " & vbCrLf &
               "               Join " & strAcmYearSys & "_AccExch D ON D.F_AbatedVouKind=1 AND D.F_AbatedMainNo=PV.FK_VisaNo  " & vbCrLf &
               "                               AND D.F_AbatedDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo)  " & vbCrLf &
               "                               AND PV.acpPayYear=" & parAcmYear & vbCrLf &
               "               Join " & strAcmYearSys & "_AccMain M ON D.PFK_MainNo=M.PK_MainNo AND D.F_VouKind=M.F_VouKind  " & vbCrLf &
               "       Where 1=1 " & CondSql
        Dim tmpDT As DataTable
        Try
        With parSqlCm
            .CommandText = sqlExec & vbCrLf & tmpExistDataSql
        End With
        tmpDT = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)
        ' If any detail has already been offset by a voucher, an exception is thrown before
        ' anything is deleted. Its message contains the pay number, the detail number, the make
        ' code, the visa number and the year and case.
        If tmpDT.Rows.Count > 0 Then
            Throw New Exception("[傳送至會計系統訊息]本報支(" & tmpDT.Rows(0)("acpPayNo") & ")明細(" & tmpDT.Rows(0)("acvNo") & "-" & tmpDT.Rows(0)("acvSubNo") & ")科目已開立傳票(" & tmpDT.Rows(0)("F_MakeCode") & ")(" & tmpDT.Rows(0)("FK_VisaNo") & ")作業,無法變更(" & tmpDT.Rows(0)("acmYear") & "-" & tmpDT.Rows(0)("acmNo") & ")!!")
        End If
        ' The largest visa number among the selected rows is read now, because the final Update
        ' nulls FK_VisaNo. After that Update, the header could no longer be located.
        tmpExistDataSql = " SELECT Max(FK_VisaNo) As FK_VisaNo  " & vbCrLf &
          "       FROM actPayVisa PV   " & vbCrLf &
          "       Where 1=1 " & CondSql
        With parSqlCm
            .CommandText = sqlExec & vbCrLf & tmpExistDataSql
        End With
        tmpDT = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)
        If tmpDT.Rows.Count > 0 Then
            ' If the rows have no visa number, Val of the empty text gives 0. The header delete
            ' below then matches no PK_VisaNo of 0 unless such a row exists.
            intPK_VisaNo = Val(tmpDT.Rows(0)("FK_VisaNo") & "")
        End If

        tmpExistDataSql = ""
        ' The deletes join through PV.FK_VisaNo and the detail number, so they must run before the
        ' Update at the end clears those columns. Only details of voucher kinds 1 and 2 are
        ' removed.
        tmpExistDataSql &= " Delete " & strAcmYearSys & "_VisaDetail " & _
            "From actPayVisa PV " & vbCrLf & _
        "                   Join " & strAcmYearSys & "_VisaDetail D ON D.PFK_VisaNo=PV.FK_VisaNo and D.F_VouKind<=2 " & vbCrLf & _
        "                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) " & vbCrLf & _
        "                           AND PV.acpPayYear=" & parAcmYear & vbCrLf & _
        "       Where 1=1 " & CondSql
        tmpExistDataSql &= ";"
        '20150605補刪除 該驗收單已開立其他類送會計的會計傳票之參考帳
        tmpExistDataSql &= " Delete " & strAcmYearSys & "_AccExch " & _
           "From actPayVisa PV " & vbCrLf & _
       "                   Join  " & strAcmYearSys & "_AccExch D ON D.PFK_MainNo=PV.FK_VisaNo and D.F_VouKind<=2  " & vbCrLf & _
       "                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND PV.acpPayYear=" & parAcmYear & vbCrLf & _
       "       Where 1=1 " & CondSql
        ' Exchange records are removed by their main number and detail number. Unlike the guard
        ' query, this uses PFK_MainNo, not the abated columns.
        tmpExistDataSql &= ";"

        ' Abatement rows are removed only where both the group side and the member side point at
        ' the same visa and detail with voucher kind 1. This is the self-referencing shape that
        ' ChkAccExchNo inserts.
        tmpExistDataSql &= " Delete " & strAcmYearSys & "_AbateRelation " & _
            "FROM actPayVisa PV  " & vbCrLf & _
           "                   Join " & strAcmYearSys & "_AbateRelation D ON D.PFK_MainNo=PV.FK_VisaNo  " & vbCrLf & _
           "                           AND D.PFK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND D.PFK_VouKind=1 AND PV.acpPayYear=" & parAcmYear & vbCrLf & _
           "                           AND D.PFK_GroupMainNo=PV.FK_VisaNo AND D.PFK_GroupDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) " & vbCrLf & _
           "                           AND D.PFK_GroupVouKind=1 " & vbCrLf & _
           "       Where 1=1 " & CondSql
        tmpExistDataSql &= ";"
        ' The header is dropped only when no VisaDetail row still refers to it. If other payments
        ' share the visa number, the header survives and only this payment's details are gone.
        tmpExistDataSql &= " Delete " & strAcmYearSys & "_VisaMain  " & vbCrLf & _
            "             From " & strAcmYearSys & "_VisaMain D WHERE D.PK_VisaNo=" & intPK_VisaNo & vbCrLf & _
            "                       AND D.PK_VisaNo NOT IN (SELECT PFK_VisaNo From " & strAcmYearSys & "_VisaDetail) "
        tmpExistDataSql &= ";"
        ' This Update clears both link columns last. A later ChkAccExchNo call then treats these
        ' rows as unsent and computes the detail number again from acvSubNo*100+acpPayNo.
        tmpExistDataSql &= " Update actPayVisa Set FK_VisaNo=Null, FK_DetailNo=Null    " & vbCrLf & _
            "          From actPayVisa PV  Where 1=1 " & CondSql
            ' All five statements go out in one batch under the same command, so with XACT_ABORT
            ' on, a failure in any one of them aborts the rest.
            parSqlCm.CommandText = sqlExec & vbCrLf & tmpExistDataSql
            ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)

            If tmpHasTrans Then
                parSqlTrans.Commit()
            End If
            Return ""
        Catch ex As Exception
            ' The rollback happens only when this method owns the transaction; otherwise the
            ' exception is rethrown and the caller decides.
            If tmpHasTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' The owned connection is both closed and disposed here. The caller's objects are left
            ' untouched when the flag is False.
            If tmpHasTrans Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Sends the selected payment details to the accounting tables and returns the visa number
    ''' through parNewVisaNo. It finds an existing visa header or allocates a new number, inserts a
    ''' header when needed, then writes a VisaDetail, AccExch and AbateRelation row per detail and
    ''' links each actPayVisa row. There is no Return statement, so a successful call yields
    ''' Nothing; failures surface only as exceptions.
    ''' </summary>
    Public Shared Function ChkAccExchNo(ByVal parAcmYear As Integer, _
        Optional ByVal parAcmNoPrv As Integer = 0, _
        Optional ByVal parAcvNo As Integer = 0, _
        Optional ByVal parAcmNo1 As Integer = 0, _
         Optional ByVal parAcvNo1 As Integer = 0, _
         Optional ByVal parAcmNo2 As Integer = 0, _
         Optional ByVal parAcvNo2 As Integer = 0, _
         Optional ByVal parAcpPayYear As Integer = 0, _
         Optional ByVal parAcpPayNo As Integer = 0, _
         Optional ByVal parAcvSubNo As Integer = 0, _
         Optional ByVal parCsmNo As Integer = 0, _
         Optional ByVal parAcpProdVisaKind As String = Nothing, _
         Optional ByVal parSendBgtDepFlag As String = "1", _
         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
         Optional ByRef parSqlTrans As SqlTransaction = Nothing, _
         Optional ByRef parNewVisaNo As Integer = 0) As String
        Dim sqlExec As String = ""
        ' This is the same XACT_ABORT switch as in DeleteAccVisaData. Every batch below is
        ' prefixed with it, including the counter updates.
        Dim tmpSetVal As String = System.Configuration.ConfigurationSettings.AppSettings("SentToAccByXACT")
        If tmpSetVal = "1" Then
            sqlExec = "SET XACT_ABORT ON ;"
        End If

        ' This separate connection is used only to create a missing number-counter table, outside
        ' the caller's transaction.
        Dim accCn As SqlClient.SqlConnection = MyDBTools.DBSQLTool.NewCn("AccSysDbCn")
        Dim VisaDT, paramDT As DataTable

        Dim strAcmYearSys As String
        Dim CondSql As String
        Dim strSQL As String = ""
        ' The cash-batch filter is the same as in DeleteAccVisaData.
        If parCsmNo > 0 Then
            CondSql = " And Exists (Select * " & _
                "From cashDtl1 CD1 " & _
                "Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo & vbCrLf & _
                      "                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo " & vbCrLf & _
                      "                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 " & vbCrLf & _
                      "                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 " & vbCrLf & _
                      "                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  " & vbCrLf & _
                      "              ) " & vbCrLf
            ' Inside a cash batch, rows whose payment has acpProdVisaKind '0' (or null) are
            ' excluded from the existing-visa lookup.
            CondSql &= _
                " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & _
                 "And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='0' )"
        Else

            ' For kind "0" the filter covers the whole case and pay year without a pay number. It
            ' excludes payments of kind '1', so all kind-0 payments of the case can share one visa
            ' number. GetPayVisaDT still limits the rows it loads to parAcpPayNo.
            If parAcpProdVisaKind = "0" Then
                CondSql = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & vbCrLf & _
                      "             And PV.acpPayYear =" & parAcpPayYear & vbCrLf
                CondSql &= _
               " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & _
                "And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='1' )"
            Else
                ' Any other kind, including Nothing, narrows the filter to the single payment
                ' parAcpPayNo.
                CondSql = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & vbCrLf & _
               "             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & vbCrLf
            End If

        End If

        ' This uses the same year-prefix rule as DeleteAccVisaData, so both methods address the
        ' same tables for one year.
        strAcmYearSys = "Y" & Strings.Right("0" & CStr(parAcmYear), 3)
        ' Only when this flag is True does the method commit, roll back and dispose the objects,
        ' as in DeleteAccVisaData.
        Dim tmpHasTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        ' Loads the source rows. 0 is passed for the previous pay number, and parAcpProdVisaKind
        ' is passed on as a filter.
        VisaDT = GetPayVisaDT(parAcmYear, _
         parAcmNoPrv, _
        parAcvNo, _
        parAcmNo1, _
         parAcvNo1, _
         parAcmNo2, _
         parAcvNo2, _
         parAcpPayYear, _
         parAcpPayNo, _
         parAcvSubNo, _
         0, _
         parCsmNo, parAcpProdVisaKind, parSqlCm, parSqlCn, parSqlTrans)
        ' The rows are ordered by detail number and copied into a fresh table, so the inserts
        ' below run in ascending detail order.
        Dim tmpSortDataRow() As DataRow = VisaDT.Select("", "FK_DetailNo")
        Dim tmpNewDT As DataTable = VisaDT.Clone
        For Each dr As DataRow In tmpSortDataRow
            ' Both dates are stamped with today's date before insertion. This replaces the mark
            ' date and the blank pass-date placeholder that the query produced, so every detail,
            ' exchange and abatement row carries the sending date.
            dr("F_PassDate") = Format(Date.Now, "yyyy/MM/dd")
            dr("F_MakeDate") = Format(Date.Now, "yyyy/MM/dd")
            tmpNewDT.ImportRow(dr)
        Next

        ' From here on VisaDT holds only the sorted, date-stamped copies.
        VisaDT = tmpNewDT
        Dim intPK_VisaNo As Integer

        Try
            ' First choice for the visa number: a row matching the filter that already points at
            ' an existing VisaMain header.
            strSQL = " Select Top 1 IsNull(FK_VisaNo,0) FROM actPayVisa PV " & vbCrLf & _
               "                   Join " & strAcmYearSys & "_VisaMain ON FK_VisaNo=PK_VisaNo " & vbCrLf & _
               "           Where 1=1 And IsNull(FK_VisaNo,0)>0 " & CondSql
            parSqlCm.CommandText = sqlExec & vbCrLf & strSQL
            intPK_VisaNo = ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans, -1)

            ' Second choice: the largest visa number already used by any row of the same cash
            ' batch, or of the same case and pay year. Without a cash batch no pay number is
            ' applied, so a new payment joins the visa of an earlier payment of that case.
            If Val(intPK_VisaNo & "") <= 0 Then
                strSQL = " Select Max(IsNull(FK_VisaNo,0)) From actPayVisa PV  " & vbCrLf & _
                 "               Join " & strAcmYearSys & "_VisaMain ON FK_VisaNo=PK_VisaNo  " & vbCrLf
                If parCsmNo > 0 Then
                    strSQL &= " Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo " & vbCrLf & _
                        "                           And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  " & vbCrLf & _
                        "                           And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                        "                           And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo & vbCrLf
                End If
                strSQL &= "           Where 1=1 "
                ' Without a cash batch only rows that already carry a visa number are considered,
                ' and kind "0" again excludes payments of kind '1'.
                If parCsmNo = 0 Then
                    strSQL = strSQL & "  And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & vbCrLf & _
                       "                   And PV.acpPayYear=" & parAcpPayYear & " And IsNull(FK_VisaNo,0)>0 "
                    If parAcpProdVisaKind = "0" Then
                        strSQL &= " And Not Exists ( Select * From actPay PD where PD.acmYear=PV.acmYear And PD.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And PD.acpPayYear=PV.acpPayYear And PD.acpPayNo =PV.acpPayNo  And IsNull(PD.acpProdVisaKind, '0') ='1' )"
                    End If

                End If
                parSqlCm.CommandText = sqlExec & vbCrLf & strSQL
                intPK_VisaNo = Val(ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans, -1) & "")
            End If

            Dim tmpVisaMainNo As Integer = 0
            ' When no visa number can be reused, a new one is taken from the per-year counter
            ' table.
            If Val(intPK_VisaNo & "") <= 0 Then
                Try
                    ' The counter is read as the largest F_CurNewNo; an empty table gives 0.
                    tmpVisaMainNo = Val(ToolsFun.MsDbFun.GetDbVal(" Select Max(ISNULL(F_CurNewNo,0)) From " & strAcmYearSys & "_VisaNewMainNo ", Nothing, parSqlCn, parSqlTrans, -1) & "")
                Catch ex As SqlException
                    ' SQL Server error 208 (invalid object name) means the counter table does not
                    ' exist for this year, so it is created on the separate connection. Other SQL
                    ' errors are swallowed here and leave the counter at 0.
                    If ex.Number = 208 Then
                        Dim strSql_CR As String
                        strSql_CR = _
                   "  CREATE TABLE [dbo].[" & strAcmYearSys & "_VisaNewMainNo]( " & vbCrLf & _
                   "           " & vbTab & "[F_CurNewNo] [int] NOT NULL  " & vbCrLf & _
                   "         ) ON [PRIMARY]  " & vbCrLf

                        ToolsFun.MsDbFun.GetDbExec(strSql_CR, Nothing, accCn, Nothing, -1)
                    End If
                End Try

                ' A counter below 1 is seeded from the highest PFK_VisaNo in VisaDetail plus one.
                ' For example, a highest PFK_VisaNo of 40 gives 41, and a counter row is inserted
                ' holding 42.
                If tmpVisaMainNo < 1 Then
                    tmpVisaMainNo = ToolsFun.MsDbFun.GetDbVal(" Select IsNull(MAX(IsNull(PFK_VisaNo,0)),0)+1 From " & strAcmYearSys & "_VisaDetail", Nothing, parSqlCn, parSqlTrans, -1)
                    ToolsFun.MsDbFun.GetDbVal(sqlExec & vbCrLf & _
                        " Insert " & strAcmYearSys & "_VisaNewMainNo (F_CurNewNo) VALUES (" & tmpVisaMainNo + 1 & ") ", Nothing, parSqlCn, parSqlTrans, -1)
                End If

                ' The counter always moves one past the number being used. A counter of 57 gives
                ' visa number 57 and stores 58; after seeding, it stores 42 again over the 42 just
                ' inserted.
                ToolsFun.MsDbFun.GetDbExec(sqlExec & vbCrLf & _
                    " Update " & strAcmYearSys & "_VisaNewMainNo Set F_CurNewNo =" & tmpVisaMainNo + 1, Nothing, parSqlCn, parSqlTrans, -1)


                ' Inserts one header for the new number, taken from the first row the select
                ' returns. Dates are built as zero-padded text, so a mark date of 2024-05-09
                ' becomes '2024/05/09'.
                strSQL = " Insert into " & strAcmYearSys & "_VisaMain  " & vbCrLf & _
                "               (PK_VisaNo, F_MakeDate, F_ApplyUnit, F_MainMemo, F_CreateUser, F_CreateDate  " & vbCrLf & _
                "               , F_ModifyUser, F_ModifyDate, F_DepanNo, F_Worker, F_BudgetMoney, F_VisaKind)  " & vbCrLf
                ' A cash-batch header takes its memo from the cash batch first. F_DepanNo is the
                ' kind digit plus the order batch number of phase '1', for example kind '0' and
                ' batch '0042' give '90042'.
                If parCsmNo > 0 Then
                    strSQL &= " Select Top 1 " & tmpVisaMainNo & " As PK_VisaNo  " & vbCrLf & _
                        "       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  " & vbCrLf
                    ' When parSendBgtDepFlag is not "1", the apply unit is sent as an empty string
                    ' instead of 'U-' plus the budget or work unit.
                    If parSendBgtDepFlag = "1" Then
                        strSQL &= "      , 'U-'+ IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo) as F_ApplyUnit  " & vbCrLf
                    Else
                        strSQL &= "      , '' " & vbCrLf
                    End If

                    strSQL &= "      , Left(IsNull(CM1.csmMemo,IsNull(P.acpMemo,M.acmMemo)),60) as F_MainMemo  " & vbCrLf & _
                        "       , P.acpCreateUser as F_CreateUser  " & vbCrLf & _
                        "       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  " & vbCrLf & _
                        "       , P.acpModifyUser as F_ModifyUser  " & vbCrLf & _
                        "       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  " & vbCrLf & _
                        "       --, (Select Top 1 CO.cnOrderBatchNo+''+ Case   when CO.cskKind ='0' then 'A'  when  CO.cskKind ='1'  then 'B' when  CO.cskKind ='3'  then 'C' else 'D' end  From cashOrderNo CO Where CO.csmNo= CM1.csmNo  AND CO.cnYear=CM1.csmYear  ) As F_DepanNo  " & vbCrLf & _
                        "       , (Select Top 1 Case   when CO.cskKind ='0' then '9'  when  CO.cskKind ='1'  then '1' when  CO.cskKind ='2'  then '2' else '3' end  + ''+ CO.cnOrderBatchNo From cashOrderNo CO Where CO.csmNo= CM1.csmNo  AND CO.cnYear=CM1.csmYear  and  CO.cnPhase='1') As F_DepanNo --20150720改(會計系統似乎不支援ABC，且原本的沒有指定cnPhase=1 有可能會撈到領用 " & vbCrLf & _
                        "       , M.acmWorkUserNo As F_Worker,0 as F_BudgetMoney  " & vbCrLf & _
                        "       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  " & vbCrLf
                    ' The cash batch drives this select; the visa, payment and case rows are
                    ' left-joined, so the batch is selected in year parAcmYear.
                    strSQL &= " From cashMain1 CM1 Join cashDtl1 CD1 On CM1.csmYear=CD1.csmYear And CM1.csmNo=CD1.csmNo And CM1.csmYear=" & parAcmYear & " And CM1.csmNo=" & parCsmNo & vbCrLf & _
                        "               Left Join actPayVisa PV On PV.acmYear=CD1.acmYear And PV.acmNo=CD1.acmNo And PV.acvNo=CD1.acvNo" & vbCrLf & _
                        "                                           And PV.acmNo1=CD1.acmNo1 And PV.acvNo1=CD1.acvNo1 " & vbCrLf & _
                        "                                           And PV.acmNo2=CD1.acmNo2 And PV.acvNo2=CD1.acvNo2" & vbCrLf & _
                        "                                           And PV.acpPayYear=CD1.acpPayYear And PV.acpPayNo=CD1.acpPayNo And PV.acvSubNo=CD1.acvSubNo " & vbCrLf & _
                        "           Left Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                        "                                   And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo  " & vbCrLf & _
                        "           Left Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  " & vbCrLf
                Else
                    ' Without a cash batch, the header comes from the payment and its case.
                    ' F_DepanNo falls back from the top word number to the source word number to
                    ' the word number, and empty strings count as missing through NULLIF.
                    strSQL &= " Select Top 1 " & tmpVisaMainNo & " As PK_VisaNo  " & vbCrLf & _
                        "       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  " & vbCrLf
                    If parSendBgtDepFlag = "1" Then
                        strSQL &= "      , 'U-'+ IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo) as F_ApplyUnit  " & vbCrLf
                    Else
                        strSQL &= "      , '' " & vbCrLf
                    End If
                    strSQL &= "      , Left(IsNull(P.acpMemo,M.acmMemo),60) as F_MainMemo  " & vbCrLf & _
                        "       , P.acpCreateUser as F_CreateUser  " & vbCrLf & _
                        "       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  " & vbCrLf & _
                        "       , P.acpModifyUser as F_ModifyUser  " & vbCrLf & _
                        "       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  " & vbCrLf & _
                        "       , IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) as F_DepanNo  " & vbCrLf & _
                        "       , M.acmWorkUserNo as F_Worker,0 as F_BudgetMoney  " & vbCrLf & _
                        "       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  " & vbCrLf & _
                        "   FROM actPay P  " & vbCrLf & _
                        "               Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  " & vbCrLf & _
                        "               Join actPayVisa PV On P.acmYear=PV.acmYear and P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                        "       Where 1=1 " & vbCrLf
                    ' The header select is restricted to the single payment parAcpPayNo, even when
                    ' parAcpProdVisaKind is "0".
                    strSQL &= " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & vbCrLf & _
                          "             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & vbCrLf
                End If

                strSQL &= ";"
                parSqlCm.CommandText = sqlExec & vbCrLf & strSQL
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)
            Else
                tmpVisaMainNo = intPK_VisaNo
            End If

            ' The chosen number, whether reused or newly allocated, is handed back to the caller
            ' through the ByRef parameter.
            parNewVisaNo = tmpVisaMainNo

            Dim tmpFK_NewDetailNo As String = "", tmpMoneyRatio As String = ""
            Dim tmpDeliveryMemo As String = "", tmpMemo As String = ""
            Dim tmpDepSubject As String
            ' Each detail is written in its own batch of four statements: a link update, a
            ' VisaDetail insert, an AccExch insert and an AbateRelation insert. A failure stops
            ' the loop and reaches the Catch below.
            For intI As Integer = 0 To VisaDT.Rows.Count - 1
                ' The link update targets actPayVisa by acmYear, acmNo, acvNo, acvSubNo,
                ' acpPayYear and acpPayNo, even for rows that came from the adjustment table. An
                ' existing FK_DetailNo is kept; otherwise it becomes acvSubNo*100+acpPayNo.
                strSQL = _
            " Update actPayVisa SET FK_VisaNo= " & tmpVisaMainNo & vbCrLf & _
                "                   , FK_DetailNo=IsNull(actPayVisa.FK_DetailNo,actPayVisa.acvSubNo*100+actPayVisa.acpPayNo) " & vbCrLf & _
                "           WHERE acmYear=" & VisaDT.Rows(intI)("acmYear") & " And acmNo=" & VisaDT.Rows(intI)("acmNo") & _
                " AND acvSubNo=" & VisaDT.Rows(intI)("acvSubNo") & " AND acpPayNo=" & VisaDT.Rows(intI)("acpPayNo") & _
                " AND acpPayYear=" & VisaDT.Rows(intI)("acpPayYear") & " AND acvNo=" & VisaDT.Rows(intI)("acvNo") & ";"


                ' Text values are quoted through SqlText, or through Replace for memo and payee.
                ' Amount columns are inserted as bare numbers.
                strSQL &= " Insert Into " & strAcmYearSys & "_VisaDetail " & vbCrLf & _
                    "                   ( PFK_VisaNo, PK_DetailNo, F_VouKind " & vbCrLf & _
                    "                       , F_TopSubject " & vbCrLf & _
                    "                       , F_DetailSubject, F_OtherSubject, F_ApplyMoney  " & vbCrLf & _
                    "                       , F_MakeDate, F_IsPass, F_PassMoney, F_PassDate " & vbCrLf & _
                    "                       , F_Memo, F_Payee, F_PaySource  " & vbCrLf & _
                    "                       , F_AdjustMoney, F_Worker, F_OrderNo " & vbCrLf & _
                    "                       , F_PayStyle, F_APaySubject " & vbCrLf & _
                    "                   ) " & vbCrLf & _
                    "           Values " & vbCrLf & _
                    "               ( " & vbCrLf

                ' The top subject is the budget unit when one is present, otherwise the work unit,
                ' and an empty string when parSendBgtDepFlag is not "1". Both IIf branches for the
                ' detail number take the same column.
                strSQL &= tmpVisaMainNo & ", " & IIf(parCsmNo > 0, VisaDT.Rows(intI)("FK_DetailNo"), VisaDT.Rows(intI)("FK_DetailNo")) & ", 1 " & vbCrLf & _
                    "," & IIf(parSendBgtDepFlag = "1", IIf(VisaDT.Rows(intI)("acmBgtUnitNo") & "" = "", "'" & SqlText(VisaDT.Rows(intI)("acmWorkUnitNo")) & "'", "'" & SqlText(VisaDT.Rows(intI)("acmBgtUnitNo")) & "'"), "''") & vbCrLf & _
                    ", '" & SqlText(VisaDT.Rows(intI)("F_DetailSubject")) & "', '" & SqlText(VisaDT.Rows(intI)("F_OtherSubject")) & "', " & VisaDT.Rows(intI)("F_ApplyMoney") & vbCrLf & _
                    ", '" & SqlText(VisaDT.Rows(intI)("F_MakeDate")) & "', '" & SqlText(VisaDT.Rows(intI)("F_IsPass")) & "', " & VisaDT.Rows(intI)("F_PassMoney") & ", '" & SqlText(VisaDT.Rows(intI)("F_PassDate")) & "'" & vbCrLf & _
                    ", '" & Replace(VisaDT.Rows(intI)("F_Memo") & "", "'", "''") & "', '" & Replace(VisaDT.Rows(intI)("F_Payee") & "", "'", "''") & "', '" & SqlText(VisaDT.Rows(intI)("F_PaySource")) & "'" & vbCrLf & _
                    ", '" & SqlText(VisaDT.Rows(intI)("F_AdjustMoney")) & "', '" & SqlText(VisaDT.Rows(intI)("F_Worker")) & "', '" & SqlText(VisaDT.Rows(intI)("F_OrderNo")) & "'" & vbCrLf & _
                    ", '" & SqlText(VisaDT.Rows(intI)("F_PayStyle")) & "', '" & SqlText(VisaDT.Rows(intI)("F_APaySubject")) & "'" & vbCrLf

                strSQL &= _
                    "               ) ;"
                ' The exchange row carries the payable subject (F_APaySubject) as its detail
                ' subject, while VisaDetail received F_DetailSubject.
                strSQL &= " Insert Into " & strAcmYearSys & "_AccExch " & vbCrLf & _
                    "                   ( " & vbCrLf & _
                    "                      PFK_MainNo, PK_DetailNo, F_VouKind " & vbCrLf & _
                    "                      , F_DC, F_MakeDate, F_MakeNo " & vbCrLf & _
                    "                      , F_IsPass, F_PassDate, F_PassNo  " & vbCrLf & _
                    "                      , F_TopSubject  " & vbCrLf & _
                    "                      , F_DetailSubject, F_OtherSubject  " & vbCrLf & _
                    "                      , F_Money, F_Memo  " & vbCrLf & _
                    "                   ) " & vbCrLf & _
                    "           Values " & vbCrLf & _
                    "               ( " & vbCrLf
                ' The debit/credit flag is always '0'. F_MakeNo and F_PassNo both carry
                ' F_DepanNo of a cash batch, else the case's word number, and the amount is
                ' F_PassMoney, so it is 0 for unpassed lines.
                strSQL &= "                  " & tmpVisaMainNo & ", " & IIf(parCsmNo > 0, VisaDT.Rows(intI)("FK_DetailNo"), VisaDT.Rows(intI)("FK_DetailNo")) & ", 1 " & vbCrLf & _
                    "                   , '0' , '" & SqlText(VisaDT.Rows(intI)("F_MakeDate")) & "', '" & SqlText(VisaDT.Rows(intI)(IIf(parCsmNo > 0, "F_DepanNo", "acmWordNum"))) & "'" & vbCrLf & _
                    "                   , '" & SqlText(VisaDT.Rows(intI)("F_IsPass")) & "', '" & SqlText(VisaDT.Rows(intI)("F_PassDate")) & "', '" & SqlText(VisaDT.Rows(intI)(IIf(parCsmNo > 0, "F_DepanNo", "acmWordNum"))) & "'" & vbCrLf & _
                    "                   , " & IIf(parSendBgtDepFlag = "1", IIf(VisaDT.Rows(intI)("acmBgtUnitNo") & "" = "", "'" & SqlText(VisaDT.Rows(intI)("acmWorkUnitNo")) & "'", "'" & SqlText(VisaDT.Rows(intI)("acmBgtUnitNo")) & "'"), "''") & vbCrLf & _
                    "                   , '" & SqlText(VisaDT.Rows(intI)("F_APaySubject")) & "', '" & SqlText(VisaDT.Rows(intI)("F_OtherSubject")) & "'" & vbCrLf & _
                    "                   ,  " & VisaDT.Rows(intI)("F_PassMoney") & ", '" & Replace(VisaDT.Rows(intI)("F_Memo") & "", "'", "''") & "'" & vbCrLf & _
                    "               ) ; " & vbCrLf

                ' The abatement row links the detail to itself: the group and member keys both use
                ' this visa number, voucher kind 1 and the same detail number. DeleteAccVisaData
                ' matches exactly this shape.
                strSQL &= " Insert Into " & strAcmYearSys & "_AbateRelation " & vbCrLf & _
                "                   ( " & vbCrLf & _
                "                      PFK_GroupMainNo, PFK_GroupVouKind, PFK_GroupDetailNo " & vbCrLf & _
                "                      , PFK_MainNo, PFK_VouKind, PFK_DetailNo " & vbCrLf & _
                "                      , F_Money, F_IncurDate, F_PlanOverDate " & vbCrLf & _
                "                   ) " & vbCrLf & _
                "           Values " & vbCrLf & _
                   "               ( " & vbCrLf
                ' The amount is the pass money, and the planned end date is the blank date
                ' placeholder.
                strSQL &= "                  " & tmpVisaMainNo & ", 1 ,  " & IIf(parCsmNo > 0, VisaDT.Rows(intI)("FK_DetailNo"), VisaDT.Rows(intI)("FK_DetailNo")) & vbCrLf & _
                "                   , " & tmpVisaMainNo & ", 1 , " & IIf(parCsmNo > 0, VisaDT.Rows(intI)("FK_DetailNo"), VisaDT.Rows(intI)("FK_DetailNo")) & vbCrLf & _
                "                   , " & VisaDT.Rows(intI)("F_PassMoney") & ", '" & SqlText(VisaDT.Rows(intI)("F_PassDate")) & "', '    /  /  '" & vbCrLf & _
                "               ) ; " & vbCrLf


                ' Each statement reuses the caller's or the owned command and transaction, so all
                ' rows and the header commit or roll back together.
                parSqlCm.CommandText = sqlExec & vbCrLf & strSQL
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)
            Next

            ' Commit is reached only after every row has been written; otherwise the Catch rolls
            ' back an owned transaction and rethrows.
            If tmpHasTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If tmpHasTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If tmpHasTrans Then
                parSqlCm.Dispose()
                parSqlTrans.Dispose()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Turns any value into SQL literal text by doubling single quotes. Null or DBNull become an
    ''' empty string through the &amp; "" concatenation.
    ''' </summary>
    Private Shared Function SqlText(ByVal parValue As Object) As String
        Return Replace(parValue & "", "'", "''")
    End Function

    ''' <summary>
    ''' Builds and runs the query that returns one row per detail to be sent, with the column names
    ''' the accounting inserts expect. With parCsmNo &gt; 0 it limits the rows to that cash batch,
    ''' otherwise to one year, case, pay year and pay number. A non-empty parAcpProdVisaKind adds a
    ''' payment-kind filter.
    ''' </summary>
    Public Shared Function GetPayVisaDT(ByVal parAcmYear As Integer, _
                        Optional ByVal parAcmNoPrv As Integer = 0, _
                        Optional ByVal parAcvNo As Integer = 0, _
                        Optional ByVal parAcmNo1 As Integer = 0, _
                         Optional ByVal parAcvNo1 As Integer = 0, _
                         Optional ByVal parAcmNo2 As Integer = 0, _
                         Optional ByVal parAcvNo2 As Integer = 0, _
                         Optional ByVal parAcpPayYear As Integer = 0, _
                         Optional ByVal parAcpPayNo As Integer = 0, _
                         Optional ByVal parAcvSubNo As Integer = 0, _
                         Optional ByVal parAcpPayNoPrv As Integer = 0, _
                         Optional ByVal parCsmNo As Integer = 0, _
                         Optional ByVal parAcpProdVisaKind As String = Nothing, _
                         Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim strSQL As New StringBuilder
        With strSQL
            .AppendLine("")

            ' PFK_VisaNo is always 0 here; ChkAccExchNo supplies the real visa number when
            ' inserting.
            .AppendLine(" SELECT 0 As  PFK_VisaNo ")
            .AppendLine("       , IsNull(PV.FK_DetailNo, PV.acvSubNo*100+PV.acpPayNo) As FK_DetailNo  ")
            .AppendLine("       , 1 As  F_VouKind  ")
            .AppendLine("       , BD.dptAliasNo as F_TopSubject ")
            .AppendLine("       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' Then '0-1154.1-' ")
            .AppendLine("       " & vbTab & vbTab & "Else")
            .AppendLine("                   '0-5.1.' --+  SUBSTRING(PV.acvPlanCode,5,30) ")
            .AppendLine("               End)")
            .AppendLine("               + SUBSTRING(acvPlanCode,5,2) +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')")
            .AppendLine("           As F_DetailSubject ")
            ' The other subject is null for plan codes starting with 'P-02' and is the full plan
            ' code otherwise.
            .AppendLine("        , (Case When PV.acvPlanCode Like 'P-02%' Then Null Else PV.acvPlanCode End) As F_OtherSubject")
            .AppendLine("       , PV.acvMoney As F_ApplyMoney ")
            .AppendLine("       , (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  ")
            ' An unpassed or null pass flag gives a pass amount of 0. Otherwise the pass amount is
            ' the full detail amount.
            .AppendLine("       , P.acpPassFlag As F_IsPass,(CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN 0 ELSE PV.acvMoney END) as F_PassMoney  ")
            ' An unpassed line gets the blank date placeholder; a passed line gets its mark date
            ' as zero-padded yyyy/mm/dd text.
            .AppendLine("       , (CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN '    /  /  ' ELSE (RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) END) as F_PassDate ")
            ' The memo falls back from the detail memo to the payment memo to the case memo and is
            ' cut to 120 characters.
            .AppendLine("       , Left(ISNULL(PV.acvMemo,ISNULL(P.acpMemo,M.acmMemo)),120) as F_Memo  ")
            ' For cases of kind 'Trl1' the payee is the text after the last underscore.
            ' 'ABC_DEF_XYZ' reversed is 'ZYX_FED_CBA', the underscore is at position 4, SUBSTRING
            ' from 0 with length 4 yields 'ZYX', and reversing gives 'XYZ'. A name without an
            ' underscore gives ''. Other cases use the sub-sub-case payee first, then the sub-case
            ' payee, then the case payee.
            .AppendLine("       , (CASE WHEN M.acmKidNum = 'Trl1'")
            .AppendLine("          Then REVERSE(SUBSTRING( ISNULL(REVERSE(M.acmPayName),''),0,CHARINDEX('_' ,ISNULL(REVERSE(M.acmPayName),''),0) ))")
            .AppendLine("          Else ISNULL(M2.acmPayName,ISNULL(M1.acmPayName,M.acmPayName)) ")
            .AppendLine("          End) As F_Payee")
            ' Only the first character of the budget source code is sent as the pay source.
            .AppendLine("       , Left(PV.acvBgtSourceCode, 1) As F_PaySource  ")
            .AppendLine("       , 0 As F_AdjustMoney, M.acmWorkUserNo As F_Worker  ")
            ' The order number is the same value as the detail number.
            .AppendLine("       , IsNull(PV.FK_DetailNo, PV.acvSubNo * 100 + PV.acpPayNo) As F_OrderNo  ")
            .AppendLine("       , acvPrePayFlag As F_PayStyle  ")
            ' The payable subject is built like F_DetailSubject, except that the non-prepayment
            ' prefix ends in '-' instead of '.'.
            .AppendLine("       , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' Then '0-1154.1-' ")
            .AppendLine("       " & vbTab & vbTab & "Else")
            .AppendLine("                   '0-5.1-' --+  SUBSTRING(PV.acvPlanCode,5,30) ")
            .AppendLine("               End)")
            .AppendLine("               + SUBSTRING(acvPlanCode,5,2) +ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),'')")
            .AppendLine("           As F_APaySubject ")
            .AppendLine("       , PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo ")
            ' Both unit columns are department aliases prefixed with 'U-'. The budget unit comes
            ' from the BD join, which prefers the row's budget department, then the case's budget
            ' unit, then its work unit.
            .AppendLine("       , 'U-' + BD.dptAliasNo As acmBgtUnitNo, 'U-'+ WD.dptAliasNo As acmWorkUnitNo ")

            ' For a cash batch, acmWordNum holds the batch number and F_DepanNo holds the kind
            ' digit plus the phase-'1' order batch number; ChkAccExchNo writes F_DepanNo into the
            ' exchange row.
            If parCsmNo > 0 Then
                .AppendLine("       , (Select Top 1 csmBatchNo From cashMain1 CM1 Where CM1.csmYear=CD.csmYear And CM1.csmNo=CD.csmNo ) As acmWordNum ")
                .AppendLine("       -- ,(Select Top 1 '' + CO.cskKind + CO.cnOrderBatchNo From cashOrderNo CO")
                .AppendLine("       --                                                   Where CO.csmNo= CD.csmNo  AND CO.cnYear=CD.csmYear) As F_DepanNo")
                '20150720改(會計系統似乎不支援ABC，且原本的沒有指定cnPhase=1 有可能會撈到領用)
                .AppendLine("  , (Select Top 1 Case   when CO.cskKind ='0' then '9'  when  CO.cskKind ='1'  then '1' when  CO.cskKind ='2'  then '2' else '3' end  + ''+ CO.cnOrderBatchNo From cashOrderNo CO Where CO.csmNo= CD.csmNo  AND CO.cnYear=CD.csmYear  and  CO.cnPhase='1') As F_DepanNo --20150720改(會計系統似乎不支援ABC，且原本的沒有指定cnPhase=1 有可能會撈到領用 ")
            Else
                ' Outside a cash batch the word number is converted to int, after falling back
                ' from the top word number to the source word number to the plain word number.
                .AppendLine("       , CONVERT(int,IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum)) As acmWordNum ")
            End If
            ' The derived table merges three row sources: original details (DataKind 1),
            ' adjustment-table lines with a nonzero amount (DataKind 2), and adjustment-table
            ' lines with a nonzero adjust amount sent as acvMoney (DataKind 3). An adjustment line
            ' with both amounts nonzero appears twice.
            .AppendLine("   From")
            .AppendLine("   (")
            .AppendLine("       Select ")
            .AppendLine("           PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2")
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
            .AppendLine("           , Null As acvExchNo1, Null As acvExchMakeDate1, Null As acvExchPassDate1")
            .AppendLine("           , Null As acvExchNoPrv")
            .AppendLine("           , P.acpProdVisaKind")
            .AppendLine("           , 1 As DataKind")
            .AppendLine("       FROM actPayVisa PV")
            .AppendLine("           Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo ")
            ' Adjustment lines inherit the budget department, source, outlay year, plan code and
            ' outlay code from the matching original detail when their own value is null.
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
            .AppendLine("           , PV1.acvMoney ")
            .AppendLine("           , PV1.acvPrePayFlag")
            .AppendLine("           , PV1.acvMemo")
            .AppendLine("           , PV1.FK_DetailNo")
            .AppendLine("           , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate")
            .AppendLine("           , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1")
            .AppendLine("           , PV.acvExchNo As acvExchNoPrv")
            .AppendLine("           , P1.acpProdVisaKind")
            .AppendLine("           , 2 As DataKind")
            .AppendLine("       FROM actPayVisa1 PV1")
            .AppendLine("       Join actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) ")
            .AppendLine("       " & vbTab & "And P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo")
            .AppendLine("       " & vbTab & "And P1.acpPayNo1= PV1.acpPayNo1 ")
            .AppendLine("       " & vbTab & "Left Join actPayVisa PV On PV1.acmYear= PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo")
            .AppendLine("       " & vbTab & "And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1")
            .AppendLine("       " & vbTab & "And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2")
            .AppendLine("       " & vbTab & "And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo")
            .AppendLine("       " & vbTab & "Where IsNull(PV1.acvMoney, 0) <>0")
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
            ' In this third branch the adjust amount takes the place of the amount, so the rest of
            ' the query treats it like any other detail.
            .AppendLine("           , PV1.acvAdjustMoney As acvMoney ")
            .AppendLine("           , PV1.acvPrePayFlag")
            .AppendLine("           , PV1.acvMemo")
            .AppendLine("           , PV1.FK_DetailNo")
            .AppendLine("           , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate")
            .AppendLine("           , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1")
            .AppendLine("           , PV.acvExchNo As acvExchNoPrv")
            .AppendLine("           , P1.acpProdVisaKind")
            .AppendLine("           , 3 As DataKind")
            .AppendLine("       FROM actPayVisa1 PV1")
            .AppendLine("            Join actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) ")
            .AppendLine("            And P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo")
            .AppendLine("            And P1.acpPayNo1= PV1.acpPayNo1 ")
            .AppendLine("            Left Join actPayVisa PV On PV1.acmYear= PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo")
            .AppendLine("            And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1")
            .AppendLine("            And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2")
            .AppendLine("            And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo")
            .AppendLine("            Where IsNull(PV1.acvAdjustMoney, 0) <>0" & vbTab)
            .AppendLine("       ) PV")
            ' With a cash batch, the inner join to cashDtl1 keeps only lines that appear in that
            ' batch in year parAcmYear.
            If parCsmNo > 0 Then
                .AppendLine("        Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo ")
                .AppendLine("                                 And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  ")
                .AppendLine("                                 And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo ")
                .AppendLine("                                 And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo)
            End If
            ' Payment and case are inner joins, so a detail whose payment or case row is missing
            ' is not returned. Sub-case, sub-sub-case and department joins are optional.
            .AppendLine("                      Join actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo ")
            .AppendLine("                     Join actMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)  ")
            .AppendLine("                     Left Join actMain1 M1 ON M1.acmYear=PV.acmYear AND M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=PV.acmNo1 ")
            .AppendLine("                     Left Join actMain2 M2 ON M2.acmYear=PV.acmYear AND M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo ) AND M2.acmNo1=PV.acmNo1 AND M2.acmNo2=PV.acmNo2 ")
            ' The budget department falls back from the row's own code to the case's budget unit
            ' and then to its work unit.
            .AppendLine("                     Left Join codDepartName BD On BD.dptCode=IsNull(PV.acvBgtDepCode, ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo))")
            .AppendLine("                     Left Join codDepartName WD On WD.dptCode= M.acmWorkUnitNo")
            .AppendLine("             Where 1=1 ")
            ' The case filter applies only without a cash batch, and it includes the pay number.
            If parCsmNo = 0 Then
                .AppendLine("       And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv)
                .AppendLine("         And PV.acpPayYear=" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo)
            End If

            ' In VB a Nothing string compares equal to "", so both values skip this filter; any
            ' other value is matched against the payment kind, with null counted as '0'.
            If parAcpProdVisaKind <> Nothing Then
                .AppendLine(" And IsNull(P.acpProdVisaKind,'0') = '" & Replace(parAcpProdVisaKind, "'", "''") & "'")
            End If
        End With
        ' The query runs on the given connection and transaction; the command argument is not
        ' passed on.
        Return MyDBTools.DBSQLTool.GetDBTable(strSQL.ToString, Nothing, parSqlCn, parSqlTrans)

    End Function
End Class
