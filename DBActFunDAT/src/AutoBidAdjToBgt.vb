' Copies the positive award-adjustment amounts of a spending record into the budget tables and
' checks the budget lines they touch. SetBidToBgtData has IntoTmpBidVisaData collect the
' qualifying visa lines into a session temp table numbered from 1. It then reserves budget numbers
' and, in one batch, writes a single bgtBudgetSet header plus a negative and a positive bgtBudget
' row for each temp row, and drops the temp table. DeletegbgtBudget removes the rows flagged '1'
' for the same keys. GetOldAutoBidToBgtData gathers distinct classification keys of positive
' flagged rows into a SortedList that may span several calls, ChkOverBgtByBidToBgt sends each key
' to an external over-budget check and throws one exception holding every failure, and ChkBudget
' does both steps in one. Because a local temp table exists only in the session that created it,
' the create, insert and drop steps must share one connection and transaction.
Imports ToolsFun.MsDbFun

Public Class AutoBidAdjToBgt
    '==== 依決標數量,金額變更，將變更內容反應至預算資料庫：動支自動增加編號到預算 ===='
    '==== 依決標數量,金額變更，將變更內容反應至預算資料庫：動支自動增加編號到預算 ===='
    Public Shared Sub SetBidToBgtData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                     , ByVal parAcmNo1 As Integer, Optional ByVal parAcmNo2 As Integer = 0 _
                                     , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                     , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                     , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                 )
        '==== 動支自動增加編號到預算 ===='
        '-- bgtBudgetSet -- (客戶端: Vb 載明:sbOther.bgsNo, 客戶端 ]
        '            bgsFunName      varchar(50), --<區分>
        '            bgsYear         int          DEFAULT 0 NOT NULL, --<預算年度, PK>
        '            bgsNo           int          DEFAULT 0 NOT NULL, --<編號, PK>
        '            bgsDate         smallDateTime DEFAULT DateAdd(Day, -1, GetDate()) NOT NULL, --<日期>
        '            bgsTeaCode      varchar(10), --<承辦人>
        '            bgsMarkUnitNo   smallInt, --<編製單位>
        '            bgsMarkUserNo   smallInt, --<編製人員>
        '            bgsBgtSourceCode varchar(10) DEFAULT  '1' NOT NULL, --<預算來源>
        '            bgsKind         varchar(1) DEFAULT '1' NOT NULL, --<編列方式>
        '            bgsTotal        money        DEFAULT 0 NOT NULL, --<總計>
        '            bgsMemo         varchar(150), --<備註>
        '            bgsEditName     varchar(40), --<編表人>
        '            bgsInNum        varchar(40), --<收文文號>
        '            bgsInData       smallDateTime, --<收文日期>
        '            bgsAddressData     smallDateTime, --<發文日期>
        '            bgsAddressNum      varchar(40), --<發文文號>
        '            bgsEditDtime    smallDateTime, --<最後異動時間>
        '            PassFlag        varchar(1) DEFAULT '0' NOT NULL, --<審核記號：0/尚未審核 1/已審 9/執行完結>
        '            PassDTime       smallDateTime, --<審核日期時間>
        '            PassUser        varchar(10), --<審核人員>
        '            acmYear         int          DEFAULT 0 NOT NULL, --<動支年度>
        '            acmNo           int          DEFAULT 0 NOT NULL, --<動支編號>
        '            acmNo1          int          DEFAULT 0 NOT NULL, --<動支分號>
        '            acmNo2          int          DEFAULT 0 NOT NULL, --<動支次號>
        '            bgsBidFlag      varchar(1) DEFAULT ' ' NOT NULL, --<決標事後調整預算記號: ' '為系統內之動支, 1/為歷年(含機關未數化)之動支 '2'為98年度後之機關未數化動支, '3'為機關未數化動支>(欄於85年度新會計制度初設新功能,其他須自行判斷確認,例:90年度之動支,就無該欄位資料)
        '            acvNo           int          DEFAULT 0 NOT NULL, --<動支單設定原始來源-總控制號>
        '            acvNo1          int          DEFAULT 0 NOT NULL, --<動支單設定原始來源-分控制號>
        '            acvNo2          int          DEFAULT 0 NOT NULL --<動支單設定原始來源-次控制號>
        '          )
        Dim lastSQL As String, BudgetTable As String = IntoTmpBidVisaData(parAcmYear, parAcmNo, parAcmNo1, parAcmNo2, parSqlCn, parSqlCm, parSqlTrans)
        Dim NowNo As Integer
        ' Drawn once before the temp table is counted; this single bgsNo is stamped on the header
        ' row and on every detail row written below.
        Dim BudgetSetNo As Integer = GetDbTableYearInc("bgtBudgetSet", "bgsYear", parAcmYear, "bgsNo" _
                                                        , 1, False, parSqlCn, parSqlTrans)
        ' DataNo in the temp table is an identity starting at 1 with step 1, so this count is also
        ' the highest DataNo.
        Dim TmpCount As Integer = GetDbVal(" Select Count(*) From " & BudgetTable, Nothing, parSqlCn, parSqlTrans, -1)
        Dim BudgetAdjNo As Integer, BudgetNo As Integer
        If TmpCount > 0 Then
            ' The first call gives the base bgtNo for the negative rows, and the loop draws the
            ' other TmpCount-1 numbers. The offset DataNo+BudgetAdjNo-1 used later relies on these
            ' calls returning consecutive numbers. Example: TmpCount 3 and a first result of 10
            ' give rows 10, 11 and 12.
            BudgetAdjNo = GetDbTableYearInc("bgtBudget", "bgtYear", parAcmYear _
                                                                        , "bgtNo", 1, False, parSqlCn, parSqlTrans)
            For NowNo = 2 To TmpCount
                GetDbTableYearInc("bgtBudget", "bgtYear", parAcmYear _
                                                , "bgtNo", 1, False, parSqlCn, parSqlTrans)
            Next
            ' A second block of TmpCount numbers is drawn for the positive rows. Continuing the
            ' example, a result of 13 here gives 13, 14 and 15, so the two inserts never share a
            ' bgtNo.
            BudgetNo = GetDbTableYearInc("bgtBudget", "bgtYear", parAcmYear _
                                                            , "bgtNo", 1, False, parSqlCn, parSqlTrans)
            For NowNo = 2 To TmpCount
                GetDbTableYearInc("bgtBudget", "bgtYear", parAcmYear _
                                                , "bgtNo", 1, False, parSqlCn, parSqlTrans)
            Next

            '----- Step 1.將 "動支單增加編號資料" 逐一新增到預算 -----
            lastSQL = " Insert Into bgtBudgetSet ( 
                   bgsYear, bgsNo, bgsDate 
 , bgsTeaCode, bgsMarkUnitNo,  bgsMarkUserNo 
 , bgsBgtSourceCode, bgsKind 
 , bgsTotal, bgsMemo, bgsEditName, bgsEditDtime 
 , acmYear, acmNo, acmNo1, acmNo2, bgsBidFlag
 , acvNo, acvNo1, acvNo2  
           ) 
   Select Top 1 
           acmYear, " & BudgetSetNo & ", IsNull(acmPassDate, acmMarkDate) As acmMarkDate 
           , acmTeaCode, Null, Null 
           , acvBgtSourceCode, '4' 
           , 0, '動支編號：' + acmWordNum +'，' + Left(acmMemo, 70)+'，決標號：'+ Convert(varchar, acmNo2) + '流用。'
           , acmModifyUser, getdate() 
           , acmYear, acmNo, acmNo1, acmNo2, '1' 
           , Null, Null, Null 
       From " & BudgetTable

            ' The header above selects Top 1 from the temp table, so one bgtBudgetSet row with
            ' total 0, kind '4' and flag '1' covers every detail row of this call. Its memo holds
            ' the word number, the first 70 characters of acmMemo and acmNo2. This insert writes
            ' one row per temp row, taking the amount off the original line as acvAdjustMoney*-1
            ' under the line's own department and business codes.
            lastSQL &= "; Insert Into bgtBudget (  
                  bgtYear, bgtNo 
                  , bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo 
                  , bgtDepCode, bgtWorkUnitNo 
                  , bgtOutlayYear, bgtPlanCode, bgtOutlayCode 
                  , bgtBgtSourceCode, bgtAccKind, bgtBizCode 
                  , bgtKind, bgtIndepFlag, bgtMoney 
                  , bgtDate, bgtMemo, PassFlag, PassDTime, PassUser 
                  , bgsNo , CreateDTime, CreateUser, ModifyDTime, ModifyUser 
                  , acmYear, acmNo, acmNo1, acmNo2, bgtBidFlag 
                  , acvNo, acvNo1, acvNo2, acmNoPrv 
                      ) 
   Select 
           acmYear, DataNo+" & BudgetAdjNo - 1 & "
           , acmTeaCode, Null, Null 
           , acvBgtDepCode , Null 
           , acvOutlayYear, acvPlanCode, acvOutlayCode 
           , acvBgtSourceCode, acvAccKind, acvBizCode 
           , '4',0, acvAdjustMoney*-1 
           , IsNull(acmPassDate, acmMarkDate) As bgtDate, Null 
           , acmPassFlag, acmPassDTime, acmModifyUser 
           , " & BudgetSetNo & ", getdate(), acmModifyUser, getdate(), acmModifyUser 
           , acmYear, acmNo, acmNo1, acmNo2, '1' 
           , acvNo, acvNo1, acvNo2, acmNoPrv 
       From " & BudgetTable

            ' Writes the matching row for the same amount with a positive sign, under the fixed
            ' department '199' and business code '34'. For each temp row, this row and its
            ' negative partner sum to zero and share acv keys and bgsNo.
            lastSQL &= "; Insert Into bgtBudget (  
                  bgtYear, bgtNo 
                  , bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo 
                  , bgtDepCode, bgtWorkUnitNo 
                  , bgtOutlayYear, bgtPlanCode, bgtOutlayCode 
                  , bgtBgtSourceCode, bgtAccKind, bgtBizCode 
                  , bgtKind, bgtIndepFlag, bgtMoney 
                  , bgtDate, bgtMemo, PassFlag, PassDTime, PassUser 
                  , bgsNo , CreateDTime, CreateUser, ModifyDTime, ModifyUser 
                  , acmYear, acmNo, acmNo1, acmNo2, bgtBidFlag 
                  , acvNo, acvNo1, acvNo2, acmNoPrv 
                      ) 
   Select 
           acmYear, DataNo+" & BudgetNo - 1 & "
           , acmTeaCode, Null, Null 
           , '199' , Null 
           , acvOutlayYear, acvPlanCode, acvOutlayCode 
           , acvBgtSourceCode, acvAccKind, '34' 
           , '4',0, acvAdjustMoney 
           , IsNull(acmPassDate, acmMarkDate) As bgtDate, Null 
           , acmPassFlag, acmPassDTime, acmModifyUser 
           , " & BudgetSetNo & ", getdate(), acmModifyUser, getdate(), acmModifyUser 
           , acmYear, acmNo, acmNo1, acmNo2, '1' 
           , acvNo, acvNo1, acvNo2, acmNoPrv 
       From " & BudgetTable

            ' Putting the drop at the end of the same batch means the temp table is removed only
            ' after all three inserts have read it.
            lastSQL &= "; Drop Table " & BudgetTable
            ' The batch runs on parSqlCn and parSqlTrans, which must be the session that
            ' IntoTmpBidVisaData used, or the temp table name would not resolve.
            GetDbExec(lastSQL, Nothing, parSqlCn, parSqlTrans, -1)
        Else
            ' With no qualifying lines, no budget rows are written and only the temp table is
            ' dropped.
            GetDbExec(" Drop Table " & BudgetTable, Nothing, parSqlCn, parSqlTrans, -1)
        End If
    End Sub


    '==== 依決標數量,金額變更，將變更內容反應至預算資料庫：動支自動增加編號到暫存檔 ==== 
    Public Shared Function IntoTmpBidVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                              , ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer _
                                              , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                              , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                              , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              ) As String
        '<回傳: 暫存檔名>
        '==== 依決標數量,金額變更，將變更內容反應至預算資料庫：動支自動增加編號到暫存檔 ====
        Dim lastSQL As String, SelSQL As String, BudgetTable As String
        ' Reads the actVisa2 lines of the record that have a positive acvAdjustMoney. When acmNo2
        ' is 0 or less, the Case makes every sub-number match. A line with acmNoPrv set is joined
        ' to the main row with that number instead of acmNo. Each classification field comes from
        ' actVisa2 first, then actVisa1, then actVisa, through nested IsNull. Only lines whose
        ' resolved outlay code starts with '03' are kept.
        lastSQL = " Select 
       V2.acmYear, V2.acmNo, V2.acvNo, V2.acmNo1, V2.acvNo1, V2.acmNo2, V2.acvNo2, V2.acmNoPrv 
       , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear 
       , IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As acvPlanCode 
       , IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As acvOutlayCode 
       , IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As acvBizCode 
       , IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode 
       , IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As acvAccKind 
       , IsNull(IsNull(V2.acvBgtDepCode, V1.acvBgtDepCode), V.acvBgtDepCode) As acvBgtDepCode 
       , V2.acvAdjustMoney 
       , M2.acmMemo, M2.acmMarkDate, M2.acmPassDate, M2.acmPassFlag, M2.acmPassDTime 
       , M2.acmModifyUser, M.acmTeaCode, M.acmWordNum 
       From actMain2 M2 
           Join actVisa2 V2 On M2.acmYear=" & parAcmYear & " And M2.acmNo=" & parAcmNo _
              & vbCrLf & "                           And M2.acmNo1=" & parAcmNo1 _
              & vbCrLf & "                           And M2.acmNo2=(Case When " & parAcmNo2 & ">0 Then " & parAcmNo2 & " Else M2.acmNo2 End) " _
              & vbCrLf & "                           And IsNull(V2.acvAdjustMoney,0) >0 " _
              & vbCrLf & "                           And M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo)  " _
              & vbCrLf & "                           And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2 " _
              & vbCrLf & "           Left Join actVisa1 V1 On V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo " _
              & vbCrLf & "                                   And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1 " _
              & vbCrLf & "           Left Join actVisa V On V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo " _
              & vbCrLf & "           Left Join actMain M On M2.acmYear=M.acmYear And M2.acmNo=M.acmNo " _
              & vbCrLf _
              & vbCrLf & "           Where 1=1 " _
              & vbCrLf & "               And IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) Like '03%' " & vbCrLf

        ' The name starts with '#', so SQL Server creates a local temp table visible only to this
        ' session. The timestamp suffix, down to fractions of a second, separates calls.
        BudgetTable = "#A_" & Format(Date.Now, "_fffffffssmmddHHMMyyyy")
        ' The cap keeps the name within the 116-character limit SQL Server sets for local temp
        ' table names.
        If BudgetTable.Length > 116 Then BudgetTable = Left(BudgetTable, 116)

        ' SELECT ... INTO with IDENTITY(int,1,1) both creates the temp table and numbers its rows
        ' 1, 2, 3…. SetBidToBgtData adds that DataNo to its reserved bases.
        SelSQL = " Select 
      IDENTITY(int, 1,1) As DataNo 
      , acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2 
      , acvOutlayYear, acvPlanCode, acvOutlayCode 
      , acvBizCode, acvBgtSourceCode, acvAccKind
      , acvBgtDepCode, acvAdjustMoney  
      , acmMemo, acmMarkDate 
      , acmTeaCode, acmWordNum, acmModifyUser
      , acmPassDate, acmPassFlag, acmPassDTime
      , acmNoPrv 
      Into " & BudgetTable _
      & vbCrLf & "          From ( " _
      & vbCrLf & "                  " & lastSQL _
      & vbCrLf & "               ) ds " & vbCrLf
        ' GetDbVal is used only to run the statement, and its return value is ignored.
        GetDbVal(SelSQL, Nothing, parSqlCn, parSqlTrans, -1)

        ' The caller receives the name and becomes responsible for querying and dropping the table
        ' on the same connection.
        Return BudgetTable
    End Function

    '==== 動支自動增加編號到預算 ==== 
    Public Shared Sub DeletegbgtBudget(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                     , ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer _
                                     , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                     , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                     , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                 )
        '==== 動支自動增加編號到預算 ===='
        Dim DelNo2SQL As String
        ' dbcmd is the same object as parSqlCm, so the caller must pass a command, because the
        ' Nothing default would fail at the first Parameters access.
        Dim dbcmd As SqlClient.SqlCommand
        ' The command is reused across calls, and re-adding @parAcmYear and the other names
        ' without this clear would give duplicate parameters.
        If parSqlCm.Parameters.Count > 0 Then parSqlCm.Parameters.Clear()
        dbcmd = parSqlCm
        DelNo2SQL = ""
        ' When parAcmNo2 is 0 or less, the acmNo2 condition is left out, so rows for every
        ' sub-number are deleted; IntoTmpBidVisaData treats 0 the same way.
        If parAcmNo2 > 0 Then DelNo2SQL = " And acmNo2=@parAcmNo2 "
        With dbcmd
            ' Removes only rows flagged '1', which are the rows SetBidToBgtData writes for the
            ' same keys. The bgtBudgetSet delete also requires bgsYear = year, which matches the
            ' header because SetBidToBgtData copies acmYear into bgsYear.
            .CommandText = " Delete From bgtBudget  " _
                & vbCrLf & "        Where acmYear= @parAcmYear And acmNo=@parAcmNo " _
                & vbCrLf & "        And acmNo1=@parAcmNo1 " & DelNo2SQL _
                & " And bgtBidFlag='1' " _
                & vbCrLf & "; Delete From bgtBudgetSet Where bgsYear=@parAcmYear " _
                & vbCrLf & "    And acmYear =@parAcmYear And acmNo=@parAcmNo " _
                & vbCrLf & "    And acmNo1=@parAcmNo1 " & DelNo2SQL _
                & " And bgsBidFlag='1' "

            ' @parAcmNo2 is added even when DelNo2SQL is empty, since SQL Server accepts an unused
            ' parameter. The year, sub-number and sub-sub-number are SmallInt, so values outside
            ' -32768 to 32767 fail when the command runs.
            With dbcmd.Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt))
            End With

            dbcmd.Parameters("@parAcmYear").Value = parAcmYear
            dbcmd.Parameters("@parAcmNo").Value = parAcmNo
            dbcmd.Parameters("@parAcmNo1").Value = parAcmNo1
            dbcmd.Parameters("@parAcmNo2").Value = parAcmNo2

            ' Only the command is passed on, so it runs on whatever connection and transaction
            ' parSqlCm already carries; parSqlCn and parSqlTrans are not used.
            GetDbExec(parSqlCm, Nothing, Nothing, -1)
        End With
    End Sub

    ''' <summary>
    ''' Declared without As, so its type is Object. Its real outcome is signalled by throwing: it
    ''' completes normally when every key passes and throws one exception otherwise.
    ''' </summary>
    Private Shared Function ChkBudget(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                      , ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer _
                                      , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                      , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                      , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                      )
        '<傳入: 動支年度><傳入: 動支編號><傳入: 動支分號><傳入: 動支次號>
        Dim sl As New Collections.SortedList
        ' retMsg starts as Nothing, which VB compares equal to "", so the first failure is
        ' appended without a leading line break.
        Dim retMsg As String, ChkMsg As String
        Dim KeyItems() As String
        Dim BudgetTable As DataTable
        ' Only flagged '1' rows with positive bgtMoney are read, which are the positive rows
        ' SetBidToBgtData writes; their negative partners are left out.
        Dim lastSQL As String = " Select * From bgtBudget  " _
                & vbCrLf & "        Where acmYear= @parAcmYear And acmNo=@parAcmNo " _
                & vbCrLf & "        And acmNo1=@parAcmNo1 And bgtBidFlag='1' And IsNull(bgtMoney,0)  >0 " & vbCrLf

        ' The acmNo2 filter follows the same rule as DeletegbgtBudget, so 0 covers every
        ' sub-number.
        If parAcmNo2 > 0 Then lastSQL &= " And acmNo2=@parAcmNo2  "

        With parSqlCm
            ' The shared command is cleared before the four parameters are re-added.
            If .Parameters.Count > 0 Then .Parameters.Clear()
            .CommandText = lastSQL

            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt))
            End With

            .Parameters("@parAcmYear").Value = parAcmYear
            .Parameters("@parAcmNo").Value = parAcmNo
            .Parameters("@parAcmNo1").Value = parAcmNo1
            .Parameters("@parAcmNo2").Value = parAcmNo2

            BudgetTable = GetDbTable(parSqlCm, Nothing, Nothing, -1)
            If BudgetTable.Rows.Count > 0 Then
                For NowNo As Integer = 0 To BudgetTable.Rows.Count - 1
                    ' The key joins seven columns with ';' and carries the outlay code at both
                    ' position 1 and position 6, e.g. "P;O;B;S;A;D;O". The split later relies on
                    ' this order.
                    ChkMsg = BudgetTable.Rows(NowNo).Item("bgtPlanCode") _
                                & ";" & BudgetTable.Rows(NowNo).Item("bgtOutlayCode") _
                                & ";" & BudgetTable.Rows(NowNo).Item("bgtBizCode") _
                                & ";" & BudgetTable.Rows(NowNo).Item("bgtBgtSourceCode") _
                                & ";" & BudgetTable.Rows(NowNo).Item("bgtAccKind") _
                                & ";" & BudgetTable.Rows(NowNo).Item("bgtDepCode") _
                                & ";" & BudgetTable.Rows(NowNo).Item("bgtOutlayCode")
                    ' SortedList.Add throws on an existing key, and the empty Catch turns that
                    ' into a skip, so rows with the same classification are checked only once. The
                    ' value stored for each key is 0.
                    Try
                        sl.Add(ChkMsg, 0)
                    Catch ex As Exception
                    End Try
                Next

                ' Keys are visited in SortedList order, so the messages come out in key order and
                ' not in row order.
                For NowNo As Integer = 0 To sl.Count - 1
                    KeyItems = sl.GetKey(NowNo).ToString.Split(";"c)
                    ' The key parts go in by index: 0 plan, 6 outlay, 2 business, 3 source, 4
                    ' account kind and 5 department, followed by the stored value, which is 0
                    ' here.
                    ChkMsg = DB.IxreVio.DAT.CheckBudget.FrieActCheckOverVisaBudget(Nothing, Nothing, -1, -1, parAcmYear _
                              , Nothing, KeyItems(0), 0, KeyItems(6), KeyItems(2), KeyItems(3), KeyItems(4) _
                              , KeyItems(5), Nothing, sl.GetByIndex(NowNo), False, True, parSqlCn, Nothing _
                              , Nothing, 0, parSqlTrans)
                    ' An empty string or "OK" counts as a pass, and appending "" turns a Nothing
                    ' result into an empty string.
                    If ChkMsg & "" = "" OrElse ChkMsg & "" = "OK" Then
                    Else
                        If retMsg = "" Then
                        Else
                            retMsg &= vbCrLf
                        End If
                        retMsg &= ChkMsg
                    End If
                Next
            End If

            ' All failures are raised together as one exception, with the messages separated by
            ' line breaks.
            If retMsg = "" Then
            Else
                Throw New Exception(retMsg)
            End If
        End With
    End Function

    '==== 傳回決標後調整經費的明細(沒有實際抓DB, 只是要組合字串作變更前的KEY值)
    Public Shared Function GetOldAutoBidToBgtData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                               , ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer _
                                               , Optional ByRef parSL As Collections.SortedList = Nothing _
                                               , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                               , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                               , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                               ) As Collections.SortedList
        '傳入: 動支年度><傳入: 動支編號><傳入: 動支分號><傳入: 動支次號>
        Dim ChkMsg As String, BudgetTable As DataTable
        ' Same filter as ChkBudget, so the keys describe only the positive flagged '1' rows
        ' currently stored in bgtBudget for this record.
        Dim lastSQL As String = " Select * From bgtBudget  " _
                & vbCrLf & "        Where acmYear= @parAcmYear And acmNo=@parAcmNo " _
                & vbCrLf & "        And acmNo1=@parAcmNo1 And bgtBidFlag='1' And IsNull(bgtMoney,0)  >0 " & vbCrLf

        '== sl 必須到 SubCompare.vb 宣告, 因為可能合併數筆資料
        If parSL Is Nothing Then parSL = New Collections.SortedList

        ' When parAcmNo2 is 0 or less, this condition is left out and every sub-number is
        ' included.
        If parAcmNo2 > 0 Then lastSQL &= " And acmNo2=@parAcmNo2  "
        With parSqlCm
            ' The command is reused, so old parameters are cleared before the same four names are
            ' added.
            If .Parameters.Count > 0 Then .Parameters.Clear()
            .CommandText = lastSQL

            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt))
            End With

            .Parameters("@parAcmYear").Value = parAcmYear
            .Parameters("@parAcmNo").Value = parAcmNo
            .Parameters("@parAcmNo1").Value = parAcmNo1
            .Parameters("@parAcmNo2").Value = parAcmNo2
        End With

        ' The query runs through parSqlCm alone, and parSqlCn and parSqlTrans are not passed on.
        BudgetTable = GetDbTable(parSqlCm, Nothing, Nothing, -1)
        If BudgetTable.Rows.Count > 0 Then
            For NowNo As Integer = 0 To BudgetTable.Rows.Count - 1
                ' The key format must match what ChkOverBgtByBidToBgt splits: seven ';'-separated
                ' parts, with the outlay code at positions 1 and 6.
                ChkMsg = BudgetTable.Rows(NowNo).Item("bgtPlanCode") _
                            & ";" & BudgetTable.Rows(NowNo).Item("bgtOutlayCode") _
                            & ";" & BudgetTable.Rows(NowNo).Item("bgtBizCode") _
                            & ";" & BudgetTable.Rows(NowNo).Item("bgtBgtSourceCode") _
                            & ";" & BudgetTable.Rows(NowNo).Item("bgtAccKind") _
                            & ";" & BudgetTable.Rows(NowNo).Item("bgtDepCode") _
                            & ";" & BudgetTable.Rows(NowNo).Item("bgtOutlayCode")
                ' A duplicate key is skipped, including one added to the same parSL by an earlier
                ' call, so rows from several records are merged into one entry per classification.
                Try
                    parSL.Add(ChkMsg, 0)
                Catch ex As Exception
                End Try
            Next
        End If

        ' The same list that parSL now refers to is returned, so a caller that passed a list gets
        ' its own object back with the new keys added.
        Return parSL
    End Function

    '==== 檢查從決標後調整經費的次數到預算, 傳入資責都不能為0 ===='
    Public Shared Function ChkOverBgtByBidToBgt(ByVal parSL As Collections.SortedList, ByVal parAcmYear As Integer _
                                                , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                                , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                                , Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                )
        ' retMsg starts as Nothing, which compares equal to "" for the first-message check below.
        Dim retMsg As String, ChkMsg As String
        Dim KeyItems() As String
        ' parSL must not be Nothing. An empty list runs no check and falls through to return "OK".
        For NowNo As Integer = 0 To parSL.Count - 1
            KeyItems = parSL.GetKey(NowNo).ToString.Split(";"c)
            ' Each key is split the way GetOldAutoBidToBgtData built it, and the value stored with
            ' the key (0 for keys that method added) goes in the same argument position ChkBudget
            ' uses.
            ChkMsg = DB.IxreVio.DAT.CheckBudget.FrieActCheckOverVisaBudget(Nothing, Nothing, -1, -1, parAcmYear _
                        , Nothing, KeyItems(0), 0, KeyItems(6), KeyItems(2), KeyItems(3), KeyItems(4) _
                        , KeyItems(5), Nothing, parSL.GetByIndex(NowNo), False, True, parSqlCn, Nothing _
                        , Nothing, 0, parSqlTrans)
            ' Only a non-empty result other than "OK" is collected as a failure.
            If ChkMsg & "" = "" OrElse ChkMsg & "" = "OK" Then
            Else
                If retMsg = "" Then
                Else
                    retMsg &= vbCrLf
                End If
                retMsg &= ChkMsg
            End If
        Next

        ' Any collected message stops the caller with a single exception listing every failed key.
        If retMsg = "" Then
        Else
            Throw New Exception(retMsg)
        End If
        ' This point is reached only when every key passed, so "OK" means that the whole list
        ' cleared the check.
        Return "OK"
    End Function

End Class
