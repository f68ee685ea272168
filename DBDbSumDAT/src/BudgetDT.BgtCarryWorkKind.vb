' Copies the visa rows of one accounting record into the budget table as carried-over budget
' entries, and defines the numeric codes of the work kinds. UpdateCarrayOverBgtData counts the
' rows to copy, reserves that many budget numbers from the per-year counter table, stages the rows
' in a session temp table numbered from 1, and inserts them shifted into the reserved block. Every
' statement goes through GetDbVal with the caller's connection and transaction, so the steps must
' run in this order on one session.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

Partial Public Class BudgetDT


    ''' <summary>
    ''' Takes the target accounting record by year and number. If parAddBgtForThisOulYear is "0",
    ''' only rows whose outlay year is earlier than their record year are copied; any other value
    ''' copies every matched row.
    ''' </summary>
    Public Shared Function UpdateCarrayOverBgtData(ByVal parNewAcmYear As Integer _
                                             , ByVal parNewAcmNo As Integer _
                                             , Optional ByVal parAddBgtForThisOulYear As String = "0" _
                                             , Optional ByVal parSqlCm As SqlCommand = Nothing _
                                             , Optional ByVal parSqlCn As SqlConnection = Nothing _
                                             , Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        ' rtAddCnt is the number of rows to copy, rtMaxNo is the counter after the increment, and
        ' rtStartNo is the value just before the reserved block.
        Dim rtAddCnt, rtMaxNo, rtStartNo As Integer
        Dim Sqr As String
        ' Counts every visa row of the record. For each visa row, an optional actVisa1 row and
        ' then an optional actVisa2 row may supply values; a missing actVisa1 row falls back to
        ' the actVisa keys and zero sub-numbers.
        Sqr = " Select Count(*) From actVisa V " _
               & vbCrLf & "               Left Join actVisa1 V1 On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " _
               & vbCrLf & "               Left Join actVisa2 V2 On V2.acmYear=IsNull(V1.acmYear, V.acmYear) And V2.acmNo=IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo2=IsNull(V1.acvNo1,0)  " _
          & vbCrLf & "          Where V.acmYear=" & parNewAcmYear & " And V.acmNo=" & parNewAcmNo
        ' This filter must match the one on the insert below. Otherwise the reserved block size
        ' differs from the number of rows inserted, and numbers overlap or leave gaps.
        If parAddBgtForThisOulYear = "0" Then
            ' Values are taken from actVisa2 first, then actVisa1, then actVisa. With record year
            ' 112, an outlay year of 111 passes and an outlay year of 112 is dropped.
            Sqr = Sqr & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) < IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) "
        End If

        rtAddCnt = GetDbVal(Sqr _
                            , Nothing, parSqlCn, parSqlTrans, -1)
        ' The counter for the year is raised and read back in one batch on the caller's
        ' transaction, so the numbers from the old value plus one to the new value belong to this
        ' call.
        Sqr = " Update bgtBudget_bgtYear_bgtNo_Inc Set bgtNo=bgtNo+" & rtAddCnt _
            & " Where bgtYear=" & parNewAcmYear _
            & vbCrLf & "; Select bgtNo From bgtBudget_bgtYear_bgtNo_Inc Where bgtYear=" & parNewAcmYear & vbCrLf
        rtMaxNo = GetDbVal(Sqr _
                            , Nothing, parSqlCn, parSqlTrans, -1)
        ' With the counter at 100 and 5 rows to copy, rtMaxNo is 105 and rtStartNo is 100.
        rtStartNo = rtMaxNo - rtAddCnt
        ' The IDENTITY column numbers the staged rows 1 to n. Field values follow the same
        ' actVisa2, actVisa1, actVisa order, and record fields prefer actMain1 over actMain. The
        ' department code falls back to the record's budget unit when no visa level has one. Both
        ' dates are 1 January of parNewAcmYear plus 1911, so year 112 gives '2023/01/01'.
        Sqr = " Select " _
            & vbCrLf & "          " & parNewAcmYear & " As bgtYear, IDENTITY(int, 1,1) As bgtNo, IsNull(M1.acmTeaCode, M.acmTeaCode) As bgtTeaCode " _
            & vbCrLf & "          , IsNull(M1.acmMarkUnitNo, M.acmMarkUnitNo) As bgtMarkUnitNo " _
            & vbCrLf & "          , IsNull(M1.acmMarkUnitSubNo, M.acmMarkUnitSubNo) As bgtMarkUnitSubNo " _
            & vbCrLf & "          , IsNull(M1.acmMarkUserNo, M.acmMarkUserNo) as bgtMarkUserNo " _
            & vbCrLf & "          , Isnull(IsNull(IsNull(V2.acvBgtDepCode, V1.acvBgtDepCode), V.acvBgtDepCode),  IsNull(M1.acmBgtUnitNo, M.acmBgtUnitNo)) As bgtDepCode " _
            & vbCrLf & "          , Null As bgtDptWCode " _
            & vbCrLf & "          , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As bgtWorkUnitNo " _
            & vbCrLf & "          , IsNull(M1.acmWorkUnitSubNo, M.acmWorkUnitSubNo) As bgtWorkUnitSubNo  " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As bgtOutlayYear " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As bgtPlanCode " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As bgtOutlayCode " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As bgtBgtSourceCode " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As bgtAccKind " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As bgtBizCode " _
            & vbCrLf & "          , '3' As bgtKind , '2' As bgtIndepFlag, Null As bgtValKind " _
            & vbCrLf & "          , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As bgtMoney " _
            & vbCrLf & "          , Null As bgtFreezeMoney,  '" & parNewAcmYear + 1911 & "/01/01' As bgtDate " _
            & vbCrLf & "          , '保留結轉簽證數' As bgtMemo " _
            & vbCrLf & "          , '1' As PassFlag, '" & parNewAcmYear + 1911 & "/01/01' As PassDTime " _
            & vbCrLf & "          , IsNull(M1.acmPassUser, M.acmPassUser) As PassUser, Null As bgsNo " _
            & vbCrLf & "          , getdate() As CreateDTime, '系統自動(結轉)' As CreateUser " _
            & vbCrLf & "          , Null As ModifyDTime, Null As  ModifyUser " _
            & vbCrLf & "          , " & parNewAcmNo & " As AcmNo , " & parNewAcmYear & " As AcmYear " _
            & vbCrLf & "      Into   #TempActData " _
            & vbCrLf & "      From (actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo)  " _
            & vbCrLf & "              Left Join (actVisa1 V1 Join actMain1 M1 On M1.acmYear = V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1) " _
            & vbCrLf & "                      On V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo " _
            & vbCrLf & "               Left Join actVisa2 V2 On V2.acmYear=IsNull(V1.acmYear, V.acmYear) And V2.acmNo=IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo2=IsNull(V1.acvNo1,0)  " _
            & vbCrLf & "          Where V.acmYear=" & parNewAcmYear & " And V.acmNo=" & parNewAcmNo
        ' This must stay identical to the count filter above so the row count equals rtAddCnt.
        If parAddBgtForThisOulYear = "0" Then
            ' Same outlay-year filter as the count query, applied only when
            ' parAddBgtForThisOulYear is "0".
            Sqr = Sqr & " And IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) < IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) "
        End If
        ' Run only for its side effect of creating #TempActData; its return value is ignored. A
        ' temp table is visible only to the session that created it, so the insert below must use
        ' the same connection.
        GetDbVal(Sqr _
                            , Nothing, parSqlCn, parSqlTrans, -1)
        ' Adds rtStartNo to each staged number, so staged rows 1 to 5 become budget numbers 101 to
        ' 105 in the example above.
        Sqr = " Insert Into bgtBudget ( " _
            & vbCrLf & "                   bgtYear, bgtNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUnitSubNo " _
            & vbCrLf & "                   , bgtMarkUserNo, bgtDepCode, bgtDptwCode, bgtWorkUnitNo " _
            & vbCrLf & "                   , bgtWorkUnitSubNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode " _
            & vbCrLf & "                   , bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag " _
            & vbCrLf & "                   , bgtValKind, bgtMoney, bgtFreezeMoney, bgtDate " _
            & vbCrLf & "                   , bgtMemo, PassFlag, PassDTime, PassUser, bgsNo " _
            & vbCrLf & "                   , CreateDTime, CreateUser, ModifyDTime, ModifyUser " _
            & vbCrLf & "                   , acmYear, acmNo  " _
            & vbCrLf & "                       )" _
            & vbCrLf & "           Select " _
            & vbCrLf & "                   bgtYear, bgtNo +" & rtStartNo & ", bgtTeaCode, bgtMarkUnitNo, bgtMarkUnitSubNo " _
            & vbCrLf & "                   , bgtMarkUserNo, bgtDepCode, bgtDptwCode, bgtWorkUnitNo " _
            & vbCrLf & "                   , bgtWorkUnitSubNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode " _
            & vbCrLf & "                   , bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag " _
            & vbCrLf & "                   , bgtValKind, bgtMoney, bgtFreezeMoney, bgtDate " _
            & vbCrLf & "                   , bgtMemo, PassFlag, PassDTime, PassUser, bgsNo " _
            & vbCrLf & "                   , CreateDTime, CreateUser, ModifyDTime, ModifyUser " _
            & vbCrLf & "                   , acmYear, acmNo  " _
            & vbCrLf & "               From #TempActData "
        ' Performs the insert; the return value of GetDbVal is not used.
        GetDbVal(Sqr _
                            , Nothing, parSqlCn, parSqlTrans, -1)
    End Function

    ''' <summary>
    ''' Each member has an explicit value, so adding a member between others keeps the existing
    ''' numbers. A new member needs a value that is not already taken.
    ''' </summary>
    Public Enum WorkKindType As Integer
        ''' <summary>
        ''' The activity members run from 0 to 18 in consecutive order.
        ''' </summary>
        ActUserAss = 0
        ActAss = 1
        ActUser = 2
        ActUserAuto = 3
        ActUserAutoAll = 4
        ActPass = 5
        ActPassAll = 6
        ''' <summary>
        ''' Values 7 to 10 belong to the payment group that follows the activity group.
        ''' </summary>
        PayAss = 7
        PayUser = 8
        PayUserAuto = 9
        PayPass = 10
        ''' <summary>
        ''' From 11 to 18, four activity members come first, then four matching payment members.
        ''' </summary>
        ActByUser = 11
        ActByUnit = 12
        ActByPass = 13
        ActByAll = 14
        PayByUser = 15
        PayByUnit = 16
        PayByPass = 17
        PayByAll = 18
        出納 = 19
        稅別轉帳_明細維護 = 20
        稅別轉帳_昭儀 = 21
        一般轉帳 = 22
        內部轉帳 = 23
        會計作業 = 24
        經費整批入帳 = 25
        匯入銀行扣繳資料 = 26
        傳送銀行扣繳資料 = 27
        扣押 = 28
        挪借 = 29
        籌備處結報 = 30
        採購單 = 31
        扣繳 = 32
        資產管理 = 33
        退還押金處理 = 34
        退還押金處理_轉帳 = 35
        退還押金簽收 = 36
        扣押匯入公庫 = 37
        ''' <summary>
        ''' These members continue the numbering at 38, right after the value 37 above, and end at
        ''' 48.
        ''' </summary>
        User = 38
        UserRank = 39
        UserCheck = 40
        UserPass = 41
        UserAll = 42
        ''' <summary>
        ''' Unit and UnitRank take 43 and 44.
        ''' </summary>
        Unit = 43
        UnitRank = 44
        ''' <summary>
        ''' The team members take 45 to 48 in the order in which they are declared.
        ''' </summary>
        Team = 45
        TeamAll = 46
        TeamRank = 47
        TeamRankAll = 48
    End Enum
End Class
