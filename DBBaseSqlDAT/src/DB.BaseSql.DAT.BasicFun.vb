Imports System.Data.SqlClient
Imports ToolsFun

''' <summary>
''' Computes the next sequence number for rows of actMain1 and actMain2 under one year and acmNo
''' key, as the current maximum plus one.
''' </summary>
Public Class BaseActVal

    'parAcmNo1 不含本筆
    Public Shared Function GetMaxAcmNo1Val(ByVal parYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As Integer

        ' ISNULL(MAX(...),0) turns "no rows yet" into 0, so the first number handed out is 1; with
        ' stored acmNo1 values 1, 2 and 3 the result is 4.
        Dim parSql As String = "SELECT ISNULL(MAX(acmNo1),0) FROM actMain1 WHERE " _
           & " acmYear = " & parYear & " And acmNo= " & parAcmNo

        ' The read runs on the caller's connection and transaction, so numbers already inserted in
        ' that transaction are counted; Val turns the maximum plus one into the Integer result.
        Return Val(MsDbFun.GetDbVal(parSql, Nothing, parCn, parTrans, -1) + 1)

    End Function

    'parAcmNo2 不含本筆
    Public Shared Function GetMaxAcmNo2Val(ByVal parYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional ByVal parAcmNo1 As Integer = 0 _
                                           , Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As Integer

        ' Same scheme one level deeper: the maximum acmNo2 is taken only among rows that also
        ' match acmNo1, and the default parAcmNo1 of 0 counts only rows stored with acmNo1 = 0.
        Dim parSql As String = "SELECT ISNULL(MAX(acmNo2),0) FROM actMain2 WHERE " _
            & " acmYear = " & parYear & " And acmNo= " & parAcmNo & " And acmNo1= " & parAcmNo1

        Return Val(MsDbFun.GetDbVal(parSql, Nothing, parCn, parTrans, -1) + 1)

    End Function
End Class

''' <summary>
''' 帳管資料，一些基本運用資料共用的Function
''' </summary>
Public Class BasicActFun

    '建檔交辦,檢查編號重複,傳入的值已加0,供比對,要加0,取代要給加上0的值 == 20221216
    Public Shared Function ChkAcmWordNum(ByRef parAcmWordNum As String, Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal AutoSaveFlag As Boolean = True, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As String
        ' A zero or negative year is replaced by WebDateFun.GetWorkCYear before any query, as in
        ' every method of this class.
        If parAcmYear <= 0 Then parAcmYear = WebDateFun.GetWorkCYear(parAcmYear, 0)

        Dim ExistsCNT As Integer = 0
        Dim TmpWord As String

        ' Repeats while the duplicate check returns an object. The current record's acmNo is
        ' passed as the one to leave out of the check, and each pass swaps in a freshly generated
        ' number.
        While DB.BaseSql.DAT.BasicActFun.ChkExistAcmWordNum(parAcmWordNum, , parAcmNo, parAcmYear, parCn, parTrans) IsNot Nothing
            ExistsCNT += 1

            ' Caps the retries at 100 replacements, then throws with the year, acmNo and last
            ' number tried, so the loop cannot spin forever.
            If ExistsCNT > 100 Then
                Throw New Exception("無法自動編立" & parAcmYear & "年度(" & parAcmNo & ")動支編號!!(" & parAcmWordNum & ")")
            Else
                TmpWord = parAcmWordNum
                ' GetNewWordNum's result is reformatted to eight digits with leading zeros, e.g.
                ' 1130001 becomes "01130001". Because parAcmWordNum is ByRef, the caller receives
                ' the replacement.
                parAcmWordNum = Format(Val(DB.BaseSql.DAT.BasicActFun.GetNewWordNum(parAcmYear, parCn, parTrans)), "0#######")


                ' When AutoSaveFlag is set, the new number is written to the actMain row for this
                ' year and acmNo inside the same transaction. This happens before the next
                ' duplicate check runs.
                If AutoSaveFlag Then
                    MsDbFun.GetDbVal("UPDATE actMain SET acmWordNum='" & parAcmWordNum & "'" &
                                          " WHERE acmYear=" & parAcmYear & " AND acmNo=" & parAcmNo, Nothing, parCn, parTrans, -1)
                End If
            End If
        End While

        ' The count of replacements made; 0 means the passed number was kept unchanged.
        Return ExistsCNT
    End Function

    '自動編號
    Public Shared Function GetNewAcmWordNum(
                                        Optional ByVal parAcmWorkUserNo As String = Nothing _
                                        , Optional ByVal parAcmKidNum As String = Nothing _
                                        , Optional ByVal parAcmMonth As Integer = Nothing _
                                        , Optional ByVal parAcdTrlDate As String = Nothing _
                                        , Optional ByVal parAcmMarkDateStr As String = Nothing _
                                        , Optional ByVal parAcmYear As Integer = Nothing _
                                        , Optional ParAcmNo As Integer = Nothing _
                                     , Optional ByRef parCn As SqlConnection = Nothing _
                                      , Optional ByRef parTrans As SqlTransaction = Nothing
                                      ) As String
        If parAcmYear <= 0 Then parAcmYear = WebDateFun.GetWorkCYear(parAcmYear, 0)

        Dim RtnWordNum As String

        '1. 判斷是否已有相同人、相同案號，有的話就使用相同編號+1
        If parAcmWorkUserNo <> Nothing AndAlso parAcmKidNum <> Nothing Then
            ' Reusing an earlier number is tried only when both the worker number and the kid
            ' number are given; otherwise RtnWordNum stays unset.
            RtnWordNum = GetOldWordNum(parAcmWorkUserNo, parAcmKidNum, parAcmMonth, parAcdTrlDate, parAcmMarkDateStr, parAcmYear, ParAcmNo, parCn, parTrans)
        End If

        '2. 沒有的話，才編入新號        
        If RtnWordNum = Nothing Then
            ' In VB an empty string compares equal to Nothing, so an empty result from
            ' GetOldWordNum also falls through to a brand-new number.
            Return GetNewWordNum(parAcmYear, parCn, parTrans)
        Else
            Return RtnWordNum
        End If
    End Function

    Public Shared Function GetNewWordNum(Optional ByVal acmYear As Integer = 0, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As String
        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear, 0)

        Dim SqlStr As String
        ' Rows stored under the negated year count too, and so do rows whose acmBgtKind is '0' or
        ' null or whose acmBgtAcmNo is 0 or null. CAST to int makes the maximum numeric rather
        ' than textual.
        SqlStr = "SELECT MAX(CAST(acmWordNum as int)) FROM actMain A WHERE " _
            & " ( acmYear=" & acmYear & " Or acmYear=" & acmYear * -1 & " ) And (ISNULL(acmBgtKind,'0')='0'  Or IsNull(acmBgtAcmNo,0) =0 ) "

        Dim OldWordNum As String
        Dim myCn As SqlConnection = Nothing, myTrans As SqlTransaction = Nothing
        ' Concatenating with "" turns a null maximum, meaning no rows, into an empty string.
        OldWordNum = MsDbFun.GetDbVal(SqlStr, Nothing, Conn, Transaction, -1) & ""

        ' With no numbers yet, the sequence is seeded from the year: year 113 gives "11300000",
        ' and the first number issued is "11300001".
        If OldWordNum = "" Then OldWordNum = acmYear & "00000"

        GetNewWordNum = Format(Val(OldWordNum) + 1, "0#######")
    End Function

    '檢查編號重複,傳入的值已加0,供比對,要加0,取代要給加上0的值 == 20221208
    Public Shared Function ChkExistAcmWordNum(ByVal parAcmWordNum As String, Optional ByVal parAcmWordNumSubNo As Integer = -1, Optional Not_acmNo As Integer = 0, Optional ByVal parAcmYear As Integer = 0, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As Object
        Dim WhereStr As String, AddWhereStr As String

        ' A Nothing or empty number returns "" at once without querying; the caller ChkAcmWordNum
        ' treats any non-Nothing result as a duplicate.
        If parAcmWordNum = Nothing Then Return ""

        If parAcmYear <= 0 Then parAcmYear = WebDateFun.GetWorkCYear(parAcmYear, 0)

        '檢查原資料檔的編碼是否有重複資料。

        If parAcmWordNumSubNo >= 0 Then             '本分號編碼的重複(第一碼為1,第二碼為+1,......)
            ' With a sub-number of 0 or more, the duplicate check is narrowed to that sub-number.
            AddWhereStr = "acmWordNumSubNo=" & parAcmWordNumSubNo
        ElseIf Not_acmNo > 0 Then
            ' Otherwise, when a record to exclude is given, an extra condition limits matches to
            ' the word numbers held by that actMain record in the same year.
            WhereStr = "acmWordNum IN (SELECT acmWordNum FROM actMain WHERE acmYear=" & parAcmYear & " AND acmNo=" & Not_acmNo & ")"
        End If

        ' The table, key columns, extra conditions and exclusion are handed to MsDbFun.ChkExistNo,
        ' and its result is returned unchanged.
        Return MsDbFun.ChkExistNo("actMain", "acmWordNum", parAcmWordNum _
                          , "acmYear", parAcmYear, AddWhereStr _
                          , "acmNo", Not_acmNo, WhereStr, parCn, parTrans)
    End Function

    '找出之前動支號碼相同的動支編號
    Public Shared Function GetOldWordNum(ByVal acmWorkUserNo As String, ByVal acmKidNum As String, Optional ByVal acmMonth As Integer = 0 _
                                    , Optional ByVal acdTrlDate As String = Nothing, Optional ByVal acmMarkDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal Not_acmNo As Integer = 0 _
                                    , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As String

        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear, 0)

        Dim SqlStr As String
        ' The LEFT JOIN combined with "P.acmNo IS NULL" keeps only records with no actPay row of a
        ' kind other than '1'. Records with acmFinalKind '1' are dropped, and single quotes in the
        ' text keys are doubled.
        SqlStr = "SELECT TOP 1 A.acmWordNum FROM actMain A" _
                & " LEFT JOIN actPay P ON A.acmYear=P.acmYear AND A.acmNo=P.acmNo AND P.acpPayKind<>'1'" _
                & " WHERE A.acmYear=" & acmYear & " AND A.acmWorkUserNo='" & Replace(acmWorkUserNo, "'", "''") & "' AND A.acmKidNum='" & Replace(acmKidNum, "'", "''") & "' AND ISNULL(A.acmFinalKind,'0')<>'1' AND P.acmNo IS NULL "
        '最末筆並未結案

        If acmMonth > 0 Then SqlStr = SqlStr & " AND A.acmMonth=" & acmMonth       '月份


        '請示計數處理情形-分報後-有改動,才不檢查

        '同一種加班費，請示計數並辦情形回復刪除情形，2014/11/27改
        '最末筆結案之後，發生案改動，刪除後重新建檔，或重新請示。

        '第2筆, 首筆使用分報  20220221
        If acdTrlDate <> Nothing AndAlso IsDate(acdTrlDate) Then
            ' With a valid trial date, only records having an actDtlTrl entry dated one day
            ' earlier qualify; a date of the 5th matches entries on the 4th.
            SqlStr = SqlStr & " AND A.acmNo IN (SELECT acmNo FROM actDtlTrl WHERE acmYear=" & acmYear &
                               " AND acdTrlDate='" & DateAdd(DateInterval.Day, -1, CDate(acdTrlDate)) & "')"
        Else
            ' Without a trial date, only main entries qualify, meaning sub-number 0 or null.
            SqlStr = SqlStr & " AND ISNULL(A.acmWordNumSubNo,0)=0 "
        End If

        ' The record being edited is excluded, so it cannot match itself.
        If Not_acmNo > 0 Then SqlStr = SqlStr & " AND A.acmNo<>" & Not_acmNo

        '限制在---建檔日才可以使用對象分號--- 20220221
        If acmMarkDateStr = Nothing Then
            ' A missing mark date is built from the year and month, e.g. year 113 with month 7
            ' gives "113/7", or from the year alone, before WebDateFun.StrToDate converts it.
            If acmMonth > 0 Then
                acmMarkDateStr = acmYear & "/" & acmMonth
            Else
                acmMarkDateStr = acmYear
            End If
        End If
        ' Only records marked on or before that date qualify; null mark dates become '' and so
        ' also pass.
        SqlStr = SqlStr & " AND ISNULL(A.acmMarkDate,'')<='" & WebDateFun.StrToDate(acmMarkDateStr, 0) & "'"

        ' TOP 1 combined with this order picks the most recently marked record, with ties going to
        ' the highest word number.
        SqlStr = SqlStr & " ORDER BY A.acmMarkDate DESC ,A.acmWordNum DESC "

        ' StrFun.GetDef receives "" as the fallback value for the query result.
        Return StrFun.GetDef(MsDbFun.GetDbVal(SqlStr, Nothing, Conn, Transaction, -1), "")
    End Function

    '副檔分號(一個動支編號會有很多對象的時候)
    Public Shared Function GetNewWordNumSubNo(ByVal acmWordNum As String, Optional ByVal acmYear As Integer = 0,
                                               Optional ByVal Not_acmNo As Integer = 0, Optional ByVal acmKidNum As String = Nothing, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Integer
        If acmYear <= 0 Then acmYear = WebDateFun.GetWorkCYear(acmYear, 0)
        Dim SqlStr As String
        ' Null sub-numbers count as -1, so the next free sub-number is the maximum plus one. With
        ' no rows the result is 0; with stored sub-numbers 0, 1 and 2 it is 3.
        SqlStr = "SELECT ISNULL(MAX(ISNULL(acmWordNumSubNo,-1)),-1)+1 FROM actMain A WHERE acmYear=" & acmYear & " AND acmWordNum='" & Replace(acmWordNum, "'", "''") & "'"
        ' Excludes the current record so it does not push its own sub-number up.
        If Not_acmNo > 0 Then SqlStr = SqlStr & " AND acmNo<>" & Not_acmNo
        '不同的人，分號要不同  2013/4/25

        If acmKidNum <> Nothing Then SqlStr = SqlStr & " AND acmKidNum='" & Replace(acmKidNum, "'", "''") & "'"
        ' Different kid numbers keep separate sub-number sequences; the scalar result is converted
        ' to the Integer return value.
        Return MsDbFun.GetDbVal(SqlStr, Nothing, Conn, Transaction, -1)
    End Function

    ''' <summary>
    ''' 檢查該承辦單位，請示金額，不可超過，本分號總額
    ''' </summary>
    ''' <param name="parAcmYear">年度</param>
    ''' <param name="parAcmWordNum">動支編號</param>
    ''' <param name="parWorkDepCode">承辦單位代號</param>
    ''' <param name="parSqlCn">Sql Connection (Optional)</param>
    ''' <param name="parSqlCm">Sql Coommand (請自行加入SQL Parameter)</param>
    ''' <param name="parSqlTrans">交易(Optional)</param>
    Shared Function ChkWorkDepMoney(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parWorkDepCode As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        ' The query sums the unit's allocation, using assMoney when an actMainAss row exists and
        ' acmMoney otherwise. It also sums actMain1 requests for every record whose effective
        ' number equals parAcmWordNum, taking top first, then source, then its own number.
        Dim rtnStr As String = "Y", Sql As String
        '1.比對本單位，已請示總額，不可超過，本總號總額
        Sql = " Select Sum(IsNull(assMoney, M.acmMoney)) As assMoney " & vbCrLf &
              "          , IsNull((Select Sum(acmMoney) From actMain1 M1D " & vbCrLf &
              "                       Where M1D.acmYear=M.acmYear And M1D.acmNo In " & vbCrLf &
              "                                          ( " & vbCrLf &
              "                                          Select acmNo From actMain MD1 " & vbCrLf &
              "                                              Where MD1.acmYear = M.acmYear " & vbCrLf &
              "                                          And IsNull(IsNull(MD1.acmTopWordNum, MD1.acmSourWordNum), MD1.acmWordNum) =@parAcmWordNum  " & vbCrLf &
              "                                          ) " & vbCrLf &
              "                               And M1D.acmWorkUnitNo = ISNULL(MA.assWorkUnitNo, M.acmWorkUnitNo)),0) As TotalM1Money  " & vbCrLf &
              "           From actMain M " & vbCrLf &
              "           Left Join actMainAss MA On MA.acmYear=M.acmYear And MA.acmNo=M.acmNo " & vbCrLf &
              "           Where M.acmYear=@parAcmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)=@parAcmWordNum " & vbCrLf &
              "               And IsNull(MA.assWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode" &
              "           GROUP BY  M.acmYear, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum), ISNULL(MA.assWorkUnitNo, M.acmWorkUnitNo)"
        ' Either the caller's command is reused or a new one is created; the existing parameters
        ' are cleared so the three below are the only ones present.
        If parSqlCm Is Nothing Then parSqlCm = New SqlCommand()
        If parSqlCn IsNot Nothing Then parSqlCm.Connection = parSqlCn
        If parSqlTrans IsNot Nothing Then parSqlCm.Transaction = parSqlTrans
        parSqlCm.Parameters.Clear()
        parSqlCm.CommandText = Sql
        Dim dt As DataTable
        With parSqlCm
            .Parameters.Add(New SqlParameter("@parAcmYear", parAcmYear))
            .Parameters.Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
            .Parameters.Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
        End With

        '有超過
        dt = MsDbFun.GetDbTable(parSqlCm, Nothing, Nothing, -1)
        ' No row means the unit has no allocation under this number, so the check is skipped and
        ' "Y" is returned.
        If dt.Rows.Count > 0 Then
            ' Requests over the allocation give a negative difference: an allocation of 100,000
            ' against 120,000 requested gives -20,000 and fails, while equal amounts pass.
            If Val(dt.Rows(0).Item("assMoney") & "") - Val(dt.Rows(0).Item("TotalM1Money") & "") < 0 Then
                rtnStr = "請示總金額已超過，承辦單位的所分配的金額。" & vbCrLf &
                    "本承辦單位所分配金額：" & Format(Val(dt.Rows(0).Item("assMoney") & ""), "#,0") & vbCrLf &
                    "本承辦單位已請示總額：" & Format(Val(dt.Rows(0).Item("TotalM1Money") & ""), "#,0") & "(含本次)" & vbCrLf
                ' The message is thrown rather than returned, so a normal return is always "Y".
                Throw New Exception(rtnStr)
            End If
        End If

        Return rtnStr
    End Function

End Class
