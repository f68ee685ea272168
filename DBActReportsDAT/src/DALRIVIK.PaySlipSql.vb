Imports System.Data.SqlClient
Imports DB.BaseSql.DAT
Partial Public Class DALRIVIK
    ''' <summary>
    ''' Lấy thông tin thanh toán thêm cho chứng từ phần chi
    ''' </summary>
    Public Shared Function GetGen02Sql(parAcmYear As Integer, parAcmNoPrv As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer _
                                , Optional ByVal parAcmNo1 As Integer = -1 _
                                , Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As String = Nothing _
                                , Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                , Optional ByVal parVisaStageFlag As String = "2"
                               ) As String
        ' Doubling single quotes keeps the word number inside its SQL string literal. The year,
        ' installment and acmNo1 arguments are Integers, so they enter the text as plain digits.
        ' The word number appears in several places in the query, and each use goes through
        ' safeWordNum.
        Dim safeWordNum As String = Replace(parAcmWordNum, "'", "''")
        ' Here acmMoney sums the line amounts and subtracts the summed adjustments. For example,
        ' lines of 600 and 400 with adjustments 30 and 0 give 970. Grouping on BarCode and acmNo1
        ' keeps each acmNo1 split in its own row. Month and day repeat on every DS row, so Max
        ' just returns that repeated value, or NULL if no actpay row matched. TotalPay and
        ' PayThisTime add up the per-line amounts paid.
        Dim mySql As String = "" _
                        & "Select " & vbCrLf _
                        & "       Sum(IsNull(acvMoney,0)) - Sum(IsNull(acvAdjustMoney,0))  As acmMoney  " & vbCrLf _
                        & "       , acmYear, acmWordNum  " & vbCrLf _
                        & "       , BarCode, acpPayNo " & vbCrLf _
                        & "       , Max(acpPayMonth) As acpPayMonth, Max(acpPayDay) as acpPayDay " & vbCrLf _
                        & "       , Sum(TotalPay) as TotalPay " & vbCrLf _
                        & "       , Sum(PayThisTime) As PayThisTime " & vbCrLf _
                        & "   From (  " & vbCrLf
        ' Each row here is one visa line, and its amount is read from actVisa2 when a matching row
        ' exists, else from actVisa1, else from actVisa. The acpPayNo column is a count of actpay
        ' rows for installments 1 through parAcpPayNo, not the installment number itself, while
        ' month and day come only from the row for exactly parAcpPayNo. BarCode joins the resolved
        ' word number, acmNo1 (0 when there is no actVisa1 row) and parAcpPayNo, so word number W
        ' with no split at installment 3 gives "W-0-3". Each actMain lookup inside must find a
        ' single row for the word number, or SQL Server raises a subquery error.
        mySql += " Select  " & vbCrLf _
            & "           IsNull(IsNull(V2.acvMoney, v1.acvMoney), V.acvMoney) As acvMoney  " & vbCrLf _
            & "           , IsNull((Select Sum(IsNull(acvAdjustMoney,0)) From actPayVisa PVD  " & vbCrLf _
            & "               Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)) " & vbCrLf _
            & "                   And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)  " & vbCrLf _
            & "                   And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0)  " & vbCrLf _
            & "                   And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ),0) As acvAdjustMoney  " & vbCrLf _
            & "       , V.acmYear " _
            & ", IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf _
            & "       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) +'-'+ convert(varchar, IsNull(V1.acmNo1,0)) +'-'+ Convert(varchar, " & parAcpPayNo & ") As BarCode " & vbCrLf _
            & "       , (Select Count(acpPayNo) " & vbCrLf _
            & "               From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
            & "                   And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "') " & vbCrLf _
            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
            & "                   And PD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ) As acpPayNo " & vbCrLf _
            & "       , (Select Top 1 acpPayMonth " & vbCrLf _
            & "               From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
            & "                   And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "') " & vbCrLf _
            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
            & "                   And PD.acpPayNo=" & parAcpPayNo & vbCrLf _
            & "           ) As acpPayMonth " & vbCrLf _
            & "       , (Select Top 1 acpPayDay " & vbCrLf _
                            & "                   From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
                            & "                       And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "')" & vbCrLf _
                            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
                            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
                            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
                            & "                   And PD.acpPayNo=" & parAcpPayNo & vbCrLf _
                            & "        ) As acpPayDay  " & vbCrLf _
            & "       , (Select Sum(acvMoney) From actPayVisa PVD  " & vbCrLf _
            & "               Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)) " & vbCrLf _
            & "                   And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)  " & vbCrLf _
            & "                   And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0)  " & vbCrLf _
            & "                   And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ) As TotalPay " & vbCrLf _
            & "           ,(Select  Sum(acvMoney) From actPayVisa PVD " & vbCrLf _
            & "                   Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo))" & vbCrLf _
            & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0) " & vbCrLf _
            & "                       And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0) " & vbCrLf _
            & "                       And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo =" & parAcpPayNo & vbCrLf _
            & "               ) As PayThisTime " & vbCrLf _
            & "               , V1.acmNo1  " & vbCrLf _
            & "           FROM (actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & safeWordNum & "')" & vbCrLf _
            & "                   LEFT JOIN actVisa1 V1 ON  " & vbCrLf _
            & "                       V1.acmYear = V.acmYear AND V.acmNo = V1.acmNo AND V.acvNo = V1.acvNo " & vbCrLf _
            & "                   LEFT OUTER JOIN actVisa2 V2 ON " & vbCrLf _
            & "                               V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
            & "                           AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  " & vbCrLf _
            & "                           AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  " & vbCrLf _
            & "                           AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  " & vbCrLf _
            & "                           AND V2.acvNo1 = ISNULL(V1.acvNo1, 0) " & vbCrLf _
            & "               Where V.acmYear = " & parAcmYear & vbCrLf _
            & "                       And IsNull(V1.acmNo1,0)=" & parAcmNo1
        '--------------------End PD----------------------
        mySql += " ) DS " & vbCrLf _
            & "      Group By acmYear, acmWordNum, BarCode, acmNo1, acpPayNo"
        ' The method only builds the text and does not run it. There is no Order By, so rows come
        ' back in whatever order the server chooses.
        Return mySql
    End Function
    ''' <summary>
    ''' This returns the same columns, filters and grouping as GetGen02Sql. The difference is
    ''' acmMoney: it is one voucher-wide approved total, reduced with Max instead of a per-line Sum,
    ''' less the summed adjustments of all lines.
    ''' </summary>
    Public Shared Function GetGen02SqlV3(parAcmYear As Integer, parAcmNoPrv As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer _
                                , Optional ByVal parAcmNo1 As Integer = -1 _
                                , Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As String = Nothing _
                                , Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                , Optional ByVal parVisaStageFlag As String = "2"
                               ) As String
        ' The word number is quoted the same way as in GetGen02Sql, and every occurrence in the
        ' query goes through safeWordNum.
        Dim safeWordNum As String = Replace(parAcmWordNum, "'", "''")
        ' The outer query uses Max for the total because every DS row repeats the voucher-wide
        ' total, and Sum would count it once per line. The line adjustments are summed and
        ' subtracted once, so in the example below the result is 1000 - 30 = 970.
        Dim mySql As String = "" _
                        & "Select " & vbCrLf _
                        & "       Max(acmMoney) - Sum(acvAdjustMoney) As acmMoney  " & vbCrLf _
                        & "       , acmYear, acmWordNum  " & vbCrLf _
                        & "       , BarCode, acpPayNo " & vbCrLf _
                        & "       , Max(acpPayMonth) As acpPayMonth, Max(acpPayDay) as acpPayDay " & vbCrLf _
                        & "       , Sum(TotalPay) as TotalPay " & vbCrLf _
                        & "       , Sum(PayThisTime) As PayThisTime " & vbCrLf _
                        & "   From (  " & vbCrLf
        ' This subquery declares its own V, V1, V2 and M, so it is not tied to the outer row. It
        ' sums the resolved amount over every visa line of the voucher for parAcmYear and
        ' parAcmNo1, and every DS row carries that same total. Each row also carries its own
        ' line's adjustments for installments 1 through parAcpPayNo. For example, lines of 600
        ' and 400 with adjustments 30 and 0 give rows of 1000 with 30 and 1000 with 0.
        mySql += " Select  " & vbCrLf _
            & "       (Select  " & vbCrLf _
            & "           Sum(IsNull(IsNull(V2.acvMoney, v1.acvMoney), V.acvMoney)) " & vbCrLf _
            & "       FROM (actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & safeWordNum & "') " & vbCrLf _
            & "           LEFT JOIN actVisa1 V1 ON " & vbCrLf _
            & "                   V1.acmYear = V.acmYear " & vbCrLf _
            & "                   AND V.acmNo = V1.acmNo " & vbCrLf _
            & "                   AND V.acvNo = V1.acvNo " & vbCrLf _
            & "           LEFT OUTER JOIN actVisa2 V2 ON " & vbCrLf _
            & "                   V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
            & "                   AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) " & vbCrLf _
            & "                   AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  " & vbCrLf _
            & "                   AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  " & vbCrLf _
            & "                   AND V2.acvNo1 = ISNULL(V1.acvNo1, 0) " & vbCrLf _
            & "                   Where V.acmYear = " & parAcmYear & vbCrLf _
            & "                   And IsNull(V1.acmNo1,0)=" & parAcmNo1 & vbCrLf _
            & "       ) " & vbCrLf _
            & "       As acmMoney, IsNull((Select Sum(IsNull(acvAdjustMoney,0)) From actPayVisa PVD  " & vbCrLf _
            & "               Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)) " & vbCrLf _
            & "                   And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)  " & vbCrLf _
            & "                   And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0)  " & vbCrLf _
            & "                   And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ),0)  " & vbCrLf _
            & "       As acvAdjustMoney " & vbCrLf _
            & "       , V.acmYear " _
            & ", IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf _
            & "       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) +'-'+ convert(varchar, IsNull(V1.acmNo1,0)) +'-'+ Convert(varchar, " & parAcpPayNo & ") As BarCode " & vbCrLf _
            & "       , (Select Count(acpPayNo) " & vbCrLf _
            & "               From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
            & "                   And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "') " & vbCrLf _
            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
            & "                   And PD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ) As acpPayNo " & vbCrLf _
            & "       , (Select Top 1 acpPayMonth " & vbCrLf _
            & "               From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
            & "                   And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "') " & vbCrLf _
            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
            & "                   And PD.acpPayNo=" & parAcpPayNo & vbCrLf _
            & "           ) As acpPayMonth " & vbCrLf _
            & "       , (Select Top 1 acpPayDay " & vbCrLf _
                            & "                   From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
                            & "                       And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "')" & vbCrLf _
                            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
                            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
                            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
                            & "                   And PD.acpPayNo=" & parAcpPayNo & vbCrLf _
                            & "        ) As acpPayDay  " & vbCrLf _
            & "       , (Select Sum(acvMoney) From actPayVisa PVD  " & vbCrLf _
            & "               Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)) " & vbCrLf _
            & "                   And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)  " & vbCrLf _
            & "                   And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0)  " & vbCrLf _
            & "                   And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ) As TotalPay " & vbCrLf _
            & "           ,(Select  Sum(acvMoney) From actPayVisa PVD " & vbCrLf _
            & "                   Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo))" & vbCrLf _
            & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0) " & vbCrLf _
            & "                       And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0) " & vbCrLf _
            & "                       And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo =" & parAcpPayNo & vbCrLf _
            & "               ) As PayThisTime " & vbCrLf _
            & "               , V1.acmNo1  " & vbCrLf _
            & "           FROM (actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & safeWordNum & "')" & vbCrLf _
            & "                   LEFT JOIN actVisa1 V1 ON  " & vbCrLf _
            & "                       V1.acmYear = V.acmYear AND V.acmNo = V1.acmNo AND V.acvNo = V1.acvNo " & vbCrLf _
            & "                   LEFT OUTER JOIN actVisa2 V2 ON " & vbCrLf _
            & "                               V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
            & "                           AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  " & vbCrLf _
            & "                           AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  " & vbCrLf _
            & "                           AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  " & vbCrLf _
            & "                           AND V2.acvNo1 = ISNULL(V1.acvNo1, 0) " & vbCrLf _
            & "               Where V.acmYear = " & parAcmYear & vbCrLf _
            & "                       And IsNull(V1.acmNo1,0)=" & parAcmNo1
        '--------------------End PD----------------------
        mySql += " ) DS " & vbCrLf _
            & "      Group By acmYear, acmWordNum, BarCode, acmNo1, acpPayNo"
        ' The join filter fixes the year, the resolved word number and IsNull(acmNo1,0), and
        ' BarCode and the payment count are the same on every line, so the grouping normally
        ' collapses to one row. With parAcmNo1 = 0, lines without an actVisa1 row carry a NULL
        ' acmNo1 while lines with acmNo1 0 carry 0. These fall into two groups that share a
        ' BarCode, and each group repeats the full voucher total in acmMoney. When no visa line
        ' matches, the query returns no rows at all rather than a row of zeros.
        Return mySql
    End Function
    ''' <summary>
    ''' This matches GetGen02SqlV3 except that acmMoney is the voucher-wide approved total with no
    ''' adjustments subtracted. Payment count, month, day, TotalPay, PayThisTime and BarCode are
    ''' built the same way.
    ''' </summary>
    Public Shared Function GetGen02SqlV2(parAcmYear As Integer, parAcmNoPrv As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer _
                                , Optional ByVal parAcmNo1 As Integer = -1 _
                                , Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As String = Nothing _
                                , Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                , Optional ByVal parVisaStageFlag As String = "2"
                               ) As String
        ' The word number is quoted the same way as in GetGen02Sql, and every occurrence in the
        ' query goes through safeWordNum.
        Dim safeWordNum As String = Replace(parAcmWordNum, "'", "''")
        ' acmMoney takes Max rather than Sum because every DS row repeats the total built below.
        Dim mySql As String = "" _
                        & "Select " & vbCrLf _
                        & "       Max(acmMoney) As acmMoney  " & vbCrLf _
                        & "       , acmYear, acmWordNum  " & vbCrLf _
                        & "       , BarCode, acpPayNo " & vbCrLf _
                        & "       , Max(acpPayMonth) As acpPayMonth, Max(acpPayDay) as acpPayDay " & vbCrLf _
                        & "       , Sum(TotalPay) as TotalPay " & vbCrLf _
                        & "       , Sum(PayThisTime) As PayThisTime " & vbCrLf _
                        & "   From (  " & vbCrLf
        ' This total subquery has its own aliases and no link to the outer row, so every DS row
        ' holds the same value. The outer Max returns it once per group, where Sum would multiply
        ' it by the number of lines.
        mySql += " Select  " & vbCrLf _
            & "       (Select  " & vbCrLf _
            & "           Sum(IsNull(IsNull(V2.acvMoney, v1.acvMoney), V.acvMoney)) " & vbCrLf _
            & "       FROM (actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & safeWordNum & "') " & vbCrLf _
            & "           LEFT JOIN actVisa1 V1 ON " & vbCrLf _
            & "                   V1.acmYear = V.acmYear " & vbCrLf _
            & "                   AND V.acmNo = V1.acmNo " & vbCrLf _
            & "                   AND V.acvNo = V1.acvNo " & vbCrLf _
            & "           LEFT OUTER JOIN actVisa2 V2 ON " & vbCrLf _
            & "                   V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
            & "                   AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) " & vbCrLf _
            & "                   AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  " & vbCrLf _
            & "                   AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  " & vbCrLf _
            & "                   AND V2.acvNo1 = ISNULL(V1.acvNo1, 0) " & vbCrLf _
            & "                   Where V.acmYear = " & parAcmYear & vbCrLf _
            & "                   And IsNull(V1.acmNo1,0)=" & parAcmNo1 & vbCrLf _
            & "       ) As acmMoney " & vbCrLf _
            & "       , V.acmYear " _
            & ", IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf _
            & "       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) +'-'+ convert(varchar, IsNull(V1.acmNo1,0)) +'-'+ Convert(varchar, " & parAcpPayNo & ") As BarCode " & vbCrLf _
            & "       , (Select Count(acpPayNo) " & vbCrLf _
            & "               From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
            & "                   And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "') " & vbCrLf _
            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
            & "                   And PD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ) As acpPayNo " & vbCrLf _
            & "       , (Select Top 1 acpPayMonth " & vbCrLf _
            & "               From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
            & "                   And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "') " & vbCrLf _
            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
            & "                   And PD.acpPayNo=" & parAcpPayNo & vbCrLf _
            & "           ) As acpPayMonth " & vbCrLf _
            & "       , (Select Top 1 acpPayDay " & vbCrLf _
                            & "                   From actpay PD where PD.acmYear=V.acmYear " & vbCrLf _
                            & "                       And PD.acmNo = (Select acmNo From actMain MD Where MD.acmYear=V.acmYear And MD.acmWordNum='" & safeWordNum & "')" & vbCrLf _
                            & "                   And IsNull(PD.acmNo1,0)= " & parAcmNo1 & vbCrLf _
                            & "                   And PD.acmYear=" & parAcmYear & vbCrLf _
                            & "                   And PD.acpPayYear=" & parAcpPayYear & vbCrLf _
                            & "                   And PD.acpPayNo=" & parAcpPayNo & vbCrLf _
                            & "        ) As acpPayDay  " & vbCrLf _
            & "       , (Select Sum(acvMoney) From actPayVisa PVD  " & vbCrLf _
            & "               Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)) " & vbCrLf _
            & "                   And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)  " & vbCrLf _
            & "                   And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0)  " & vbCrLf _
            & "                   And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo <=" & parAcpPayNo & vbCrLf _
            & "           ) As TotalPay " & vbCrLf _
            & "           ,(Select  Sum(acvMoney) From actPayVisa PVD " & vbCrLf _
            & "                   Where(PVD.acmYear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) And PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) And PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo))" & vbCrLf _
            & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0) " & vbCrLf _
            & "                       And PVD.acmNo2= IsNull(V2.acmNo2,0) And PVD.acvNo2=IsNull(V2.acvNo2,0) " & vbCrLf _
            & "                       And PVD.acpPayYear=" & parAcpPayYear & " And PVD.acpPayNo =" & parAcpPayNo & vbCrLf _
            & "               ) As PayThisTime " & vbCrLf _
            & "               , V1.acmNo1  " & vbCrLf _
            & "           FROM (actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & safeWordNum & "')" & vbCrLf _
            & "                   LEFT JOIN actVisa1 V1 ON  " & vbCrLf _
            & "                       V1.acmYear = V.acmYear AND V.acmNo = V1.acmNo AND V.acvNo = V1.acvNo " & vbCrLf _
            & "                   LEFT OUTER JOIN actVisa2 V2 ON " & vbCrLf _
            & "                               V2.acmYear = ISNULL(V1.acmYear, V.acmYear) " & vbCrLf _
            & "                           AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  " & vbCrLf _
            & "                           AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  " & vbCrLf _
            & "                           AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  " & vbCrLf _
            & "                           AND V2.acvNo1 = ISNULL(V1.acvNo1, 0) " & vbCrLf _
            & "               Where V.acmYear = " & parAcmYear & vbCrLf _
            & "                       And IsNull(V1.acmNo1,0)=" & parAcmNo1
        '--------------------End PD----------------------
        mySql += " ) DS " & vbCrLf _
            & "      Group By acmYear, acmWordNum, BarCode, acmNo1, acpPayNo"
        ' Because no adjustment is subtracted here, lines of 600 and 400 with an adjustment of 30
        ' give acmMoney 1000, where GetGen02Sql and GetGen02SqlV3 both give 970. TotalPay still
        ' adds actPayVisa amounts for installments up to parAcpPayNo, and PayThisTime adds them
        ' for exactly parAcpPayNo. The same NULL-versus-0 acmNo1 split into two groups applies
        ' here when parAcmNo1 is 0.
        Return mySql
    End Function


End Class
