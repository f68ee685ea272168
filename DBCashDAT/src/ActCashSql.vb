''' <summary>
''' Builds SQL Server query text for cash records and returns it without running it: detail rows
''' that tie payment-visa lines to cash batches, batch headers in cashMain and cashMain1, cashIn
''' rows, and a one-row summary of totals. Every public method is a stateless shared function. Each
''' starts from a fixed SELECT and FROM, appends WHERE fragments chosen by its optional arguments,
''' and ends with an ORDER BY taken from the caller or a default. Caller values go in as integers,
''' as text with single quotes doubled, or as value lists checked by SqlLiteralList, while caller
''' select, where and order fragments are appended as given. Many column expressions recur across
''' methods and across the two parts of the detail query.
''' </summary>
Public Class ActCashSql

#Region "査詢現金零用金明細"
    ''' <summary>
    ''' Returns the detail query that lists payment-visa lines together with any matching row in the
    ''' cash table aliased C and in cashDtl1. The main part reads actPay/actPayVisa with acpPayNo1
    ''' and acvSubNo1 fixed at 0. A second part over actPay1/actPayVisa1 carries the real sub
    ''' numbers and is added by UNION only when parPaymentKind is "2". Shared WHERE fragments are
    ''' built once and appended to both parts, so both are filtered alike. parCashTableName names
    ''' the table aliased C, which must have cashDtl's key columns.
    ''' </summary>
    Public Shared Function GetCashDtlSql(ByVal parAcmYear As Integer, ByVal parCsmNo As Integer, _
                                      Optional ByVal parStatus As String = "1", _
                                      Optional ByVal parPassFlag As String = "0", _
                                      Optional ByVal parCashTableName As String = "cashDtl", _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing, _
                                      Optional ByVal parUnitFilter As String = Nothing, _
                                      Optional ByVal parUnitNo As String = Nothing, _
                                      Optional ByVal parPaymentKind As String = Nothing, _
                                      Optional ByVal parAcpPayMonth As Integer = 0, _
                                      Optional ByVal parJoinCash1 As String = "0", _
                                      Optional ByVal parCsCode As String = Nothing, _
                                      Optional ByVal parAcmWordNum As String = Nothing, _
                                      Optional ByVal parSortFlag As Boolean = False, _
                                      Optional ByVal parAcmKidNum As String = Nothing _
                                      ) As String
        ' Builds the actPay1/actPayVisa1 part, which keeps each line's real acpPayNo1 and
        ' acvSubNo1. It is built on every call but only reaches the result through the UNION for
        ' kind "2", so its columns must keep the same count and order as the main part's.
        ' acmWordNum takes the first non-empty of acmTopWordNum and acmSourWordNum, else
        ' acmWordNum, then appends acmNo1 and acpPayNo. For example, top '' and sour 'B12' with
        ' acmNo1 1 and acpPayNo 3 give 'B12-1-3'.
        Dim strSqlText As String
        'Service Visa產生的資料，必須convert pay table的資料來生成
        strSqlText = " SELECT DISTINCT " & vbNewLine _
                   & "         PV.acmYear,C.csmNo,PV.acmNo " & vbNewLine _
                   & "         ,IsNull(IsNull(NullIF(M.acmTopWordNum,'') " & vbNewLine _
                   & "         --, NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) +'-'+ Convert(varChar, ISNULL(PV.acpPayNo1,0)) As acmWordNum " & vbNewLine _
                   & "         , NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) As acmWordNum " & vbNewLine _
                   & "         , ISNULL(PN.plnAliasNo,PV.acvPlanCode)+'-'+ISNULL(PN.plnAliasNo1,'')+'<br>'+PN.plnPlanName AS plnPlanName " & vbNewLine _
                   & "         --, ISNULL(PV.acvPlanCode,PV1.acvPlanCode) +'<br>'+ PN.plnPlanName As plnPlanName " & vbNewLine _
                   & "         , ISNULL(PV.acvOutlayCode,PV1.acvOutlayCode) +'<br>' + O.oulOutlayName As oulOutlayName " & vbNewLine _
                   & "         , ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) AS acmWorkUserNo " & vbNewLine _
                   & "         , ISNULL(IsNull(NULLIF (PV.acvMemo, ''), NullIF(P.acpMemo,'')), M.acmMemo) AS acvMemo " & vbNewLine _
                   & "         , ISNULL(PV.acvPassMoney, PV.acvMoney) AS acvPassMoney " & vbNewLine _
                   & "         , PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo " & vbNewLine _
                   & "         , ISNULL(PV.acpPayNo1,0) AS acpPayNo1 " & vbNewLine _
                   & "         , ISNULL(PV.acvSubNo1,0) AS acvSubNo1 " & vbNewLine _
                   & "         , PV.acmNoPrv " & vbNewLine _
                   & "         , M.acmKidNum,P.acpGroupNo  " & vbNewLine
        ' OrderFlag is '1' when the line already has a row in the joined table. For kinds "2" and
        ' "3" that table is cashDtl1 (C1); otherwise it is the cash table C. Both variants add a
        ' NULL FK_VisaNo, so that column exists in every case.
        If parPaymentKind = "2" OrElse parPaymentKind = "3" Then
            strSqlText &= "         , ( Case When C1.csmNo is Null Then '0' Else '1' End ) As OrderFlag  " & vbNewLine _
                    & "         , NULL AS FK_VisaNo " & vbNewLine
        Else
            strSqlText &= "         , ( Case When C.csmNo is Null Then '0' Else '1' End ) As OrderFlag  " & vbNewLine _
                    & "         , NULL AS FK_VisaNo " & vbNewLine
        End If
        ' Repeats C's key columns so a caller can see whether, and where, the line already sits in
        ' the cash table; these columns are NULL when no C row matched. UnitNo prefers actMain1's
        ' budget unit, then its work unit, then actMain's budget unit and finally actMain's work
        ' unit.
        strSqlText &= "         , C.acmYear,C.acmNo,C.acmNoPrv,C.acvNo,C.acmNo1,C.acvNo1 " & vbNewLine _
                   & "         , C.acmNo2,C.acvNo2,C.acpPayYear,C.acpPayNo,C.acvSubNo " & vbNewLine _
                   & "         , C.acpPayNo1,C.acvSubNo1 " & vbNewLine _
                   & "         , '' AS FK_DetailNo,P.acpReadyFlag " & vbNewLine _
                   & "         , IsNull(PN.plnPlanCode,'') AS plnPlanCode " & vbNewLine _
                   & "         , ISNULL(ISNULL(M1.acmBgtUnitNo, M1.acmWorkUnitNo), ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS UnitNo  " & vbNewLine
        ' With parJoinCash1 "1", the C1 status columns are added with NULL flags read as '0', and
        ' csmNo1 shows the cashDtl1 batch number. In this mode the status "3" filter and the
        ' default ordering also switch to C1.
        If parJoinCash1 = "1" Then
            strSqlText &= " ,ISNULL(C1.csmPassFlag,'0') AS csmPassFlag,ISNULL(C1.csmRejectCause,'0') AS csmRejectCause,ISNULL(C1.csmReturnFlag,'0') AS csmReturnFlag " & vbNewLine
            strSqlText &= " ,C1.csmNo AS csmNo1 " & vbNewLine
        End If
        ' acmWordNum1 is the stored acmWordNum, without the prefix choice or the appended numbers
        ' used to compose acmWordNum.
        strSqlText &= " ,M.acmWordNum AS acmWordNum1 " & vbNewLine
        ' in other place will check if the ocvsobno is reject or return. So, if there is one other record in cashDtl1, then it is reject->return.
        strSqlText &= "        , (SELECT COUNT(csmNo) FROM cashDtl1 WHERE PV.acmYear = acmYear AND PV.acmNo = acmNo " & vbNewLine _
                   & "                                                   AND PV.acvNo = acvNo " & vbNewLine _
                   & "                                                   AND PV.acpPayYear = acpPayYear " & vbNewLine _
                   & "                                                   AND PV.acpPayNo = acpPayNo " & vbNewLine _
                   & "                                                   AND PV.acvSubNo = acvSubNo) AS IsReturn " & vbNewLine
        ' tmp is '0' when the line has no cashDtl1 row, or when that row's cashMain1 header has
        ' csmPassFlag '1' and the row's csmReturnFlag is '0' or NULL. Any other combination, such
        ' as a header that is not yet passed, gives '1'.
        strSqlText &= "        ,(CASE WHEN C1.csmNo is Null OR (ISNULL((SELECT CM1.csmPassFlag FROM cashMain1 CM1 WHERE CM1.csmYear=C1.csmYear AND CM1.csmNo=C1.csmNo),'0')='1' AND ISNULL(C1.csmReturnFlag,'0')='0') THEN '0' ELSE '1' END) AS tmp " & vbNewLine
        ' MyKey joins fourteen identifying values, the amount cast to INT and the cashPayName
        ' csmMainNo with commas, reading NULL parts as 0. A line with no C row therefore looks up
        ' cashPayName for year 0 and number 0. CAST to INT drops fractions, so 1500.75 appears as
        ' 1500. Under SQL Server's default setting, string + NULL is NULL, so MyKey is NULL
        ' whenever the cashPayName lookup finds no row.
        strSqlText &= ",CAST(ISNULL(C.csmYear,0) AS VARCHAR)+','+CAST(ISNULL(C.csmNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmYear,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmNo1,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvNo1,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmNo2,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvNo2,0) AS VARCHAR)+',' " & vbNewLine _
                    & " +CAST(ISNULL(PV.acpPayYear,0) AS VARCHAR)+','+CAST(ISNULL(PV.acpPayNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvSubNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acpPayNo1,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvSubNo1,0) AS VARCHAR)+','+CAST(CAST(ISNULL(PV.acvPassMoney, PV.acvMoney) AS INT) AS VARCHAR) " & vbNewLine _
                    & " +','+CAST((SELECT csmMainNo FROM cashPayName WHERE csmYear=ISNULL(C.csmYear,0) AND csmNo=ISNULL(C.csmNo,0)) AS VARCHAR) AS MyKey " & vbNewLine
        ' Kind "3" adds per-person columns chosen by actMain's acmKidNum. KidName is a fixed label
        ' for each code. Taxi, Study and Fee1/Fee2 lines read department, personal number and name
        ' from the first matching actTaxi, actStudy or actFee row with the same acmYear, acmNo,
        ' acpPayYear and acpPayNo. Trl1 lines split acpPayName instead, and Trl2 or unknown codes
        ' get ''. A code whose detail table has no matching row yields NULL rather than ''.
        If parPaymentKind = "3" Then
            strSqlText &= " ,M.acmKidNum " & vbNewLine _
                        & " ,(CASE M.acmKidNum WHEN 'Taxi' THEN '計程車'  " & vbNewLine _
                        & "                    WHEN 'Study' THEN '學分' " & vbNewLine _
                        & "                    WHEN 'Fee1' THEN '直接核銷' " & vbNewLine _
                        & "                    WHEN 'Fee2' THEN '直接核銷' " & vbNewLine _
                        & "                    WHEN 'Trl1' THEN '國內差旅' " & vbNewLine _
                        & "                    WHEN 'Trl2' THEN '國外差旅' " & vbNewLine _
                        & "                    ELSE '' END) AS KidName " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 empDepName FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 empDepName FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 empDepName FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN LEFT(P.acpPayName, Charindex('_', P.acpPayName) - 1) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlDepName FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS empDepName " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 sPersonalNo FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 sPersonalNo FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 sPersonalNo FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN LEFT(Replace(P.acpPayName,LEFT(P.acpPayName, Charindex('_', P.acpPayName)), ''), Charindex('_', Replace(P.acpPayName,LEFT(P.acpPayName, Charindex('_', P.acpPayName)),'')) - 1) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpCode FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS empNum " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 empName FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 empName FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 empName FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN SUBSTRING(P.acpPayName,(Charindex('_', Replace(P.acpPayName, LEFT(P.acpPayName, Charindex('_', P.acpPayName)),'')) + Charindex('_', P.acpPayName))+1,10) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpName FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS payName " & vbNewLine
        Else
            ' Other kinds still emit the same five column names as constants, so the column set
            ' does not depend on the kind requested.
            strSqlText &= ",M.acmKidNum ,'' AS KidName,'' AS empDepName,'' AS empNum,'' AS payName " & vbNewLine
        End If
        ' This part returns acpMarkDate unformatted, under the alias the main part uses for its
        ' formatted text.
        strSqlText &= ",P.acpMarkDate  AS acpMarkDateTW " & vbNewLine
        strSqlText &= ",    '' AS PayNameList " & vbNewLine 'kJoin給0，分筆彙整不組，避免挑退後，重新挑選資料有誤
        ' Pairs each actPay1 row with its actPayVisa1 lines; a line with acmNoPrv set links to the
        ' pay row of that number instead of its own acmNo. The parenthesised left join to
        ' actPay/actPayVisa (P1/PV1) finds the base line with the same keys, and plan and outlay
        ' codes fall back to it when PV's are NULL. Here the C join also matches
        ' ISNULL(acpPayNo1,0), and the C1 join also matches acvSubNo1. The WHERE keeps pay rows
        ' whose acpReadyFlag is '1', or, when that flag is 0 or NULL, whose acpPassFlag is '1'.
        strSqlText &= "  From   actPay1 P " & vbNewLine _
                    & "          Join  actPayVisa1 PV ON P.acmYear = PV.acmYear AND  P.acmNo =IsNull(PV.acmNoPrv, PV.acmNo) " & vbNewLine _
                    & "                              AND P.acpPayYear = PV.acpPayYear AND  P.acpPayNo = PV.acpPayNo " & vbNewLine _
                    & "                              AND P.acpPayNo1=PV.acpPayNo1 " & vbNewLine _
                    & "          Left join (actPay P1 " & vbNewLine _
                    & "          Join  actPayVisa PV1 ON P1.acmYear = PV1.acmYear AND  P1.acmNo =IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbNewLine _
                    & "                              AND P1.acpPayYear = PV1.acpPayYear AND  P1.acpPayNo = PV1.acpPayNo) " & vbNewLine _
                    & "          ON PV.acmYear = PV1.acmYear AND  PV.acmNo =IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbNewLine _
                    & "                              AND PV.acpPayYear = PV1.acpPayYear AND  PV.acpPayNo = PV1.acpPayNo " & vbNewLine _
                    & "                              AND PV.acvNo=PV1.acvNo AND PV.acmNo1=PV1.acmNo1 " & vbNewLine _
                    & "                              AND PV.acvNo1=PV1.acvNo1 AND PV.acmNo2=PV1.acmNo2 " & vbNewLine _
                    & "                              AND PV.acvNo2=PV1.acvNo2 AND PV.acvSubNo=PV1.acvSubNo " & vbNewLine _
                    & "                              --AND P." & SqlCommentText(parUnitFilter) & " IN (" & SqlCommentText(parUnitNo) & ") " & vbNewLine _
                    & "                              Join  actMain M ON PV.acmYear = M.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo  --AND  ISNULL(M.acmProdVisaKind, '0') = '1'  " & vbNewLine _
                    & "                              LEFT JOIN actMain1 M1 ON PV.acmYear = M1.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M1.acmNo AND PV.acmNo1=M1.acmNo1 " & vbNewLine _
                    & "                              Left Join  " & parCashTableName & " C ON PV.acmYear = C.acmYear AND PV.acmNo = C.acmNo " & vbNewLine _
                    & "                                                              AND PV.acvNo = C.acvNo " & vbNewLine _
                    & "                                                              AND PV.acmNo1=C.acmNo1 " & vbNewLine _
                    & "                                                              AND PV.acvNo1=C.acvNo1 " & vbNewLine _
                    & "                                                              AND PV.acmNo2=C.acmNo2 " & vbNewLine _
                    & "                                                              AND PV.acvNo2=C.acvNo2 " & vbNewLine _
                    & "                                                              AND PV.acpPayYear = C.acpPayYear " & vbNewLine _
                    & "                                                              AND PV.acpPayNo = C.acpPayNo " & vbNewLine _
                    & "                                                              AND PV.acvSubNo = C.acvSubNo   " & vbNewLine _
                    & "                                                              AND ISNULL(PV.acpPayNo1,0)=ISNULL(C.acpPayNo1,0) " & vbNewLine _
                    & "                              Left Join  cashDtl1 C1 ON PV.acmYear = C1.acmYear AND PV.acmNo = C1.acmNo " & vbNewLine _
                    & "                                                              AND PV.acvNo = C1.acvNo " & vbNewLine _
                    & "                                                              AND PV.acmNo1=C1.acmNo1 " & vbNewLine _
                    & "                                                              AND PV.acvNo1=C1.acvNo1 " & vbNewLine _
                    & "                                                              AND PV.acmNo2=C1.acmNo2 " & vbNewLine _
                    & "                                                              AND PV.acvNo2=C1.acvNo2 " & vbNewLine _
                    & "                                                              AND PV.acpPayYear = C1.acpPayYear " & vbNewLine _
                    & "                                                              AND PV.acpPayNo = C1.acpPayNo " & vbNewLine _
                    & "                                                              AND PV.acvSubNo = C1.acvSubNo   " & vbNewLine _
                    & "                                                              AND ISNULL(PV.acpPayNo1,0)=ISNULL(C1.acpPayNo1,0) " & vbNewLine _
                    & "                                                              AND ISNULL(PV.acvSubNo1,0)=ISNULL(C1.acvSubNo1,0) " & vbNewLine _
                    & "                              Left Join  codPlanCode PN ON PV.acvOutlayYear = PN.codCodeVer AND ISNULL(PV.acvPlanCode,PV1.acvPlanCode) LIKE PN.plnPlanCode + '%' AND PN.plnLevel=4 --AND  ISNULL(PV.acvPlanCode,PV1.acvPlanCode) = PN.plnPlanCode   " & vbNewLine _
                    & "                              Left Join  codOutlayCode O ON PV.acvOutlayYear = O.codCodeVer AND  ISNULL(PV.acvOutlayCode,PV1.acvOutlayCode) = O.oulOutlayCode    " & vbNewLine _
                    & "                              --INNER JOIN (SELECT * FROM cashRosterList WHERE crCode='A' AND crlInFlag='0') R ON P.acpBgtUnitNo=R.crlDeptCode " & vbNewLine _
                    & "   WHERE 1=1 AND ISNULL(NULLIF(P.acpReadyFlag,0),ISNULL(P.acpPassFlag,'0')) = '1' "
        ' Holds the main part over actPay/actPayVisa, which always begins the returned text.
        Dim strSqlText1 As String
        ' In VB, comparing a String with Nothing treats Nothing as "", so <> Nothing is true only
        ' for a non-empty string; most optional text in this class is tested this way.
        ' parSelectTxt replaces only the leading column list, and the columns from acmWordNum1
        ' onward are still appended. The caller's text must therefore start with SELECT and end on
        ' a column with no trailing comma.
        If parSelectTxt <> Nothing Then
            strSqlText1 = parSelectTxt & vbNewLine
        Else
            ' Default column list for the main part. acpPayNo1 and acvSubNo1 are constant 0 here,
            ' which matches the C1 join below: that join only accepts cashDtl1 rows whose sub
            ' numbers are 0.
            strSqlText1 = " SELECT DISTINCT " & vbNewLine _
                    & "          PV.acmYear,C.csmNo,PV.acmNo,IsNull(IsNull(NullIF(M.acmTopWordNum,'') " & vbNewLine _
                    & "        --, NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) +'-0' As acmWordNum " & vbNewLine _
                    & "        , NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) As acmWordNum " & vbNewLine _
                    & "        , ISNULL(PN.plnAliasNo,PV.acvPlanCode)+'-'+ISNULL(PN.plnAliasNo1,'')+'<br>'+PN.plnPlanName AS plnPlanName " & vbNewLine _
                    & "        --, PPN.plnPlanCode+'<br>'+PPN.plnPlanName AS plnPlanNamePN " & vbNewLine _
                    & "        --, PV.acvPlanCode +'<br>'+ PN.plnPlanName As plnPlanName " & vbNewLine _
                    & "        , PV.acvOutlayCode +'<br>' + O.oulOutlayName As oulOutlayName " & vbNewLine _
                    & "        --, OC.oulOutlayCode+'<br>'+OC.oulOutlayName AS oulOutlayNamePN " & vbNewLine _
                    & "        , ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) AS acmWorkUserNo " & vbNewLine _
                    & "        , ISNULL(IsNull(NULLIF (PV.acvMemo, ''), NullIF(P.acpMemo,'')), M.acmMemo) AS acvMemo " & vbNewLine _
                    & "        , ISNULL(PV.acvPassMoney, PV.acvMoney) AS acvPassMoney " & vbNewLine _
                    & "        , PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo " & vbNewLine _
                    & "        , 0 AS acpPayNo1,0 AS acvSubNo1 " & vbNewLine _
                    & "        , PV.acmNoPrv " & vbNewLine _
                    & "        , M.acmKidNum,P.acpGroupNo  " & vbNewLine
            ' Same OrderFlag rule as in the other part. A caller's parSelectTxt skips this block,
            ' so OrderFlag then exists only if the caller supplies it.
            If parPaymentKind = "2" OrElse parPaymentKind = "3" Then
                strSqlText1 &= "        , ( Case When C1.csmNo is Null Then '0' Else '1' End ) As OrderFlag  " & vbNewLine _
                            & "        , NULL AS FK_VisaNo " & vbNewLine
            Else
                strSqlText1 &= "        , ( Case When C.csmNo is Null Then '0' Else '1' End ) As OrderFlag  " & vbNewLine _
                              & "        , NULL AS FK_VisaNo " & vbNewLine
            End If
            strSqlText1 &= "        , C.acmYear,C.acmNo,C.acmNoPrv,C.acvNo,C.acmNo1,C.acvNo1,C.acmNo2,C.acvNo2,C.acpPayYear,C.acpPayNo,C.acvSubNo " & vbNewLine _
                          & "        , C.acpPayNo1,C.acvSubNo1 " & vbNewLine _
                          & "        , FK_DetailNo,P.acpReadyFlag " & vbNewLine _
                          & "        , IsNull(PN.plnPlanCode,'') AS plnPlanCode " & vbNewLine _
                          & "        , ISNULL(ISNULL(M1.acmBgtUnitNo, M1.acmWorkUnitNo), ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS UnitNo  " & vbNewLine
            If parJoinCash1 = "1" Then
                strSqlText1 &= "        ,ISNULL(C1.csmPassFlag,'0') AS csmPassFlag,ISNULL(C1.csmRejectCause,'0') AS csmRejectCause,ISNULL(C1.csmReturnFlag,'0') AS csmReturnFlag " & vbNewLine
                strSqlText1 &= "        ,C1.csmNo AS csmNo1 " & vbNewLine

            End If
        End If
        ' Appended after either the default list or a caller's parSelectTxt, so every variant of
        ' the main part ends with the same trailing columns.
        strSqlText1 &= "        , M.acmWordNum AS acmWordNum1 " & vbNewLine
        ' IsReturn counts cashDtl1 rows for the line using only acmYear, acmNo, acvNo, acpPayYear,
        ' acpPayNo and acvSubNo. Rows that differ only in acmNo1, acvNo1, acmNo2, acvNo2 or the
        ' sub numbers are therefore counted together; 0 means no such row.
        strSqlText1 &= "        , (SELECT COUNT(csmNo) FROM cashDtl1 WHERE PV.acmYear = acmYear AND PV.acmNo = acmNo " & vbNewLine _
                      & "                                                   AND PV.acvNo = acvNo " & vbNewLine _
                      & "                                                   AND PV.acpPayYear = acpPayYear " & vbNewLine _
                      & "                                                   AND PV.acpPayNo = acpPayNo " & vbNewLine _
                      & "                                                   AND PV.acvSubNo = acvSubNo) AS IsReturn " & vbNewLine
        ' Same tmp rule as in the other part, tested against the C1 row joined below, which here
        ' matches only sub numbers 0.
        strSqlText1 &= "        ,(CASE WHEN C1.csmNo is Null OR (ISNULL((SELECT CM1.csmPassFlag FROM cashMain1 CM1 WHERE CM1.csmYear=C1.csmYear AND CM1.csmNo=C1.csmNo),'0')='1' AND ISNULL(C1.csmReturnFlag,'0')='0') THEN '0' ELSE '1' END) AS tmp " & vbNewLine
        ' Same MyKey layout as the other part, except that the acpPayNo1 and acvSubNo1 slots are
        ' written as literal 0 to match this part's constant columns. For example, the tail reads
        ' ',0,0,1500,2' for amount 1500 and csmMainNo 2.
        strSqlText1 &= ",CAST(ISNULL(C.csmYear,0) AS VARCHAR)+','+CAST(ISNULL(C.csmNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmYear,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmNo1,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvNo1,0) AS VARCHAR)+','+CAST(ISNULL(PV.acmNo2,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvNo2,0) AS VARCHAR)+',' " & vbNewLine _
                      & " +CAST(ISNULL(PV.acpPayYear,0) AS VARCHAR)+','+CAST(ISNULL(PV.acpPayNo,0) AS VARCHAR)+','+CAST(ISNULL(PV.acvSubNo,0) AS VARCHAR)+','+'0'+','+'0'+','+CAST(CAST(ISNULL(PV.acvPassMoney, PV.acvMoney) AS INT) AS VARCHAR) " & vbNewLine _
                      & " +','+CAST((SELECT csmMainNo FROM cashPayName WHERE csmYear=ISNULL(C.csmYear,0) AND csmNo=ISNULL(C.csmNo,0)) AS VARCHAR) AS MyKey " & vbNewLine
        ' Trl1 lines expect acpPayName to hold three '_'-separated parts. For 'D01_E123_NAME',
        ' empDepName is LEFT up to the first '_' minus one, which gives 'D01'. empNum removes
        ' 'D01_' with REPLACE and takes up to the next '_', giving 'E123'. payName starts at 5 + 4
        ' + 1 = 10, the position after the second '_', and takes up to 10 characters, giving
        ' 'NAME'. A name with no '_' makes the LEFT length -1, which SQL Server rejects.
        If parPaymentKind = "3" Then
            strSqlText1 &= " ,M.acmKidNum " & vbNewLine _
                        & " ,(CASE M.acmKidNum WHEN 'Taxi' THEN '計程車'  " & vbNewLine _
                        & "                    WHEN 'Study' THEN '學分' " & vbNewLine _
                        & "                    WHEN 'Fee1' THEN '直接核銷' " & vbNewLine _
                        & "                    WHEN 'Fee2' THEN '直接核銷' " & vbNewLine _
                        & "                    WHEN 'Trl1' THEN '國內差旅' " & vbNewLine _
                        & "                    WHEN 'Trl2' THEN '國外差旅' " & vbNewLine _
                        & "                    ELSE '' END) AS KidName " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 empDepName FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 empDepName FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 empDepName FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN LEFT(P.acpPayName, Charindex('_', P.acpPayName) - 1) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlDepName FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS empDepName " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 sPersonalNo FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 sPersonalNo FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 sPersonalNo FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN LEFT(Replace(P.acpPayName,LEFT(P.acpPayName, Charindex('_', P.acpPayName)), ''), Charindex('_', Replace(P.acpPayName,LEFT(P.acpPayName, Charindex('_', P.acpPayName)),'')) - 1) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpCode FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS empNum " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 empName FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 empName FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 empName FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN SUBSTRING(P.acpPayName,(Charindex('_', Replace(P.acpPayName, LEFT(P.acpPayName, Charindex('_', P.acpPayName)),'')) + Charindex('_', P.acpPayName))+1,10) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpName FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS payName " & vbNewLine
        Else
            strSqlText1 &= ",M.acmKidNum ,'' AS KidName,'' AS empDepName,'' AS empNum,'' AS payName " & vbNewLine
        End If
        ' Formats acpMarkDate as text: the year less 1911, then month and day without zero
        ' padding, joined by '/'. A NULL date gives NULL.
        strSqlText1 &= ",CAST(YEAR(P.acpMarkDate)-1911 AS VARCHAR)+'/'+CAST(MONTH(P.acpMarkDate) AS VARCHAR)+'/'+CAST(DAY(P.acpMarkDate) AS VARCHAR) AS acpMarkDateTW " & vbNewLine
        ' PayNameList gathers every cashPayNameList csmPayName for the matched C row into one
        ' string via FOR XML PATH(''), and STUFF deletes the leading comma. Names X and Y give
        ' ',X,Y', then 'X,Y'. With no C row, or no names, the subquery yields NULL. Names
        ' containing XML-special characters come back entity-encoded, as FOR XML PATH does.
        strSqlText1 &= "" & vbNewLine & _
                       "   , STUFF((SELECT ','+PL.csmPayName FROM dbo.cashPayNameList PL WHERE 1=1" & vbNewLine & _
                       "       AND PL.csmYear=C.csmYear AND PL.csmNo=C.csmNo" & vbNewLine & _
                       "       AND PL.acmYear=C.acmYear AND PL.acmNo=C.acmNo AND PL.acvNo=C.acvNo AND PL.acmNo1=C.acmNo1 AND PL.acvNo1=C.acvNo1 AND PL.acmNo2=C.acmNo2 AND PL.acvNo2=C.acvNo2" & vbNewLine & _
                       "       AND PL.acpPayYear=C.acpPayYear AND PL.acpPayNo=C.acpPayNo AND PL.acvSubNo=C.acvSubNo AND PL.acpPayNo1=C.acpPayNo1 AND PL.acvSubNo1=C.acvSubNo1" & vbNewLine & _
                       "       FOR XML PATH('')), 1, 1, '') AS PayNameList " & vbNewLine
        ' Joins pay rows to their visa lines, using acmNoPrv in place of acmNo when it is set. The
        ' ON clause is left open so the kind filters below attach to it.
        strSqlText1 &= "  From   actPay P " & vbNewLine _
                    & "          Join  actPayVisa PV ON P.acmYear = PV.acmYear AND  P.acmNo =IsNull(PV.acmNoPrv, PV.acmNo) " & vbNewLine _
                    & "                              AND P.acpPayYear = PV.acpPayYear AND  P.acpPayNo = PV.acpPayNo " & vbNewLine

        ' Kind filters narrow the pay rows. "1" needs acpEtcPayment '1', "0" needs acpProdVisaKind
        ' '1', "2" needs both of those flags '0' or NULL, and "3" needs acpDirectPay '1'. Any
        ' other value, Nothing included, adds no filter.
        If parPaymentKind = "1" Then
            strSqlText1 &= "                              AND ISNULL(P.acpEtcPayment,'0') ='1' " & vbNewLine
        End If
        If parPaymentKind = "0" Then
            strSqlText1 &= "                              AND  ISNULL(P.acpProdVisaKind, '0') = '1' " & vbNewLine
        End If
        If parPaymentKind = "2" Then
            strSqlText1 &= "                              AND  ISNULL(P.acpProdVisaKind, '0') = '0' AND ISNULL(P.acpEtcPayment,'0') ='0' " & vbNewLine
        End If
        If parPaymentKind = "3" Then
            ' No line break is added here. The next fragment begins with spaces, so this condition
            ' and the following '--' comment share one line, and the condition stays in force.
            strSqlText1 &= "                              AND  ISNULL(P.acpDirectPay, '0') = '1' "
        End If
        'ISNULL(P.acpDirectPay, '0') = '1' 代表差旅基金
        'ISNULL(P.acpDirectPay, '0') = '0' 代表一般
        Dim strSqlText2 As String = "                              --AND P." & SqlCommentText(parUnitFilter) & " IN (" & SqlCommentText(parUnitNo) & ") " & vbNewLine _
                & "                              Join  actMain M ON PV.acmYear = M.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo  --AND  ISNULL(M.acmProdVisaKind, '0') = '1'  " & vbNewLine _
                & "                              LEFT JOIN actMain1 M1 ON PV.acmYear = M1.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M1.acmNo AND PV.acmNo1=M1.acmNo1 " & vbNewLine _
                & "                              Left Join  " & parCashTableName & " C ON PV.acmYear = C.acmYear AND PV.acmNo = C.acmNo " & vbNewLine _
                & "                                                              AND PV.acvNo = C.acvNo " & vbNewLine _
                & "                                                              AND PV.acmNo1=C.acmNo1 " & vbNewLine _
                & "                                                              AND PV.acvNo1=C.acvNo1 " & vbNewLine _
                & "                                                              AND PV.acmNo2=C.acmNo2 " & vbNewLine _
                & "                                                              AND PV.acvNo2=C.acvNo2 " & vbNewLine _
                & "                                                              AND PV.acpPayYear = C.acpPayYear " & vbNewLine _
                & "                                                              AND PV.acpPayNo = C.acpPayNo " & vbNewLine _
                & "                                                              AND PV.acvSubNo = C.acvSubNo   " & vbNewLine _
                & "                              Left Join  cashDtl1 C1 ON PV.acmYear = C1.acmYear AND PV.acmNo = C1.acmNo " & vbNewLine _
                & "                                                              AND PV.acvNo = C1.acvNo " & vbNewLine _
                & "                                                              AND PV.acmNo1=C1.acmNo1 " & vbNewLine _
                & "                                                              AND PV.acvNo1=C1.acvNo1 " & vbNewLine _
                & "                                                              AND PV.acmNo2=C1.acmNo2 " & vbNewLine _
                & "                                                              AND PV.acvNo2=C1.acvNo2 " & vbNewLine _
                & "                                                              AND PV.acpPayYear = C1.acpPayYear " & vbNewLine _
                & "                                                              AND PV.acpPayNo = C1.acpPayNo " & vbNewLine _
                & "                                                              AND PV.acvSubNo = C1.acvSubNo   " & vbNewLine _
                & "                                                              AND C1.acpPayNo1=0 " & vbNewLine _
                & "                                                              AND C1.acvSubNo1=0 " & vbNewLine _
                & "                              Left Join  codPlanCode PN ON PV.acvOutlayYear = PN.codCodeVer AND PV.acvPlanCode LIKE PN.plnPlanCode + '%' AND PN.plnLevel=4 --AND  PV.acvPlanCode = PN.plnPlanCode " & vbNewLine _
                & "                              Left Join  codOutlayCode O ON PV.acvOutlayYear = O.codCodeVer AND  PV.acvOutlayCode = O.oulOutlayCode    " & vbNewLine _
                & "                              --LEFT JOIN codPlanCodePN PPN on PV.acvOutlayYear =PPN.codCodeVer AND PV.acvPlanCodePN =PPN.plnPlanCode " & vbNewLine _
                & "                              --LEFT JOIN codOutlayCodePN OC ON PV.acvOutlayYear=OC.codCodeVer AND PV.acvOutlayCodePN=OC.oulOutlayCode " & vbNewLine _
                & "   WHERE 1=1 AND ISNULL(NULLIF(P.acpReadyFlag,0),ISNULL(P.acpPassFlag,'0')) = '1' "
        ' Completes the main part's FROM and WHERE after the kind filters appended above.
        strSqlText1 &= strSqlText2
        ' strSqlText3 is a scratch fragment; each value built in it is appended to both parts, so
        ' both apply the same roster, amount, kind and status rules.
        Dim strSqlText3 As String
        ' The roster test takes the highest crlInFlag among cashRosterList rows with code
        ' parCsCode whose department and user patterns match the line's work unit and user; an
        ' empty pattern becomes '%' and matches everything. Work unit and user come from actMain1
        ' when present, else from actMain. The line stays only when that maximum is '0'. If no
        ' roster row matches, MAX is NULL, the comparison is not true, and the line is dropped.
        If parSortFlag = True Then
            strSqlText3 = "and (select max(crlInFlag) from cashRosterList R " & vbNewLine _
                         & "             where crCode='" & Replace(parCsCode, "'", "''") & "' " & vbNewLine _
                         & "              and ISNULL(M1.acmWorkUnitNo,M.acmWorkUnitNo) LIKE ISNULL(NULLIF(R.crlDeptCode,''),'%') " & vbNewLine _
                         & "              and ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) LIKE ISNULL(NULLIF(R.crlUserName,''),'%') " & vbNewLine _
                         & "    )='0' " & vbNewLine
            strSqlText1 &= strSqlText3
            strSqlText &= strSqlText3
        End If
        ' Keeps a line only when its approved amount or its raw amount is non-zero, reading NULL
        ' as 0.
        strSqlText3 = " AND (ISNULL(PV.acvPassMoney,0)<>0 OR isnull(PV.acvMoney,0)<>0) " & vbNewLine
        strSqlText3 &= " AND ISNULL(PV.acvPrePayFlag,'0') <> '1' " & vbNewLine '增加acvPrePayFlag,如果為1的實際為已核付，但是支出憑證是除帳，故此時不應出現在零用金
        ' For kind "3", parAcmKidNum picks activity codes: "1" selects Taxi, Fee1 and Fee2, "2"
        ' Trl1, "3" Trl2 and "4" Study. Any other non-empty value must be a literal list such as
        ' 'Taxi','Study', which SqlLiteralList checks, throwing ArgumentException on other text.
        ' Empty or Nothing leaves all codes.
        If parPaymentKind = "3" Then
            If parAcmKidNum = "1" Then
                strSqlText3 &= " AND M.acmKidNum IN('Taxi','Fee1','Fee2') " & vbNewLine
            ElseIf parAcmKidNum = "2" Then
                strSqlText3 &= " AND M.acmKidNum IN('Trl1') " & vbNewLine
            ElseIf parAcmKidNum = "3" Then
                strSqlText3 &= " AND M.acmKidNum IN('Trl2') " & vbNewLine
            ElseIf parAcmKidNum = "4" Then
                strSqlText3 &= " AND M.acmKidNum IN('Study') " & vbNewLine
            ElseIf Not String.IsNullOrEmpty(parAcmKidNum) Then
                strSqlText3 &= " AND M.acmKidNum IN(" & SqlLiteralList(parAcmKidNum) & ")" & vbNewLine
            End If
        End If
        strSqlText1 &= strSqlText3
        strSqlText &= strSqlText3
        ' parStatus chooses which lines are returned relative to cash batches; every case pins
        ' PV.acmYear to parAcmYear.
        Select Case parStatus
            Case "2"
                ' Status "2" keeps lines that have no row in either C or cashDtl1.
                strSqlText3 = " And PV.acmYear= " & parAcmYear & "  And  ( C.csmNo Is Null) AND (C1.csmNo IS NULL) "
            Case "3"
                ' Status "3" keeps lines in batch parCsmNo plus unassigned lines. With parAcmYear
                ' 100, parCsmNo 15 and parJoinCash1 "0" it adds ' And PV.acmYear= 100 And (
                ' C.csmNo = 15 Or (C.csmNo Is Null AND C1.csmNo IS NULL )) '. With parCsmNo 0 only
                ' the unassigned test remains. The closing text two steps below closes both groups
                ' opened here, so any added term must keep the parentheses balanced.
                strSqlText3 = " And PV.acmYear= " & parAcmYear & " And  ( "
                If parCsmNo > 0 Then
                    If parJoinCash1 = "1" Then
                        strSqlText3 &= " C1.csmNo = " & parCsmNo & " Or"
                    Else
                        strSqlText3 &= " C.csmNo = " & parCsmNo & " Or"
                    End If
                End If
                strSqlText3 &= " (C.csmNo Is Null AND C1.csmNo IS NULL "
                strSqlText3 &= ")) " & vbNewLine
            ' Any other status, including the default "1", keeps the year's lines, narrowed to C
            ' batch parCsmNo when it is positive; C1 is not tested.
            Case Else
                strSqlText3 = "  And PV.acmYear= " & parAcmYear
                If parCsmNo > 0 Then
                    strSqlText3 &= " And C.csmNo = " & parCsmNo
                End If
        End Select
        strSqlText1 &= strSqlText3
        strSqlText &= strSqlText3
        ' The word-number filter compares the composed number. The other part's expression appends
        ' ISNULL(acpPayNo1,0) as a fourth segment, so 'B12-1-3' can match only in the main part
        ' and 'B12-1-3-0' only in the other. Quotes in the value are doubled before it is
        ' embedded.
        If parAcmWordNum <> Nothing Then
            strSqlText &= " AND IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) + '-' + Convert(varChar, ISNULL(PV.acpPayNo1,0)) ='" + Replace(parAcmWordNum, "'", "''") + "' "
            strSqlText1 &= " AND IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) ='" + Replace(parAcmWordNum, "'", "''") + "' "
        End If
        ' A caller's parWhereTxt is appended as given to both parts, so it must start with its own
        ' AND or OR.
        If Not String.IsNullOrEmpty(parWhereTxt) Then
            strSqlText1 &= parWhereTxt
            strSqlText &= parWhereTxt
        End If
        ' Default order for parJoinCash1 "1" is C1 batch number descending, which puts unassigned
        ' NULLs last, then acmWordNum. Otherwise lines already in C come first, then acmWordNum.
        strSqlText3 = " Order  By   "
        If parOrderTxt <> Nothing Then
            strSqlText3 &= parOrderTxt
        Else
            If parJoinCash1 = "1" Then
                strSqlText3 &= " C1.csmNo DESC, M.acmWordNum"
            Else
                strSqlText3 &= " ( Case When C.csmNo is Null Then '0' Else '1' End ) Desc  , M.acmWordNum "
            End If
        End If
        ' Kind "2" joins both parts with UNION, which also removes duplicate rows across them, and
        ' the single ORDER BY sorts the combined result. Other kinds return the main part alone.
        If parPaymentKind = "2" Then
            strSqlText1 &= "UNION " & vbNewLine _
                        & strSqlText & strSqlText3
        Else
            strSqlText1 &= strSqlText3
        End If
        Return strSqlText1
    End Function

#End Region

#Region "查詢現金零用金主檔資料"
    ''' <summary>
    ''' 查詢現金零用金主檔資料
    ''' </summary>
    Public Shared Function GetCashMainSql(ByVal parAcmYear As Integer, _
                                       Optional ByVal parCsmNo As Integer = 0, _
                                       Optional ByVal parDate As String = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByVal parCsmMonth As String = Nothing, _
                                       Optional ByVal parCreateUser As String = Nothing, _
                                       Optional ByVal parUnitNo As String = Nothing, _
                                       Optional ByVal parCsCode As String = Nothing, _
                                       Optional ByVal parCsmKind As String = Nothing _
                                       ) As String
        ' Builds the batch-header query over cashMain, inner-joined to its phase '0' cashOrderNo
        ' row of kind parCsmKind, so a header without such an order row is left out. Display
        ' labels come from cnPhase and cskKind, and csName and crCode are looked up by the order's
        ' csCode. BatchNo prefers the order's cnOrderBatchNo over csmBatchNo. Every filter below
        ' is ANDed after the year test.
        Dim strSqlText As String = " SELECT " & vbNewLine _
                                 & "         csmYear, M.csmNo, csmSDate, csmEDate, csmMemo, csmCnt, csmMoney " & vbNewLine _
                                 & "       , csmInFlag, csmInDate, csmInMoney, CreateDTime, CreateUser, ModifyDTime " & vbNewLine _
                                 & "       , ModifyUser   " & vbNewLine _
                                 & "       , O.cnPhase,O.cskKind,O.csmNo,O.csCode,O.cnOrderNo " & vbNewLine _
                                 & "       , (CASE WHEN O.cnPhase='0' THEN '領用' ELSE '撥還' END) AS 階段 " & vbNewLine _
                                 & "       , (CASE WHEN O.cskKind='0' THEN '零用金' WHEN O.cskKind='1' THEN '電子支付' WHEN O.cskKind ='2' THEN '支付廠商' END) AS 種類 " & vbNewLine _
                                 & "       , (SELECT csName FROM cashSort WHERE csCode=O.csCode) AS csName " & vbNewLine _
                                 & "       , (SELECT TOP 1 crCode FROM cashKindUser WHERE cskKind=O.cskKind AND csCode=O.csCode) AS crCode " & vbNewLine _
                                 & "       , MONTH(csmSDate) AS MTH " & vbNewLine _
                                 & "       -- 2014.06.04：Add " & vbNewLine _
                                 & "       , ISNULL(O.cnOrderBatchNo, csmBatchNo) AS BatchNo, csmPayDate " & vbNewLine _
                                 & "       , O.cnOrderBatchNo, csmBatchNo, csmPayDate " & vbNewLine _
                                 & "   FROM cashMain M INNER JOIN cashOrderNo O ON O.cnPhase='0' AND O.cskKind='" & Replace(parCsmKind, "'", "''") & "' AND M.csmYear=O.cnYear AND M.csmNo=O.csmNo " & vbNewLine _
                                 & "  WHERE csmYear= " & parAcmYear
        ' A positive parCsmNo pins one header; 0 or less returns all headers.
        If parCsmNo > 0 Then
            strSqlText &= " And M.csmNo=" & parCsmNo
        End If
        ' parDate selects headers whose period contains that date, csmSDate <= date <= csmEDate,
        ' comparing against the caller's text with quotes doubled.
        If parDate <> Nothing Then
            strSqlText &= " And ( csmSDate <= '" & Replace(parDate, "'", "''") & "'  And   csmEDate >= '" & Replace(parDate, "'", "''") & "' ) "
        End If

        ' CInt converts the month text, so '03' becomes 3, while non-numeric text throws
        ' InvalidCastException before any SQL is returned.
        If parCsmMonth <> Nothing Then
            strSqlText &= " AND MONTH(csmSDate)=" & CInt(parCsmMonth) & vbNewLine
        End If

        ' Matches a single creator name exactly.
        If parCreateUser <> Nothing Then
            strSqlText &= " AND CreateUser='" & Replace(parCreateUser, "'", "''") & "' " & vbNewLine
        End If

        ' Matches a single unit code exactly against csmUnitNo.
        If parUnitNo <> Nothing Then
            strSqlText &= " AND csmUnitNo='" & Replace(parUnitNo, "'", "''") & "' " & vbNewLine
        End If

        ' parCsCode must be a quoted list accepted by SqlLiteralList, for example 'A','B'.
        If parCsCode <> Nothing Then
            strSqlText &= " AND csCode IN (" & SqlLiteralList(parCsCode) & ") " & vbNewLine
        End If

        ' Caller text is appended after the built filters and must begin with AND or OR.
        If parWhereTxt <> Nothing Then
            strSqlText &= parWhereTxt & vbNewLine
        End If
        ' The default sorts csmYear ascending and only csmNo descending, because Desc applies only
        ' to the column it follows.
        strSqlText &= " Order  By   "
        If parOrderTxt <> Nothing Then
            strSqlText &= parOrderTxt
        Else
            strSqlText &= " csmYear,M.csmNo Desc  "
        End If
        Return strSqlText
    End Function
#End Region

#Region "查詢現金零用金明細撥還檔資料"
    ''' <summary>
    ''' 查詢現金零用金明細撥還檔資料
    ''' </summary>
    Public Shared Function GetCashDtl1Sql(ByVal parAcmYear As Integer, _
                                       ByVal parCsmNo As Integer, _
                                       Optional ByVal parStatus As String = "1", _
                                       Optional ByVal parPassFlag As String = "1", _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByVal strModFlag As String = Nothing, _
                                       Optional ByVal parCreateUser As String = Nothing, _
                                       Optional ByVal parIsCash As String = "1", _
                                       Optional ByVal tmpCreateUser As String = "0", _
                                       Optional ByVal parCrCode As String = Nothing, _
                                       Optional ByVal parDetailPass As Boolean = False, _
                                       Optional ByVal parAcmWordNum As String = Nothing, _
                                       Optional ByVal parSortFlag As Boolean = False, _
                                       Optional ByVal parcnPhase As String = Nothing, _
                                       Optional ByVal parcskKind As String = Nothing, _
                                       Optional ByVal parcsCode As String = Nothing, _
                                       Optional ByVal parLockCsCode As String = "1" _
                                       ) As String
        ' Builds the detail query around cashDtl1. In cash mode (parIsCash "1", strModFlag not "5"
        ' and tmpCreateUser not "1") it starts from cashMain/cashDtl as CM/C and left joins
        ' cashMain1/cashDtl1 as CM1/C1; otherwise it starts from CM1/C1 alone. The same three-part
        ' test picks the column list, the FROM clause and the csCode lock, so these always agree.
        ' C and CM exist only in cash mode, so any new fragment that names them needs that test.
        Dim strSqlText As String
        ' parSelectTxt replaces the column list chosen below. It does not replace the kind columns
        ' or the empty csmRejectCause added for statuses "2" and "3".
        If parSelectTxt <> Nothing Then
            strSqlText = parSelectTxt & vbNewLine
        Else
            ' Cash-mode columns take their keys from C, showing NULL sub numbers as 0, and read
            ' visa data from the base PV line. DISTINCT folds repeats produced by the several left
            ' joins.
            If parIsCash = "1" And strModFlag <> "5" And tmpCreateUser <> "1" Then
                strSqlText = "SELECT DISTINCT C.csmYear, C.csmNo--,C1.csmYear,C1.csmNo " & vbNewLine _
                        & "       , CM.CreateUser, C.csmYear,C.csmNo " & vbNewLine _
                        & "       , C.acmYear, C.acmNo, C.acvNo, C.acmNo1, C.acvNo1, C.acmNo2, C.acvNo2 " & vbNewLine _
                        & "       , C.acpPayYear, C.acpPayNo,  C.acvSubNo,ISNULL(C.acpPayNo1,0) AS acpPayNo1 " & vbNewLine _
                        & "       , ISNULL(C.acvSubNo1,0) AS acvSubNo1 " & vbNewLine _
                        & "       , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode " & vbNewLine _
                        & "       , ISNULL(PV.acvPassMoney, PV.acvMoney) AS acvPassMoney " & vbNewLine _
                        & "       --, IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) As acmWordNum " & vbNewLine _
                        & "       --, IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) +'-'+ Convert(varChar, ISNULL(PV1.acpPayNo1,0)) As acmWordNum " & vbNewLine _
                        & "       , IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) As acmWordNum " & vbNewLine _
                        & "       , ISNULL(IsNull(NULLIF (PV.acvMemo, ''), NullIF(P.acpMemo,'')), M.acmMemo) AS acvMemo " & vbNewLine _
                        & "       , M.acmWorkUserNo " & vbNewLine _
                        & "       --, PV.acvPlanCode+'<br>'+PN.plnPlanName AS plnPlanName, O.oulOutlayName " & vbNewLine _
                        & "       , ISNULL(PN.plnAliasNo,PV.acvPlanCode)+'-'+ISNULL(PN.plnAliasNo1,'')+'<br>'+PN.plnPlanName AS plnPlanName " & vbNewLine _
                        & "       , PV.acvOutlayCode +'<br>' +O.oulOutlayName AS oulOutlayName " & vbNewLine _
                        & "       --, Null As FK_DetailNo " & vbNewLine _
                        & "       , (Case When C1.csmNo is Null Then '0' Else '1' End ) As OrderFlag " & vbNewLine _
                        & "       , PV.acmNoPrv, PV.FK_VisaNo, PV.FK_DetailNo " & vbNewLine _
                        & "       , IsNull(PN.plnPlanCode,'') AS plnPlanCode " & vbNewLine _
                        & "       , ISNULL(ISNULL(M1.acmBgtUnitNo, M1.acmWorkUnitNo), ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS UnitNo  " & vbNewLine _
                        & "       , ISNULL(P1.acpGroupNo,P.acpGroupNo) AS acpGroupNo " & vbNewLine
                ' tmp is '0' for details with no C1 row, or whose CM1 header is passed ('1') while
                ' C1 is not returned; otherwise it is '1'. Here CM1 comes straight from the join.
                strSqlText &= "       ,(CASE WHEN C1.csmNo is Null OR (ISNULL(CM1.csmPassFlag,'0')='1' AND ISNULL(C1.csmReturnFlag,'0')='0') THEN '0' ELSE '1' END) AS tmp " & vbNewLine
            Else
                ' Non-cash columns come from C1 and its CM1 header. The amount prefers the
                ' actPayVisa1 line (approved, then raw) and falls back to the base line (approved,
                ' then raw). For example, PV1 NULL/NULL with PV approved 800 gives 800.
                strSqlText = "SELECT  C1.csmYear,C1.csmNo" & vbNewLine _
                        & "       , CM1.CreateUser, C1.csmYear,C1.csmNo " & vbNewLine _
                        & "       , C1.acmYear, C1.acmNo, C1.acvNo, C1.acmNo1, C1.acvNo1, C1.acmNo2, C1.acvNo2 " & vbNewLine _
                        & "       , C1.acpPayYear, C1.acpPayNo,  C1.acvSubNo,ISNULL(C1.acpPayNo1,0) AS acpPayNo1 " & vbNewLine _
                        & "       , ISNULL(C1.acvSubNo1,0) AS acvSubNo1 " & vbNewLine _
                        & "       , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode " & vbNewLine _
                        & "       , ISNULL(ISNULL(ISNULL(PV1.acvPassMoney, PV1.acvMoney),PV.acvPassMoney),PV.acvMoney) AS acvPassMoney  " & vbNewLine _
                        & "       , IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) As acmWordNum " & vbNewLine _
                        & "       , ISNULL(IsNull(NULLIF (PV.acvMemo, ''), NullIF(P.acpMemo,'')), M.acmMemo) AS acvMemo " & vbNewLine _
                        & "       , M.acmWorkUserNo " & vbNewLine _
                        & "       --, PV.acvPlanCode+'<br>'+PN.plnPlanName AS plnPlanName, O.oulOutlayName " & vbNewLine _
                        & "       , ISNULL(PN.plnAliasNo,PV.acvPlanCode)+'-'+ISNULL(PN.plnAliasNo1,'')+'<br>'+PN.plnPlanName AS plnPlanName " & vbNewLine _
                        & "       , PV.acvOutlayCode +'<br>' +O.oulOutlayName AS oulOutlayName " & vbNewLine _
                        & "       , (Case When C1.csmNo is Null Then '0' Else '1' End ) As OrderFlag " & vbNewLine _
                        & "       , PV.acmNoPrv, PV.FK_VisaNo, PV.FK_DetailNo " & vbNewLine _
                        & "       , IsNull(PN.plnPlanCode,'') AS plnPlanCode " & vbNewLine _
                        & "       , ISNULL(ISNULL(M1.acmBgtUnitNo, M1.acmWorkUnitNo), ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo)) AS UnitNo  " & vbNewLine _
                        & "       , ISNULL(P1.acpGroupNo,P.acpGroupNo) AS acpGroupNo " & vbNewLine
                strSqlText &= "       ,(CASE WHEN C1.csmNo is Null OR (ISNULL(CM1.csmPassFlag,'0')='1' AND ISNULL(C1.csmReturnFlag,'0')='0') THEN '0' ELSE '1' END) AS tmp " & vbNewLine
            End If
            strSqlText &= "       , M.acmWordNum AS acmWordNum1" & vbNewLine
            ' Outside strModFlag "5", when parPassFlag is not "1", a zero or NULL main pass or
            ' return flag falls back to the unit flag, so main 0 with unit '1' reports '1'. With
            ' parPassFlag "1" the main flags are shown as stored. strModFlag "5" reports the unit
            ' flags under the main names. csmRejectCause is added here only for statuses other
            ' than "2" and "3".
            If strModFlag <> "5" And parPassFlag <> "1" Then
                strSqlText &= "              , ISNULL(ISNULL(NULLIF(C1.csmPassFlag,0),C1.csmUnitPassFlag),0) AS csmPassFlag,ISNULL(ISNULL(NULLIF(C1.csmReturnFlag,0),C1.csmUnitReturnFlag),0) AS csmReturnFlag " & vbNewLine
                If parStatus <> "2" AndAlso parStatus <> "3" Then
                    strSqlText &= "              ,ISNULL(NULLIF(C1.csmRejectCause,''),C1.csmUnitRejectCause) AS csmRejectCause " & vbNewLine
                End If
            ElseIf strModFlag <> "5" Then
                strSqlText &= "              , ISNULL(C1.csmPassFlag,0) AS csmPassFlag,ISNULL(C1.csmReturnFlag,0) AS csmReturnFlag " & vbNewLine
                If parStatus <> "2" AndAlso parStatus <> "3" Then
                    strSqlText &= "              ,csmRejectCause " & vbNewLine
                End If
            Else
                strSqlText &= "              , ISNULL(C1.csmUnitPassFlag,0) AS csmPassFlag,ISNULL(C1.csmUnitReturnFlag,0) AS csmReturnFlag " & vbNewLine
                If parStatus <> "2" AndAlso parStatus <> "3" Then
                    strSqlText &= "              ,C1.csmUnitRejectCause AS csmRejectCause" & vbNewLine
                End If
            End If

        End If
        ' Statuses "2" and "3" always get an empty csmRejectCause, even with parSelectTxt, so the
        ' column exists in every variant.
        If parStatus = "2" OrElse parStatus = "3" Then
            strSqlText &= "              ,'' AS csmRejectCause " & vbNewLine
        End If

        ' Kind "3" adds the same per-person columns as the first detail query, keyed on the base
        ' PV line. Trl1 lines again split acpPayName at its first two '_'.
        If parcskKind = "3" Then
            strSqlText &= " ,M.acmKidNum " & vbNewLine _
                        & " ,(CASE M.acmKidNum WHEN 'Taxi' THEN '計程車'  " & vbNewLine _
                        & "                    WHEN 'Study' THEN '學分' " & vbNewLine _
                        & "                    WHEN 'Fee1' THEN '直接核銷' " & vbNewLine _
                        & "                    WHEN 'Fee2' THEN '直接核銷' " & vbNewLine _
                        & "                    WHEN 'Trl1' THEN '國內差旅' " & vbNewLine _
                        & "                    WHEN 'Trl2' THEN '國外差旅' " & vbNewLine _
                        & "                    ELSE '' END) AS KidName " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 empDepName FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 empDepName FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 empDepName FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> '' THEN LEFT(P.acpPayName, Charindex('_', P.acpPayName) - 1) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlDepName FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS empDepName " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 sPersonalNo FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 sPersonalNo FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 sPersonalNo FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN LEFT(Replace(P.acpPayName,LEFT(P.acpPayName, Charindex('_', P.acpPayName)), ''), Charindex('_', Replace(P.acpPayName,LEFT(P.acpPayName, Charindex('_', P.acpPayName)),'')) - 1) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpCode FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS empNum " & vbNewLine _
                        & " ,(CASE WHEN M.acmKidNum='Taxi' THEN (SELECT TOP 1 empName FROM actTaxi WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Study' THEN (SELECT TOP 1 empName FROM actStudy WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo) " & vbNewLine _
                        & "        WHEN M.acmKidNum='Fee1' OR M.acmKidNum='Fee2' THEN (SELECT TOP 1 empName FROM actFee WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        WHEN M.acmKidNum='Trl1' And isnull(P.acpPayName,'') <> ''  THEN SUBSTRING(P.acpPayName,(Charindex('_', Replace(P.acpPayName, LEFT(P.acpPayName, Charindex('_', P.acpPayName)),'')) + Charindex('_', P.acpPayName))+1,10) " & vbNewLine _
                        & "        --WHEN M.acmKidNum='Trl1' THEN (SELECT TOP 1 acpTrlEmpName FROM actPayTrl WHERE acmYear=PV.acmYear AND acmNo=PV.acmNo AND acpPayYear=PV.acpPayYear AND acpPayNo=PV.acpPayNo)  " & vbNewLine _
                        & "        ELSE '' END) AS payName " & vbNewLine
        Else
            strSqlText &= ",M.acmKidNum ,'' AS KidName,'' AS empDepName,'' AS empNum,'' AS payName " & vbNewLine
        End If

        ' Cash-mode FROM takes every cashDtl row of a header and attaches its C1 counterpart,
        ' matched on all keys and ISNULL(acpPayNo1,0) but not acvSubNo1. It also attaches the base
        ' pay/visa pair and the actPayVisa1 pair. Each pair is parenthesised so the inner join
        ' between pay and visa is formed before the outer left join, which keeps C rows that have
        ' no visa line at this stage.
        If parIsCash = "1" And strModFlag <> "5" And tmpCreateUser <> "1" Then
            strSqlText &= "FROM cashMain CM INNER JOIN cashDtl C ON CM.csmYear=C.csmYear AND CM.csmNo=C.csmNo " & vbNewLine _
                        & "                  LEFT JOIN (cashMain1 CM1 INNER JOIN cashDtl1 C1 ON CM1.csmYear=C1.csmYear AND CM1.csmNo=C1.csmNo) " & vbNewLine _
                        & "                        ON  " & vbNewLine _
                        & "                           C.acmYear=C1.acmYear AND C.acmNo=C1.acmNo AND C.acvNo=C1.acvNo AND C.acmNo1=C1.acmNo1 " & vbNewLine _
                        & "                       AND C.acvNo1=C1.acvNo1 AND C.acmNo2=C1.acmNo2 AND C.acvNo2=C1.acvNo2 " & vbNewLine _
                        & "                       AND C.acpPayYear=C1.acpPayYear AND C.acpPayNo=C1.acpPayNo AND C.acvSubNo=C1.acvSubNo " & vbNewLine _
                        & "                       AND ISNULL(C.acpPayNo1,0)=ISNULL(C1.acpPayNo1,0) " & vbNewLine _
                        & "                  LEFT JOIN ( actPay P  Join  actPayVisa PV  ON P.acmYear = PV.acmYear AND  P.acmNo = ISNULL(PV.acmNoPrv,PV.acmNo) " & vbNewLine _
                        & "                                                                AND P.acpPayYear = PV.acpPayYear AND  P.acpPayNo = PV.acpPayNo " & vbNewLine _
                        & "						   ) " & vbNewLine _
                        & "						   On PV.acmYear=C.acmYear And PV.acmNo=C.acmNo  And PV.acvNo= C.acvNo " & vbNewLine _
                        & "                                                    And PV.acmNo1=C.acmNo1   And PV.acvNo1= C.acvNo1 " & vbNewLine _
                        & "                                                    And PV.acmNo2=C.acmNo2 And PV.acvNo2= C.acvNo2 " & vbNewLine _
                        & "                                                    And PV.acpPayYear=C.acpPayYear  And PV.acpPayNo=C.acpPayNo And PV.acvSubNo=C.acvSubNo " & vbNewLine _
                        & "                  LEFT JOIN ( actPay1 P1  Join  actPayVisa1 PV1  ON P1.acmYear = PV1.acmYear AND  P1.acmNo = ISNULL(PV1.acmNoPrv,PV1.acmNo) " & vbNewLine _
                        & "                                                                AND P1.acpPayYear = PV1.acpPayYear AND  P1.acpPayNo = PV1.acpPayNo " & vbNewLine _
                        & "                                                                AND  P1.acpPayNo1 = PV1.acpPayNo1 " & vbNewLine _
                        & "						   ) " & vbNewLine _
                        & "                         ON PV1.acmYear=C.acmYear And PV1.acmNo=C.acmNo  And PV1.acvNo= C.acvNo " & vbNewLine _
                        & "                                                    And PV1.acmNo1=C.acmNo1 And PV1.acvNo1= C.acvNo1 " & vbNewLine _
                        & "                                                    And PV1.acmNo2=C.acmNo2 And PV1.acvNo2= C.acvNo2 " & vbNewLine _
                        & "                                                    And PV1.acpPayYear=C.acpPayYear " & vbNewLine _
                        & "                                                    And PV1.acpPayNo=C.acpPayNo " & vbNewLine _
                        & "                                                    And PV1.acvSubNo=C.acvSubNo " & vbNewLine _
                        & "                                                    AND ISNULL(PV1.acpPayNo1,0)=ISNULL(C.acpPayNo1,0) " & vbNewLine _
                        & "                                                    AND ISNULL(PV1.acvSubNo1,0)=ISNULL(C.acvSubNo1,0) " & vbNewLine _
                        & "                  LEFT JOIN codPlanCode PN ON PV.acvOutlayYear = PN.codCodeVer AND PV.acvPlanCode LIKE PN.plnPlanCode + '%' AND PN.plnLevel=4 --AND  PV.acvPlanCode = PN.plnPlanCode " & vbNewLine _
                        & "				    LEFT JOIN codOutlayCode O ON PV.acvOutlayYear = O.codCodeVer AND  PV.acvOutlayCode = O.oulOutlayCode " & vbNewLine _
                        & "                  LEFT JOIN actMain M ON PV.acmYear = M.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo " & vbNewLine _
                        & "                  LEFT JOIN actMain1 M1 ON PV.acmYear = M1.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M1.acmNo AND PV.acmNo1=M1.acmNo1 " & vbNewLine _
                        & "WHERE 1=1 " & vbNewLine
        Else
            ' Non-cash FROM uses the same joins keyed on C1 instead of C. CM1 and C1 are
            ' inner-joined, so only details that have a header appear.
            strSqlText &= "FROM " & vbNewLine _
                       & "                 (cashMain1 CM1 INNER JOIN cashDtl1 C1 ON CM1.csmYear=C1.csmYear AND CM1.csmNo=C1.csmNo) " & vbNewLine _
                       & "                 LEFT JOIN ( actPay P  Join  actPayVisa PV  ON P.acmYear = PV.acmYear AND  P.acmNo = ISNULL(PV.acmNoPrv,PV.acmNo) " & vbNewLine _
                       & "                                                                AND P.acpPayYear = PV.acpPayYear AND  P.acpPayNo = PV.acpPayNo " & vbNewLine _
                       & "						   ) " & vbNewLine _
                       & "						   On PV.acmYear=C1.acmYear And PV.acmNo=C1.acmNo  And PV.acvNo= C1.acvNo " & vbNewLine _
                       & "                                                    And PV.acmNo1=C1.acmNo1   And PV.acvNo1= C1.acvNo1 " & vbNewLine _
                       & "                                                    And PV.acmNo2=C1.acmNo2 And PV.acvNo2= C1.acvNo2 " & vbNewLine _
                       & "                                                    And PV.acpPayYear=C1.acpPayYear  And PV.acpPayNo=C1.acpPayNo And PV.acvSubNo=C1.acvSubNo " & vbNewLine _
                       & "                  LEFT JOIN ( actPay1 P1  Join  actPayVisa1 PV1  ON P1.acmYear = PV1.acmYear AND  P1.acmNo = ISNULL(PV1.acmNoPrv,PV1.acmNo) " & vbNewLine _
                       & "                                                                AND P1.acpPayYear = PV1.acpPayYear AND  P1.acpPayNo = PV1.acpPayNo " & vbNewLine _
                       & "                                                                AND  P1.acpPayNo1 = PV1.acpPayNo1 " & vbNewLine _
                       & "						   ) " & vbNewLine _
                       & "                         ON PV1.acmYear=C1.acmYear And PV1.acmNo=C1.acmNo  And PV1.acvNo= C1.acvNo " & vbNewLine _
                       & "                                                    And PV1.acmNo1=C1.acmNo1 And PV1.acvNo1= C1.acvNo1 " & vbNewLine _
                       & "                                                    And PV1.acmNo2=C1.acmNo2 And PV1.acvNo2= C1.acvNo2 " & vbNewLine _
                       & "                                                    And PV1.acpPayYear=C1.acpPayYear " & vbNewLine _
                       & "                                                    And PV1.acpPayNo=C1.acpPayNo " & vbNewLine _
                       & "                                                    And PV1.acvSubNo=C1.acvSubNo " & vbNewLine _
                       & "                                                    AND ISNULL(PV1.acpPayNo1,0)=ISNULL(C1.acpPayNo1,0) " & vbNewLine _
                       & "                                                    AND ISNULL(PV1.acvSubNo1,0)=ISNULL(C1.acvSubNo1,0) " & vbNewLine _
                       & "                 LEFT JOIN codPlanCode PN ON PV.acvOutlayYear = PN.codCodeVer AND PV.acvPlanCode LIKE PN.plnPlanCode + '%' AND PN.plnLevel=4 --AND  PV.acvPlanCode = PN.plnPlanCode " & vbNewLine _
                       & "				   LEFT JOIN codOutlayCode O ON PV.acvOutlayYear = O.codCodeVer AND  PV.acvOutlayCode = O.oulOutlayCode " & vbNewLine _
                       & "                 LEFT JOIN actMain M ON PV.acmYear = M.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo " & vbNewLine _
                       & "                 LEFT JOIN actMain1 M1 ON PV.acmYear = M1.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = M1.acmNo AND PV.acmNo1=M1.acmNo1 " & vbNewLine _
                       & "WHERE 1=1 " & vbNewLine
        End If
        ' Same roster test as the first detail query, using parCrCode: a line stays only when the
        ' highest matching crlInFlag is '0', and a line matching no roster row is dropped.
        If parSortFlag = True Then
            strSqlText &= "and (select max(crlInFlag) from cashRosterList R " & vbNewLine _
                            & "             where crCode='" & Replace(parCrCode, "'", "''") & "' " & vbNewLine _
                            & "              and ISNULL(M1.acmWorkUnitNo,M.acmWorkUnitNo) LIKE ISNULL(NULLIF(R.crlDeptCode,''),'%') " & vbNewLine _
                            & "              and ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) LIKE ISNULL(NULLIF(R.crlUserName,''),'%') " & vbNewLine _
                            & "    )='0' " & vbNewLine
        End If

        ' Cash-mode lock: the cashOrderNo row for C's header with phase parcnPhase and kind
        ' parcskKind must carry csCode parcsCode. A header with no such row gives NULL and is
        ' excluded.
        If parIsCash = "1" And strModFlag <> "5" And tmpCreateUser <> "1" Then
            If parLockCsCode = "1" Then
                strSqlText &= " AND (SELECT csCode FROM cashOrderNo WHERE cnPhase='" & Replace(parcnPhase, "'", "''") & "' AND cskKind='" & Replace(parcskKind, "'", "''") & "' AND cnYear=C.csmYear AND csmNo=C.csmNo)='" & Replace(parcsCode, "'", "''") & "' " & vbNewLine
            End If
        End If
        ' Drops details whose base visa amount is zero or NULL. This also drops rows that found no
        ' PV line, so the left join to the visa pair becomes a required match.
        strSqlText &= " AND ISNULL(ISNULL(PV.acvPassMoney, PV.acvMoney),0) <> 0 " & vbNewLine

        ' parStatus picks which details are returned.
        Select Case parStatus
            Case "2"
                ' Status "2" keeps details of year parAcmYear that have no C1 row, or that pass
                ' the subquery test on the next lines.
                strSqlText &= " And C.csmYear= " & parAcmYear & "  And  ( C1.csmNo Is Null "
                ' The subquery takes one cashDtl1 row with the same full key, ordered by csmYear
                ' ascending and then csmNo descending. It yields 0 when that row's cashMain1
                ' header has csmPassFlag '1' and the row's csmReturnFlag is '0' or NULL, and
                ' comparing to 0 keeps such details. When no row is found the subquery is NULL and
                ' the test fails.
                strSqlText &= "OR (SELECT TOP 1 CASE WHEN ISNULL(m1.csmPassFlag,'0')='1' and ISNULL(d1.csmReturnFlag,'0')='0' THEN 0 ELSE 1 END " & vbNewLine _
                            & " FROM cashMain1 m1 inner join cashDtl1 d1 on m1.csmYear=d1.csmYear and m1.csmNo=d1.csmNo " & vbNewLine _
                            & " WHERE d1.acmYear=C1.acmYear and d1.acmNo=C1.acmNo and d1.acvNo=C1.acvNo and d1.acmNo1=C1.acmNo1 " & vbNewLine _
                            & "   and d1.acvNo1=C1.acvNo1 and d1.acmNo2=C1.acmNo2 and d1.acvNo2=C1.acvNo2 " & vbNewLine _
                            & "   and d1.acpPayYear=C1.acpPayYear and d1.acpPayNo=C1.acpPayNo " & vbNewLine _
                            & "   and d1.acvSubNo=C1.acvSubNo and d1.acpPayNo1=C1.acpPayNo1 " & vbNewLine _
                            & "   and d1.acvSubNo1=C1.acvSubNo1 order by d1.csmYear,d1.csmNo desc)=0 " & vbNewLine
                strSqlText &= ")"
            Case "3"
                ' Status "3" opens two parentheses: C1 rows of year parAcmYear, narrowed to batch
                ' parCsmNo when it is positive, then, unless parDetailPass is True, a further
                ' alternative. Each branch below closes the outer group itself.
                strSqlText &= " And ( ( C1.csmYear= " & parAcmYear
                If parCsmNo > 0 Then
                    strSqlText &= " And   C1.csmNo = " & parCsmNo
                End If
                strSqlText &= " ) "
                If parDetailPass = False Then
                    If parIsCash = "1" Then
                        ' With parIsCash "1", the details kept also include those of year
                        ' parAcmYear with no C1 row, and those accepted by the same
                        ' passed-and-not-returned subquery used for status "2".
                        strSqlText &= "  Or  ( C.csmYear=" & parAcmYear & " And C1.csmNo Is Null) "
                        strSqlText &= "OR (SELECT TOP 1 CASE WHEN ISNULL(m1.csmPassFlag,'0')='1' and ISNULL(d1.csmReturnFlag,'0')='0' THEN 0 ELSE 1 END " & vbNewLine _
                                    & " FROM cashMain1 m1 inner join cashDtl1 d1 on m1.csmYear=d1.csmYear and m1.csmNo=d1.csmNo " & vbNewLine _
                                    & " WHERE d1.acmYear=C1.acmYear and d1.acmNo=C1.acmNo and d1.acvNo=C1.acvNo and d1.acmNo1=C1.acmNo1 " & vbNewLine _
                                    & "   and d1.acvNo1=C1.acvNo1 and d1.acmNo2=C1.acmNo2 and d1.acvNo2=C1.acvNo2 " & vbNewLine _
                                    & "   and d1.acpPayYear=C1.acpPayYear and d1.acpPayNo=C1.acpPayNo " & vbNewLine _
                                    & "   and d1.acvSubNo=C1.acvSubNo and d1.acpPayNo1=C1.acpPayNo1 " & vbNewLine _
                                    & "   and d1.acvSubNo1=C1.acvSubNo1 order by d1.csmYear,d1.csmNo desc)=0 ) " & vbNewLine
                    ElseIf tmpCreateUser = "1" Then
                        strSqlText &= "  Or  ( C1.csmYear=" & parAcmYear & " And C1.csmNo Is Null)  ) "
                    Else
                        strSqlText &= "  Or  ( C.csmYear=" & parAcmYear & " And C.csmNo Is Null)  ) "
                    End If
                Else
                    strSqlText &= " ) "
                End If
            Case Else
                ' Any other status, including the default "1", keeps C1 rows of year parAcmYear,
                ' narrowed to batch parCsmNo when it is positive.
                strSqlText &= "  And C1.csmYear= " & parAcmYear
                If parCsmNo > 0 Then
                    strSqlText &= " And C1.csmNo = " & parCsmNo
                End If
        End Select
        ' Word-number filter on the three-part composed number, such as 'B12-1-3', with quotes
        ' doubled.
        If parAcmWordNum <> Nothing Then
            strSqlText &= " AND IsNull(IsNull(NullIF(M.acmTopWordNum,''), NullIF(M.acmSourWordNum,'')),M.acmWordNum) + '-' + CONVERT(VARCHAR,PV.acmNo1) +'-'+ Convert(varChar, PV.acpPayNo) ='" + Replace(parAcmWordNum, "'", "''") + "'"
        End If

        strSqlText &= " Order  By   "
        If parOrderTxt <> Nothing Then
            strSqlText &= parOrderTxt
        Else
            ' Default order puts rows with tmp '1' first, then rows that have a C1 row, then sorts
            ' by acmWordNum and plan code.
            strSqlText &= "(CASE WHEN C1.csmNo is Null OR (ISNULL(CM1.csmPassFlag,'0')='1' AND ISNULL(C1.csmReturnFlag,'0')='0') THEN '0' ELSE '1' END) DESC " & vbNewLine
            strSqlText &= " ,( Case When C1.csmNo is Null Then '0' Else '1' End ) Desc , M.acmWordNum, PV.acvPlanCode  "
        End If
        Return strSqlText
    End Function
#End Region

#Region "查詢現金零用金主檔撥還檔資料"
    ''' <summary>
    ''' 查詢現金零用金主檔撥還檔資料
    ''' </summary>
    Public Shared Function GetCashMain1Sql(ByVal parAcmYear As Integer, _
                                           Optional ByVal parCsmKind As String = "0", _
                                           Optional ByVal parCsmNo As Integer = 0, _
                                           Optional ByVal parSDate As String = Nothing, _
                                           Optional ByVal parEDate As String = Nothing, _
                                           Optional ByVal parCsmMemo As String = Nothing, _
                                           Optional ByVal parSelectTxt As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing, _
                                           Optional ByVal parCsmUnitNo As String = Nothing, _
                                           Optional ByVal parCsmMonth As String = Nothing, _
                                           Optional ByVal parCreateUser As String = Nothing, _
                                           Optional ByVal parCsCode As String = Nothing _
                                           ) As String
        ' Builds the cashMain1 header query. It left joins the phase '1' cashOrderNo row of kind
        ' parCsmKind, so headers without one remain, with NULL order columns. Counts, money and
        ' pass flags read NULL as 0 or '0', and CICount counts linked cashIn rows. UnitPassFlag is
        ' '1' when cashSortUser has phase '1' entries for the order's csCode and kind.
        ' csmRejectCause is taken from one cashDtl1 row of the header, via TOP 1 without ORDER BY.
        Dim strSqlText As String = "SELECT  Distinct " & vbNewLine _
                                  & "                  C1.csmYear, C1.csmNo, C1.csmSDate, C1.csmEDate, C1.csmMemo, ISNULL(C1.csmCnt,0) AS csmCnt, ISNULL(C1.csmMoney,0) AS csmMoney " & vbNewLine _
                                  & "              , C1.csmInFlag, C1.csmInDate, C1.csmInMoney, C1.CreateDTime, C1.CreateUser, C1.ModifyDTime " & vbNewLine _
                                  & "              , C1.ModifyUser " & vbNewLine _
                                  & "              , ISNULL(C1.csmPassFlag,'0') AS csmPassFlag, C1.csmPassDate, C1.csmPassDTime, C1.csmPassUser, C1.csmBatchNo " & vbNewLine _
                                  & "              , ISNULL(O.cnOrderBatchNo, C1.csmBatchNo) AS BatchNo  -- 2014.06.10：Edit：種類各自獨立批號 " & vbNewLine _
                                  & "              , (Select Count(*) From CashIn CI Where CI.csmYear=C1.csmYear And CI.csmNo=C1.csmNo ) As CICount " & vbNewLine _
                                  & "              , ISNULL(C1.csmUnitPassFlag,'0') AS csmUnitPassFlag, C1.csmUnitPassDate, C1.csmUnitPassDTime, C1.csmUnitPassUser " & vbNewLine _
                                  & "              , (CASE WHEN (SELECT COUNT(*) FROM cashSortUser WHERE csCode=O.csCode AND cskKind=O.cskKind AND cnPhase='1')>0 THEN '1' ELSE '0' END) AS UnitPassFlag  " & vbNewLine _
                                  & "              , O.cnPhase,O.cskKind,O.csmNo,O.csCode,O.cnOrderNo,O.cnOrderBatchNo " & vbNewLine _
                                  & "		       , (CASE WHEN O.cnPhase='0' THEN '領用' ELSE '撥還' END) AS 階段 " & vbNewLine _
                                  & "		       , (CASE WHEN O.cskKind='0' THEN '零用金' WHEN O.cskKind='1' THEN '電子支付' WHEN O.cskKind ='2' THEN '支付廠商' END) AS 種類 " & vbNewLine _
                                  & "		       , (SELECT csName FROM cashSort WHERE csCode=O.csCode) AS csName " & vbNewLine _
                                  & "              , (SELECT TOP 1 crCode FROM cashKindUser WHERE cskKind=O.cskKind AND csCode=O.csCode ) AS crCode " & vbNewLine _
                                  & "              , (SELECT TOP 1 csmRejectCause FROM cashDtl1 WHERE csmYear=C1.csmYear AND csmNo=C1.csmNo) AS csmRejectCause " & vbNewLine _
                                  & "              , MONTH(csmSDate) AS MTH " & vbNewLine
        ' csmPayNameKind defaults to '1' when the header has no cashPayName1 row.
        strSqlText &= "             ,ISNULL((SELECT csmPayNameKind FROM cashPayName1 WHERE csmYear= C1.csmYear AND csmNo=C1.csmNo),'1') AS csmPayNameKind " & vbNewLine
        strSqlText &= "From   cashMain1 C1 " &
                      " LEFT JOIN cashOrderNo O ON O.cnPhase='1' AND O.cskKind='" & Replace(parCsmKind, "'", "''") & "' AND C1.csmNo=O.csmNo AND C1.csmYear=O.cnYear " & vbNewLine
        ' When caller WHERE text contains 'M.' or 'PV.', the header's cashDtl1 rows and their
        ' actMain (as M) are joined so such references can resolve. One header then yields a row
        ' per detail, which the DISTINCT above folds back. Because of IndexOf > 0, a match at the
        ' very first character does not count.
        If parWhereTxt <> Nothing AndAlso (parWhereTxt.IndexOf("M.") > 0 OrElse parWhereTxt.IndexOf("PV.") > 0) Then
            strSqlText &= " Join  cashDtl1 CD1 On CD1.csmYear=C1.csmYear and CD1.csmNo=C1.csmNo " & vbNewLine
            strSqlText &= " Left Join  actMain M On CD1.acmYear=M.acmYear And CD1.acmNo=M.acmNo " & vbNewLine
        End If
        ' Year and csmKind are always required; csmKind uses the same parCsmKind as the order
        ' join.
        strSqlText &= "   Where C1.csmYear= " & parAcmYear & " And csmKind ='" & Replace(parCsmKind, "'", "''") & "'" & vbNewLine

        If parCsmNo > 0 Then
            strSqlText &= " And C1.csmNo=" & parCsmNo & vbNewLine
        End If
        If parCsmUnitNo <> Nothing Then
            strSqlText &= " AND csmUnitNo='" & Replace(parCsmUnitNo, "'", "''") & "'" & vbNewLine
        End If
        ' CInt converts the month text and throws InvalidCastException on non-numeric text.
        If parCsmMonth <> Nothing Then
            strSqlText &= " AND MONTH(csmSDate)= " & CInt(parCsmMonth) & vbNewLine
        End If
        ' Unlike the cashMain query, creators come as a quoted list checked by SqlLiteralList, for
        ' example 'u1','u2'.
        If parCreateUser <> Nothing Then
            strSqlText &= " AND C1.CreateUser IN (" & SqlLiteralList(parCreateUser) & ")" & vbNewLine
        End If

        ' The date bounds keep headers whose whole period lies inside the range, csmSDate >= start
        ' and csmEDate <= end; either bound can be given alone.
        If parSDate <> Nothing Then
            strSqlText &= " And ( C1.csmSDate >= '" & Replace(parSDate, "'", "''") & "' )"
        End If
        If parEDate <> Nothing Then
            strSqlText &= " And ( C1.csmEDate <= '" & Replace(parEDate, "'", "''") & "' ) "
        End If
        ' The memo filter is a contains match. Only quotes are doubled, so % and _ in the text
        ' still act as LIKE wildcards.
        If parCsmMemo <> Nothing Then
            strSqlText &= " And (C1.csmMemo Like '%" & Replace(parCsmMemo, "'", "''") & "%')"
        End If

        ' ISNULL turns a header with no csCode into '', so a list containing '' selects such
        ' headers too.
        If parCsCode <> Nothing Then
            strSqlText &= " AND ISNULL(csCode,'') IN (" & SqlLiteralList(parCsCode) & ") "
        End If

        If parWhereTxt <> Nothing Then
            strSqlText &= parWhereTxt
        End If
        ' The default sorts csmYear ascending and csmNo descending.
        strSqlText &= " Order  By   "
        If parOrderTxt <> Nothing Then
            strSqlText &= parOrderTxt
        Else
            strSqlText &= " C1.csmYear, C1.csmNo Desc  "
        End If
        Return strSqlText
    End Function
#End Region

    '零用金查詢現金收入檔資料
    Public Shared Function GetCashInSql(ByVal parCinYear As Integer, _
                                        Optional ByVal parCinNo As Integer = 0, _
                                        Optional ByVal parCinDate As String = Nothing, _
                                        Optional ByVal parCsmYear As Integer = 0, _
                                        Optional ByVal parCsmNo As Integer = 0, _
                                        Optional ByVal parStatus As String = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing, _
                                        Optional ByVal parCreateUser As String = Nothing, _
                                        Optional ByVal parSortMonth As String = Nothing, _
                                        Optional ByVal parCsCode As String = Nothing _
                                        ) As String
        ' Builds the cashIn query. A FULL JOIN with cashMain1 returns cashIn rows with or without
        ' a header, as well as headers with no cashIn row, so either side's columns can be NULL.
        ' csCode and csName come from the cashIn row's phase '2' order when present, else from the
        ' header's phase '1' order.
        Dim strSqlText As String
        strSqlText = "Select " & vbNewLine _
                   & "        CM1.csmYear, CM1.csmNo, CM1.csmSDate, CM1.csmEDate " & vbNewLine _
                   & "      , IsNull(CM1.csmMemo, CI.cinMemo) As csmMemo,  CM1.csmCnt, CM1.csmMoney " & vbNewLine _
                   & "      , CI.cinYear, CI.cinNo, CI.cinDate, CI.cinMoney " & vbNewLine _
                   & "      , CI.cinMemo, CI.ModifyDTime, CI.ModifyUser " & vbNewLine _
                   & "      , csmKind " & vbNewLine _
                   & "      , O.csCode AS csCode_1,O.cnOrderNo " & vbNewLine _
                   & "      , (SELECT csName FROM cashSort WHERE csCode=O.csCode) AS csName_1 " & vbNewLine _
                   & "      --, (SELECT TOP 1 crCode FROM cashKindUser WHERE cskKind=O.cskKind AND csCode=O.csCode) AS crCode " & vbNewLine _
                   & "      , ISNULL(O.csCode,(SELECT csCode FROM cashOrderNo WHERE cnPhase='1' AND cskKind='0' AND csmNo=CM1.csmNo AND cnYear=CM1.csmYear)) AS csCode " & vbNewLine _
                   & "      , (SELECT cnOrderBatchNo FROM cashOrderNo WHERE cnPhase='1' AND cskKind='0' AND csmNo=CM1.csmNo AND cnYear=CM1.csmYear) AS cnOrderBatchNo " & vbNewLine _
                   & "      , ISNULL((SELECT csName FROM cashSort WHERE csCode=O.csCode) " & vbNewLine _
                   & "      , (SELECT csName FROM cashSort S INNER JOIN cashOrderNo O1 ON cnPhase='1' AND cnYear=CM1.csmYear AND cskKind='0' AND csmNo=CM1.csmNo AND S.csCode=O1.csCode)) AS csName " & vbNewLine _
                   & "      , CM1.csmBatchNo " & vbNewLine _
                   & "      , MONTH(cinDate) AS MTH " & vbNewLine _
                   & "      , O2.cnOrderBatchNo, ISNULL(O2.cnOrderBatchNo, CM1.csmBatchNo) AS BatchNo  -- 2014.06.12：Edit：種類各自獨立批號(零用金、電子支付、合併作業) " & vbNewLine _
                   & "From  cashIn CI " & vbNewLine _
                   & "             FULL  JOIN  cashMain1 CM1 ON CI.csmYear = CM1.csmYear AND CI.csmNo = CM1.csmNo " & vbNewLine _
                   & "             LEFT JOIN cashOrderNo O ON O.cnPhase='2' AND O.cskKind='0' AND O.csmNo=CI.cinNo AND O.cnYear=CI.cinYear " & vbNewLine _
                   & "             LEFT JOIN dbo.cashOrderNo O2 ON O2.cnPhase='1' AND O2.cskKind='0' AND O2.cnYear=CM1.csmYear AND O2.csmNo=CM1.csmNo  -- 2014.06.12：Add " & vbNewLine
        strSqlText &= " Where 1=1  "
        ' Keeps kind '0' headers. Rows with no header have NULL csmKind, which ISNULL reads as
        ' '0', so unlinked cashIn rows pass.
        strSqlText &= " AND ISNULL(csmKind,'0') = '0' "
        ' The csCode list is tested against the same fallback expression used for the csCode
        ' column.
        If parCsCode <> Nothing Then
            strSqlText &= " AND ISNULL(O.csCode,(SELECT csCode FROM cashOrderNo WHERE cnPhase='1' AND cskKind='0' AND csmNo=CM1.csmNo AND cnYear=CM1.csmYear)) IN (" & SqlLiteralList(parCsCode) & ") " & vbNewLine
        End If
        ' A creator matches either the cashIn row or the header.
        If parCreateUser <> Nothing Then
            strSqlText &= " AND (CI.CreateUser='" & Replace(parCreateUser, "'", "''") & "' OR CM1.CreateUser='" & Replace(parCreateUser, "'", "''") & "') "
        End If
        Select Case parStatus
            Case "1"
                ' Status "1" keeps rows with no cashIn record, which are headers alone.
                strSqlText &= " And cinNo Is Null " & vbNewLine
            Case "2"
                ' Status "2" keeps cashIn rows of year parCinYear.
                strSqlText &= " And (Not cinNo Is Null AND cinYear=" & parCinYear & ")" & vbNewLine
            Case Else
        End Select
        '應收資料與應收資料金額不得加入歷史資料
        '2010-10-05因應收資料才會有資料，故不加此限制
        strSqlText &= " AND (ISNULL(CI.CsmNo,0)=0 OR ISNULL(CM1.csmPassFlag,'0') ='1') " & vbNewLine
        If parCinDate <> Nothing Then
            strSqlText &= " And cinDate='" & Replace(parCinDate, "'", "''") & "'"
        End If
        ' A positive parCinNo pins one cashIn record.
        If parCinNo > 0 Then
            strSqlText &= " And cinNo=" & parCinNo & vbNewLine
        End If
        ' parCsmYear narrows headers here only under status "1"; the default path applies it
        ' further below.
        If parStatus = "1" Then
            If parCsmYear > 0 Then
                strSqlText &= " And CM1.csmYear =" & parCsmYear & vbNewLine
            End If
        End If

        ' A positive parCsmNo narrows the result to one header, whatever the status.
        If parCsmNo > 0 Then
            strSqlText &= " And CM1.csmNo=" & parCsmNo & vbNewLine
        End If
        If parWhereTxt <> Nothing Then
            strSqlText &= parWhereTxt & vbNewLine
        End If
        ' Month filter on cinDate within parCinYear. Unless status is "2", header-only rows with
        ' no cashIn are kept as well. CInt throws on non-numeric month text.
        If parSortMonth <> Nothing Then
            strSqlText &= " AND ((cinYear=" & parCinYear & " AND MONTH(cinDate)=" & CInt(parSortMonth) & ")" & vbNewLine
            If parStatus <> "2" Then
                strSqlText &= " OR cinNo Is Null "
            End If
            strSqlText &= ") "
        End If
        ' Applies to any status other than "1" and "2", Nothing included, since Nothing = "1" is
        ' False in VB. Both years are pinned while still allowing the NULL side of the FULL JOIN.
        ' With the default parCsmYear 0, only rows with no header or with a year-0 header remain.
        If Not parStatus = "1" And Not parStatus = "2" Then
            strSqlText &= " AND (CM1.csmYear=" & parCsmYear & " or CM1.csmYear IS NULL) " & vbNewLine
            strSqlText &= " AND (cinYear=" & parCinYear & " OR cinYear IS NULL) " & vbNewLine
        End If
        ' The default order is newest cinDate first; header-only rows have NULL cinDate and come
        ' last.
        strSqlText &= " Order By "
        If parOrderTxt <> Nothing Then
            strSqlText &= parOrderTxt
        Else
            strSqlText &= " cinDate Desc "
        End If
        Return strSqlText
    End Function

    '零用金查詢出納編號、金額
    Public Shared Function GetShowCashSql(ByVal parAcmYear As Integer, _
                                         Optional ByVal parCreateUser As String = Nothing, _
                                         Optional ByVal parTableStatus As String = "", _
                                         Optional ByVal parCsCode As String = Nothing, _
                                         Optional ByVal parBaseDate As String = Nothing _
                                         ) As String
        ' Builds a one-row query of four scalar subqueries for year parAcmYear. InitalCinMoney
        ' sums cashIn not tied to a header, TotalPay sums visa amounts of details in the chosen
        ' cash tables, TotalCinMoney sums cashIn tied to a header, and TotalRePay sums outstanding
        ' cashRePay amounts. parCsCode narrows each subquery, and parBaseDate caps the dates of
        ' the last three.
        Dim strSqlText As String = "SELECT " & vbNewLine _
                    & " ( " & vbNewLine _
                    & "	SELECT ISNULL(SUM(cinMoney),0) AS InitalCinMoney " & vbNewLine _
                    & "   FROM cashIn CID LEFT JOIN cashOrderNo O ON O.cskKind='0' AND O.cnPhase='2' AND O.csmNo=CID.cinNo AND O.cnYear=CID.cinYear " & vbNewLine _
                    & "   WHERE  CID.cinYear= " & parAcmYear & "  And CID.csmNo IS NULL " & vbNewLine
        If parCsCode <> Nothing Then
            strSqlText &= " AND csCode IN (" & SqlLiteralList(parCsCode) & ") --AND CID.CreateUser='" & SqlCommentText(parCreateUser) & "' " & vbNewLine
        End If
        ' TotalPay appends parTableStatus to the table names: "" reads cashDtl/cashMain with order
        ' phase '0', and "1" reads cashDtl1/cashMain1 with phase '1'. The RIGHT OUTER JOIN keeps
        ' details that have no visa line, and SUM ignores their NULL acvMoney. The order
        ' conditions in WHERE require a kind '0' order row.
        strSqlText &= " ) AS InitalCinMoney " & vbNewLine & _
            ",( " & vbNewLine & _
            "	SELECT ISNULL(SUM(PV.acvMoney),0) AS TotalPay " & vbNewLine & _
            "	FROM   actPayVisa PV " & vbNewLine & _
            "						  RIGHT OUTER JOIN cashDtl" & parTableStatus & " C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbNewLine & _
            "									 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbNewLine & _
            "									 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbNewLine & _
            "									 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo And  PV.acvSubNo = C.acvSubNo " & vbNewLine & _
            "                         INNER JOIN cashMain" & parTableStatus & " M ON C.csmYear=M.csmYear AND C.csmNo=M.csmNo " & vbNewLine & _
            "                         LEFT JOIN cashOrderNo O ON O.csmNo=C.csmNo AND O.cnYear=C.csmYear " & vbNewLine & _
            "    WHERE 1=1 AND O.cskKind='0' AND O.cnPhase='" & IIf(parTableStatus = "1", parTableStatus, "0") & "' AND C.csmYear=" & parAcmYear & vbNewLine
        ' Applies the same csCode list limit to details.
        If parCsCode <> Nothing Then
            strSqlText &= "          AND csCode IN (" & SqlLiteralList(parCsCode) & ")--M.CreateUser='" & SqlCommentText(parCreateUser) & "' " & vbNewLine
        End If
        ' Phase "1" also limits headers to csmKind '0', reading NULL as '0'.
        If parTableStatus = "1" Then
            strSqlText &= " AND ISNULL(M.csmKind,'0')='0' " & vbNewLine
        End If
        ' Only details paid on or before parBaseDate count; the date text is compared as given.
        If Not String.IsNullOrEmpty(parBaseDate) Then
            strSqlText &= "          AND C.csmPayDate<='" & Replace(parBaseDate, "'", "''") & "' " & vbNewLine
        End If
        ' TotalCinMoney counts cashIn rows of year parAcmYear that are linked to a header, with
        ' the same csCode and date limits.
        strSqlText &= " ) AS TotalPay " & vbNewLine & _
            ",( " & vbNewLine & _
            "	SELECT ISNULL(SUM(cinMoney),0) AS TotalCinMoney " & vbNewLine & _
            "   FROM cashIn CID LEFT JOIN cashOrderNo O ON O.cskKind='0' " & vbNewLine & _
            "        AND O.cnPhase IN ('2') AND (CID.cinNo=O.csmNo AND CID.cinYear=O.cnYear) " & vbNewLine & _
            "   WHERE  CID.cinYear= " & parAcmYear & " AND CID.csmNo IS NOT NULL " & vbNewLine
        If parCsCode <> Nothing Then
            strSqlText &= " AND csCode IN (" & SqlLiteralList(parCsCode) & ") --AND CID.CreateUser='" & SqlCommentText(parCreateUser) & "' " & vbNewLine
        End If
        If Not String.IsNullOrEmpty(parBaseDate) Then
            strSqlText &= " AND CID.cinDate<='" & Replace(parBaseDate, "'", "''") & "' " & vbNewLine
        End If
        strSqlText &= " ) AS TotalCinMoney " & vbNewLine
        '2014.06.04 Add 加入支付廠商的暫付款
        strSqlText &= ",(SELECT SUM(ISNULL(crpMoney,0)-ISNULL(crpRpMoney,0)) AS TotalRePay " & vbNewLine & _
                      "  FROM cashRePay RP LEFT JOIN cashOrderNo O ON RP.crpYear=O.cnYear AND RP.crpNo=O.csmNo " & vbNewLine & _
                      "  WHERE ISNULL(crpRpMoney,0)<>ISNULL(crpMoney,0) " & vbNewLine & _
                      "    AND RP.crpYear=" & parAcmYear & " AND O.cskKind='0' AND O.cnPhase='3' " & vbNewLine
        ' The TotalRePay subquery sums crpMoney minus crpRpMoney for kind '0', phase '3' orders
        ' where the two differ, reading NULL as 0, so crpMoney 500 with crpRpMoney 200 adds 300.
        ' Unlike the other three totals, this SUM has no outer ISNULL, so it is NULL when no row
        ' qualifies.
        If parCsCode <> Nothing Then
            strSqlText &= " AND O.csCode IN(" & SqlLiteralList(parCsCode) & ") " & vbNewLine
        End If
        If Not String.IsNullOrEmpty(parBaseDate) Then
            strSqlText &= "    AND crpDate<='" & Replace(parBaseDate, "'", "''") & "' " & vbNewLine
        End If
        strSqlText &= ") AS TotalRePay " & vbNewLine
        Return strSqlText
    End Function

    '零用金查詢現金收入檔資料
    Public Shared Function GetCashInSqlValSql(ByVal parCinYear As Integer, _
                                        Optional ByVal parCinDate As String = Nothing, _
                                        Optional ByVal parInitalFlag As String = "0", _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing, _
                                        Optional ByVal parCreateUser As String = Nothing, _
                                        Optional ByVal parCsCode As String = Nothing _
                                        ) As String
        ' A csCode list holding only '' is cleared, so the csCode filter below is skipped rather
        ' than selecting rows with an empty code.
        If parCsCode = "''" Then parCsCode = ""
        Dim strSqlText As String
        ' Without parSelectTxt, the query returns one row holding SUM(cinMoney), which is NULL
        ' when no cashIn row qualifies.
        If parSelectTxt <> Nothing Then
            strSqlText = parSelectTxt
        Else
            strSqlText = " Select   Sum(cinMoney) As cinMoney "
        End If
        ' The phase '2' order join supplies csCode for the filter below, and cinYear must equal
        ' parCinYear.
        strSqlText &= " From cashIn CI LEFT JOIN cashOrderNo O ON O.cnPhase='2' " & vbNewLine _
                    & "                   AND O.cskKind='0' AND CI.cinNo=O.csmNo And CI.cinYear=O.cnYear " & vbNewLine _
                    & "       Where cinYear =" & parCinYear
        ' parInitalFlag "1" keeps cashIn rows linked to a header (both csmYear and csmNo
        ' positive). "2" keeps unlinked rows (both 0 or NULL) and accepts creator and csCode
        ' filters. Any other value, such as the default "0", keeps all rows.
        Select Case parInitalFlag
            Case "1"
                strSqlText &= " And  IsNull(CI.csmYear,0)> 0 And IsNull(CI.csmNo,0)> 0 " & vbNewLine
            Case "2"
                strSqlText &= " And  IsNull(CI.csmYear,0)=0 And IsNull(CI.csmNo,0)=0 " & vbNewLine
                If parCreateUser <> Nothing Then
                    strSqlText &= "AND CreateUser='" & Replace(parCreateUser, "'", "''") & "' " & vbNewLine
                End If
                If parCsCode <> Nothing Then
                    strSqlText &= "AND csCode IN (" & SqlLiteralList(parCsCode) & ") " & vbNewLine
                End If
        End Select
        ' Counts only rows dated on or before parCinDate, giving a cumulative sum up to that date.
        If parCinDate <> Nothing Then
            strSqlText &= "  And cinDate <= '" & Replace(parCinDate, "'", "''") & "'"
        End If

        If parWhereTxt <> Nothing Then
            strSqlText &= parWhereTxt
        End If

        ' The default ORDER BY 1 sorts by the first output column, which changes nothing for the
        ' single SUM row.
        strSqlText &= " Order By  "
        If parOrderTxt <> Nothing Then
            strSqlText &= parOrderTxt
        Else
            strSqlText &= " 1 "
        End If
        Return strSqlText
    End Function

    ''' <summary>
    ''' Returns a caller's value list unchanged, but only when it is a comma-separated list of
    ''' single-quoted strings (optionally N-prefixed, with embedded quotes doubled) or decimal
    ''' numbers, such as 'A','O''B', N'C', -5, 2.5. Anything else raises ArgumentException,
    ''' including an empty string or a bare word like A. Nothing makes Regex.IsMatch throw
    ''' ArgumentNullException.
    ''' </summary>
    Private Shared Function SqlLiteralList(ByVal parList As String) As String
        If Not System.Text.RegularExpressions.Regex.IsMatch(parList, "^\s*(?:N?'(?:[^']|'')*'|-?\d+(?:\.\d+)?)(?:\s*,\s*(?:N?'(?:[^']|'')*'|-?\d+(?:\.\d+)?))*\s*$") Then
            Throw New ArgumentException("Invalid value list.", "parList")
        End If
        Return parList
    End Function

    ''' <summary>
    ''' Flattens text placed after a SQL '--' marker. Carriage returns and line feeds become spaces,
    ''' so the text cannot end the comment line and all of it stays commented. Nothing is returned
    ''' as Nothing.
    ''' </summary>
    Private Shared Function SqlCommentText(ByVal parText As String) As String
        If parText Is Nothing Then Return parText
        Return parText.Replace(vbCr, " ").Replace(vbLf, " ")
    End Function
End Class
