' Copies one spending record of actMain, with its child rows, from the previous year into the next
' year; deletes a record and its linked rows; and reassigns a record number until no clash
' remains. ActNoToNextYear and DelActNoData pick the record of actMain the same way. When WordNum
' starts with "@" they match it by acmNo, and otherwise by a LIKE match on acmWordNum plus a
' sub-number. Each then runs one batch of SQL inside a single SqlTransaction that is rolled back
' and rethrown on error. Both take an optional ByRef connection: when it is Nothing they open
' their own, assign it to the caller's variable and close it before returning. A negative return
' value reports the record that blocked the work.
Imports System.data
Imports System.Data.SqlClient

Imports ToolsFun.LogFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.MsFileFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun

Imports DB.CarryOver.DAT
Partial Public Class BudgetDT
    ' 跨年度作業-寫入實付主檔(actMain),寫入付款內容(actPay),寫入實付轉帳收入來源檔(actPayVisa),寫入實付轉帳內容(actVisa)
    ' 寫入實付明細分配法來源檔(actDtlProd),寫入實付明細分配法主檔(actMainProd) :回傳年度序號
    ' ChgOutlayYearPlan-轉帳年度預算科目時=","分隔, ChgOutlayYear-轉換後年度
    Public Shared Function ActNoToNextYear(Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = 0, Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal CheckExistFlag As Boolean = True, Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal ChgOutlayYearPlan As String = Nothing, Optional ByVal ChgOutlayYear As Integer = 0) As Integer
        ' An empty WordNum returns 0 before any connection is opened, so nothing is read or
        ' written.
        If WordNum = Nothing Then Return 0
        Dim Sqlstr As String
        ' The source year is the working year from GetWorkCYear, and IntoYear is one more; every
        ' copy below reads rows of IntoYear - 1 and writes them under IntoYear.
        Dim IntoYear As Integer = ToolsFun.WebDateFun.GetWorkCYear(WorkYear) + 1
        Dim ActNo As Integer
        Dim LocalConnFlag As Boolean
        ' YearWhere is shared by the existence check and every INSERT ... SELECT, so all of them
        ' select the same source rows of actMain aliased A.
        Dim YearWhere As String = " WHERE A.acmYear=" & IntoYear - 1
        If WordNum <> Nothing Then
            ' "@" followed by digits selects by acmNo, so "@15" adds acmNo = 15; any other text is
            ' a LIKE pattern on acmWordNum with single quotes doubled.
            If WordNum.StartsWith("@") Then
                YearWhere &= " AND A.acmNo = " & ToolsFun.StrFun.atoi(WordNum.Substring(1))
            Else
                YearWhere &= " AND ISNULL(A.acmWordNum,'') Like '" & WordNum.Replace("'", "''") & "'"
                ' A word-number match always gets a sub-number filter, defaulting to 0, while an
                ' "@" match with the default -1 gets none.
                If WordNumSubNo < 0 Then WordNumSubNo = 0
            End If
        End If
        If WordNumSubNo >= 0 Then YearWhere &= " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo
        ' The trailing semicolon ends each statement, so the copies below can be chained into one
        ' batch.
        YearWhere &= ";"
        ' Conn is ByRef, so a connection opened here is also assigned to the caller's variable.
        If Conn Is Nothing Then
            Conn = ToolsFun.MsDbFun.NewConn("")
            LocalConnFlag = True
        End If
        Dim ActRow As SortedList
        ' The check counts the matching source rows and looks for a next-year row with acmBgtKind
        ' '1' and the same acmWordNum, acmWordNumSubNo and acmKidNum, which is the shape of the
        ' row this function inserts.
        If CheckExistFlag = True Then '檢查是否上年度是跨年度結案件
            Sqlstr = "SELECT  Count(A.acmNo) as Cnt,Max(A.acmFinalKind) as acmFinalKind,Max(N.acmNo) as acmNoNew" & _
                 " FROM actMain A" & _
                 " LEFT OUTER JOIN actMain N ON N.acmYear=A.acmYear+1 AND N.acmBgtKind='1' AND A.acmWordNum=N.acmWordNum AND A.acmWordNumSubNo=N.acmWordNumSubNo AND A.acmKidNum=N.acmKidNum " & _
                 YearWhere

            ActRow = ToolsFun.MsDbFun.GetDbRow(Sqlstr, , Conn)
            ' If the record was already carried over, the existing new acmNo is returned negated,
            ' e.g. -42 for acmNo 42, and nothing is inserted again.
            If ToolsFun.StrFun.GetDef(ActRow("acmNoNew"), 0) > 0 Then '已轉入
                If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
                Return ActRow("acmNoNew") * -1
            End If
            ' Zero matches and more than one match both return 0, so a LIKE pattern must resolve
            ' to exactly one record.
            If ToolsFun.StrFun.GetDef(ActRow("Cnt"), 0) <> 1 Then '無資料
                If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
                Return 0
            End If

            ' Only acmFinalKind "0", or NULL through the default, goes on to the copy; any other
            ' value returns 0.
            If ToolsFun.StrFun.GetDef(ActRow("acmFinalKind"), "0") <> "0" Then '未結案
                If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
                Return 0
            End If
        End If

        ' The new acmNo for IntoYear comes from GetDbTableYearInc on actMain, and every insert
        ' below stamps this one number.
        ActNo = ToolsFun.MsDbFun.GetDbTableYearInc("actMain", "acmYear", IntoYear, "acmNo", 1, , Conn)
        Sqlstr = ""
        ' Child tables are copied before actMain, but each child SELECT joins the previous-year
        ' source rows, so the order does not change which rows are copied.
        Sqlstr &= " INSERT INTO actDtlProd(acmYear, acmNo, acdNo, acdProdCode, acdProdName, acdProdRule, " & vbCrLf & _
                  "acdProdSup, acdProdUnit, acdProdQry, acdMemo, acdProdPrice, acdMoney, " & vbCrLf & _
                  "acdProdPriceFac1, acdProdMoneyFac1, acdProdPriceFac2, acdProdMoneyFac2, " & vbCrLf & _
                  "acdProdPriceFac3, acdProdMoneyFac3) " & vbCrLf & _
                  " SELECT " & IntoYear & " as acmYear," & ActNo & " as acmNo, acdNo, acdProdCode, acdProdName, acdProdRule, " & vbCrLf & _
                  "acdProdSup, acdProdUnit, acdProdQry, acdMemo, acdProdPrice, acdMoney, " & vbCrLf & _
                  "acdProdPriceFac1, acdProdMoneyFac1, acdProdPriceFac2, acdProdMoneyFac2, " & vbCrLf & _
                  "acdProdPriceFac3, acdProdMoneyFac3 " & vbCrLf & _
                  " FROM actDtlProd D JOIN actMain A ON D.acmYear=A.acmYear AND D.acmNo=A.acmNo " & YearWhere & vbCrLf
        Sqlstr &= " INSERT INTO actMainProd(acmYear, acmNo, acmProdAssFlag, acmProdAssDate, acmProdAssDTime, " & vbCrLf & _
                 "acmProdAssUser, acmProdCaseKind, acmProdChkFlag, acmProdChkDTime, " & vbCrLf & _
                 "acmProdChkUser, acmProdCaseFlag, acmProdCaseDTime, acmProdCaseUser, " & vbCrLf & _
                 "acmProdCaseNum, acmProdCaseName, acmProdCaseDate, " & vbCrLf & _
                 "acmProdCaseVDate, acmProdFactory, acmProdFactory1, acmProdFactory2, " & vbCrLf & _
                 "acmProdFactory3) " & vbCrLf & _
                 " SELECT " & IntoYear & " as acmYear," & ActNo & " as acmNo," & vbCrLf & _
                 "D.acmProdAssFlag, D.acmProdAssDate, D.acmProdAssDTime, " & vbCrLf & _
                 "D.acmProdAssUser, D.acmProdCaseKind, D.acmProdChkFlag, D.acmProdChkDTime, " & vbCrLf & _
                 "D.acmProdChkUser, D.acmProdCaseFlag, D.acmProdCaseDTime, D.acmProdCaseUser, " & vbCrLf & _
                 "D.acmProdCaseNum, D.acmProdCaseName, D.acmProdCaseDate, " & vbCrLf & _
                 "D.acmProdCaseVDate, D.acmProdFactory, D.acmProdFactory1, D.acmProdFactory2, " & vbCrLf & _
                 "D.acmProdFactory3 " & vbCrLf & _
                 " FROM actMainProd D JOIN actMain A ON D.acmYear=A.acmYear AND D.acmNo=A.acmNo " & YearWhere & vbCrLf

        Dim ChgOutSql As String '轉帳預算科目
        Dim planCodes As String()
        Dim i As Integer
        ' ChgOutlayYearPlan is a comma list of plan-code prefixes, and blank entries are skipped.
        ' With "A1, B2" the column becomes (CASE WHEN acvPlanCode LIKE 'A1%' OR acvPlanCode LIKE
        ' 'B2%' THEN ChgOutlayYear ELSE acvOutlayYear END). ChgOutlayYear defaults to IntoYear
        ' when it is not positive.
        If ChgOutlayYearPlan <> Nothing Then
            planCodes = ChgOutlayYearPlan.Split(",")
            For i = 0 To planCodes.Length - 1
                If Trim(planCodes(i)) <> Nothing Then
                    If ChgOutSql <> Nothing Then ChgOutSql &= " OR "
                    ChgOutSql &= "acvPlanCode LIKE '" & Trim(planCodes(i)).Replace("'", "''") & "%'"
                End If
            Next
            If ChgOutSql <> Nothing Then
                If ChgOutlayYear <= 0 Then ChgOutlayYear = IntoYear
                ChgOutSql = "(CASE WHEN " & ChgOutSql & " THEN " & ChgOutlayYear & " ELSE acvOutlayYear END),"
            Else
                ' A list of only blanks or commas leaves acvOutlayYear unchanged, just as having
                ' no list does.
                ChgOutSql = "acvOutlayYear,"
            End If
        Else
            ChgOutSql = "acvOutlayYear,"
        End If

        ' The same outlay-year expression feeds both actVisa and actPayVisa, so the two copies get
        ' matching years.
        Sqlstr &= " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode,acvOutlayYear, acvOutlayCode, acvMoney, acvMemo) "
        Sqlstr &= " SELECT " & IntoYear & " as acmYear," & ActNo & " as acmNo,D.acvNo,D.acvBgtYear,D.acvBgtMonth,D.acvPlanCode,"
        Sqlstr &= ChgOutSql
        Sqlstr &= "D.acvOutlayCode,D.acvMoney,D.acvMemo " & vbCrLf & _
                  " FROM actVisa D JOIN actMain A ON D.acmYear=A.acmYear AND D.acmNo=A.acmNo " & YearWhere & vbCrLf
        Sqlstr &= " INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acvSubNo, acmNoPrv,acvPlanCode, acvOutlayYear, acvOutlayCode, acvVisaMoney, acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acvPassMoney, acvPassAdjustMoney)"
        Sqlstr &= " SELECT " & IntoYear & " as acmYear," & ActNo & " as acmNo, acpPayYear, acpPayNo, acvNo, acvSubNo, acmNoPrv,acvPlanCode,"
        Sqlstr &= ChgOutSql
        Sqlstr &= " acvOutlayCode, acvVisaMoney, acvMoney, acvDateMemo, acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney, acvPassMoney, acvPassAdjustMoney" & vbCrLf & _
                  " FROM actPayVisa D JOIN actMain A ON D.acmYear=A.acmYear AND D.acmNo=A.acmNo " & YearWhere & vbCrLf
        ' The actMain copy follows this payment copy. It sets acmMonth to 1 and acmBgtKind to '1',
        ' and moves the source acmYear and acmMonth into acmBgtYear and acmBgtMonth. That
        ' acmBgtKind is what the existence check above and the UpYearFlag filter of DelActNoData
        ' look for.
        Sqlstr &= " INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayKind, acpBgtUnitNo, acpMarkDate, acpMarkUnitNo, acpMarkUserNo, acpMoney,  acpMemo, acpPayCnt, acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser, acpPassFlag, acpPassMoney, acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpDtlMoney, acpPassDate, acpBasePrice) "
        Sqlstr &= " SELECT " & IntoYear & " as acmYear," & ActNo & " as acmNo,acpPayYear, acpPayNo, acpPayMonth, acpPayKind, acpBgtUnitNo, acpMarkDate, acpMarkUnitNo, acpMarkUserNo, acpMoney,  acpMemo, acpPayCnt, acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser, acpPassFlag, acpPassMoney, acpPassBat, acpPassMemo, acpPassDTime, acpPassUser, acpDtlMoney, acpPassDate, acpBasePrice " & vbCrLf & _
                  " FROM actPay D JOIN actMain A ON D.acmYear=A.acmYear AND D.acmNo=A.acmNo " & YearWhere & vbCrLf
        '經費來源改為只要依動支有用即可增加,不再比對memo,lock
        Sqlstr &= " INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmBgtKind, acmBgtYear, " & vbCrLf & _
                  "acmBgtMonth, acmBgtUnitNo, acmBgtUnitSubNo, acmWord, acmWordNum, " & vbCrLf & _
                  "acmWordNumSubNo, acmMarkDate, acmMarkUnitNo, acmMarkUserNo, " & vbCrLf & _
                  "acmMarkUnitSubNo, acmWorkUnitNo, acmWorkUnitSubNo, acmWorkUserNo, " & vbCrLf & _
                  "acmWorkRankNo, acmWorkRankKind, acmWorkLevelNo, acmWorkLevelName, " & vbCrLf & _
                  "acmWorkLevelKind, acmWorkMapNo, acmMoney, acmMemo, acmSubMemo, " & vbCrLf & _
                  "acmBillCnt, acmRepayKind, acmDtlMoney, acmProdLevelKind, " & vbCrLf & _
                  "acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney, " & vbCrLf & _
                  "acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, " & vbCrLf & _
                  "acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, " & vbCrLf & _
                  "acmFinalKind, acmFinalDate ) " & vbCrLf & _
                  " SELECT " & IntoYear & " as acmYear," & ActNo & " as acmNo, " & vbCrLf & _
                  "acmKidNum, 1, '1', acmYear as acmBgtYear, acmMonth as acmBgtMonth, " & vbCrLf & _
                  "acmBgtUnitNo, acmBgtUnitSubNo, acmWord, acmWordNum, " & vbCrLf & _
                  "acmWordNumSubNo, acmMarkDate, acmMarkUnitNo, acmMarkUserNo, " & vbCrLf & _
                  "acmMarkUnitSubNo, acmWorkUnitNo, acmWorkUnitSubNo, acmWorkUserNo, " & vbCrLf & _
                  "acmWorkRankNo, acmWorkRankKind, acmWorkLevelNo, acmWorkLevelName, " & vbCrLf & _
                  "acmWorkLevelKind, acmWorkMapNo, " & vbCrLf & _
                  "acmMoney, " & vbCrLf & _
                  "acmMemo, acmSubMemo, " & vbCrLf & _
                  "acmBillCnt, acmRepayKind, " & vbCrLf & _
                  "acmDtlMoney, " & vbCrLf & _
                  "acmProdLevelKind, " & vbCrLf & _
                  "acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney, " & vbCrLf & _
                  "acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, " & vbCrLf & _
                  "acmModifyUser, acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, " & vbCrLf & _
                  "acmFinalKind, acmFinalDate " & vbCrLf & _
                  " FROM actMain A " & YearWhere

        ' The connection is opened only if it is not open yet. The whole batch then runs as one
        ' command in one transaction, so either all six tables receive the copy or none does.
        If Conn.State <> ConnectionState.Open Then Conn.Open()
        Dim Transaction As SqlTransaction = Conn.BeginTransaction
        Try
            ToolsFun.MsDbFun.GetDbVal(Sqlstr, , Conn, Transaction)
            Transaction.Commit()
        Catch ex As Exception
            ' On failure the transaction is rolled back, a connection opened here is closed, and
            ' the exception goes back to the caller.
            Transaction.Rollback()
            If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
            Throw ex
        End Try
        If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
        ' A successful copy returns the new positive acmNo.
        Return ActNo
    End Function

    '將該筆債單動支(多個子動支)的所有資料刪除 並返回 acmNo Integer
    Public Shared Function DelActNoData(Optional ByVal WordNum As String = Nothing, Optional ByVal WorkYear As Integer = 0, Optional ByVal WordNumSubNo As Integer = -1, Optional ByVal UpYearFlag As Boolean = True, Optional ByRef Conn As SqlConnection = Nothing) As Integer
        ' As in ActNoToNextYear, an empty WordNum returns 0 at once.
        If WordNum = Nothing Then Return 0
        ' Unlike ActNoToNextYear, the record is looked up in the working year itself, not in the
        ' year before.
        WorkYear = ToolsFun.WebDateFun.GetWorkCYear(WorkYear)
        ' The lookup also reports a payment number. It comes from an actPayDtlTrl row linked
        ' through acmNoPrv, or through acmNo when acmNoPrv is NULL, and otherwise from actPay rows
        ' whose acpPayYear equals the record year. TOP 1 keeps a single record even when the
        ' pattern matches several.
        Dim Sqlstr As String = "SELECT TOP 1 A.acmNo as acmNo,ISNULL(D.acpPayNo,P.acpPayNo) as acpPayNo" & _
                           " FROM actMain A LEFT OUTER JOIN actPay P ON A.acmYear=P.acmYear AND A.acmNo=P.acmNo And P.acpPayYear =A.acmYear" & _
                           " LEFT OUTER JOIN actPayDtlTrl D ON A.acmYear=D.acmYear AND A.acmNo=ISNULL(D.acmNoPrv,D.acmNo)" & _
                           " WHERE A.acmYear=" & WorkYear
        ' UpYearFlag limits the search to acmBgtKind '1', the kind ActNoToNextYear writes for a
        ' carried-over record.
        If UpYearFlag = True Then
            Sqlstr &= " AND acmBgtKind='1' "
        End If
        If WordNum <> Nothing Then
            If WordNum.StartsWith("@") Then
                Sqlstr &= " AND A.acmNo = " & ToolsFun.StrFun.atoi(WordNum.Substring(1))
            Else
                Sqlstr &= " AND ISNULL(A.acmWordNum,'') Like '" & WordNum.Replace("'", "''") & "'"
                ' As in the copy, a word-number match always filters on the sub-number, defaulting
                ' to 0.
                If WordNumSubNo < 0 Then WordNumSubNo = 0
            End If
        End If
        If WordNumSubNo >= 0 Then Sqlstr &= " AND ISNULL(A.acmWordNumSubNo,0)= " & WordNumSubNo

        Dim LocalConnFlag As Boolean
        If Conn Is Nothing Then
            Conn = ToolsFun.MsDbFun.NewConn("")
            LocalConnFlag = True
        End If
        Dim Row As SortedList = ToolsFun.MsDbFun.GetDbRow(Sqlstr, , Conn)
        ' A record with any payment is kept, and the payment number comes back negated, e.g. -3
        ' for acpPayNo 3, so callers can tell it from an acmNo.
        If ToolsFun.StrFun.atoi(Row("acpPayNo")) > 0 Then
            '如果動支已實付不再刪除
            If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
            Return ToolsFun.StrFun.atoi(Row("acpPayNo")) * -1
        End If
        Dim ActNo As Integer = ToolsFun.StrFun.atoi(Row("acmNo"))
        ' When no record matched, ActNo is 0, nothing is deleted and 0 is returned.
        If ActNo > 0 Then
            ' One WHERE clause on acmYear and acmNo, ending in a semicolon, is reused for each
            ' table; only actPayDtlTrl is matched by acmNoPrv instead.
            Sqlstr = " WHERE acmYear=" & WorkYear & " AND acmNo=" & ActNo & ";"
            Dim Sqlstr_b As String = "  DELETE actDtlTrl " & Sqlstr
            Sqlstr_b &= " DELETE actMainTrl " & Sqlstr
            Sqlstr_b &= " DELETE actDtlProd " & Sqlstr
            Sqlstr_b &= " DELETE actMainProd " & Sqlstr
            Sqlstr_b &= " DELETE actVisa " & Sqlstr
            Sqlstr_b &= " DELETE actMain " & Sqlstr
            Sqlstr_b &= " DELETE actPayDtlTrl " & " WHERE acmYear=" & WorkYear & " AND acmNoPrv=" & ActNo & ";"
            Sqlstr_b &= " DELETE actPayDtlExtra " & Sqlstr
            Sqlstr_b &= " DELETE actPayVisa " & Sqlstr
            Sqlstr_b &= " DELETE actPay " & Sqlstr
            Sqlstr_b &= " DELETE actMain1 " & Sqlstr
            Sqlstr_b &= " DELETE actVisa1 " & Sqlstr
            Sqlstr_b &= " DELETE actMain2 " & Sqlstr
            Sqlstr_b &= " DELETE actVisa2 " & Sqlstr
            Sqlstr_b &= " DELETE bgtBudget " & Sqlstr
            Sqlstr_b &= " DELETE actVisaMore " & Sqlstr
            Sqlstr_b &= " DELETE actVisa1More " & Sqlstr
            Sqlstr_b &= " DELETE actVisa2More " & Sqlstr

            If Conn.State <> ConnectionState.Open Then Conn.Open()
            Dim Transaction As SqlTransaction = Conn.BeginTransaction
            Try
                ' CarryOverFun.DeleteCarryOverAcpPayKindData runs first on the same connection and
                ' transaction, so its work is rolled back together with the batch if either one
                ' fails.
                DB.CarryOver.DAT.CarryOverFun.DeleteCarryOverAcpPayKindData(Val(WorkYear), ToolsFun.StrFun.atoi(Row("acmNo")), Nothing, Transaction, Conn)
                ToolsFun.MsDbFun.GetDbVal(Sqlstr_b, , Conn, Transaction)
                Transaction.Commit()
            Catch ex As Exception
                Transaction.Rollback()
                If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
                Throw ex
            End Try
        End If
        If LocalConnFlag = True Then ToolsFun.MsDbFun.CloseConn(Conn)
        Return ActNo
    End Function

    '檢查動支編號是否有重複資料  return 正確的動支編號 
    Public Shared Function ChkWordNum(ByRef acmWordNum As String, Optional ByRef acmWordNumSubNo As Integer = -1, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmKidNum As String = Nothing, Optional ByVal acmMonth As Integer = 0, Optional ByVal acdTrlDate As String = Nothing, Optional ByVal acmMarkDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal acmNo As Integer = 0, Optional ByVal AutoSaveFlag As Boolean = True, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Integer
        ' Only a non-positive acmYear is replaced by the working year.
        If acmYear <= 0 Then acmYear = ToolsFun.WebDateFun.GetWorkCYear(acmYear)
        Dim LoopCount As Integer = 0
        ' Each pass of the loop is one retry. The loop ends as soon as ChkExistWordNum returns
        ' Nothing for the current number, sub-number, acmNo and year.
        Do While ChkExistWordNum(acmWordNum, acmWordNumSubNo, acmNo, acmYear, Conn, Transaction) IsNot Nothing
            LoopCount += 1
            ' From the tenth retry on, each pass waits a random 100 to 2000 ms, which is 1 to 20
            ' steps of 100 ms. The generator is seeded once, on the tenth pass.
            If LoopCount >= 10 Then
                If LoopCount = 10 Then Randomize() '第11次開始以亂數
                Dim TimeRrg As New System.TimeSpan(0, 0, 0, 0, CInt(Int(20 * Rnd() + 1)) * 100)
                System.Threading.Thread.Sleep(TimeRrg)
            End If
            ' After more than 100 retries the numbering stops with an exception naming the year,
            ' the acmNo and the last number tried.
            If LoopCount > 100 Then
                Throw New Exception("無法自動編立" & acmYear & "年度(" & acmNo & ")動支編號!!(" & acmWordNum & "-" & acmWordNumSubNo & ")")
            End If
            ' The values from before this pass are kept to detect when the generators return the
            ' same number again.
            Dim OldWordNum As String = acmWordNum
            Dim OldWordNumSubNo As Integer = acmWordNumSubNo

            ' A new word number is generated when the number, the worker or the kid number is
            ' missing.
            If acmWordNum = Nothing Or acmWorkUserNo = Nothing Or acmKidNum = Nothing Then
                acmWordNum = GetNewWordNum(acmWorkUserNo, acmKidNum, acmMonth, acdTrlDate, acmMarkDateStr, acmYear, acmNo, Conn, Transaction)
            End If

            acmWordNumSubNo = GetNewWordNumSubNo(acmWordNum, acmYear, acmNo, acmKidNum, Conn, Transaction)
            ' If neither generator changed the number, it is advanced here. Without a worker or
            ' kid number, the value from atoi plus 1 becomes the new acmWordNum and the sub-number
            ' resets to 0; otherwise only the sub-number goes up by 1.
            If OldWordNumSubNo = acmWordNumSubNo AndAlso OldWordNum = acmWordNum Then
                If acmWorkUserNo = Nothing Or acmKidNum = Nothing Then
                    acmWordNum = ToolsFun.StrFun.atoi(acmWordNum) + 1
                    acmWordNumSubNo = 0 '動支編號遞增子動支為0
                Else
                    acmWordNumSubNo += 1 '子動支遞增
                End If
            End If
            ' With AutoSaveFlag, the candidate number is written to this record of actMain on the
            ' caller's connection and transaction before the next check.
            If AutoSaveFlag = True Then
                Dim ActSqlstr As String
                ' The saved number is padded with one "0" and keeps its last 8 characters, so
                ' "9500124" is stored as "09500124" and "11300124" as it is.
                ActSqlstr = "UPDATE actMain SET acmWordNum='" & Right("0" & acmWordNum, 8).Replace("'", "''") & "',acmWordNumSubNo=" & acmWordNumSubNo & _
                                " WHERE acmYear=" & acmYear & _
                                " AND acmNo=" & acmNo
                ToolsFun.MsDbFun.GetDbVal(ActSqlstr, , Conn, Transaction)
            End If
        Loop
        ' Returns the number of retries, which is 0 when the first number was free; the final
        ' number and sub-number reach the caller through the ByRef parameters.
        Return LoopCount
    End Function

End Class
