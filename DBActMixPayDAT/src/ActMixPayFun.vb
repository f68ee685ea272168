Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyEnumTools
Imports MyExtensionsTools.ExtenDate
Imports MyWebTools
''' <summary>
''' Reads and updates payment records in actPay and actPay1 and builds the listing of main account
''' records in actMain and actMain1, joined with their visa rows. Both update routines can work
''' inside a transaction the caller passes in, or open their own through CheckConnection. When they
''' open their own, they commit, roll back and close it themselves. GetAllActMainDT calls
''' GetAllActMainSql to build one inner query, or two when it also reads the tables with the "More"
''' suffix. It joins them with UNION ALL, collapses the rows per word number and sub number, and
''' runs the result through GetDBTable.
''' </summary>
Public Class ActMixPayFun



#Region " UpdateAccPassFlag(更新審核狀態) "
    ''' <summary>
    ''' Writes one pass flag into every actPay and actPay1 row with the given key and returns "Y" on
    ''' success. It returns "N" only when it owns the transaction and the batch fails. With a
    ''' caller's transaction, a failure is rethrown so the caller decides about rollback. The pass
    ''' amount, batch and memo columns are cleared, and the modify user and time are copied from the
    ''' pass user and time.
    ''' </summary>
    Shared Function UpdateAccPassFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer, ByVal parAcpPassFlag As String, Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        Dim mySql As New Text.StringBuilder

        mySql.Append(vbCrLf)
        mySql.Append(" Update actPay Set acpPassFlag =@parAcpPassFlag  " & vbCrLf)
        mySql.Append("   , acpPassDate =@parAcpPassDate, acpPassDTime=@parAcpPassDTime,  acpPassUser=@parAcpPassUser " & vbCrLf)
        mySql.Append("   , acpPassMoney=@parAcpPassMoney, acpPassBat=@parAcpPassBat, acpPassMemo =@parAcpPassMemo " & vbCrLf)
        mySql.Append("   , acpModifyUser=@parAcpPassUser, acpModifyDTime=@parAcpPassDTime " & vbCrLf)
        ' IsNull(acmNo1,0) lets parAcmNo1 = 0 match rows whose acmNo1 is NULL as well as rows
        ' storing 0.
        mySql.Append(" Where acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1 " & vbCrLf)
        mySql.Append(" And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv" & vbCrLf)
        mySql.Append(";" & vbCrLf)
        ' Both UPDATE statements go in one batch and one GetDBExec call, so they run in the same
        ' transaction and succeed or fail together.
        mySql.Append(" Update actPay1 Set acpPassFlag =@parAcpPassFlag  " & vbCrLf)
        mySql.Append("   , acpPassDate =@parAcpPassDate, acpPassDTime=@parAcpPassDTime,  acpPassUser=@parAcpPassUser " & vbCrLf)
        mySql.Append("   , acpPassMoney=@parAcpPassMoney, acpPassBat=@parAcpPassBat, acpPassMemo =@parAcpPassMemo " & vbCrLf)
        mySql.Append("   , acpModifyUser=@parAcpPassUser, acpModifyDTime=@parAcpPassDTime " & vbCrLf)
        mySql.Append(" Where acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1 " & vbCrLf)
        ' actPay1 rows are matched on acpPayYear1 when it is set, else acpPayYear. A row with
        ' acpPayYear1 = 2 and acpPayYear = 1 matches parAcpPayYear 2, not 1.
        mySql.Append(" And IsNull(acpPayYear1, acpPayYear)=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv" & vbCrLf)

        ' The flag tells whether this method owns the transaction. Commit, Rollback and CloseCn
        ' below run only when it is True, and they act on the parSqlTrans and parSqlCn handed to
        ' CheckConnection here.
        Dim myNewConnFlag As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        Dim myParameters As New ParameterCollection()
        myParameters.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        myParameters.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcpPayNoPrv", parAcpPayNoPrv, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcpPassFlag", parAcpPassFlag, SqlDbType.VarChar))

        ' A VB string compared with Nothing treats "" as equal to Nothing, so an empty or missing
        ' converted date becomes DBNull below.
        Dim myAcpPassDate As String = parAcpPassDate.ToMyWesternDate(myDateSplitSymbol:=EnumDate.DateSplitSymbol.None)
        myParameters.Add(GetSqlParameter("@parAcpPassDate", IIf(myAcpPassDate <> Nothing, myAcpPassDate, DBNull.Value), SqlDbType.DateTime))
        ' The date-time is passed as text with DateTime type. Nothing or "" sends SqlDateTime.Null
        ' and clears the stored pass time.
        myParameters.Add(GetSqlParameter("@parAcpPassDTime", IIf(parAcpPassDTime <> Nothing, parAcpPassDTime, System.Data.SqlTypes.SqlDateTime.Null), SqlDbType.DateTime))
        myParameters.Add(GetSqlParameter("@parAcpPassUser", parAcpPassUser, SqlDbType.NVarChar))
        ' These three values are constant nulls, so every call wipes any earlier pass amount,
        ' batch number and memo on the matched rows.
        myParameters.Add(GetSqlParameter("@parAcpPassMoney", System.Data.SqlTypes.SqlMoney.Null, SqlDbType.Money))
        myParameters.Add(GetSqlParameter("@parAcpPassBat", DBNull.Value, SqlDbType.VarChar))
        myParameters.Add(GetSqlParameter("@parAcpPassMemo", DBNull.Value, SqlDbType.NVarChar))
        Dim myResult As String
        Try
            GetDBExec(mySql.ToString(), myParameters, parSqlCn, parSqlTrans)
            If myNewConnFlag Then
                parSqlTrans.Commit()
            End If
            myResult = "Y"
        Catch ex As Exception
            ' When the method owns the transaction, the error is only shown to the user and the
            ' method returns "N". Otherwise Throw leaves the method, so myResult = "N" is never
            ' reached in that case.
            If myNewConnFlag Then
                parSqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
            myResult = "N"
        Finally
            ' A connection supplied by the caller is left open, so the caller can run more
            ' statements in the same transaction.
            If myNewConnFlag Then
                CloseCn(parSqlCn, parSqlCm, parSqlTrans)
            End If
        End Try

        Return myResult
    End Function
#End Region

#Region " UpdatePayMixReadyFlag(更新撥空行為) "
    ''' <summary>
    ''' Recomputes acpReadyFlag for one payment key in actPay and actPay1. All matched rows are
    ''' first reset to '0'. Rows that have at least one matching rule in actPayStage or actPay1Stage
    ''' are then set to '1'. Nothing is returned. With its own transaction, a failure is shown and
    ''' rolled back; with a caller's transaction, it is rethrown.
    ''' </summary>
    Shared Sub UpdatePayMixReadyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer _
                                     , Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim mySql As New Text.StringBuilder

        mySql.Append(vbCrLf)
        ' The reset must come before the rule updates. Those updates only ever write '1', so
        ' without the reset a row that stopped matching every rule would keep an old '1'.
        mySql.Append(" Update actPay Set acpReadyFlag='0' " & vbCrLf)
        mySql.Append("   Where 1=1 " & vbCrLf)
        mySql.Append("       And acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1 " & vbCrLf)
        mySql.Append("       And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv " & vbCrLf)
        mySql.Append("   ;" & vbCrLf)
        ' This reset matches acpPayYear itself, not IsNull(acpPayYear1, acpPayYear) as in
        ' UpdateAccPassFlag.
        mySql.Append(" Update actPay1 Set acpReadyFlag='0' " & vbCrLf)
        mySql.Append("   Where 1=1 " & vbCrLf)
        mySql.Append("       And acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1 " & vbCrLf)
        mySql.Append("       And acpPayYear=@parAcpPayYear And acpPayNoPrv=@parAcpPayNoPrv " & vbCrLf)
        mySql.Append("   ;" & vbCrLf)
        ' UPDATE ... FROM with an inner join to the stage table sets the flag when any stage row
        ' satisfies all conditions. Several matching stage rows still write the same '1'.
        mySql.Append(" Update actPay Set acpReadyFlag='1' " & vbCrLf)
        mySql.Append("  From actPay P " & vbCrLf)
        ' Both main tables are left-joined, so a payment without an actMain1 row can still
        ' qualify. Wherever M1 has a value, it wins over M.
        mySql.Append("               Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo " & vbCrLf)
        mySql.Append("               Left Join actMain1 M1 On M1.acmYear=P.acmYear And M1.acmNo=P.acmNo And M1.acmNo1=P.acmNo1  " & vbCrLf)
        mySql.Append("               Join actPayStage S " & vbCrLf)
        ' Each stage column acts as a wildcard when NULL or blank. NullIF turns '' into NULL, and
        ' IsNull then substitutes the record's own value, so both sides compare equal. Example:
        ' S.acmKidNum = '' and the record's kid number 'A' give 'A' = 'A', a match. S.acmKidNum =
        ' 'B' gives 'B' <> 'A', no match.
        mySql.Append("                 On IsNull(NullIF(S.acmKidNum,''), IsNull(M1.acmKidNum, IsNull(M.acmKidNum,'')))=IsNull(M1.acmKidNum, IsNull(M.acmKidNum,''))" & vbCrLf)
        mySql.Append("                   And IsNull(IsNull(NullIF(S.acmProdLevelKind,''), IsNull(M.acmProdLevelKind, M.acmProdLevelKind)) ,'0')=IsNull(IsNull(M.acmProdLevelKind, M.acmProdLevelKind),'0')  " & vbCrLf)
        ' Etc-payment and visa-kind conditions read the payment row P, not the main record, and a
        ' NULL on P counts as '0'.
        mySql.Append("                   And IsNull(IsNull(NullIF(S.acmEtcPayment,''),  P.acpEtcPayment)  ,'0')=IsNull(P.acpEtcPayment,'0')  " & vbCrLf)
        mySql.Append("                   And IsNull(IsNull(NullIF(S.acmProdKind,'') , IsNull(M1.acmProdKind, M.acmProdKind)) ,'0')=IsNull(IsNull(M1.acmProdKind, M.acmProdKind),'0')  " & vbCrLf)
        mySql.Append("                   And IsNull(IsNull(NullIF(S.acmProdVisaKind,''), P.acpProdVisaKind)   ,'0')=IsNull(P.acpProdVisaKind,'0')  " & vbCrLf)
        mySql.Append("                   And IsNull(NullIF(S.acmCateGrpFlag,''),IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0'))=IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0')     " & vbCrLf)
        ' The two pass conditions have no NullIF, so only NULL is a wildcard. A stage value of ''
        ' matches only a payment whose flag is exactly ''; a NULL payment flag counts as '0'.
        mySql.Append("                   And IsNull(S.acmAccPass,IsNull(P.acpPassFlag,'0'))=IsNull(P.acpPassFlag,'0')" & vbCrLf)
        mySql.Append("                   And IsNull(S.acmDepPass,IsNull(P.acpUnitPassFlag,'0'))=IsNull(P.acpUnitPassFlag,'0')" & vbCrLf)
        mySql.Append("   Where 1=1 " & vbCrLf)
        mySql.Append("       And P.acmYear=@parAcmYear And P.acmNo=@parAcmNo And IsNull(P.acmNo1,0)=@parAcmNo1 " & vbCrLf)
        mySql.Append("       And P.acpPayYear=@parAcpPayYear And P.acpPayNoPrv=@parAcpPayNoPrv ;" & vbCrLf)
        mySql.Append(" Update actPay1 Set acpReadyFlag='1' " & vbCrLf)
        mySql.Append("  From actPay1 P " & vbCrLf)
        mySql.Append("               Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo " & vbCrLf)
        mySql.Append("               Left Join actMain1 M1 On M1.acmYear=P.acmYear And M1.acmNo=P.acmNo And M1.acmNo1=P.acmNo1  " & vbCrLf)
        ' actPay1Stage is checked without the etc-payment and visa-kind conditions, so those two
        ' columns do not restrict actPay1 rows.
        mySql.Append("               Join actPay1Stage S " & vbCrLf)
        mySql.Append("                 On IsNull(NullIF(S.acmKidNum,''), IsNull(M1.acmKidNum, IsNull(M.acmKidNum,'')))=IsNull(M1.acmKidNum, IsNull(M.acmKidNum,''))" & vbCrLf)
        mySql.Append("                   And IsNull(IsNull(NullIF(S.acmProdLevelKind,''), IsNull(M.acmProdLevelKind, M.acmProdLevelKind)) ,'0')=IsNull(IsNull(M.acmProdLevelKind, M.acmProdLevelKind),'0')  " & vbCrLf)
        mySql.Append("                   And IsNull(IsNull(NullIF(S.acmProdKind,'') , IsNull(M1.acmProdKind, M.acmProdKind)) ,'0')=IsNull(IsNull(M1.acmProdKind, M.acmProdKind),'0')  " & vbCrLf)
        mySql.Append("                   And IsNull(NullIF(S.acmCateGrpFlag,''),IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0'))=IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0')     " & vbCrLf)
        mySql.Append("                   And IsNull(S.acmAccPass,IsNull(P.acpPassFlag,'0'))=IsNull(P.acpPassFlag,'0')" & vbCrLf)
        mySql.Append("                   And IsNull(S.acmDepPass,IsNull(P.acpUnitPassFlag,'0'))=IsNull(P.acpUnitPassFlag,'0')" & vbCrLf)
        mySql.Append("   Where 1=1 " & vbCrLf)
        mySql.Append("       And P.acmYear=@parAcmYear And P.acmNo=@parAcmNo And IsNull(P.acmNo1,0)=@parAcmNo1 " & vbCrLf)
        mySql.Append("       And P.acpPayYear=@parAcpPayYear And P.acpPayNoPrv=@parAcpPayNoPrv " & vbCrLf)

        ' Same ownership rule as in UpdateAccPassFlag: only a transaction opened here is
        ' committed, rolled back or closed here.
        Dim myNewConnFlag As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        Dim myParameters As New ParameterCollection()
        myParameters.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        myParameters.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        myParameters.Add(GetSqlParameter("@parAcpPayNoPrv", parAcpPayNoPrv, SqlDbType.SmallInt))

        Try
            GetDBExec(mySql.ToString(), myParameters, parSqlCn, parSqlTrans)
            If myNewConnFlag Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            ' Rolling back undoes the '0' resets too, so on failure the ready flags keep their
            ' earlier values.
            If myNewConnFlag Then
                parSqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If myNewConnFlag Then
                CloseCn(parSqlCn, parSqlCm, parSqlTrans)
            End If
        End Try
    End Sub
#End Region


#Region " GetAllTrlMainData(用來當作子頁面傳值) "

    Shared Function GetAllTrlMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAmNo1 As Integer) As Object

    End Function

#End Region

#Region " GetAllActMainSql(取得要顯示明細) "
    ''' <summary>
    ''' Builds and returns SQL text without running it. Every filter value is written into the text
    ''' as a literal, and string values have their single quotes doubled. parSelectTxt replaces the
    ''' default column list, parWhereTxt is added inside the WHERE group unchanged, and parOrderTxt
    ''' replaces the default order. parTableNameFlag is appended to the actVisa table name. Integer
    ''' parameters defaulting to Nothing start at 0 and are skipped when 0; parAcmNo and parAcmNo1
    ''' use -1 as "no filter".
    ''' </summary>
    Shared Function GetAllActMainSql(ByVal parAcmYear As Integer, Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmMonth As Integer = Nothing, Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing _
                                     , Optional ByVal parAcmPassFlag As String = "-1", Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing _
                                     , Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                     , Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcvBgtYear As Integer = Nothing, Optional ByVal parAcvBgtMonth As Integer = Nothing _
                                     , Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                     , Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parVisaStageFlag As String = "0", Optional ByVal parBaseAcmKidNum As String = Nothing _
                                     , Optional ByVal parAcmReadyFlag As String = Nothing, Optional ByVal parTableNameFlag As String = "") As String
        Dim strSQL As String
        ' Because of the VB Nothing comparison rule, an empty parSelectTxt also falls back to the
        ' default column list.
        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            ' Most columns prefer the actMain1 value (M1) and fall back to actMain (M). acmNo1
            ' resolves through the group table: acmTopNo1, then acmSourNo1, then MG.acmNo1, then
            ' M1.acmNo1, then 0. acmModifyUser is whoever last modified a matching actPay row,
            ' else the record's own modifier. This list and the MG join read M1 and X, which are
            ' joined only inside the Val(parVisaStageFlag) > 0 branch.
            strSQL = " SELECT Distinct Top 100 percent " & _
                    "                 IsNull(M1.acmYear, M.acmYear) as acmYear , IsNull(M1.acmNo, M.acmNo) as acmNo" & vbCrLf & _
                    "               , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum " & vbCrLf & _
                    "               , IsNull(M1.acmMonth, M.acmMonth) as acmMonth, IsNull(M1.acmDay, M.acmDay) as acmDay  " & vbCrLf & _
                    "               , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) as acmBgtUnitNo  " & vbCrLf & _
                    "               , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate, IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As acmMarkUnitNo " & vbCrLf & _
                    "               , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) As acmMarkUserNo, IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf & _
                    "               , (Case When M1.acmNo1 is Null Then M.acmProdLevelKind Else M1.acmProdLevelKind End) as acmProdLevelKind" & vbCrLf & _
                    "               , (Case When M1.acmNo1 is Null Then M.acmProdVisaKind Else M1.acmProdVisaKind End) As acmProdVisaKind " & vbCrLf & _
                    "               , (Case When M1.acmNo1 is Null Then M.acmProdKind Else M1.acmProdKind End) As acmProdKind " & vbCrLf & _
                    "               , WD.dptName as DepName, BD.dptName as BgtDepName  " & vbCrLf & _
                    "               ,  IsNull(M1.acmPassFlag, M.acmPassFlag) As acmPassFlag " & vbCrLf & _
                    "               ,  IsNull(M1.acmPassUser, M.acmPassUser) As acmPassUser " & vbCrLf & _
                    "               ,  IsNull(M1.acmPassDate, M.acmPassDate) As acmPassDate " & vbCrLf & _
                    "              , X.acmWordNum, M.acmWordNumSubNo, M.acmTopWordNum " & vbCrLf & _
                    "              , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo, IsNull(M1.acmMoney,  X.acmMoney) as acmMoney " & vbCrLf & _
                    "              , IsNull(M1.acmMemo, M.acmMemo) As acmMemo, IsNull(M1.acmSubMemo, M.acmSubMemo) As acmSubMemo  " & vbCrLf & _
                    "              , IsNull((Select Top 1 acpModifyUser From actPay PD Where PD.acmYear= IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And IsNull(PD.acmNo1, 0)= IsNull(M1.acmNo1,0) Order By acpModifyDTime Desc ) " & vbCrLf & _
                    "              , (Case When M1.acmNo1 is Null Then M.acmModifyUser Else M1.acmModifyUser End) ) as acmModifyUser " & vbCrLf & _
                    "              , IsNull(IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1), IsNull(M1.acmNo1, 0)) As acmNo1 " & vbCrLf
            ' M2Counter counts actMain2 rows of the sub record that are not auto-bid. PCounter
            ' counts the record's non-auto-prepay payments under the resolved acmNo1. TimesCounter
            ' counts every payment of the main record, whatever its acmNo1.
            strSQL += "              , (Select Count(*) From actMain2 M2D Where M2D.acmYear=M.acmYear and M2D.acmNo=M.acmNo And M2D.acmNo1=M1.acmNo1 And IsNull(M2D.acmAutoBidFlag,'0')='0'  ) as M2Counter " & vbCrLf & _
                    "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  And IsNull(PD.acmNo1,0)=IsNull(IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1), IsNull(M1.acmNo1, 0))  And IsNull(PD.acpAutoPrePayFlag,'0')='0'  ) as PCounter " & vbCrLf
            strSQL += "              , (Select Count(*) From actPay PD Where PD.acmYear=M.acmYear and PD.acmNo=M.acmNo  ) as TimesCounter " & vbCrLf
            strSQL += "              , IsNull( M.acmBgtKind ,'0') As acmBgtKind "
            strSQL += "              , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) As acmSubidyCode " & vbCrLf & _
                    "              , IsNull(M1.acmEmpNo, M.acmEmpNo) As acmEmpNo, IsNull(M1.acmPayName, M.acmPayName) As acmPayName " & vbCrLf & _
                    "              , IsNull(M1.acmEtcPayment, M.acmEtcPayment) As acmEtcPayment " & vbCrLf & _
                    "              , IsNull(M1.acmAutoPrePayFlag, M.acmAutoPrePayFlag) As acmAutoPrePayFlag " & vbCrLf & _
                    "              , IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag) As acmCateGrpFlag " & vbCrLf & _
                    "              , IsNull(M1.acmSelfProdFlag, M.acmSelfProdFlag) As acmSelfProdFlag " & vbCrLf
        End If
        ' V.acmNoPrv takes precedence over V.acmNo when matching the main record. A flag of "More"
        ' reads actVisaMore instead of actVisa.
        strSQL += "  FROM (actMain M Join actVisa" & parTableNameFlag & " V" & _
                    " ON M.acmYear = V.acmYear" & _
                    " AND IsNull(V.acmNoPrv, V.acmNo) = M.acmNo)  " & vbCrLf
        ' Val gives 0 for text that does not start with a number, so such a flag skips the X and
        ' M1 joins.
        If Val(parVisaStageFlag) > 0 Then
            ' X groups actMain rows of the year under their top word number, falling back to the
            ' source and then the own word number, with blanks treated as missing. It sums
            ' acmMoney per group, so a main record whose word number heads a group carries the
            ' whole group's total.
            strSQL += " Join (  " & vbCrLf & _
                          "                 SELECT  " & vbCrLf & _
                          "                                      IsNull(IsNull     (NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')) , acmWordNum) AS acmWordNum  " & vbCrLf & _
                          "                                   , Z.acmYear, Sum(Z.acmMoney) as acmMoney    " & vbCrLf & _
                          "                         FROM actMain Z    " & vbCrLf & _
                          "                         Where  Z.acmYear = " & parAcmYear & vbCrLf
            ' CDbl needs numeric text: the default "-1" disables the pass filter, and an empty or
            ' non-numeric flag raises a cast error.
            If CDbl(parAcmPassFlag) > -1 OrElse parAcmReadyFlag <> Nothing Then
                strSQL += " And ( " & vbCrLf
                Dim myWhere As String = ""
                ' The pass and ready filters are combined with Or. With both set, a row qualifies
                ' when either flag matches. " Or " is inserted only when a condition already
                ' exists.
                If CDbl(parAcmPassFlag) > -1 Then
                    If myWhere <> Nothing Then myWhere += " Or "
                    myWhere += " IsNull(acmPassFlag,'0') ='" & parAcmPassFlag.Replace("'", "''") & "'" & vbCrLf
                End If
                If parAcmReadyFlag <> Nothing Then
                    If myWhere <> Nothing Then myWhere += " Or "
                    myWhere += " IsNull(acmReadyFlag,'0') ='" & parAcmReadyFlag.Replace("'", "''") & "'" & vbCrLf
                End If
                strSQL += myWhere + "  ) " & vbCrLf
            End If
            If CDbl(parVisaStageFlag) <= 1 Then
                ' A non-empty parBaseAcmKidNum overrides parAcmKidNum. An empty parBaseAcmKidNum
                ' adds no kid filter at all. Only Nothing falls back to parAcmKidNum.
                If (parBaseAcmKidNum) IsNot Nothing Then
                    If parBaseAcmKidNum <> "" Then
                        strSQL += " And Z.acmKidNum ='" & parBaseAcmKidNum.Replace("'", "''") & "'" & vbCrLf
                    End If
                Else
                    If parAcmKidNum <> Nothing Then strSQL += " And Z.acmKidNum ='" & parAcmKidNum.Replace("'", "''") & "'" & vbCrLf
                End If
            End If
            strSQL += "                          GROUP BY   IsNull(IsNull(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear " & vbCrLf &
                        "          ) X On    " & vbCrLf &
                       "                      X.acmWordNum = M.acmWordNum  " & vbCrLf &
                       "            AND X.acmyear = M.acmYear      "


            ' M1 is joined only together with its actVisa1 row on the same visa number acvNo, so
            ' an actMain1 row without matching visa data stays NULL here.
            strSQL += " Left Join  " & vbCrLf & _
                      "         " & vbTab & "(actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo ) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf & _
                      "              On V1.acmYear=V.acmYear And IsNull(V1.acmNoPrv, V1.acmNo)=IsNull(V.acmNoPrv, V.acmNo) And V1.acvNo=V.acvNo "

        End If
        strSQL += "Left Join actMain1Group MG On MG.acmYear=IsNull(M1.acmYear, M.acmYear) And MG.acmNo=IsNull(M1.acmNo, M.acmNo) And MG.acmNo1=M1.acmNo1"
        ' Each lookup table is joined only when its alias text, such as "WD.", already appears in
        ' the SQL built so far. The search is a case-sensitive substring test requiring a position
        ' above 0, so text containing "BO." or "VK." also satisfies the "O." or "K." tests.
        If strSQL.IndexOf("WD.") > 0 Then
            strSQL += " LEFT OUTER JOIN codDepartName WD ON " & vbCrLf
            ' Stage 30 or stages up to 1 take the work unit from M, or from MA when the column
            ' text refers to MA. Other stages prefer M1's work unit.
            If Val(parVisaStageFlag) <= 1 OrElse CDbl(parVisaStageFlag) = 30 Then
                If strSQL.IndexOf("MA.") > 0 Then
                    strSQL += " IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
                Else
                    strSQL += " M.acmWorkUnitNo = WD.dptCode " & vbCrLf
                End If
            Else
                strSQL += " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("BD.") > 0 Then
            strSQL += " LEFT OUTER JOIN codDepartName BD ON " & vbCrLf
            ' The budget department falls back from budget unit to work unit. Above stage 1, M1's
            ' pair is tried before M's.
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += "  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
            Else
                strSQL += " IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))  = BD.dptCode " & vbCrLf
            End If
        End If

        If strSQL.IndexOf("O.") > 0 Then
            strSQL += " Left Join codOutlayCode O On " & vbCrLf
            ' For stages up to 1, code lookups use only the main visa row V, with NULL codes
            ' turned into '' or 0. Higher stages prefer the sub visa row V1 and fall back to V.
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode " & vbCrLf &
                          " And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
            Else
                strSQL += " IsNull( V1.acvOutlayCode , V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf &
                          " And IsNull( V1.acvOutlayYear , V.acvOutlayYear) = O.codCodeVer  " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("PN.") > 0 Then
            strSQL += " Left Join codPlanCode PN On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " IsNull(V.acvPlanCode,'') = PN.plnPlanCode " & vbCrLf &
                          " And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
            Else
                strSQL += " IsNull(V1.acvPlanCode, V.acvPlanCode) = PN.plnPlanCode " & vbCrLf &
                          " And IsNull( V1.acvOutlayYear, V.acvOutlayYear) = PN.codCodeVer  " & vbCrLf
            End If
        End If

        If strSQL.IndexOf("BO.") > 0 Then
            strSQL += " Left Join codBgtOrigin BO On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
            Else
                strSQL += " IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) = BO.orgCode " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("K.") > 0 Then
            strSQL += " Left Join codAccKindName K On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
            Else
                strSQL += " IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind  " & vbCrLf
            End If
        End If
        If strSQL.IndexOf("BZ.") > 0 Then
            strSQL += " Left Join codBizName BZ On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " IsNull(V.acvBizCode,'') = BZ.BizCode " & vbCrLf &
                " And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
            Else
                strSQL += " IsNull(V1.acvBizCode, V.acvBizCode) = BZ.BizCode " & vbCrLf &
                " And IsNull(V1.acvOutlayYear, V.acvOutlayYear) = BZ.codCodeVer " & vbCrLf
            End If
        End If
        ' These three lookups join on main-record codes, and their ON condition is written only
        ' when Val(parVisaStageFlag) <= 1.
        If strSQL.IndexOf("VK.") > 0 Then
            strSQL += " Left Join codVisaKind VK On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " M.acmVisaKindCode=VK.vskCode "
            End If
        End If
        If strSQL.IndexOf("PM.") > 0 Then
            strSQL += " Left Join codProdMethod PM On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " M.acmProdMethodCode=PM.pcmCode "
            End If
        End If
        If strSQL.IndexOf("BI.") > 0 Then
            strSQL += " Left Join codBaseItems BI On " & vbCrLf
            If Val(parVisaStageFlag) <= 1 Then
                strSQL += " M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode "
            End If
        End If
        ' The year filter is always applied. Every other filter, including parWhereTxt, goes
        ' inside the "( 1=1 ... )" group, so parWhereTxt must start with And or Or.
        strSQL += "   WHERE 1 = 1  "
        strSQL += " And IsNull(M1.acmYear, M.acmYear)=" & parAcmYear & vbCrLf
        strSQL += " And ( 1=1 " & vbCrLf
        If CDbl(parAcmPassFlag) > -1 OrElse parAcmReadyFlag <> Nothing Then
            strSQL += " And ( " & vbCrLf
            Dim myWhere As String = ""
            If CDbl(parAcmPassFlag) > -1 Then
                If myWhere <> Nothing Then myWhere += " Or "
                ' NullIF lets a blank M1 pass flag fall back to M's flag. A NULL ready flag on
                ' both records compares as ''.
                myWhere += " IsNull(NullIF(M1.acmPassFlag, ''), M.acmPassFlag) ='" & parAcmPassFlag.Replace("'", "''") & "'" & vbCrLf
            End If
            If parAcmReadyFlag <> Nothing Then
                If myWhere <> Nothing Then myWhere += " Or "
                myWhere += " IsNull(IsNull(M1.acmReadyFlag, M.acmReadyFlag),'') ='" & parAcmReadyFlag.Replace("'", "''") & "'" & vbCrLf
            End If
            strSQL += myWhere + "  ) " & vbCrLf
        End If
        ' parAcmNo = 0 is still applied because only -1 or lower skips the filter. Months use 0 as
        ' "no filter".
        If parAcmNo > -1 Then strSQL += " And IsNull(M1.acmNo, M.acmNo)=" & parAcmNo & vbCrLf
        If parAcmKidNum <> Nothing Then strSQL += " And IsNull(M1.acmKidNum, M.acmKidNum)='" & parAcmKidNum.Replace("'", "''") & "'" & vbCrLf
        If parAcmMonth > 0 Then strSQL += " And IsNull(M1.acmMonth, M.acmMonth) = " & parAcmMonth & vbCrLf
        If parAcmWordNum <> Nothing Then strSQL += "  And X.acmWordNum='" & parAcmWordNum.Replace("'", "''") & "'" & vbCrLf
        ' The month bounds are inclusive and independent: parSMonth 3 with parEMonth 5 keeps
        ' months 3, 4 and 5, and setting only one bound leaves the other side open.
        If parSMonth > 0 Then strSQL += " And IsNull(M1.acmMonth, M.acmMonth) >= " & parSMonth & vbCrLf
        If parEMonth > 0 Then strSQL += " And  IsNull(M1.acmMonth, M.acmMonth) <= " & parEMonth & vbCrLf
        If parWorkUnitNo <> Nothing Then strSQL += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & parWorkUnitNo.Replace("'", "''") & "'" & vbCrLf
        ' The budget unit is resolved in order: V1 budget department, M1 budget or work unit, V
        ' budget department, then M budget or work unit.
        If parBgtUnitNo <> Nothing Then strSQL += " And IsNull(IsNull(V1.acvBgtDepCode, IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(V.acvBgtDepCode, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & parBgtUnitNo.Replace("'", "''") & "'" & vbCrLf
        ' Compared against the same resolved acmNo1 as the column list, so 0 selects records with
        ' no sub or group number.
        If parAcmNo1 > -1 Then strSQL += " And  IsNull(IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1), IsNull(M1.acmNo1, 0))= " & parAcmNo1 & vbCrLf
        If parWhereTxt <> Nothing Then strSQL += parWhereTxt & vbCrLf
        strSQL += " )  Order by "
        If parOrderTxt <> Nothing Then
            strSQL += parOrderTxt
        Else
            ' Default order: year, word number descending, record number, then resolved sub number
            ' descending.
            strSQL += "  IsNull(M1.acmYear, M.acmYear), X.acmWordNum Desc, IsNull(M1.acmNo, M.acmNo), IsNull(IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), MG.acmNo1), IsNull(M1.acmNo1, 0)) Desc "
        End If
        Return strSQL
    End Function

#End Region

#Region " GetAllActMainDT(取得要顯示明細) "
    ''' <summary>
    ''' Returns one row per year, word number and resolved sub number, combining the normal visa
    ''' tables with the "More" ones when parJoinMoreTableFlag is "1". Columns are aggregated with
    ''' Max, and acmMoney is summed. parOrderTxt applies only to the outer query.
    ''' </summary>
    Shared Function GetAllActMainDT(ByVal parAcmYear As Integer _
                                    , Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmMonth As Integer = Nothing _
                                    , Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As String = "-1" _
                                    , Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing _
                                    , Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                    , Optional ByVal parAcpPayNo As Integer = -1 _
                                    , Optional ByVal parAcvBgtYear As Integer = Nothing, Optional ByVal parAcvBgtMonth As Integer = Nothing _
                                    , Optional ByVal parAcmNo1 As Integer = -1 _
                                    , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    , Optional ByVal parVisaStageFlag As String = "0", Optional ByVal parBaseAcmKidNum As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing _
                                    , Optional ByVal parAcmReadyFlag As String = Nothing, Optional ByVal parJoinMoreTableFlag As String = "1") As DataTable

        ' Max is used so every non-key column collapses to a single value per group. acmNo is the
        ' highest record number in the group. Two inner rows with acmMoney 100 and 250 in one
        ' group give 350.
        Dim strSQL As String = " Select Distinct    " & vbCrLf & _
                "                 acmYear  " & vbCrLf & _
                "               , Max(acmNo) AS AcmNo  " & vbCrLf & _
                "               , Max(acmKidNum			) AS acmKidNum                 " & vbCrLf & _
                "               , Max(acmMonth			) AS acmMonth                   " & vbCrLf & _
                "               , Max(acmDay				) AS acmDay                     " & vbCrLf & _
                "               , Max(acmBgtUnitNo		) AS acmBgtUnitNo               " & vbCrLf & _
                "               , Max(acmMarkDate			) AS acmMarkDate            " & vbCrLf & _
                "               , Max(acmMarkUnitNo		) AS acmMarkUnitNo              " & vbCrLf & _
                "               , Max(acmMarkUserNo		) AS acmMarkUserNo              " & vbCrLf & _
                "               , Max(acmWorkUnitNo		) AS acmWorkUnitNo              " & vbCrLf & _
                "               , Max(acmProdLevelKind	) AS acmProdLevelKind           " & vbCrLf & _
                "               , Max(acmProdVisaKind		) AS acmProdVisaKind        " & vbCrLf & _
                "               , Max(acmProdKind			) AS acmProdKind            " & vbCrLf & _
                "               , Max(DepName				) AS DepName                " & vbCrLf & _
                "               , Max(BgtDepName			) AS BgtDepName                 " & vbCrLf & _
                "               , Max(acmPassFlag			) AS acmPassFlag            " & vbCrLf & _
                "               , Max(acmPassUser			) AS acmPassUser            " & vbCrLf & _
                "               , Max(acmPassDate			) AS acmPassDate            " & vbCrLf & _
                "               ,  acmWordNum	                                        " & vbCrLf & _
                "               , Max(acmWordNumSubNo		) AS acmWordNumSubNo        " & vbCrLf & _
                "               , Max(acmTopWordNum		) AS acmTopWordNum              " & vbCrLf & _
                "               , Max(acmWorkUserNo		) AS acmWorkUserNo              " & vbCrLf & _
                "               , SUM(acmMoney			) AS acmMoney                   " & vbCrLf & _
                "               , Max(acmMemo				) AS acmMemo                " & vbCrLf & _
                "               , Max(acmSubMemo			) AS acmSubMemo			        " & vbCrLf & _
                "               , Max(acmModifyUser		) AS acmModifyUser              " & vbCrLf & _
                "               , acmNo1                                                 " & vbCrLf & _
                "               , Max(M2Counter			) AS M2Counter                  " & vbCrLf & _
                "               , Max(PCounter			) AS PCounter                   " & vbCrLf & _
                "               , Max(TimesCounter		) AS TimesCounter               " & vbCrLf & _
                "               , Max(acmBgtKind			) AS acmBgtKind                 " & vbCrLf & _
                "               , Max(acmSubidyCode		) AS acmSubidyCode              " & vbCrLf & _
                "               , Max(acmEmpNo			) AS acmEmpNo                   " & vbCrLf & _
                "               , Max(acmPayName			) AS acmPayName                 " & vbCrLf & _
                "               , Max(acmEtcPayment		) AS acmEtcPayment              " & vbCrLf & _
                "               , Max(acmAutoPrePayFlag	) AS acmAutoPrePayFlag          " & vbCrLf & _
                "               , Max(acmCateGrpFlag		) AS acmCateGrpFlag             " & vbCrLf & _
                "               , Max(acmSelfProdFlag		) AS acmSelfProdFlag        " & vbCrLf
        ' The string comparison is exact, so only "0" adds the top word number column, not "00" or
        ' " 0".
        If parVisaStageFlag = "0" Then
            strSQL += " , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As TopWordNum  " & vbCrLf
        End If
        ' UNION ALL keeps rows that appear in both inner queries, and the outer GROUP BY then
        ' merges them and adds up their money.
        strSQL += "           From ( Select * From ( " & vbCrLf
        ' Nothing is passed for the order, so each inner query ends with the default ORDER BY. SQL
        ' Server accepts that in a derived table only when the select has TOP, which the default
        ' list supplies with Top 100 percent.
        strSQL += GetAllActMainSql(parAcmYear, parAcmKidNum, parAcmMonth, parAcmNo, parAcmWordNum, parAcmPassFlag, parSMonth, parEMonth _
                                   , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcpPayNo, parAcvBgtYear, parAcvBgtMonth, parAcmNo1, parSelectTxt, parWhereTxt _
                                   , Nothing, parVisaStageFlag, parBaseAcmKidNum, parAcmReadyFlag) & vbCrLf & ") VS " & vbCrLf
        ' Only the exact value "1" adds the second query over the tables suffixed "More".
        If parJoinMoreTableFlag = "1" Then
            strSQL += " Union All Select * From ( " & vbCrLf
            strSQL += GetAllActMainSql(parAcmYear, parAcmKidNum, parAcmMonth, parAcmNo, parAcmWordNum, parAcmPassFlag, parSMonth, parEMonth _
                                       , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcpPayNo, parAcvBgtYear, parAcvBgtMonth, parAcmNo1, parSelectTxt, parWhereTxt _
                                       , Nothing, parVisaStageFlag, parBaseAcmKidNum, parAcmReadyFlag, "More") & vbCrLf & ") VM " & vbCrLf
        End If
        strSQL += " ) DS " & vbCrLf
        strSQL += " GROUP BY acmYear, DS.acmWordNum, DS.acmNo1 "
        strSQL += " Order By "
        If parOrderTxt <> Nothing Then
            strSQL += parOrderTxt
        Else
            ' Without parOrderTxt, the order follows the stage: "0" sorts by top word number, "1"
            ' by word number and acmNo descending, and "2" adds acmNo1 descending.
            Select Case parVisaStageFlag
                Case "0"
                    strSQL += " acmYear, IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) Desc, acmNo "
                Case "1"
                    strSQL += " acmYear, acmWordNum Desc, acmNo Desc "
                Case "2"
                    strSQL += " acmYear, acmWordNum Desc, acmNo, acmNo1 Desc "

            End Select
        End If

        ' No parameter collection is needed, since every value is already literal in the text; the
        ' caller's connection, if any, is reused.
        Return GetDBTable(strSQL, Nothing, parSqlCn)
    End Function
#End Region

End Class
