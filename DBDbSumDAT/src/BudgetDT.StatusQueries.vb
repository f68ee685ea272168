Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun

Partial Public Class BudgetDT

#Region "查詢 人員動支單狀態"
  ''' <summary>
  ''' 動支單 
  ''' </summary>
  ''' <param name="WorkKind">作業類別</param>
  ''' <param name="acmWorkUserNo">人員</param>
  ''' <param name="acmKidNum">封面流水號</param>
  ''' <param name="acmMonth">月份</param>
  ''' <param name="WorkYear">年度(查詢條件)</param>
  ''' <param name="EMonth">月份(查詢條件結束)</param>
  ''' <param name="SMonth">月份(查詢條件開始)</param>
  ''' <param name="DepCode">單位編號</param>
  ''' <param name="TeamCode">組別代碼</param>
  ''' <param name="RepayKind">動支種類  0:建檔  1:已完成，未審核    2: 已完成, 已審核(未作最後確定)</param>
  ''' <param name="PayKind">報支種類</param>
  ''' <param name="Conn">連結變數</param> 
  ''' <param name="Transaction">交易變數</param>
  ''' <returns>DataTable</returns>
  Public Shared Function PayGetKindAutoActMainDT(ByVal WorkKind As BudgetDT.WorkKindType, _
                                   Optional ByVal acmWorkUserNo As String = Nothing, _
                                   Optional ByVal acmKidNum As String = Nothing, _
                                   Optional ByVal acmMonth As System.Int32 = 0, _
                                   Optional ByVal WorkYear As Integer = 0, _
                                   Optional ByVal EMonth As Integer = 0, _
                                   Optional ByVal SMonth As Integer = 0, _
                                   Optional ByVal DepCode As String = Nothing, _
                                   Optional ByVal TeamCode As String = Nothing, _
                                   Optional ByVal RepayKind As String = Nothing, _
                                   Optional ByVal PayKind As String = Nothing, _
                                   Optional ByRef Conn As SqlConnection = Nothing, _
                                   Optional ByRef Transaction As SqlTransaction = Nothing)
    ' isPay decides whether the status subqueries below see only pays up to acmMonth. The limit
    ' applies only when acmMonth is positive and PayKind is neither 0 nor 1.
    Dim isPay As Integer

    '+++ V5.1 (借支狀態)+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    If acmMonth <= 0 OrElse PayKind = 0 OrElse PayKind = 1 Then
      isPay = 0
    Else
      isPay = 1
    End If
    Dim PayStatusSQL As String
    Dim PayStatusFD As String
    If isPay Then
      ' Code takes the plan code, outlay year and outlay code of one actPayVisa row. Ordering by
      ' pass flag first puts unapproved pays ahead of approved ones, then the latest month and the
      ' highest pay number. Pay is "4,m" for an unapproved pay or "1,m" for an approved one. With
      ' no pay it falls back to "2,month" or "3,month" from the commitment's own pass flag. For
      ' example, an unapproved pay in month 5 gives "4,5", and a passed commitment in month 3 with
      ' no pays gives "3,3".
      PayStatusSQL = "DISTINCT ISNULL((SELECT TOP 1 Y.acvPlanCode +','+ LTRIM(Y.acvOutlayYear) +','+ Y.acvOutlayCode " & _
                                        "FROM actPayVisa Y JOIN actPay YY ON Y.acmYear=YY.acmYear AND Y.acmNo=YY.acmNo AND Y.acpPayYear=YY.acpPayYear AND Y.acpPayNo=YY.acpPayNo " & _
                                        "WHERE Y.acmYear=A.acmYear AND Y.acmNo=A.acmNo AND Y.acpPayYear=Y.acmYear AND Y.acpPayMonth<=" & acmMonth & " " & _
                                        "ORDER BY ISNULL(YY.acpPassFlag,'0'),YY.acpPayMonth DESC,Y.acpPayNo DESC,Y.acvPlanCode,Y.acvOutlayYear,Y.acvOutlayCode),'') as Code," & _
                         "ISNULL((SELECT TOP 1 (CASE WHEN ISNULL(Y.acpPassFlag,'0')='0' THEN '4,' ELSE '1,' END)+LTRIM(Y.acpPayMonth)  " & _
                                 "FROM actPay Y WHERE Y.acmYear=A.acmYear AND Y.acmNo=A.acmNo AND Y.acpPayYear=Y.acmYear AND Y.acpPayMonth<=" & acmMonth & " " & _
                                 "ORDER BY ISNULL(Y.acpPassFlag,'0'),Y.acpPayMonth DESC),(CASE WHEN ISNULL(A.acmPassFlag,'0')='0' THEN '2,' ELSE '3,' END)+LTRIM(A.acmMonth)) as Pay," 'V5.1
    Else
      ' These are the same two columns without the acpPayMonth limit, so every pay in the
      ' commitment's year counts.
      PayStatusSQL = "DISTINCT ISNULL((SELECT TOP 1 Y.acvPlanCode +','+ LTRIM(Y.acvOutlayYear) +','+ Y.acvOutlayCode " & _
                                        "FROM actPayVisa Y JOIN actPay YY ON Y.acmYear=YY.acmYear AND Y.acmNo=YY.acmNo AND Y.acpPayYear=YY.acpPayYear AND Y.acpPayNo=YY.acpPayNo " & _
                                        "WHERE Y.acmYear=A.acmYear AND Y.acmNo=A.acmNo AND Y.acpPayYear=Y.acmYear " & _
                                        "ORDER BY ISNULL(YY.acpPassFlag,'0'),YY.acpPayMonth DESC,Y.acpPayNo DESC,Y.acvPlanCode,Y.acvOutlayYear,Y.acvOutlayCode),'') as Code," & _
                        "ISNULL((SELECT TOP 1 (CASE WHEN ISNULL(Y.acpPassFlag,'0')='0' THEN '4,' ELSE '1,' END)+LTRIM(Y.acpPayMonth) " & _
                                 "FROM actPay Y WHERE Y.acmYear=A.acmYear AND Y.acmNo=A.acmNo AND Y.acpPayYear=Y.acmYear " & _
                                 "ORDER BY ISNULL(Y.acpPassFlag,'0'),Y.acpPayMonth DESC),(CASE WHEN ISNULL(A.acmPassFlag,'0')='0' THEN '2,' ELSE '3,' END)+LTRIM(A.acmMonth)) as Pay," 'V5.1
    End If
    ' "2 DESC" and "1" are select-list positions, meaning Pay and then Code. PayStatusSQL must
    ' keep those two as the first columns, or this sort changes meaning.
    PayStatusFD = " ORDER BY A.acmYear DESC,2 DESC,A.acmWorkUnitNo,A.acmWorkUnitSubNo,1,A.acmWorkRankNo,A.acmWorkUserNo," & _
                    "A.acmWordNum DESC,A.acmWordNumSubNo DESC"
    ' The printed unit falls back from budget unit to work unit to mark unit, and finally to an
    ' empty string.
    Dim sqlFD As String = PayStatusSQL & "ISNULL(ISNULL(ISNULL(A.acmBgtUnitNo, A.acmWorkUnitNo), A.acmMarkUnitNo), '') AS acmBgtUnitNo,A.*" 'acmBgtUnitNo 列印用
    Dim FromSQL As String
    ' StrComp with vbTextCompare matches "TRAVEL" in any case. Only then are the travel columns
    ' and the actMainTrl join added; otherwise FromSQL stays Nothing.
    If StrComp(acmKidNum, "TRAVEL", vbTextCompare) = 0 Then
      sqlFD = sqlFD & ",T.acmTrlAddr, T.acmTrlMemo, T.acmTrlNextFlag, T.acmTrlAirFlag, T.acmTrlStayFlag, T.acmTrlStaySDate, T.acmTrlStayEDate" '增加住宿資料
      FromSQL = " LEFT OUTER JOIN actMainTrl T ON A.acmYear=T.acmYear AND A.acmNo=T.acmNo " '增加住宿資料
    End If


    '++ V5.2 不分錄入人員也不分單位  *101.02.15
    Select Case WorkKind
      ' Every listed user, unit and team kind clears the user filter. Team kinds also clear
      ' DepCode and TeamCode. Any other WorkKind keeps the caller's values.
      Case WorkKindType.User, WorkKindType.UserRank, WorkKindType.UserCheck, WorkKindType.UserPass, WorkKindType.UserAll
        acmWorkUserNo = ""
      Case WorkKindType.Unit, WorkKindType.UnitRank
        acmWorkUserNo = ""
      Case WorkKindType.Team, WorkKindType.TeamAll, WorkKindType.TeamRank, WorkKindType.TeamRankAll
        acmWorkUserNo = ""
        DepCode = ""
        TeamCode = ""
    End Select
    ' The month filter is dropped only when a user number survives the Select above. PayStatusSQL
    ' was already built, so its pay-month limit still uses the original acmMonth.
    If acmWorkUserNo <> Nothing Then '有錄入人員,不查詢月份
      acmMonth = 0
    End If
    '-- V5.2 不分錄入人員也不分單位


    '+++ V5.1 (借支狀態)+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Return GetKindActMainDT(WorkKind, acmWorkUserNo, acmKidNum, acmMonth, WorkYear, EMonth, SMonth, DepCode, TeamCode, RepayKind, PayKind, sqlFD, PayStatusFD, FromSQL, Conn, Transaction)

  End Function
  ''' <summary>
  ''' Builds one readable text of every commitment matching WordNum, followed by its pays. Entries
  ''' are separated by the two literal characters backslash and n, not by a newline. The method
  ''' returns a message instead when WordNum is empty or nothing matches.
  ''' </summary>
  Public Overloads Shared Function FindWordNum(ByVal WordNum As String, Optional ByRef Conn As SqlConnection = Nothing) As String
    Dim sql As String
    Dim rkDt As DataTable
    If WordNum = Nothing Then
      Return "未指定動支編號!!"
    End If
    sql = " DISTINCT A.acmWordNum,A.acmWordNumSubNo,A.acmKidNum,A.acmYear,A.acmMonth,A.acmWorkUnitNo,A.acmWorkUserNo,A.acmMarkDate,A.acmPassFlag,A.acmPassDate,A.acmFinalKind "
    rkDt = GetDbTable(Budget.GetActMainSQL(Nothing, Nothing, 0, 0, 0, 0, False, -1, 0, 0, Nothing, Nothing, Nothing, Nothing, sql, "ORDER BY A.acmWordNum,A.acmWordNumSubNo", Nothing, WordNum), Nothing, Conn, Nothing, -1)
    If rkDt.Rows.Count <= 0 Then
      Return "找不到該動支資料!!"
    End If
    Dim rkDr As DataRow
    Dim rkStr As String
    Dim i As Integer
    ' The separator is added only between commitment entries, so the text never starts with one.
    For i = 0 To rkDt.Rows.Count - 1
      rkDr = rkDt.Rows(i)
      If i > 0 Then
        rkStr = rkStr & "\n"
      End If
      ' atoi turns the sub-number into an integer, so a row shows as, for example, "1234-0".
      rkStr = rkStr & " 動支編號:" & rkDr.Item("acmWordNum") & "-" & atoi(rkDr.Item("acmWordNumSubNo"))
      rkStr = rkStr & " 種類:"
      ' UCase makes the kind match case-insensitive. An unknown kind is shown as it is stored.
      Select Case UCase(rkDr.Item("acmKidNum"))
        Case "TRAVEL"
          rkStr = rkStr & "差旅單"
        Case "PROD"
          rkStr = rkStr & "請購單"
        Case "EXTRA"
          rkStr = rkStr & "加班單"
        Case "CASE"
          rkStr = rkStr & "一般動支單"
        Case "OTHER"
          rkStr = rkStr & "其他報支單"
        Case "SUBSID"
          rkStr = rkStr & "補助縣市"
        Case Else
          rkStr = rkStr & rkDr.Item("acmKidNum")
      End Select
      rkStr = rkStr & " 年度:" & rkDr.Item("acmYear")
      rkStr = rkStr & " 月份:" & rkDr.Item("acmMonth")
      rkStr = rkStr & " 單位:" & BaseCodeDT.GetDepName(rkDr.Item("acmWorkUnitNo") & "", Nothing, Conn)
      rkStr = rkStr & " 人員:" & BaseCodeDT.GetUserName(rkDr.Item("acmWorkUserNo") & "", Nothing, Conn)
      rkStr = rkStr & " 日期:" & rkDr.Item("acmMarkDate")
      ' A positive pass flag appends the pass date. A final kind of 1 reads as closed, and any
      ' other positive kind is shown with its code, such as "[已結案:2]".
      If atoi(rkDr.Item("acmPassFlag")) > 0 Then
        rkStr = rkStr & " [" & rkDr.Item("acmPassDate") & " 已審核]"
      End If
      If atoi(rkDr.Item("acmFinalKind")) > 0 Then
        If atoi(rkDr.Item("acmFinalKind")) = 1 Then
          rkStr = rkStr & " [已結案]"
        Else
          rkStr = rkStr & " [已結案:" & rkDr.Item("acmFinalKind") & "]"
        End If
      End If
    Next

    '-- 交易
    sql = "SELECT DISTINCT P.*,A.acmKidNum FROM actPay P Join actMain A ON P.acmYear=A.acmYear AND P.acmNo=A.acmNo "
    ' As in the other lookups, "@125" selects acmNo 125. Anything else is a LIKE pattern on the
    ' word number with quotes doubled. No sub-number filter is applied, so pays of every matching
    ' sub-number are listed.
    If WordNum.StartsWith("@") Then
      sql = sql & " WHERE  A.acmNo = " & atoi(WordNum.Substring(1))
    Else
      sql = sql & " WHERE  ISNULL(A.acmWordNum,'') Like '" & WordNum.Replace("'", "''") & "'"
    End If
    sql = sql & " ORDER BY acpPayNo "
    rkDt = GetDbTable(sql, Nothing, Conn, Nothing, -1)
    For i = 0 To rkDt.Rows.Count - 1
      rkDr = rkDt.Rows(i)

      ' Each pay line always starts with the separator because the commitment text comes before
      ' it.
      rkStr = rkStr & "\n"
      rkStr = rkStr & " 報支號:" & rkDr.Item("acpPayNo")
      rkStr = rkStr & " 種類:"
      ' Pay kind "1" is labelled 銷差 only for TRAVEL commitments. Kind "0" is 報支. Any other kind,
      ' including "1" on a non-travel commitment, is shown raw.
      If rkDr.Item("acpPayKind") & "" = "1" AndAlso UCase(rkDr.Item("acmKidNum")) = "TRAVEL" Then
        rkStr = rkStr & "銷差"
      ElseIf rkDr.Item("acpPayKind") & "" = "0" Then
        rkStr = rkStr & "報支"
      Else
        rkStr = rkStr & rkDr.Item("acpPayKind")
      End If
      rkStr = rkStr & " 年度:" & rkDr.Item("acpPayYear")
      rkStr = rkStr & " 月份:" & rkDr.Item("acpPayMonth")
      rkStr = rkStr & " 單位:" & BaseCodeDT.GetDepName(rkDr.Item("acpMarkUnitNo") & "", Nothing, Conn)
      rkStr = rkStr & " 人員:" & BaseCodeDT.GetUserName(rkDr.Item("acpMarkUserNo") & "", Nothing, Conn)
      rkStr = rkStr & " 日期:" & rkDr.Item("acpMarkDate")
      If atoi(rkDr.Item("acpPassFlag")) > 0 Then
        rkStr = rkStr & " [" & rkDr.Item("acpPassDate") & " 已核支]"
      End If
    Next
    ' Reaching this line means the first query returned rows, so the text holds at least one
    ' commitment entry.
    Return rkStr
  End Function

#End Region

End Class
