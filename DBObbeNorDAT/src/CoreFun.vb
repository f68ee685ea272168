' Looks up a case by year and word number in actMain, joined to its actMain1 sub-record and to
' actVisa. It checks the case against the caller's budget kind and kind list, then reports its
' sort unit, sort month and pass state through ByRef parameters. One SQL string is built in
' stages. parModFlag decides which pass-flag columns feed MinPassFlag and MaxPassFlag, and whether
' the session user or a department filter limits the rows. The query runs through GetDBTable from
' the imported DBSQLTool. The return is "OK" when a row is accepted, otherwise a message telling
' the user where the case belongs.
Imports MyDBTools.DBSQLTool

Public Class CoreFun


    '查詢案件編號：查詢使用者(業務層級案件編號)、動支單序號(業務層級案件編號,動支單編號)
    Public Shared Function ChkSearchAcmWordNumP(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parAcmNo1 As Integer, ByVal parModFlag As String, ByVal parDefDepCode As String, ByVal parDefKidNum As String, ByVal parDefBgtKind As String,
                                                Optional ByVal parVisaStage As String = "M", Optional ByVal parLoadSortDepFlag As String = "0", Optional ByVal parShowNotUnitPass As String = "0",
                                                Optional ByRef parSortDepCode As String = "", Optional ByRef parSortMonth As Integer = 0, Optional ByRef parSortPassFlag As String = "", Optional ByVal parHisListFlag As String = "") As Object
        ' Prefix used in every returned message except the not-found one.
        Dim vMsgTitle As String = "動支"
        Dim vRet As String
        Dim vSql As String, vStr As String
        Dim vDT As DataTable
        '1.取得案件資料-轉換為 目前案件編號(不跨年度)
        vSql = " SELECT Distinct " & vbCrLf & _
               "       ( Select Top 1 IsNull(M1D.acmMonth, MD.acmMonth) From actMain MD " & vbCrLf & _
               "                       Left Join actMain1 M1D On M1D.acmYear=MD.acmYear And M1D.acmNo=MD.acmNo " & vbCrLf & _
               "                   Where MD.acmYear=M.acmYear And MD.acmNo=M.acmNo " & vbCrLf
        ' The correlated subquery picks one month per case, preferring the sub-record month over
        ' the main-record month. When parAcmNo1 > 0 it is narrowed to that sub-record, so a case
        ' with several sub-records reports the month of the one asked for.
        If parAcmNo1 > 0 Then vSql &= " And M1D.acmNo1=M1.acmNo1  " & vbCrLf '因為M1單位只存工程司,跟M通常是一樣,所以單位就不判斷
        ' Top 1 with a descending sort yields the largest month, e.g. months 3 and 7 give 7. Unit
        ' columns prefer sub-record values, and the budget unit falls back to the work unit when
        ' it is null.
        vSql &= "                   Order By IsNull(M1D.acmMonth, MD.acmMonth) Desc " & vbCrLf & _
                "       ) AS acmMonth " & vbCrLf & _
                "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS acmBgtUnitNo " & vbCrLf
        ' For modes "2" and "3", both flags come from acpPassFlag. They combine actPay rows
        ' (without auto prepay rows) with actPay1 rows, counting only rows with acpPayNoPrv > 0
        ' and treating null as '0'. When no payment row matches, both flags come back NULL.
        If parModFlag = "2" OrElse parModFlag = "3" Then '動支案件
            vSql &= "       , (" & vbCrLf & _
                    "           Select Min(acpPassFlag) " & vbCrLf & _
                    "              From (" & vbCrLf & _
                    "                      Select Min(IsNull(acpPassFlag,'0')) As acpPassFlag From actPay PD " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0  And IsNull(PD.acpAutoPrePayFlag, '0')='0' " & vbCrLf & _
                    "                  Union All " & vbCrLf & _
                    "                      Select Min(IsNull(acpPassFlag,'0')) As acpPassFlag From actPay1 PD " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0 " & vbCrLf & _
                    "                      ) DS  " & vbCrLf & _
                    "          ) As MinPassFlag " & vbCrLf & _
                    "      ,   ( " & vbCrLf & _
                    "           Select Max(acpPassFlag) " & vbCrLf & _
                    "              From (" & vbCrLf & _
                    "                      Select Max(IsNull(acpPassFlag,'0')) As acpPassFlag From actPay PD  " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0  And IsNull(PD.acpAutoPrePayFlag, '0')='0' " & vbCrLf & _
                    "                  Union All " & vbCrLf & _
                    "                      Select Max(IsNull(acpPassFlag,'0')) As acpPassFlag From actPay1 PD  " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0  " & vbCrLf & _
                    "                      ) DS  " & vbCrLf & _
                    "          ) As MaxPassFlag " & vbCrLf
        Else
            ' Other modes read acpUnitPassFlag from actPay but acpPassFlag from actPay1, aliased
            ' to one column name so the outer Min and Max can span both tables.
            vSql &= "       , (" & vbCrLf & _
                    "           Select Min(acpUnitPassFlag) " & vbCrLf & _
                    "              From (" & vbCrLf & _
                    "                      Select Min(IsNull(acpUnitPassFlag,'0')) As acpUnitPassFlag From actPay PD " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0  And IsNull(PD.acpAutoPrePayFlag, '0')='0' " & vbCrLf & _
                    "                  Union All " & vbCrLf & _
                    "                      Select Min(IsNull(acpPassFlag,'0')) As acpUnitPassFlag From actPay1 PD " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0 " & vbCrLf & _
                    "                      ) DS  " & vbCrLf & _
                    "          ) As MinPassFlag " & vbCrLf & _
                    "      ,   ( " & vbCrLf & _
                    "           Select Max(acpUnitPassFlag) " & vbCrLf & _
                    "              From (" & vbCrLf & _
                    "                      Select Max(IsNull(acpUnitPassFlag,'0')) As acpUnitPassFlag From actPay PD  " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0  And IsNull(PD.acpAutoPrePayFlag, '0')='0' " & vbCrLf & _
                    "                  Union All " & vbCrLf & _
                    "                      Select Max(IsNull(acpPassFlag,'0')) As acpUnitPassFlag From actPay1 PD  " & vbCrLf & _
                    "                          Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) " & vbCrLf & _
                    "                              And IsNull(PD.acmNo1,0)=IsNull(M1.acmNo1,0)  " & vbCrLf & _
                    "                              And IsNull(PD.acpPayNoPrv,0)>0  " & vbCrLf & _
                    "                      ) DS  " & vbCrLf & _
                    "          ) As MaxPassFlag " & vbCrLf
        End If
        ' The actVisa join is used only by the department filter further down. Distinct folds the
        ' duplicate rows it can add. Quotes in the word number are doubled before it is placed in
        ' the literal.
        vSql &= "       , IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum " & vbCrLf & _
                "       , (Select Top 1 kidName From actKind Where kidNum=IsNull(M1.acmKidNum, M.acmKidNum) ) As acmKidName" & vbCrLf & _
                "       , IsNull(M.acmBgtKind ,'0') As acmBgtKind " & vbCrLf & _
                "   From actMain M                Left Join actMain1 M1 ON M.acmYear = M1.acmYear AND M.acmNo = M1.acmNo " & vbCrLf & _
                "        Left Join actVisa V On V.acmYear=M.acmYear And V.acmNo=M.acmNo " & vbCrLf & _
                "           Where M.acmYear=" & parAcmYear & " And  M.acmWordNum = '" & Replace(parAcmWordNum, "'", "''") & "'" & vbCrLf
        ' Limits the result to the requested sub-record; with parAcmNo1 of 0 or less, every
        ' sub-record of the case can come back as its own row.
        If parAcmNo1 > 0 Then vSql &= " And M1.acmNo1=" & parAcmNo1 & vbCrLf '因為M1單位只存工程司,跟M通常是一樣,所以單位就不判斷
        If parModFlag <> "2" AndAlso parModFlag <> "3" Then '動支要顯示別人的案件，請購要把別人的案件擋掉
            ' Mode "9" keeps a row when the session user and unit are its working user and unit,
            ' or when actMain1Ass assigns the case to that user. A null assWorkUnitNo matches any
            ' unit, because IsNull swaps in the session unit. Other parHisListFlag values, except
            ' "5", add no ownership filter.
            If parHisListFlag = "9" Then '分案後辦理情形查詢
                vSql &= " AND ( ( ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo)= '" & Replace(MySessionTools.SessionManager.Default_UserName, "'", "''") & "' And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & Replace(MySessionTools.SessionManager.Default_UnitNo, "'", "''") & "')  " & vbCrLf &
                        "       OR " & vbCrLf &
                        "       (SELECT COUNT(*) " & vbCrLf &
                        "               FROM actMain1Ass MA " & vbCrLf &
                        "                   WHERE MA.acmYear = M.acmYear And MA.acmNo = M.acmNo And MA.acmNo1 = ISNULL(M1.acmNo1, 0)" & vbCrLf &
                        "                       AND IsNull(MA.assWorkUnitNo, '" & Replace(MySessionTools.SessionManager.Default_UnitNo, "'", "''") & "')='" & Replace(MySessionTools.SessionManager.Default_UnitNo, "'", "''") & "' AND MA.assWorkUserNo='" & Replace(MySessionTools.SessionManager.Default_UserName, "'", "''") & "'" & vbCrLf &
                        "       ) > 0" & vbCrLf &
                        "    )     " & vbCrLf
            ElseIf parHisListFlag = "5" Then '查主辦請購資料 2023/5/2 修改
                ' A flag of "0" filters on the working unit. Any other value filters on the
                ' actVisa budget department, falling back to the budget unit and then the work
                ' unit.
                If parLoadSortDepFlag = 0 Then
                    vSql &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ='" & Replace(parDefDepCode, "'", "''") & "'" & vbCrLf
                Else
                    vSql &= " And IsNull(V.acvBgtDepCode, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))) ='" & Replace(parDefDepCode, "'", "''") & "'" & vbCrLf
                End If
            End If
        End If
        ' With the default parShowNotUnitPass of "0", mode "2" returns only cases whose unit pass
        ' flag, with null counted as '0', is '1'.
        If parModFlag = "2" AndAlso parShowNotUnitPass = "0" Then
            vSql &= "  And IsNull(IsNull(M1.acmUnitPassFlag, M.acmUnitPassFlag),'0')='1' " & vbCrLf
        End If
        ' Each returned row is a case or sub-record, and the loop below takes the first row that
        ' passes its checks.
        vDT = GetDBTable(vSql)
        vStr = ""
        ' An empty result gives the not-found message and skips every ByRef output.
        If vDT.Rows.Count = 0 Then
            vRet = "找不到 " & parAcmWordNum & " 該筆資料。"
        Else
            '2.再判斷年度預算(動支作業只能查訊年度預算，或以前年度）
            For I As Integer = 0 To vDT.Rows.Count - 1
                ' An empty parDefBgtKind skips this check. A mismatch stops the loop with a
                ' message pointing to the area for budget kind "1" or "0".
                If parDefBgtKind <> "" AndAlso parDefBgtKind <> vDT.Rows(I)("acmBgtKind") Then
                    Select Case vDT.Rows(I)("acmBgtKind")
                        Case "1"
                            vRet = vMsgTitle & "編號：" & parAcmWordNum & " 是《以前年度財物請購請示作業》資料，請至該單元尋找。"
                        Case "0"
                            vRet = vMsgTitle & "編號：" & parAcmWordNum & " 是《財物請購請示作業》資料，請至該單元尋找。"
                    End Select
                    Exit For
                Else '再判斷款目
                    Dim vList As New List(Of String)
                    If parDefKidNum IsNot Nothing Then
                        ' The kind list is split on commas and lowered but not trimmed, e.g.
                        ' "A01,b02" becomes a01 and b02, matching a row kind of "B02".
                        vList = (From xStr In parDefKidNum.Split(New String() {","}, StringSplitOptions.None) Select LCase(xStr)).ToList
                    End If
                    ' A row is accepted when its kind is not "Other" in any letter case and either
                    ' no kind list was given (Nothing or empty) or its kind is in the list.
                    If (LCase(vDT.Rows(I)("acmKidNum").ToString()) <> LCase("Other")) AndAlso (LCase(If(parDefKidNum, "")).ToString() = "" OrElse vList.Contains(LCase(vDT.Rows(I)("acmKidNum")))) Then
                        ' The sort unit is the working unit when the flag is "0", else the budget
                        ' unit; appending "" turns a DBNull into an empty string.
                        If parLoadSortDepFlag = 0 Then
                            parSortDepCode = vDT.Rows(I)("acmWorkUnitNo") & ""                    '陳情單排序單位
                        Else
                            parSortDepCode = vDT.Rows(I)("acmBgtUnitNo") & ""
                        End If
                        ' The month is always read from the first row, even when a later row was
                        ' the one accepted; Val turns a blank month into 0.
                        parSortMonth = Val(vDT.Rows(0)("acmMonth") & "")                    '陳情單排序月份
                        If vDT.Rows.Count > 1 Then '有多筆要分開請款，不用關卡控管
                            parSortPassFlag = ""
                        Else
                            ' With one row, the pass flag is empty when Min and Max differ (e.g.
                            ' "0" and "1") or when no payment rows exist. Otherwise it is "1" when
                            ' every flag is "1" and "0" for any other shared value, e.g. both "2"
                            ' gives "0".
                            If vDT.Rows(0)("MinPassFlag") & "" <> vDT.Rows(0)("MaxPassFlag") & "" Then  '如果只有一筆，可是改成單則
                                parSortPassFlag = ""
                            ElseIf vDT.Rows(0)("MinPassFlag") & "" = "" Then
                                parSortPassFlag = ""
                            Else
                                parSortPassFlag = IIf(vDT.Rows(0)("MinPassFlag") & "" = "1", "1", "0")
                            End If
                        End If
                        ' The first accepted row ends the search with success.
                        vRet = "OK"
                        Exit For
                    Else
                        ' Earlier rejected rows just move on. Only a rejection on the last row
                        ' builds a message, naming that row's kind name.
                        If I = vDT.Rows.Count - 1 Then
                            vRet = vMsgTitle & "編號：" & parAcmWordNum & " 是《" & vDT.Rows(I)("acmKidName") & "》的資料，請至該單元尋找。"
                        End If
                    End If
                End If
            Next
        End If
        ' Callers read the ByRef outputs only when this is "OK"; other values are messages to show
        ' the user.
        Return vRet
    End Function


End Class
