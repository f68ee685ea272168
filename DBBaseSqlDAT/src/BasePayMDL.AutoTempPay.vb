' Builds and runs T-SQL batches that manage automatic pre-payment rows for a voucher. The batches
' copy a voucher's header and detail rows from actMain/actVisa (or actMain1/actVisa1) into actPay
' and actPayVisa, delete those copies, or clear the FK columns on actPayVisa rows. Every value is
' concatenated into the SQL text, and the text runs through a supplied command or through the
' MsDbFun helpers. SaveAutoTempPay and DeleteAutoTempPay call BaseFun.ChecMSDbCon, whose result
' decides whether they commit, roll back, report and dispose themselves or leave all of that to
' the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports ToolsFun

Partial Public Class BasePayMDL

    ''' <summary>
    ''' Sets FK_VisaNo and FK_DetailNo to null on the actPayVisa rows of one pay number whose
    ''' voucher belongs to the given word-number group. parAcpProdVisaKind, parModifyUserName and
    ''' parActMainFlag do not appear in the SQL.
    ''' </summary>
    Public Shared Sub UpdateClearFKDetailNo(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parAcpPayNo As Integer, ByVal parAcpProdVisaKind As String _
                        , ByVal parModifyUserName As String, Optional ByVal parActMainFlag As String = "0", Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                        , Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String = ""
        ' The nested IsNull takes the first non-null of acmTopWordNum, acmSourWordNum and
        ' acmWordNum. For example, a row with acmTopWordNum null and acmSourWordNum 'A12' matches
        ' parAcmWordNum 'A12' whatever its own acmWordNum is. Single quotes in the word number are
        ' doubled so the value stays inside its string literal.
        strSql &= " Update actPayVisa Set  FK_VisaNo=Null, FK_DetailNo= Null  
         Where acmYear=" & parAcmYear & " And acpPayNo=" & parAcpPayNo & "
               And acmNo In( Select acmNo From actMain M Where M.acmYear=" & parAcmYear & "  And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "' ) 
"
        ' Clearing the parameters stops any left on a reused command from being sent with this
        ' batch.
        If parSqlCm IsNot Nothing Then
            parSqlCm.CommandText = strSql
            parSqlCm.Parameters.Clear()
        End If
        Try
            ' Without a command, the statement runs on the given connection and transaction
            ' through GetDbVal.
            If parSqlCm Is Nothing Then
                MsDbFun.GetDbVal(strSql, Nothing, parCn, parSqlTrans, -1)
            Else
                parSqlCm.CommandText = strSql
                MsDbFun.GetDbVal(parSqlCm)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub



    ''' <summary>
    ''' Builds a batch of two inserts: one actPay header copied from the voucher and its actPayVisa
    ''' detail rows. Both take parAcpPayNo as the pay number and only read vouchers whose
    ''' acmAutoPrePayFlag is '1'. A positive parAcmNo1 reads actMain1/actVisa1 for that sub-number;
    ''' otherwise actMain/actVisa are read. parAcmNo2 and parAcvNo2 are written as constants into
    ''' every detail row. Returns "Y" on success.
    ''' </summary>
    Public Shared Function SaveAutoTempPay(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, Optional ByVal parAcmNo1 As Integer = 0 _
                    , Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcpPayNo As Integer = 1 _
                    , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
                    , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String
        Dim strDelSql As String
        ' This column list fixes the order in which each Select branch below must supply its
        ' values; both branches give the same expressions in that order.
        strDelSql = "  Insert Into actPay (
           acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay 
       , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo 
       , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo, acpDtlMoney  
       , acpProdVisaKind, acpCreateDTime, acpCreateUser  
       , acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassMoney  
       , acpPassMemo, acpPassDTime, acpPassUser  
       , acmNo1, acpPayName, acmDate,  acpUnitPassFlag  
       , acpUnitPassDate, acpUnitPassDTime, acpUnitPassUser, acpUnitPassMoney  
       , acpUnitPassMemo, acmAutoPrePayFlag, acpEtcPayment, acpSubMemo  
       , acpReadyFlag, acpUserModifyDTime, acpPayHour, acpReturnDate, acpPrePayDate  
           ) 
"
        If parAcmNo1 > 0 Then
            ' acpPayYear is the voucher year and acpPayKind is fixed at '0'. The budget unit falls
            ' back to acmWorkUnitNo when acmBgtUnitNo is null. Filtering on both acmNo and acmNo1
            ' picks the header of one sub-number.
            strDelSql &= " Select 
           acmYear, acmNo, acmYear As acpPayYear, " & parAcpPayNo & ", acmMonth, acmDay 
       , '0', IsNull(acmBgtUnitNo, acmWorkUnitNo) As acpBgtUnitNo, acmMarkDate As acpMarkDate, acmTeaCode As acpTeaCode, acmMarkUnitNo As acpMarkUnitNo 
       , acmMarkUnitSubNo As acpMarkUnitSubNo, acmMarkUserNo As acpMarkUserNo, acmMoney As acpMoney, acmMemo As acpMemo, acmDtlMoney As acpDtlMoney  
       , acmProdVisaKind As acpProdVisaKind, acmCreateDTime As acpCreateDTime, acmCreateUser As acpCreateUser  
       , acmModifyDTime As acpModifyDTime, acmModifyUser As acpModifyUser, acmPassFlag As acpPassFlag, acmPassDate As acpPassDate, acmPassMoney As acpPassMoney  
       , acmPassMemo As acpPassMemo, acmPassDTime As acpPassDTime, acmPassUser As acpPassUser  
       , " & parAcmNo1 & ", acmPayName As acpPayName, acmDate, acmUnitPassFlag As acpUnitPassFlag  
       , acmUnitPassDate As acpUnitPassDate, acmUnitPassDTime As acpUnitPassDTime, acmUnitPassUser As acpUnitPassUser, acmUnitPassMoney As acpUnitPassMoney  
       , acmUnitPassMemo As acpUnitPassMemo, acmAutoPrePayFlag, acmEtcPayment As acpEtcPayment, acmSubMemo As acpSubMemo  
       , acmReadyFlag As acpReadyFlag, acmUserModifyDTime As acmUserModifyDTime, acmPayHour, acmReturnDate, acmPrePayDate  
       From actMain1 
           Where IsNull(acmAutoPrePayFlag,'0')='1' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNoPrv & " And AcmNo1=" & parAcmNo1
        Else
            ' Same projection, read from actMain. acmNo1 is stored as the parAcmNo1 value given, 0
            ' by default.
            strDelSql &= " Select 
           acmYear, acmNo, acmYear As acpPayYear, " & parAcpPayNo & ", acmMonth, acmDay 
       , '0', IsNull(acmBgtUnitNo, acmWorkUnitNo) As acpBgtUnitNo, acmMarkDate As acpMarkDate, acmTeaCode As acpTeaCode, acmMarkUnitNo As acpMarkUnitNo 
       , acmMarkUnitSubNo As acpMarkUnitSubNo, acmMarkUserNo As acpMarkUserNo, acmMoney As acpMoney, acmMemo As acpMemo, acmDtlMoney As acpDtlMoney  
       , acmProdVisaKind As acpProdVisaKind, acmCreateDTime As acpCreateDTime, acmCreateUser As acpCreateUser  
       , acmModifyDTime As acpModifyDTime, acmModifyUser As acpModifyUser, acmPassFlag As acpPassFlag, acmPassDate As acpPassDate, acmPassMoney As acpPassMoney  
       , acmPassMemo As acpPassMemo, acmPassDTime As acpPassDTime, acmPassUser As acpPassUser  
       , " & parAcmNo1 & ", acmPayName As acpPayName, acmDate, acmUnitPassFlag As acpUnitPassFlag  
       , acmUnitPassDate As acpUnitPassDate, acmUnitPassDTime As acpUnitPassDTime, acmUnitPassUser As acpUnitPassUser, acmUnitPassMoney As acpUnitPassMoney  
       , acmUnitPassMemo As acpUnitPassMemo, acmAutoPrePayFlag, acmEtcPayment As acpEtcPayment, acmSubMemo As acpSubMemo  
       , acmReadyFlag As acpReadyFlag, acmUserModifyDTime As acmUserModifyDTime, acmPayHour, acmReturnDate, acmPrePayDate  
       From actMain 
           Where IsNull(acmAutoPrePayFlag,'0')='1' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNoPrv
        End If

        ' The detail insert is part of the same command text, so it runs together with the header
        ' insert, and an owned rollback undoes both.
        strDelSql &= "; Insert Into actPayVisa ( 
                   acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1 
               , acmNo2, acvNo2, acvSubNo, acmNoPrv, acvPlanCode, acvOutlayYear, acvOutlayCode  
               , acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag  
               , acvMoney, acvMemo, inspect 
               , acvBgtDepCode  
                   ) 
"


        If parAcmNo1 > 0 Then
            ' Each actVisa1 detail joins its actMain1 header through IsNull(V1.acmNoPrv,
            ' V1.acmNo), so rows carried over from an earlier voucher still match parAcmNoPrv. The
            ' left join to actVisa supplies plan, outlay, budget-source, account, business and
            ' budget-department codes where the sub-detail leaves them null. acvSubNo repeats
            ' acvNo, and acvPrePayFlag is forced to '1'.
            strDelSql &=
              " Select 
                   V1.acmYear, V1.acmNo, V1.acmYear,  " & parAcpPayNo & ", V1.acvNo, " & parAcmNo1 & ", " _
              & IIf(parAcmNo1 > 0, "V1.acvNo1", "0") & "
               , " & parAcmNo2 & ", " & parAcvNo2 & ", V1.acvNo, V1.acmNoPrv, IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode, IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode  
               , IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode, IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind, IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode, '1' As acvPrePayFlag  
               , V1.acvMoney, V1.acvMemo, V1.inspect  
               , IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) As acvBgtDepCode  
    From actVisa1 V1 
           Join actMain1 M1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1  
         Left Join actVisa V On V.acmYear=V1.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo 
      Where IsNull(acmAutoPrePayFlag,'0')='1' And M1.acmYear=" & parAcmYear & " And IsNulL(V1.acmNoPrv, V1.acmNo)=" & parAcmNoPrv & "  And V1.acmNo1=" & parAcmNo1
        Else
            ' Base-table branch: parAcmNo1 is not positive here, so acvNo1 is written as 0 and
            ' every code comes straight from actVisa.
            strDelSql &=
              " Select 
                   V.acmYear, V.acmNo, V.acmYear, " & parAcpPayNo & ", V.acvNo, " & parAcmNo1 & ", " _
              & IIf(parAcmNo1 > 0, "V.acvNo1", "0") & "
               , " & parAcmNo2 & ", " & parAcvNo2 & ", V.acvNo, V.acmNoPrv, V.acvPlanCode, V.acvOutlayYear, V.acvOutlayCode  
               , V.acvBgtSourceCode, V.acvAccKind, V.acvBizCode, '1' As acvPrePayFlag  
               , V.acvMoney, V.acvMemo, V.inspect  
               , V.acvBgtDepCode  
    From actVisa V 
           Join actMain M On M.acmYear=V.acmYear And M.acmNo=IsNull(V.acmNoPrv, V.acmNo)  
      Where IsNull(acmAutoPrePayFlag,'0')='1' And M.acmYear=" & parAcmYear & " And IsNulL(V.acmNoPrv, V.acmNo)=" & parAcmNoPrv
        End If

        ' The value returned here decides ownership: when it is True, this method commits or rolls
        ' back parTrans and then disposes parSqlCm and parCn.
        Dim myFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Try
            parSqlCm.CommandText = strDelSql
            MsDbFun.GetDbExec(parSqlCm)
            parSqlCm.Parameters.Clear()
            ' A transaction the caller passed in is left open for the caller to commit together
            ' with its other work.
            If myFlag = True Then
                parTrans.Commit()
            End If
            SaveAutoTempPay = "Y"
        Catch ex As Exception
            ' When the method owns the transaction, a failure rolls back both inserts, shows the
            ' message through WebMsgFun and returns "N". Otherwise the exception goes to the
            ' caller, and no result is assigned.
            If myFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            SaveAutoTempPay = "N"
        Finally
            ' The command and connection are disposed only when the method owns them, so supplied
            ' ones stay open for further calls.
            If myFlag = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes, for one voucher and pay number, the flagged rows that SaveAutoTempPay wrote. The
    ''' details are deleted before the header because the first delete finds the details by joining
    ''' to actPay; with the header gone, no details would match.
    ''' </summary>
    Public Shared Function DeleteAutoTempPay(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, Optional ByVal parAcmNo1 As Integer = 0 _
            , Optional ByVal parAcpPayNo As Integer = 1 _
            , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
            , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        Dim strDelSql As String
        ' Details are matched to their header on the voucher found through IsNull(PV.acmNoPrv,
        ' PV.acmNo), and on acpPayYear equal to the voucher year, as SaveAutoTempPay stored it.
        strDelSql = "  Delete From  actPayVisa 
                   From actPayVisa PV 
           Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo= PV.acpPayNo  
      Where IsNull(acmAutoPrePayFlag,'0')='1' 
               And P.acmYear=" & parAcmYear & " And IsNull(PV.acmNoPrv, PV.acmNo)=" & parAcmNoPrv & "
               And P.acpPayYear=" & parAcmYear & " And P.acpPayNo=" & parAcpPayNo

        ' Only the header delete filters on IsNull(acmNo1,0). With the default 0 it removes the
        ' header copied from actMain, whose acmNo1 SaveAutoTempPay stored as 0, and leaves the
        ' headers of sub-numbers in place.
        strDelSql &= " ; Delete From actPay  
           Where IsNull(acmAutoPrePayFlag,'0')='1' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNoPrv & "
                    And IsNull(acmNo1,0)=" & parAcmNo1 & " And acpPayYear=" & parAcmYear & " And acpPayNo=" & parAcpPayNo

        ' Ownership works as in SaveAutoTempPay: the returned flag decides who commits, rolls back
        ' and disposes.
        Dim myFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        Try
            parSqlCm.CommandText = strDelSql
            MsDbFun.GetDbExec(parSqlCm)
            parSqlCm.Parameters.Clear()
            If myFlag = True Then
                parTrans.Commit()
            End If
            DeleteAutoTempPay = "Y"
        Catch ex As Exception
            ' On an owned failure, both deletes are rolled back and "N" is returned; otherwise the
            ' caller gets the exception.
            If myFlag = True Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            DeleteAutoTempPay = "N"
        Finally
            ' Only resources this method owns are released here.
            If myFlag = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function
End Class
