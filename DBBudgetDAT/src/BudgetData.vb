Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebCtrlFun
Public Class BudgetData
    ''' <summary>
    ''' The budget-set query is grown as text piece by piece, with filter values bound as
    ''' parameters. String arguments compared with &lt;&gt; Nothing skip both Nothing and "", since
    ''' VB treats the two as equal. Integer arguments skip 0.
    ''' </summary>
    Public Shared Function GetBudgetSetSql(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parYear As Integer = Nothing, Optional ByVal parBgsNo As Integer = Nothing, _
                                           Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parBudgetCode As String = Nothing, _
                                           Optional ByVal parDate As String = Nothing, Optional ByVal parBgtKind As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As SqlCommand
        Dim cmd As New SqlCommand
        Dim sqlTxt As String
        ' A given parField replaces the whole select list and must include its own Select keyword,
        ' because the From clause is appended directly after it.
        If parField <> Nothing Then
            sqlTxt = parField
        Else
            sqlTxt = " Select Distinct A.bgsYear, A.bgsNo, A.bgsDate, A.bgsTeaCode, A.bgsOutlayYear, A.bgsBgtSourceCode, A.bgsKind, A.bgsTotal, A.bgsMemo, " & _
                     " BO.orgName, A.bgsBidFlag "
        End If
        sqlTxt &= " From bgtBudgetSet A " & _
                  " Left Join codBgtOrigin BO On A.bgsBgtSourceCode=BO.orgCode "
        ' The bgtBudget join is added only when alias B is referenced, which is detected by
        ' searching for "B." in the select text or in parWhereTxt. For example, parField " Select
        ' B.bgtMoney" finds it at index 8. A match at index 0 does not count, so text that begins
        ' directly with "B." gets no join.
        If sqlTxt.IndexOf("B.") > 0 Then
            sqlTxt &= " Left Join bgtBudget B On A.bgsNo=B.bgsNo"
        ElseIf parWhereTxt <> Nothing AndAlso parWhereTxt.IndexOf("B.") > 0 Then
            sqlTxt &= " Left Join bgtBudget B On A.bgsNo=B.bgsNo"
        End If
        ' "Where 1=1" lets every later filter start with And, no matter which filters are present.
        sqlTxt &= " Where 1=1  "
        ' A year of 0, which is what an omitted Integer receives, is replaced by GetWorkCYear, so
        ' the year filter is always in the query.
        If parYear = Nothing Then
            parYear = GetWorkCYear()
        End If
        sqlTxt &= " And A.bgsYear = @parYear "
        cmd.Parameters.Add(New SqlParameter("@parYear", parYear))
        If parBgtKind <> Nothing Then
            sqlTxt &= " And A.bgsKind= @parBgtKind   "
            cmd.Parameters.Add(New SqlParameter("@parBgtKind", parBgtKind))
        End If
        ' A budget code also brings an outlay-year filter, and 0 is again replaced by
        ' GetWorkCYear. An outlay year given without a budget code filters nothing.
        If parBudgetCode <> Nothing Then
            If parOulYear = Nothing Then
                parOulYear = GetWorkCYear()
            End If
            sqlTxt &= " And A.bgsOutlayYear = @parOulYear " & _
                      " And bgsBgtSourceCode = @parBudgetCode "
            cmd.Parameters.Add(New SqlParameter("@parOulYear", parOulYear))
            cmd.Parameters.Add(New SqlParameter("@parBudgetCode", parBudgetCode))
        End If

        If parBgsNo <> Nothing Then
            sqlTxt &= " And A.bgsNo = @parBgsNo "
            cmd.Parameters.Add(New SqlParameter("@parBgsNo", parBgsNo))
        End If

        ' parWhereTxt is appended verbatim after the generated conditions, so it must begin with
        ' its own " And " and its values are not bound as parameters.
        If parWhereTxt <> Nothing AndAlso parWhereTxt <> "" Then
            sqlTxt &= parWhereTxt
        End If
        ' Order By is always written, so parOrderTxt must hold only the column list, without the
        ' keywords.
        sqlTxt &= " Order By "
        If parOrderTxt <> Nothing Then
            sqlTxt &= parOrderTxt
        Else
            sqlTxt &= " A.bgsNo Desc, A.bgsDate Desc  "
        End If
        cmd.CommandText = sqlTxt
        Return cmd
    End Function

    ''' <summary>
    ''' The budget detail query is built into parSqlCm, or into a new command when none is passed.
    ''' The same object is returned, so a caller's connection and other settings stay in place.
    ''' </summary>
    Public Shared Function GetbgtBudgetSql(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                         Optional ByVal parYear As Integer = 0, _
                                         Optional ByVal parBgtNo As String = Nothing, _
                                         Optional ByVal parBgsNo As String = Nothing, _
                                         Optional ByVal parDepCode As String = Nothing, _
                                         Optional ByVal parBgtDepCode As String = Nothing, _
                                         Optional ByVal parPlanCode As String = Nothing, _
                                         Optional ByVal parOulYear As Integer = 0, _
                                         Optional ByVal parOulCode As String = Nothing, _
                                         Optional ByVal parWhereTxt As Array = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing) As SqlCommand
        Dim columnName As String
        Dim iI As Integer
        If parSqlCm Is Nothing Then parSqlCm = New SqlCommand
        With parSqlCm
            ' Clearing parameters from an earlier build lets one command be reused across calls
            ' without carrying over old names.
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If
            .CommandText = " Select A.bgtYear, A.bgtNo, A.bgtTeaCode, A.bgtMarkUnitNo, A.bgtMarkUserNo, " & _
                           " A.bgtDepCode, A.bgtWorkUnitNo, A.bgtOutlayYear, A.bgtPlanCode, A.bgtOutlayCode  ," & _
                           " A.bgtBgtSourceCode, A.bgtAccKind, A.bgtBizCode, A.bgtKind, A.bgtIndepFlag, A.bgtMoney  ," & _
                           " A.bgtDate, A.bgtMemo,  A.PassFlag, A.PassDTime, A.PassUser, A.bgsNo  , " & _
                           " A.CreateDTime, A.CreateUser, A.ModifyDTime, A.ModifyUser, A.bgtSubKind  ," & _
                           " D.dptName As bgtDepName , D1.dptName , P.plnPlanName, O.oulOutlayName, BO.orgName," & _
                           " K.accKindName, BZ.BizName " & _
                           " From bgtBudget A  "

            ' Each join is added only when its alias prefix appears in the command text built so
            ' far. With the fixed select list above, all seven prefixes appear, so every join is
            ' appended. Each check also scans text that earlier joins have added.
            If .CommandText.IndexOf("D.") > 0 Then
                .CommandText &= " Left Join codDepartName D On A.bgtDepCode=D.dptCode "
            End If
            If .CommandText.IndexOf("D1.") > 0 Then
                .CommandText &= " Left Join codDepartName D1 On A.bgtWorkUnitNo=D1.dptCode "
            End If
            If .CommandText.IndexOf("P.") > 0 Then
                .CommandText &= " Left Join codPlanCode P On A.bgtOutlayYear = P.codCodeVer And A.bgtPlanCode = P.plnPlanCode "
            End If
            If .CommandText.IndexOf("O.") > 0 Then
                .CommandText &= " Left Join codOutlayCode O On A.bgtOutlayYear = O.codCodeVer " & _
                                " And A.bgtOutlayCode = O.oulOutlayCode "
            End If
            If .CommandText.IndexOf("BO.") > 0 Then
                .CommandText &= " Left Join codBgtOrigin BO On  A.bgtBgtSourceCode=BO.orgCode "
            End If
            If .CommandText.IndexOf("K.") > 0 Then
                .CommandText &= " Left Join codAccKindName K On A.bgtAccKind=K.AccKind "
            End If
            If .CommandText.IndexOf("BZ.") > 0 Then
                .CommandText &= " Left Join codBizName BZ On A.bgtOutlayYear = BZ.codCodeVer And " & _
                                " A.bgtBizCode=BZ.BizCode "
            End If
            .CommandText &= " Where 1=1 "
            ' As in GetBudgetSetSql, a zero year becomes GetWorkCYear, so the bgtYear filter is
            ' always applied.
            If parYear = 0 Then parYear = GetWorkCYear()
            .CommandText &= " And A.bgtYear = @parbgtYear"
            .Parameters.Add(New SqlParameter("@parbgtYear", parYear))
            If parBgtNo <> Nothing Then
                .CommandText &= " And A.bgtNo = @parbgtNo"
                .Parameters.Add(New SqlParameter("@parbgtNo", parBgtNo))
            End If

            If parDepCode <> Nothing Then
                .CommandText &= " And A.bgtDepCode = @parbgtDepCode"
                .Parameters.Add(New SqlParameter("@parbgtDepCode", parDepCode))
            End If

            If parBgtDepCode <> Nothing Then
                .CommandText &= " And A.bgtWorkUnitNo = @parbgtWorkUnitNo"
                .Parameters.Add(New SqlParameter("@parbgtWorkUnitNo", parBgtDepCode))
            End If

            If parPlanCode <> Nothing Then
                .CommandText &= " And A.bgtPlanCode = @parbgtPlanCode "
                .Parameters.Add(New SqlParameter("@parbgtPlanCode", parPlanCode))
            End If
            ' An outlay year of 0 means no outlay-year filter, not the working year, unlike the
            ' budget year above.
            If parOulYear <> 0 Then
                .CommandText &= " And A.bgtOutlayYear = @parbgtOutlayYear "
                .Parameters.Add(New SqlParameter("@parbgtOutlayYear", parOulYear))
            End If
            If parOulCode <> Nothing Then
                .CommandText &= " And A.bgtOutlayCode = @parbgtOutlayCode "
                .Parameters.Add(New SqlParameter("@parbgtOutlayCode", parOulCode))
            End If
            If parBgsNo <> Nothing Then
                .CommandText &= " And A.bgsNo = @parbgsNo "
                .Parameters.Add(New SqlParameter("@parbgsNo", parBgsNo))
            End If
            ' parWhereTxt is read as a two-dimensional array: the column name is in (i,0), the
            ' value is in (i,1), and UBound gives the last row. For example, a row of "bgtKind"
            ' and "1" adds " And A.bgtKind = @bgtKind" and binds "1" to it. The name goes into
            ' both the SQL text and the parameter name, so it must be a bare bgtBudget column;
            ' only the value is bound.
            If parWhereTxt IsNot Nothing Then
                For iI = 0 To UBound(parWhereTxt)
                    .CommandText &= " And A." & parWhereTxt(iI, 0) & " = @" & parWhereTxt(iI, 0)
                    columnName = "@" & parWhereTxt(iI, 0)
                    .Parameters.Add(New SqlParameter(columnName, parWhereTxt(iI, 1)))
                Next iI
            End If
            ' Order by is always written. parOrderTxt replaces the default descending bgtNo order
            ' and must hold only the column list.
            .CommandText &= " Order by "
            If parOrderTxt <> Nothing Then
                .CommandText &= parOrderTxt
            Else
                .CommandText &= " A.bgtNo Desc "
            End If
        End With
        Return parSqlCm
    End Function
    '依據年度及流水號計算預算單已轉了多少月度分配表
    Public Shared Function GetbgtMonthSql(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                      Optional ByVal parYear As Integer = Nothing, _
                                      Optional ByVal parNo As String = Nothing, Optional ByVal parBgsNo As String = Nothing) As SqlCommand
        ' Only a command created here gets a connection, from NewConn. A supplied command keeps
        ' whatever connection it already has.
        If parSqlCm Is Nothing Then
            parSqlCm = New SqlClient.SqlCommand
            parSqlCm.Connection = NewConn()
        End If
        With parSqlCm
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If
            .CommandText = " Select A.bgtYear, A.bgtNo, A.bgtmMonth, A.bgtmMoney" & _
                           " From bgtMonth A "
            .CommandText &= " Where  1=1 "
            ' Filters are written into the text first, and their parameters are added at the end
            ' under the same conditions. The two blocks must keep matching conditions so that
            ' every @name in the text is bound. Year 0 means no year filter here, with no default.
            If parYear > 0 Then
                .CommandText &= " And A.bgtYear=@parbgtYear "
            End If

            ' parNo is a String compared numerically with 0, so VB converts it at run time.
            ' Nothing counts as 0 and adds no filter, while a non-numeric string makes the
            ' conversion throw.
            If parNo > 0 Then
                .CommandText &= "  And A.bgtNo = @parbgtNo "
            End If
            If parBgsNo <> Nothing Then
                ' Month rows are tied to a budget set by joining year and number as text on both
                ' sides. For example, year 100 and number 7 become "100-7", so the pair must match
                ' as a whole rather than each column on its own.
                .CommandText &= " And Convert(varchar, bgtYear) +'-'+ Convert(varChar, bgtNo)  in ( " & _
                                " Select Convert(varchar, bgtYear) +'-'+ Convert(varChar, bgtNo) From bgtBudget B Where B.bgsNo= @parBgsNo " & _
                                ") "
            End If
            With .Parameters
                If parYear > 0 Then .Add(New SqlParameter("@parbgtYear", parYear))
                If parNo > 0 Then .Add(New SqlParameter("@parbgtNo", parNo))
                If parBgsNo <> Nothing Then .Add(New SqlParameter("@parbgsNo", parBgsNo))
            End With
        End With
        
        Return parSqlCm
    End Function

    '計算可動支金額，如應付未付的，要扣除
    Public Function GetReserveSql(ByVal parYear As Integer, _
                                    Optional ByVal parOulYear As Integer = 0, _
                                    Optional ByVal parPlanCode As String = Nothing, _
                                    Optional ByVal parWorkDep As String = Nothing, _
                                    Optional ByVal parOulCode As String = Nothing, _
                                    Optional ByVal parAcmWordNum As String = Nothing) As String
        ' This is an instance function that returns SQL text rather than a command, with every
        ' value written inline. The query keeps only voucher lines of the given year that are
        ' passed, of final kind 0 and still unpaid. parOulYear does not affect the text.
        Dim sqlTxt As String
        ' The inner select is wrapped as derived table DS so the outer Where can filter on the
        ' computed TotalMoneyUnPaid. TotalPaid sums acvMoney plus acvAdjustmoney over matching
        ' actpayVisa rows, and it is 0 when there are none. Example: acvMoney 1000 with payments
        ' of 300 and -50 gives a paid sum of 250 and 750 unpaid.
        sqlTxt = " Select * From ( " & vbCrLf
        ' Each actMain/actVisa line may have follow-up rows in the 1 and 2 tables, and the ISNULL
        ' chains take the deepest level that exists. A line with a V1 match but no V2 match takes
        ' acvMoney from V1, while acmNo1/acvNo1 fall back to 0 rather than to the base row.
        ' DoneFlag counts actMain chains with the same numbers in the following year, and acpPayNo
        ' takes one pay number of kind '2'.
        sqlTxt &= " SELECT  Distinct " & vbCrLf & _
                  "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmYear " & vbCrLf & _
                  " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
                  " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
                  " , ISNULL(M2.acmNo2, 0) AS acmNo2 " & vbCrLf & _
                  " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
                  " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1 " & vbCrLf & _
                  " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
                  " , IsNull(IsNull(V2.acmNoPrv, V1.acmNoPrv), V.acmNo) As acmNoPrv " & vbCrLf & _
                  " , M.acmWordNum, D.dptName " & vbCrLf & _
                  " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate " & vbCrLf & _
                  " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                  " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf & _
                  " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0) " & vbCrLf & _
                  " FROM actpayVisa PVD " & vbCrLf & _
                  " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                  " AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                  " AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0) " & vbCrLf & _
                  " AND PVD.acmno2 = ISNULL(V2.acmNo2, 0) " & vbCrLf & _
                  " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
                  " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
                  " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0) " & vbCrLf & _
                  "  ) AS TotalPaid " & vbCrLf & _
                  " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo " & vbCrLf & _
                  " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) - " & vbCrLf & _
                  "   ( SELECT IsNull( SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0) " & vbCrLf & _
                  " FROM actpayVisa PVD " & vbCrLf & _
                  " WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf & _
                  " AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
                  " AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
                  " AND PVD.acmno2 = ISNULL(M2.acmNo2, 0) " & vbCrLf & _
                  " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
                  " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
                  " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0) " & vbCrLf & _
                  " ) ) as TotalMoneyUnPaid " & vbCrLf & _
                  ", (    SELECT COUNT(*) FROM actMain MD " & vbCrLf & _
                  " LEFT OUTER JOIN actMain1 MD1 ON MD1.acmYear = MD.acmYear AND MD1.acmNo = MD.acmNo " & vbCrLf & _
                  " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = ISNULL(MD1.acmYear, MD.acmYear) " & vbCrLf & _
                  " AND MD2.acmNo = ISNULL(MD1.acmNo, MD.acmNo) " & vbCrLf & _
                  " AND MD2.acmNo1 = ISNULL(MD1.acmNo1, MD2.acmNo1) " & vbCrLf & _
                  " WHERE  ISNULL(ISNULL(MD2.acmYear, MD1.acmYear), MD.acmYear)= ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
                  " AND ISNULL(ISNULL(MD2.acmNo, MD1.acmNo), MD.acmNo)=ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo)  " & vbCrLf & _
                  " And ISNULL(ISNULL(MD2.acmNo1, MD1.acmNo1), 0) =ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0)   " & vbCrLf & _
                  " And ISNULL(MD2.acmNo2, 0) =ISNULL(M2.acmNo2, 0)   " & vbCrLf & _
                  ") AS DoneFlag  " & vbCrLf & _
                  ", (Select top 1 PVD.acpPayNo From actPay PD  " & vbCrLf & _
                  " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo  " & vbCrLf & _
                  " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf & _
                  " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf & _
                  " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                  " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                  " And PD.acpPayKind = '2'  " & vbCrLf & _
                  " ) as acpPayNo  " & vbCrLf & _
                  " , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode, IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
                  " , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind, IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode " & vbCrLf & _
                  " , IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf & _
                  " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )  " & vbCrLf & _
                  " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNoPrv And M1.acmNo1=V1.acmNo1 )   " & vbCrLf & _
                  "                   ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo   And V1.acvNo=V.acvNo  " & vbCrLf & _
                  " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNoPrv And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) " & vbCrLf & _
                  "                   ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) AND V2.acmNo = ISNULL(V1.acmNo,V.acmNo)  AND V2.acvNo = ISNULL(V1.acvNo,V.acvNo)  " & vbCrLf & _
                  "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) AND V2.acvNo1 = ISNULL(V1.acvNo1, 0)   " & vbCrLf & _
                  " LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode  " & vbCrLf & _
                  " Where 1=1 "
        ' parYear is an Integer, so it is concatenated as plain digits. It is compared with the
        ' year of the deepest existing level.
        sqlTxt &= " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & vbCrLf
        ' A null acmFinalKind counts as '0', and a null acmPassFlag counts as '', which fails the
        ' '1' test. Both are read from M1 with M as the fallback, never from M2.
        sqlTxt &= " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0'  " & vbCrLf
        sqlTxt &= " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1'   " & vbCrLf
        ' Plan and outlay codes are prefix matches: "A1" becomes Like 'A1%', and single quotes are
        ' doubled, so "O'K" becomes 'O''K%'. The <> "" test also skips Nothing, and any % or _
        ' inside the code acts as a LIKE wildcard.
        If parPlanCode <> "" Then sqlTxt &= " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%' " & vbCrLf
        If parOulCode <> "" Then sqlTxt &= " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        ' The work unit must match exactly. A null work unit is turned into 0 before the
        ' comparison.
        If parWorkDep <> Nothing Then sqlTxt &= " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "' " & vbCrLf
        ' The document number is compared with acmTopWordNum, then with acmSourWordNum if that is
        ' null, and finally with the base row's acmWordNum.
        If parAcmWordNum <> Nothing Then sqlTxt &= " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
        ' Lines whose unpaid amount is zero or negative, meaning fully paid or overpaid, are
        ' dropped by the outer filter on DS.
        sqlTxt &= " ) DS  Where TotalMoneyUnPaid >0 " & vbCrLf
        sqlTxt &= "   Order By acmWordNum, acmNo, acvNo, acmNo1, acvNo1 "
        Return sqlTxt
    End Function

    Public Shared Function GetPlanAdjSql() As String
        Dim sqlTxt As String

        Return sqlTxt
    End Function
End Class
