' Builds SQL text for auto-bid records that span three levels of tables (base, level 1 and level
' 2). BaseBid returns a reusable column list that merges values across those levels. BaseBidMDL
' copies auto-bid rows from the base or level-1 tables into level 2 and deletes them again. Both
' methods in BaseBidMDL key level-2 rows by year, previous number, acmNo1 and acmNo2 = 1, and
' share the same connection, transaction and disposal handling.
Imports ToolsFun
Imports MyDBTools.DBTools
Public Class BaseBid


    ''' <summary>
    ''' Returns only the SELECT clause, with no FROM and no trailing line break, so the caller must
    ''' append a FROM that defines the aliases M, M1, M2, X, WD and BD.
    ''' </summary>
    Public Function GetHistoryDataSql() As String
        Dim TStr As String

        ' Most merged columns take the deepest level that has a value. For example, acmMonth is
        ' M2's if it is not null, else M1's, else M's.
        TStr = " SELECT Distinct Top 100 percent                  IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, X.acmNo) as acmNo, M.acmKidNum " & vbCrLf
        TStr = TStr & "              , IsNull(IsNull(M2.acmMonth, M1.acmMonth), M.acmMonth) as acmMonth, IsNull(IsNull(M2.acmDay, M1.acmDay), M.acmDay) as acmDay  " & vbCrLf
        TStr = TStr & "              , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf
        TStr = TStr & "              , IsNull(IsNull(M2.acmMarkDate,M1.acmMarkDate), M.acmMarkDate) as acmMarkDate, IsNull(IsNull(M2.acmMarkUnitNo, M1.acmMarkUnitNo), M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf
        TStr = TStr & "              , IsNull(IsNull(M2.acmMarkUserNo,M1.acmMarkUserNo), M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf
        ' These kind columns switch on whether an M1 row joined at all, not on whether the column
        ' is null, so a null in an existing M1 row is returned as null.
        TStr = TStr & "              , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf
        TStr = TStr & "              , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf
        TStr = TStr & "              , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf
        TStr = TStr & "              , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf
        ' Once an M2 row exists, a null M2 pass flag becomes '0' instead of falling back to M1 or
        ' M. Example: M2 has null and M1 has '1', so the result is '0'.
        TStr = TStr & "              , (Case When Not M2.acmNo2 is Null Then IsNull(M2.acmPassFlag,'0') Else   IsNull(IsNull(M2.acmPassFlag, M1.acmPassFlag), M.acmPassFlag) End ) As acmPassFlag " & vbCrLf
        TStr = TStr & "              , IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) As acmPayName " & vbCrLf
        TStr = TStr & "              , IsNull(M2.acmNo2, 0) As acmNo2 " & vbCrLf
        ' These columns carry no alias, so the caller's FROM must make each of them unambiguous.
        TStr = TStr & "              , acmProdCaseNum, acmProdCaseName, acmProdCaseDate " & vbCrLf
        TStr = TStr & "              , acmProdCaseVDate, acmProdCaseSDate, acmProdCaseEDate  " & vbCrLf
        TStr = TStr & "              , acmProdCaseKind " & vbCrLf
        TStr = TStr & "              , (Case When M2.acmNo2 is Null Then Case When M1.acmNo1 Is Null Then M.acmSubsidyCode Else M1.acmSubsidyCode End Else M2.acmSubsidyCode End ) As acmSubsidyCode  " & vbCrLf
        TStr = TStr & " , X.acmWordNum, M.acmWordNumSubNo  " & vbCrLf
        ' Money prefers M1's passed amount, then M1's amount, then X's amount, and never reads
        ' M's.
        TStr = TStr & " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(IsNull(M1.acmPassMoney, M1.acmMoney),  X.acmMoney) as acmMoney " & vbCrLf
        TStr = TStr & ", IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf
        TStr = TStr & " , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) as acmModifyUser " & vbCrLf
        TStr = TStr & ", IsNull(M1.acmNo1, 0) As acmNo1 " & vbCrLf
        ' When no M1 row joined, M1.acmNo1 is null and the equality is not true, so PCounter is 0
        ' under default null comparison.
        TStr = TStr & "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And PD.acmNo1=M1.acmNo1   ) as PCounter " & vbCrLf
        TStr = TStr & " , IsNull( M.acmBgtKind ,'0') As acmBgtKind "
        Return TStr

    End Function

End Class

Public Class BaseBidMDL

    ''' <summary>
    ''' Deletes the level-2 auto-bid rows that SaveAutoBidData writes, matching the same year,
    ''' previous number, acmNo1 and acmNo2 = 1. Returns "Y" on success, or "N" after a rollback.
    ''' </summary>
    Public Shared Function DeleteAutoBidData(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, Optional ByVal parAcmNo1 As Integer = 0 _
                                , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
                                , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String
        Dim strSql As String

        ' Visa rows are deleted first because they are found through the join to actMain2.
        ' Deleting the main rows first would leave those visa rows unmatched.
        strSql = " Delete actVisa2 "
        ' Visa rows link to their main row through acmNoPrv when it is set, and through acmNo
        ' otherwise.
        strSql &= vbCrLf & "   From actVisa2 V2 Join actMain2 M2 On M2.acmYear =V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo)  And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2    "
        strSql &= vbCrLf & "       Where M2.acmAutoBidFlag='1' And M2.acmYear=" & parAcmYear & " And M2.acmNo=" & parAcmNoPrv & " And M2.acmNo1=" & parAcmNo1 & " And M2.acmNo2=1"

        strSql &= "; Delete From actMain2 " & vbCrLf & "       Where acmAutoBidFlag='1' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNoPrv & " And acmNo1=" & parAcmNo1 & " And acmNo2=1" & vbCrLf

        ' When this flag is True, this method owns the transaction: it commits, rolls back and
        ' disposes the command and connection itself. When it is False, the caller's transaction
        ' stays open.
        Dim ChgTransFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Try
            parSqlCm.CommandText = strSql
            MsDbFun.GetDbExec(parSqlCm, Nothing, Nothing, -1)

            ' Clears parameters so a shared command can be reused by the caller.
            parSqlCm.Parameters.Clear()
            If ChgTransFlag = True Then parTrans.Commit()
            DeleteAutoBidData = "Y"
        Catch ex As Exception
            '有交易才做交易取消
            If ChgTransFlag = True Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)

            Else
                ' Without an owned transaction the error goes back to the caller, which decides on
                ' rollback.
                Throw ex
            End If
            DeleteAutoBidData = "N"
        Finally
            ' Only resources this method owns are released, so a caller-supplied connection stays
            ' open.
            If ChgTransFlag = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Copies auto-bid main and visa rows for one previous number into the level-2 tables as acmNo2
    ''' = 1, all in one batch. Returns "Y", or "N" after a rollback.
    ''' </summary>
    Public Shared Function SaveAutoBidData(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, Optional ByVal parAcmNo1 As Integer = 0 _
                                , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
                                , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String
        Dim strSql As String

        strSql = " Insert Into actMain2 ( " & vbCrLf & _
                   "       acmYear, acmNo, acmNo1, acmNo2, acmMonth, acmDay, acmMarkDate " & vbCrLf & _
                   "       , acmTeaCode, acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo " & vbCrLf & _
                   "       , acmMoney, acmMemo, acmCreateDTime, acmCreateUser, acmModifyDTime " & vbCrLf & _
                   "       , acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser  " & vbCrLf & _
                   "       , acmPayName, acmPassMoney  " & vbCrLf & _
                   "       , acmPassMemo, acmAutoBidFlag, acmDate, acmReadyFlag  " & vbCrLf & _
                   "       )" & vbCrLf

        ' acmNo1 is forced to parAcmNo1 and acmNo2 to 1. Example: parAcmNo1 = 3 produces rows
        ' keyed (year, no, 3, 1), which DeleteAutoBidData with the same arguments removes.
        strSql &= " Select " & vbCrLf & _
                  "       acmYear, acmNo, " & parAcmNo1 & ", 1, acmMonth, acmDay, acmMarkDate " & vbCrLf & _
                  "       , acmTeaCode, acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo " & vbCrLf & _
                  "       , acmMoney, acmMemo, acmCreateDTime, acmCreateUser, acmModifyDTime " & vbCrLf & _
                  "       , acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser  " & vbCrLf & _
                  "       ,  acmPayName, acmPassMoney  " & vbCrLf & _
                  "       , acmPassMemo, acmAutoBidFlag, acmDate, acmReadyFlag  " & vbCrLf & _
                  "   From   "
        ' A positive parAcmNo1 reads from level 1; zero reads from the base table.
        If parAcmNo1 > 0 Then
            strSql &= " actMain1 " & vbCrLf
        Else
            strSql &= " actMain " & vbCrLf
        End If
        ' The main-row source is filtered on acmNo directly, while the visa source below is
        ' filtered on IsNull(acmNoPrv, acmNo).
        strSql &= "       Where acmAutoBidFlag='1' And acmYear=" & parAcmYear & " And acmNo=" & parAcmNoPrv
        If parAcmNo1 > 0 Then
            strSql &= " And acmNo1= " & parAcmNo1 & vbCrLf
        End If
        strSql &= "; Insert Into actVisa2 ( " & vbCrLf & _
                  "               acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf & _
                  "           , acvMoney, acvPassAdjustMoney, acmNoPrv, acvPassMoney   " & vbCrLf & _
                  "               )" & vbCrLf
        ' From level 1, acvNo1 and acvNo2 both reuse the level-1 acvNo.
        If parAcmNo1 > 0 Then
            strSql &= " Select " & vbCrLf & _
              "              V1.acmYear, V1.acmNo, V1.acvNo, " & parAcmNo1 & ", V1.acvNo, 1, V1.acvNo " & vbCrLf & _
              "           , V1.acvMoney, V1.acvPassAdjustMoney, V1.acmNoPrv, V1.acvPassMoney  " & vbCrLf & _
              "   From actVisa1 V1 Join actMain1 M1 On M1.acmYear =V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1   " & vbCrLf & _
              "       Where M1.acmAutoBidFlag='1' And M1.acmYear=" & parAcmYear & " And IsNull(V1.acmNoPrv, V1.acmNo)=" & parAcmNoPrv & vbCrLf & _
              "               And M1.acmNo1=" & parAcmNo1
        Else
            ' From the base level, acmNo1 and acvNo1 are written as 0 and acvNo2 reuses acvNo.
            strSql &= " Select " & vbCrLf & _
              "              V.acmYear, V.acmNo, acvNo, 0, 0 , 1, V.acvNo " & vbCrLf & _
              "           , V.acvMoney, V.acvPassAdjustMoney, V.acmNoPrv, V.acvPassMoney  " & vbCrLf & _
              "   From actVisa V Join actMain M On M.acmYear =V.acmYear And M.acmNo=V.acmNo   " & vbCrLf & _
              "       Where M.acmAutoBidFlag='1' And M.acmYear=" & parAcmYear & " And IsNull(V.acmNoPrv, V.acmNo)=" & parAcmNoPrv
        End If

        ' Ownership and cleanup follow the same rules as in DeleteAutoBidData.
        Dim ChgTransFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Try
            parSqlCm.CommandText = strSql
            MsDbFun.GetDbExec(parSqlCm, Nothing, Nothing, -1)

            parSqlCm.Parameters.Clear()
            If ChgTransFlag = True Then parTrans.Commit()
            SaveAutoBidData = "Y"
        Catch ex As Exception
            '有交易才做交易取消
            If ChgTransFlag = True Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)

            Else
                Throw ex
            End If
            SaveAutoBidData = "N"
        Finally
            If ChgTransFlag = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If

        End Try
    End Function

End Class
