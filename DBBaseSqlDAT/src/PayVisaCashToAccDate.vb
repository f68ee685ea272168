' Keeps cash-payment visa rows in actPayVisa linked to year-specific accounting tables named Y
' plus a year suffix (_VisaMain, _VisaDetail, _AccExch, _AbateRelation). ChkAccExchNo reuses or
' allocates a visa number, stamps it on actPayVisa, and writes one detail, exchange and balance
' row per payment row. DeleteAccVisaData removes those same three kinds of rows, but refuses when
' an exchange row has already been turned into a voucher. ClearVisaNo then nulls the links on
' actPayVisa. Because the deletes find their targets through PV.FK_VisaNo, they must run before
' ClearVisaNo; each method commits and disposes the passed-in database objects itself only when
' ChecMSDbCon returns True.
Imports System.Data.SqlClient
Imports MyDBTools.DB
Imports ToolsFun
Imports System.Data

''' <summary>
''' All members are Shared and the class keeps no fields, so callers share only the command,
''' connection and transaction they pass in.
''' </summary>
Public Class PayVisaCashToAccDate
    ''' <summary>刪除現金付款轉收入科目資料</summary>
    ''' <param name="parAcmYear">年度</param>
    ''' <param name="parAcmNoPrv">原案號</param>
    ''' <param name="parAcmNo1">代收科目案號</param>
    ''' <param name="parAcmNo2">一般收入科目案號</param>
    ''' <param name="parAcpPayYear">支付年度</param>
    ''' <param name="parAcpPayNo">支付號</param>
    Public Shared Function DeleteAccVisaData(ByVal parAcmYear As Integer _
        , Optional ByVal parAcmNoPrv As Integer = 0 _
        , Optional ByVal parAcmNo1 As Integer = 0 _
        , Optional ByVal parAcmNo2 As Integer = 0 _
        , Optional ByVal parAcpPayYear As Integer = 0 _
        , Optional ByVal parAcpPayNo As Integer = 0 _
        , Optional ByVal parCsmNo As Integer = 0 _
        , Optional ByVal parSqlCm As SqlCommand = Nothing _
        , Optional ByVal parSqlCn As SqlConnection = Nothing _
        , Optional ByVal parSqlTrans As SqlTransaction = Nothing _
        ) As String
        ' Deletes the accounting rows written by ChkAccExchNo for the selected payment rows and
        ' returns an empty string on success. It throws instead when any of those rows already
        ' backs a voucher in AccMain.
        Dim tmpPKey As String
        Dim tmpWhere As String
        ' A positive parCsmNo selects rows through the cash settlement detail, matching all eleven
        ' key columns, and ignores parAcmNoPrv and the pay arguments. Otherwise rows are matched
        ' by year, original case number (acmNoPrv, or acmNo when that is null), pay year and pay
        ' number.
        If parCsmNo > 0 Then
            tmpWhere = " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo & "
                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
              ) 
"

        Else
            tmpWhere = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & "
"
        End If

        ' The table prefix keeps the last three digits of the zero-padded year, e.g. year 113
        ' gives "0113", so the prefix is Y113, and year 99 gives Y099.
        tmpPKey = "Y" & Right("0" & parAcmYear, 3)
        '資料庫確認
        Dim tmpHasTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)
        '檢查報支單目前作業位置
        Dim tmpSql As String = " SELECT TOP 1 PV.*, M.F_MakeCode 
       FROM actPayVisa PV   
               Join " & tmpPKey & "_AccExch D ON D.F_AbatedVouKind=1 AND D.F_AbatedMainNo=PV.FK_VisaNo  
                               AND D.F_AbatedDetailNo=ISNULL(PV.FK_DetailNo, PV.acvSubNo*100+PV.acpPayNo)  
                               AND PV.acpPayYear=" & parAcmYear & "
               Join " & tmpPKey & "_AccMain M ON D.PFK_MainNo=M.PK_MainNo AND D.F_VouKind=M.F_VouKind  
       Where 1=1 " & tmpWhere
        ' The guard query looks for an AccExch row whose abated main and detail numbers point back
        ' at this visa line (F_AbatedVouKind=1), joined to its AccMain voucher to report
        ' F_MakeCode.
        Dim tmpDt As DataTable
        With parSqlCm
            .CommandText = tmpSql
        End With
        ' The detail key falls back to acvSubNo*100+acpPayNo when FK_DetailNo is null; for
        ' example, acvSubNo 3 and acpPayNo 5 give 305.
        tmpDt = MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans)
        If tmpDt.Rows.Count > 0 Then
            ' The throw below sits outside the Try, so an owned transaction has to be rolled back
            ' and the objects released here, or they would stay open.
            If tmpHasTrans Then
                parSqlTrans.Rollback()
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
            Throw New Exception("[傳送至會計系統訊息]本報支(" & tmpDt.Rows(0)("acpPayNo") & ")明細(" & tmpDt.Rows(0)("acvNo") & "-" & tmpDt.Rows(0)("acvSubNo") & ")科目已開立傳票(" & tmpDt.Rows(0)("F_MakeCode") & ")(" & tmpDt.Rows(0)("FK_VisaNo") & ")作業,無法變更(" & tmpDt.Rows(0)("acmYear") & "-" & tmpDt.Rows(0)("acmNo") & ")!!")
        End If

        ' The three deletes go to the server as one batch separated by semicolons. They cover
        ' VisaDetail and AccExch rows of voucher kind 1 or 2, and AbateRelation rows whose group
        ' side points at the same visa line as the detail side, matching what ChkAccExchNo
        ' inserts.
        tmpSql = " Delete " & tmpPKey & "_VisaDetail From actPayVisa PV 
                   Join " & tmpPKey & "_VisaDetail D ON D.PFK_VisaNo=PV.FK_VisaNo and D.F_VouKind<=2 
                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) 
                           AND PV.acpPayYear=" & parAcmYear & "
       Where 1=1 " & tmpWhere
        tmpSql += ";"
        tmpSql += " Delete " & tmpPKey & "_AccExch From actPayVisa PV 
                   Join  " & tmpPKey & "_AccExch D ON D.PFK_MainNo=PV.FK_VisaNo and D.F_VouKind<=2  
                           AND D.PK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND PV.acpPayYear=" & parAcmYear & "
       Where 1=1 " & tmpWhere
        tmpSql += ";"
        tmpSql += " Delete " & tmpPKey & "_AbateRelation FROM actPayVisa PV  
                   Join " & tmpPKey & "_AbateRelation D ON D.PFK_MainNo=PV.FK_VisaNo  
                           AND D.PFK_DetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) AND D.PFK_VouKind=1 AND PV.acpPayYear=" & parAcmYear & "
                           AND D.PFK_GroupMainNo=PV.FK_VisaNo AND D.PFK_GroupDetailNo=ISNULL(PV.FK_DetailNo,PV.acvSubNo*100+PV.acpPayNo) 
                           AND D.PFK_GroupVouKind=1 
       Where 1=1 " & tmpWhere
        Try
            parSqlCm.CommandText = tmpSql
            ' The deletes run on the caller's command, connection and transaction, so the caller
            ' commits when it owns the transaction.
            MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans)
            If tmpHasTrans Then
                parSqlTrans.Commit()
            End If
            Return ""
        Catch ex As Exception
            ' The original exception is rethrown after rollback so the caller still sees the
            ' failure; Finally then releases the owned objects either way.
            If tmpHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If tmpHasTrans Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>舊編號對照新編號 與 檢查新編號是否有新資料需要新增</summary>
    Public Shared Function ChkAccExchNo(ByVal parAcmYear As Integer _
                        , Optional ByVal parAcmNoPrv As Integer = 0 _
                        , Optional ByVal parAcvNo As Integer = 0 _
                        , Optional ByVal parAcmNo1 As Integer = 0 _
                        , Optional ByVal parAcvNo1 As Integer = 0 _
                        , Optional ByVal parAcmNo2 As Integer = 0 _
                        , Optional ByVal parAcvNo2 As Integer = 0 _
                        , Optional ByVal parAcpPayYear As Integer = 0 _
                        , Optional ByVal parAcpPayNo As Integer = 0 _
                        , Optional ByVal parAcvSubNo As Integer = 0 _
                        , Optional ByVal parCsmNo As Integer = 0 _
                        , Optional ByVal parAcpProdVisaKind As String = Nothing _
                        , Optional ByVal parSendBgtDepFlag As String = "1" _
                        , Optional ByVal parSqlCm As SqlCommand = Nothing _
                        , Optional ByVal parSqlCn As SqlConnection = Nothing _
                        , Optional ByVal parSqlTrans As SqlTransaction = Nothing _
                        ) As String
        ' Finds or creates the visa number for the selected payment rows, then links each row to
        ' it and inserts its VisaDetail, AccExch and AbateRelation rows. tmpResult is returned
        ' without being assigned.
        Dim tmpResult As String
        Dim tmpXACTSet As String = ""
        ' When the SentToAccByXACT app setting is "1", each batch is prefixed with SET XACT_ABORT
        ' ON, so any SQL Server runtime error aborts and rolls back the whole transaction.
        Dim tmpflg As String = Configuration.ConfigurationSettings.AppSettings("SentToAccByXACT") & ""
        If tmpflg = "1" Then
            tmpXACTSet = "SET XACT_ABORT ON ;"
        End If
        Dim tmpPKey As String
        Dim tmpExprUnit As String
        Dim tmpWhere As String
        Dim tmpSql As String = ""
        ' Same row filter as in DeleteAccVisaData, reused here by the lookup of an existing visa
        ' number.
        If parCsmNo > 0 Then
            tmpWhere = " And Exists (Select * From cashDtl1 CD1 Where CD1.csmYear=" & parAcmYear & " And  CD1.csmNo=" & parCsmNo & "
                           And CD1.acmYear = PV.acmYear And CD1.acmNo = PV.acmNo And CD1.acvNo = PV.acvNo 
                           And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 
                           And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=pv.acvNo2 
                           And CD1.acpPayYear=PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo= PV.acvSubNo  
              ) 
"
        Else
            tmpWhere = " And PV.acmYear = " & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo) = " & parAcmNoPrv & "
             And PV.acpPayYear =" & parAcpPayYear & " And PV.acpPayNo=" & parAcpPayNo & "
"
        End If
        tmpPKey = "Y" & Right("0" & parAcmYear, 3)
        '確認資料庫
        Dim tmpHasTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)
        ' dt holds the payment rows to send, loaded with the same selection arguments before
        ' anything is written; the loop below reads all inserted values from it.
        Dim dt As DataTable = PayVisaToAccData.GetPayVisaDT(parAcmYear, parAcmNoPrv, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo, 0, parCsmNo, parAcpProdVisaKind, parSqlCm, parSqlCn, parSqlTrans)
        Dim tmpExchVisaNo As Integer
        Dim tmpNewVisaNo As Integer
        Dim tmpDepMain As String
        Dim tmpDepSub As String
        Dim tmpProdVisaKind As String
        Try
            ' First choice is any visa number already stamped on one of the selected rows whose
            ' VisaMain header still exists, so a rerun reuses it instead of creating a second
            ' header.
            tmpSql = " Select Top 1 IsNull(FK_VisaNo,0) FROM actPayVisa PV 
                   Join " & tmpPKey & "_VisaMain ON FK_VisaNo=PK_VisaNo 
           Where 1=1 And IsNull(FK_VisaNo,0)>0 " & tmpWhere
            parSqlCm.CommandText = tmpSql
            tmpExchVisaNo = CInt(MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans))
            ' When no selected row has a number yet, the highest visa number already used is
            ' taken. With a settlement number, it is searched among rows of that settlement.
            ' Without one, it is searched among rows of the same year, original case and pay year,
            ' whatever their pay number.
            If Val("" & tmpExchVisaNo) <= 0 Then
                tmpSql = " Select Max(IsNull(FK_VisaNo,0)) From actPayVisa PV  
               Join " & tmpPKey & "_VisaMain ON FK_VisaNo=PK_VisaNo  
"
                '如果傳入csmNo有值 則比對現金付款結帳檔
                If parCsmNo > 0 Then
                    '非新增單據 要比對現金付款結帳檔 
                    tmpSql += " Join cashDtl1 CD On CD.acmYear =PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo 
                           And CD.acmNo1 = PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2 = PV.acmNo2 And CD.acvNo2=PV.acvNo2  
                           And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo 
                           And CD.csmYear=" & parAcmYear & " And CD.csmNo=" & parCsmNo & "
"
                End If
                tmpSql += "           Where 1=1 "
                ' Only the no-settlement case adds this filter; with a settlement number, the
                ' cashDtl1 join above already narrows the rows.
                If parCsmNo = 0 Then
                    '現金付款新增單據 找單號就要保持 但有另一組正式帳資料已經有對照號碼就不能再用，所以直接找最大值就可以 
                    tmpSql += "  And PV.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & "
                   And PV.acpPayYear=" & parAcpPayYear & " And IsNull(FK_VisaNo,0)>0 "
                End If
                parSqlCm.CommandText = tmpSql
                tmpExchVisaNo = CInt(Val(MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans) & ""))
            End If

            tmpNewVisaNo = 0
            ' A new number is issued from the VisaNewMainNo counter table, which stores the next
            ' number to hand out.
            If Val("" & tmpExchVisaNo) <= 0 Then
                '檢查Main號是否有更新過 避免同時執行會有Main號衝號 改用多增加一組檔案控制Main號新增或重複 
                tmpNewVisaNo = CInt(Val(MsDbFun.GetDbVal(" Select Max(ISNULL(F_CurNewNo,0)) From " & tmpPKey & "_VisaNewMainNo ", , parSqlCn, parSqlTrans) & ""))
                ' An empty or zero counter is seeded from VisaDetail. For example, if the largest
                ' PFK_VisaNo is 41, the new number is 42 and the counter row is inserted holding
                ' 43. A later call then reads 43, uses it and sets the counter to 44.
                If tmpNewVisaNo < 1 Then
                    tmpNewVisaNo = CInt(MsDbFun.GetDbVal(" Select IsNull(MAX(IsNull(PFK_VisaNo,0)),0)+1 From " & tmpPKey & "_VisaDetail", , parSqlCn, parSqlTrans))
                    '第一筆新資料 容許多2筆資料同時新增產生同時新增同一筆空資料 不同時新增則只新增一筆資料 
                    MsDbFun.GetDbVal(" Insert " & tmpPKey & "_VisaNewMainNo (F_CurNewNo) VALUES (" & (tmpNewVisaNo + 1) & ") ", , parSqlCn, parSqlTrans)
                End If
                '檢查後再 UPDATE MainNo 
                MsDbFun.GetDbExec(" Update " & tmpPKey & "_VisaNewMainNo Set F_CurNewNo =" & (tmpNewVisaNo + 1), , parSqlCn, parSqlTrans)
                ' The header row is built from actPay joined to actMain for the given year,
                ' original case, pay year and pay number. Dates are formatted as yyyy/MM/dd
                ' strings, e.g. 2024-03-07 becomes 2024/03/07.
                tmpSql = " Insert into " & tmpPKey & "_VisaMain  
               (PK_VisaNo, F_MakeDate, F_ApplyUnit, F_MainMemo, F_CreateUser, F_CreateDate  
               , F_ModifyUser, F_ModifyDate, F_DepanNo, F_Worker, F_BudgetMoney, F_VisaKind)  
 Select Top 1 " & tmpNewVisaNo & " As PK_VisaNo  
       ,(RIGHT('000'+LTRIM(datepart(year,P.acpMarkDate)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpMarkDate)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpMarkDate)),2)) as F_MakeDate  
"
                ' With flag "1", the applying unit is "U-" plus the budget unit, falling back to
                ' the work unit when the budget unit is null. Any other flag leaves it empty.
                If parSendBgtDepFlag = "1" Then
                    tmpSql += "      , 'U-'+ IsNull(M.acmBgtUnitNo,M.acmWorkUnitNo) as F_ApplyUnit  
"
                Else
                    tmpSql += "      , '' 
"
                End If
                ' The memo is cut to 60 characters. NULLIF turns empty strings into nulls, so
                ' F_DepanNo takes the first non-empty value among acmTopWordNum and
                ' acmSourWordNum, and falls back to acmWordNum.
                tmpSql += "      , Left(IsNull(P.acpMemo,M.acmMemo),60) as F_MainMemo  
       , P.acpCreateUser as F_CreateUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpCreateDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpCreateDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpCreateDTime)),2)) as F_CreateDate  
       , P.acpModifyUser as F_ModifyUser  
       , (RIGHT('000'+LTRIM(datepart(year,P.acpModifyDTime)),4)+'/'+RIGHT('0'+LTRIM(datepart(month,P.acpModifyDTime)),2)+'/'+RIGHT('0'+LTRIM(datepart(day,P.acpModifyDTime)),2)) as F_ModifyDate  
       , IsNull(IsNull(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) as F_DepanNo  
       , M.acmWorkUserNo as F_Worker,0 as F_BudgetMoney  
       , ISNULL(P.acpProdVisaKind,'0') as F_VisaKind  
   FROM actPay P  
               Join actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo  
       Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNoPrv & " And P.acpPayYear=" & parAcpPayYear & " And P.acpPayNo=" & parAcpPayNo & "
"
                tmpSql += ";"
                ' The header insert runs before the loop, so every detail row inserted below can
                ' reference its PK_VisaNo.
                parSqlCm.CommandText = tmpXACTSet + vbCrLf + tmpSql
                MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans)
            Else
                tmpNewVisaNo = tmpExchVisaNo
            End If

            tmpDepMain = ""
            tmpDepSub = ""
            tmpProdVisaKind = ""
            '新增VisaDetail,AccExch,AbateRelation 等..
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Each row first gets the visa number and, when missing, the derived detail number
                ' (acvSubNo*100+acpPayNo). DeleteAccVisaData and the lookup above later find the
                ' accounting rows through exactly these columns.
                tmpSql = " Update actPayVisa SET FK_VisaNo= " & tmpNewVisaNo & "
                   , FK_DetailNo=IsNull(actPayVisa.FK_DetailNo,actPayVisa.acvSubNo*100+actPayVisa.acpPayNo) 
           WHERE acmYear=" & dt.Rows(i)("acmYear") & " And acmNo=" & dt.Rows(i)("acmNo") & " AND acvSubNo=" & dt.Rows(i)("acvSubNo") & " AND acpPayNo=" & dt.Rows(i)("acpPayNo") & " AND acpPayYear=" & dt.Rows(i)("acpPayYear") & " AND acvNo=" & dt.Rows(i)("acvNo") & ";"
                tmpSql += " Insert Into " & tmpPKey & "_VisaDetail 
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
                ' Text values pass through SqlText and are quoted, while F_ApplyMoney and
                ' F_PassMoney are concatenated unquoted as numbers. F_TopSubject follows the same
                ' budget or work unit choice as the header, without the "U-" prefix.
                tmpSql = tmpSql & tmpNewVisaNo & ", " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & ", 1 " & vbCrLf & "," & IIf(parSendBgtDepFlag = "1", IIf(dt.Rows(i)("acmBgtUnitNo") & "" = "", "'" & SqlText(dt.Rows(i)("acmWorkUnitNo")) & "'", "'" & SqlText(dt.Rows(i)("acmBgtUnitNo")) & "'"), "''") & vbCrLf & ", '" & SqlText(dt.Rows(i)("F_DetailSubject")) & "', '" & SqlText(dt.Rows(i)("F_OtherSubject")) & "', " & dt.Rows(i)("F_ApplyMoney") & vbCrLf & ", '" & SqlText(dt.Rows(i)("F_MakeDate")) & "', '" & SqlText(dt.Rows(i)("F_IsPass")) & "', " & dt.Rows(i)("F_PassMoney") & ", '" & SqlText(dt.Rows(i)("F_PassDate")) & "'" & vbCrLf & ", '" & SqlText(dt.Rows(i)("F_Memo")) & "', '" & SqlText(dt.Rows(i)("F_Payee")) & "', '" & SqlText(dt.Rows(i)("F_PaySource")) & "'" & vbCrLf & ", '" & SqlText(dt.Rows(i)("F_AdjustMoney")) & "', '" & SqlText(dt.Rows(i)("F_Worker")) & "', '" & SqlText(dt.Rows(i)("F_OrderNo")) & "'" & vbCrLf & ", '" & SqlText(dt.Rows(i)("F_PayStyle")) & "', '" & SqlText(dt.Rows(i)("F_APaySubject")) & "'" & vbCrLf
                tmpSql += "               ) ;"
                tmpSql = tmpSql & " Insert Into " & tmpPKey & "_AccExch 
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
                ' The exchange row uses debit/credit flag '0', takes acmWordNum as both the make
                ' and pass number, and carries F_PassMoney as its amount.
                tmpSql = tmpSql & "                  " & tmpNewVisaNo & ", " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & ", 1 " & vbCrLf & "                   , '0' , '" & SqlText(dt.Rows(i)("F_MakeDate")) & "', '" & SqlText(dt.Rows(i)("acmWordNum")) & "'" & vbCrLf & "                   , '" & SqlText(dt.Rows(i)("F_IsPass")) & "', '" & SqlText(dt.Rows(i)("F_PassDate")) & "', '" & SqlText(dt.Rows(i)("acmWordNum")) & "'" & vbCrLf & "                   , " & IIf(parSendBgtDepFlag = "1", IIf(dt.Rows(i)("acmBgtUnitNo") & "" = "", "'" & SqlText(dt.Rows(i)("acmWorkUnitNo")) & "'", "'" & SqlText(dt.Rows(i)("acmBgtUnitNo")) & "'"), "''") & vbCrLf & "                   , '" & SqlText(dt.Rows(i)("F_DetailSubject")) & "', '" & SqlText(dt.Rows(i)("F_OtherSubject")) & "'" & vbCrLf & "                   ,  " & dt.Rows(i)("F_PassMoney") & ", '" & SqlText(dt.Rows(i)("F_Memo")) & "'" & vbCrLf & "               ) ; " & vbCrLf

                '平衡記錄
                tmpSql = tmpSql & " Insert Into " & tmpPKey & "_AbateRelation 
                   ( 
                      PFK_GroupMainNo, PFK_GroupVouKind, PFK_GroupDetailNo 
                      , PFK_MainNo, PFK_VouKind, PFK_DetailNo 
                      , F_Money, F_IncurDate, F_PlanOverDate 
                   ) 
           Values 
               ( 
"
                ' The balance record points the group side and the detail side at the same visa
                ' line, kind 1, which is the shape DeleteAccVisaData matches when it deletes. The
                ' planned completion date is stored as a blank date mask.
                tmpSql = tmpSql & "                  " & tmpNewVisaNo & ", 1 ,  " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & vbCrLf & "                   , " & tmpNewVisaNo & ", 1 , " & IIf(parCsmNo > 0, dt.Rows(i)("FK_DetailNo"), dt.Rows(i)("FK_DetailNo")) & vbCrLf & "                   , " & dt.Rows(i)("F_PassMoney") & ", '" & SqlText(dt.Rows(i)("F_PassDate")) & "', '    /  /  '" & vbCrLf & "               ) ; " & vbCrLf

                parSqlCm.CommandText = tmpXACTSet + vbCrLf + tmpSql
                ' Each row's update and three inserts go out as one batch on the passed command,
                ' so a failure stops the loop and the Catch rolls back an owned transaction.
                MsDbFun.GetDbExec(parSqlCm)
            Next
            ' A transaction owned by this method is committed only after every row has been
            ' written, so a partial send is not kept.
            If tmpHasTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If tmpHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If tmpHasTrans Then
                parSqlCm.Dispose()
                parSqlTrans.Dispose()
                parSqlCn.Dispose()
            End If
        End Try
        Return tmpResult
    End Function

    ''' <summary>
    ''' Concatenating with an empty string turns null or DBNull values into an empty string, and
    ''' single quotes are doubled so the value fits inside a quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Private Shared Function SqlText(ByVal parValue As Object) As String
        Return CStr(parValue & "").Replace("'", "''")
    End Function

    ''' <summary>清除現金付款結帳檔對應報支之傳票編號</summary>
    Public Shared Sub ClearVisaNo(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing)
        ' Reverses the linking step of ChkAccExchNo for one cash settlement, setting FK_VisaNo and
        ' FK_DetailNo back to null. Run DeleteAccVisaData first, since it needs these links to
        ' find the accounting rows.
        Dim strSQL As String
        strSQL = " Update actPayVisa Set PV.FK_VisaNo=Null , PV.FK_DetailNo=Null  "
        ' Both the settlement year and the payment row's acmYear must equal parCsmYear, so payment
        ' rows from another year in the same settlement are left unchanged.
        strSQL &= " From actPayVisa PV 
           Join cashDtl1 CD ON PV.acmYear =" & parCsmYear & " And csmYear =" & parCsmYear & " And CD.acmYear = PV.acmYear AND PV.acmNo = CD.acmNo AND PV.acvNo = CD.acvNo  
                       AND PV.acmNo1 = CD.acmNo1 AND PV.acvNo1 = CD.acvNo1 AND PV.acmNo2 = CD.acmNo2 AND PV.acvNo2 = CD.acvNo2 
                       AND PV.acpPayYear = CD.acpPayYear AND PV.acpPayNo = CD.acpPayNo AND PV.acvSubNo = CD.acvSubNo 
       Where CD.csmYear =" & parCsmYear & " And CD.csmNo=" & parCsmNo

        '資料庫確認
        Dim tmpHasTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' The update runs on the passed command. A transaction is committed, rolled back and
        ' disposed here only when ChecMSDbCon reports that this method owns it.
        With parSqlCm
            .CommandText = strSQL
            Try
                Call MsDbFun.GetDbExec(parSqlCm)

                If tmpHasTrans Then parTrans.Commit()
            Catch ex As Exception
                If tmpHasTrans Then parTrans.Rollback()
                Throw ex
            Finally
                If tmpHasTrans Then
                    parSqlCm.Dispose()
                    parTrans.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Sub

End Class
