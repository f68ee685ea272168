' Sums adjustment amounts for one accounting year into a single Double by building one SQL
' statement and running it through GetDbVal. The statement wraps up to four UNION ALL selects,
' over ActPayVisa1, ActPayVisa, ActVisa2 and ActVisa1, inside an outer ISNULL(SUM(Val),0). Each
' select is joined to its header table, which supplies the date range and the pass flag. Every key
' parameter above zero adds an equality filter. Which selects are included depends on which keys
' are set and on NextFlag.
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebServerFun
Imports ToolsFun.WebChkServerFun
Partial Public Class ReportFun

    ''' <summary>
    ''' 取出入帳金額及獎補助款與代收代辦的差額,傳給保留款
    ''' </summary>
    Public Shared Function GetSumAdjustMoney(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal acmNo As Integer = 0, _
    Optional ByVal acvNo As Integer = 0, _
    Optional ByVal acmNo1 As Integer = 0, _
    Optional ByVal acvNo1 As Integer = 0, _
    Optional ByVal acmNo2 As Integer = 0, _
    Optional ByVal acvNo2 As Integer = 0, _
    Optional ByVal acpPayYear As Integer = 0, _
    Optional ByVal acpPayNo As Integer = 0, _
    Optional ByVal acvSubNo As Integer = 0, _
    Optional ByVal acpPayNo1 As Integer = 0, _
    Optional ByVal acvSubNo1 As Integer = 0, Optional ByVal NextFlag As Boolean = True, Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As Double
        Dim mySql As String
        Dim eDate As String
        Dim sDate As String
        Dim Val1, Val2 As String
        Dim parTrans As SqlClient.SqlTransaction = Nothing
        ' Val1 and Val2 use the passed adjustment amount when the header's pass flag is '1', and
        ' fall back to the plain amount when the passed amount is NULL; Val1 reads acmPassFlag
        ' from the main tables, while Val2 reads acpPassFlag from ActPay.
        Val1 = "(CASE WHEN acmPassFlag='1' THEN ISNULL(acvPassAdjustMoney,acvAdjustMoney) ELSE acvAdjustMoney END) As Val"
        Val2 = "(CASE WHEN acpPassFlag='1' THEN ISNULL(acvPassAdjustMoney,acvAdjustMoney) ELSE acvAdjustMoney END) As Val"

        ' All four selects name their amount Val so the outer query can sum them, and ISNULL turns
        ' the SUM of an empty set into 0 rather than NULL.
        mySql = "SELECT ISNULL(SUM(Val),0) FROM (" & vbCrLf
        ' The start bound is converted with 1 and the end bound with 31 as the second StrToDate
        ' argument; a bound left as Nothing leaves its variable unassigned, so its date condition
        ' is not added.
        If SDateStr IsNot Nothing Then
            sDate = StrToDate(SDateStr, 1)
        End If
        If EDateStr IsNot Nothing Then
            eDate = StrToDate(EDateStr, 31)
        End If

        Dim FieldName As String

        '首先判斷保留款金額的計算的基礎(款項層次/工程計價項次)切換
        FieldName = " (CASE WHEN IsNull(V.acvPlanCode, PV.acvPlanCode) = PV.acvPlanCode  THEN  (CASE WHEN P.acpPassFlag='1' THEN ISNULL(V.acvPassAdjustMoney,V.acvAdjustMoney) ELSE V.acvAdjustMoney END)  ELSE   IsNull(V.acvAdjustMoney, 0) END) AS Val  "

        ' FieldName applies the pass-flag rule only when the row's plan code is NULL or equals the
        ' linked actPayVisa row's plan code; if the left join finds no row, PV.acvPlanCode is
        ' NULL, the comparison is not true, and the raw acvAdjustMoney (or 0) is used instead.
        mySql += " SELECT " & FieldName & " FROM ActPayVisa1 V " & vbCrLf


        ' The payment header is always joined, as the pass flag is read from it. It is matched on
        ' acmNoPrv when present and falls back to acmNo otherwise. The date range is applied
        ' through this inner join; in VB an empty string equals Nothing, so a blank converted date
        ' also skips its bound.
        mySql += "JOIN ActPay1 P ON P.acmYear=V.acmYear AND P.acmNo=IsNull(V.acmNoPrv, V.acmNo) AND P.acpPayYear=V.acpPayYear AND P.acpPayNo=V.acpPayNo " & vbCrLf
        mySql += " AND P.acpPayNo1=V.acpPayNo1 " & vbCrLf
        If eDate <> Nothing OrElse sDate <> Nothing Then
            If sDate <> Nothing Then
                ' The ROC year is shifted by 1911 and the month and day are zero-padded, so the
                ' strings compare in date order; for example year 112, month 3 and a NULL day give
                ' '2023/03/01'. Both bounds compare inclusively.
                mySql += "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))>='" & sDate & "' " & vbCrLf
            End If
            If eDate <> Nothing Then
                mySql += "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<='" & eDate & "' " & vbCrLf
            End If
        End If

        '加入關聯工程計價資料
        mySql += " Left Join actPayVisa PV On "
        '固定傳入的為原始編號
        mySql += " PV.acmYear = V.acmYear AND  PV.acmNo = V.acmNo AND PV.acvNo = V.acvNo " & vbCrLf & _
            " AND  PV.acmNo1 = V.acmNo1 AND PV.acvNo1 = V.acvNo1  AND  PV.acmNo2 = V.acmNo2 And PV.acvNo2 = V.acvNo2 " & _
            " And  PV.acpPayYear=V.acpPayYear And PV.acpPayNo=V.acpPayNo And PV.acvSubNo=V.acvSubNo "

        ' acmYear is always filtered, even when left at 0, while every other key narrows the rows
        ' only when it is above zero, so 0 means any value; the selects below repeat these same
        ' filters.
        mySql += "  WHERE V.acmYear=" & acmYear
        If acmNo > 0 Then
            mySql += " And V.acmNo=" & acmNo
        End If
        If acvNo > 0 Then
            mySql += " And V.acvNo=" & acvNo
        End If
        If acmNo1 > 0 Then
            mySql += " And V.acmNo1=" & acmNo1
        End If

        If acvNo1 > 0 Then
            mySql += " And V.acvNo1=" & acvNo1
        End If


        If acmNo2 > 0 Then
            mySql += " And V.acmNo2=" & acmNo2
        End If

        If acvNo2 > 0 Then
            mySql += " And V.acvNo2=" & acvNo2
        End If


        If acpPayYear > 0 Then
            mySql += " And V.acpPayYear=" & acpPayYear
        End If

        If acpPayNo > 0 Then
            mySql += " And V.acpPayNo=" & acpPayNo
        End If

        If acvSubNo > 0 Then
            mySql += " And V.acvSubNo=" & acvSubNo
        End If

        If acpPayNo1 > 0 Then
            mySql += " And V.acpPayNo1=" & acpPayNo1
        End If

        If acvSubNo1 > 0 Then
            mySql += " And V.acvSubNo1=" & acvSubNo1
        End If

        ' The grant select runs only when acpPayNo1 is 0 and, if NextFlag is set, acpPayNo is also
        ' 0; for example acpPayNo=3 with NextFlag True leaves only the ActPayVisa1 rows, while
        ' NextFlag False adds the ActPayVisa rows for that payment.
        If acpPayNo1 = 0 AndAlso Not (NextFlag AndAlso acpPayNo <> 0) Then
            mySql += vbCrLf & " UNION ALL " & vbCrLf

            '計算獎補助
            mySql += "SELECT " & Val2 & " FROM ActPayVisa V " & vbCrLf

            ' Unlike the first select, this one has no left join for a plan-code check, so Val2
            ' applies the pass-flag rule to every row.
            mySql += "JOIN ActPay P ON P.acmYear=V.acmYear AND P.acmNo=IsNull(V.acmNoPrv,V.acmNo) AND P.acpPayYear=V.acpPayYear AND P.acpPayNo=V.acpPayNo " & vbCrLf
            If eDate <> Nothing OrElse sDate <> Nothing Then
                If sDate <> Nothing Then
                    mySql += "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))>='" & sDate & "' " & vbCrLf
                End If
                If eDate <> Nothing Then
                    mySql += "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<='" & eDate & "' " & vbCrLf
                End If
            End If

            mySql += "  WHERE V.acmYear=" & acmYear

            If acmNo > 0 Then
                mySql += " And V.acmNo=" & acmNo
            End If

            If acvNo > 0 Then
                mySql += " And V.acvNo=" & acvNo
            End If

            If acmNo1 > 0 Then
                mySql += " And V.acmNo1=" & acmNo1
            End If

            If acvNo1 > 0 Then
                mySql += " And V.acvNo1=" & acvNo1
            End If


            If acmNo2 > 0 Then
                mySql += " And V.acmNo2=" & acmNo2
            End If

            If acvNo2 > 0 Then
                mySql += " And V.acvNo2=" & acvNo2
            End If


            If acpPayYear > 0 Then
                mySql += " And V.acpPayYear=" & acpPayYear
            End If

            If acpPayNo > 0 Then
                mySql += " And V.acpPayNo=" & acpPayNo
            End If

            If acvSubNo > 0 Then
                mySql += " And V.acvSubNo=" & acvSubNo
            End If

        End If

        ' The inspection-settlement select needs both payment numbers at 0, and with NextFlag set
        ' it also needs acmNo2 at 0; its filters cover only the main and visa keys, and its dates
        ' come from ActMain2.
        If acpPayNo = 0 AndAlso acpPayNo1 = 0 AndAlso Not (NextFlag AndAlso acmNo2 <> 0) Then
            mySql += vbCrLf & " UNION ALL " & vbCrLf

            '加入查驗單結算項的金額
            mySql += "SELECT " & Val1 & " FROM ActVisa2 V " & vbCrLf

            ' ActMain2 is matched on acmNoPrv when present, like the payment headers above, and it
            ' supplies the month and day for the date bounds.
            mySql += "JOIN ActMain2 M ON M.acmYear=V.acmYear AND M.acmNo=IsNull(V.acmNoPrv,V.acmNo) AND M.acmNo1=V.acmNo1" & vbCrLf
            mySql += " AND M.acmNo2=V.acmNo2" & vbCrLf
            If eDate <> Nothing OrElse sDate <> Nothing Then
                If sDate <> Nothing Then
                    mySql += "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>='" & sDate & "' " & vbCrLf
                End If
                If eDate <> Nothing Then
                    mySql += "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<='" & eDate & "' " & vbCrLf
                End If
            End If

            mySql += "  WHERE V.acmYear=" & acmYear

            If acmNo > 0 Then
                mySql += " And V.acmNo=" & acmNo
            End If

            If acvNo > 0 Then
                mySql += " And V.acvNo=" & acvNo
            End If

            If acmNo1 > 0 Then
                mySql += " And V.acmNo1=" & acmNo1
            End If

            If acvNo1 > 0 Then
                mySql += " And V.acvNo1=" & acvNo1
            End If


            If acmNo2 > 0 Then
                mySql += " And V.acmNo2=" & acmNo2
            End If

            If acvNo2 > 0 Then
                mySql += " And V.acvNo2=" & acvNo2
            End If

        End If

        ' The acceptance-settlement select is the most restricted one: it needs acmNo2 and both
        ' payment numbers at 0, and with NextFlag it also needs acmNo1 at 0. For example acmNo1=2
        ' with the other sub-keys at 0 and NextFlag True keeps the first three selects and drops
        ' this one.
        If acmNo2 = 0 AndAlso acpPayNo = 0 AndAlso acpPayNo1 = 0 AndAlso Not (NextFlag AndAlso acmNo1 <> 0) Then
            mySql += vbCrLf & " UNION ALL " & vbCrLf

            '加入驗收結算數的金額
            mySql += "SELECT " & Val1 & " FROM ActVisa1 V " & vbCrLf

            mySql += "JOIN ActMain1 M ON M.acmYear=V.acmYear AND M.acmNo=IsNull(V.acmNoPrv ,V.acmNo) AND M.acmNo1=V.acmNo1" & vbCrLf
            If eDate <> Nothing OrElse sDate <> Nothing Then
                If sDate <> Nothing Then
                    mySql += "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>='" & sDate & "' " & vbCrLf
                End If
                If eDate <> Nothing Then
                    mySql += "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<='" & eDate & "' " & vbCrLf
                End If
            End If

            mySql += "  WHERE V.acmYear=" & acmYear

            If acmNo > 0 Then
                mySql += " And V.acmNo=" & acmNo
            End If

            If acvNo > 0 Then
                mySql += " And V.acvNo=" & acvNo
            End If

            If acmNo1 > 0 Then
                mySql += " And V.acmNo1=" & acmNo1
            End If

            If acvNo1 > 0 Then
                mySql += " And V.acvNo1=" & acvNo1
            End If
        End If
        ' The union is closed as a derived table and given the alias EV, which the outer SELECT
        ' requires.
        mySql += ") EV "
        ' No transaction is ever assigned in this method, so parTrans stays Nothing, while parCn
        ' is passed on as given; the scalar result is converted with CDbl.
        Return CDbl(GetDbVal(mySql, Nothing, parCn, parTrans, -1))
    End Function


End Class
