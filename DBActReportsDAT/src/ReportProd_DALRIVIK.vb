' Builds SQL Server query text for purchase-request and payment reports, runs it through
' MsDbFun.GetDbTable, and returns DataTables. Two private builders do the core work.
' GetProdBaseSql handles request visas and GetActPayProdBaseSql handles payment visas, and each
' produces an inner SELECT that lays change-record tables over the base tables. The public methods
' wrap that text as a derived table DS, join product header or detail rows to it, and format dates
' as year-month-day text. The *Sql methods only return text, while their *DT partners and the
' other public methods run it, so a caller can either execute a query or build on it.
' GetPordRptPlanName separately turns a plan code into a joined path of plan names; integer
' filters are concatenated into the text, string filters are quoted with single quotes doubled,
' and some values go in as SqlParameter objects whose names must match the text.
Imports ToolsFun

''' <summary>
''' Every member is Shared and the class holds no fields, so each call builds its SQL afresh from
''' its arguments and no call order is required between methods.
''' </summary>
Public Class ReportProd_DALRIVIK

    ''' <summary>
    ''' 取得案件執行資料
    ''' </summary>
    ''' <param name="parAcmYear">會計年度</param>
    ''' <param name="parAcmKidNum">類別代碼</param>
    ''' <param name="parAcmWordNum">文號</param>
    ''' <param name="parAcmPassFlag">過卡註記</param>
    ''' <param name="parMarkUnitNo">主辦單位</param>
    ''' <param name="parWorkUnitNo">承辦單位代碼</param>
    ''' <param name="parBgtUnitNo">預算單位代碼</param>
    ''' <param name="parAcmNo1">變更次數, 無變更次數時傳 -1, 傳0則表示第一次</param>
    ''' <param name="parSelectTxt">自訂Select欄位</param>
    ''' <param name="parWhereTxt">自訂Where條件</param>
    ''' <param name="parOrderTxt">自訂排序</param>
    ''' <param name="parVisaStageFlag">簽辦階段 0:查詢 1:形式審核,2:複核,3:鐘點,4:出差 F2:事後電子發票扣款</param>
    Public Shared Function GetCaseDataDT(parAcmYear As Integer, _
                              Optional parAcmKidNum As String = Nothing, _
                              Optional parAcmWordNum As String = Nothing, _
                              Optional parAcmPassFlag As Integer = -1, _
                              Optional parMarkUnitNo As String = Nothing, _
                              Optional parWorkUnitNo As String = Nothing, _
                              Optional parBgtUnitNo As String = Nothing, _
                              Optional parAcmNo1 As Integer = -1, _
                              Optional parSelectTxt As String = Nothing, _
                              Optional parWhereTxt As String = Nothing, _
                              Optional parOrderTxt As String = Nothing, _
                              Optional parVisaStageFlag As String = "2", _
                              Optional parBaseAcmKidNum As String = Nothing, _
                              Optional parCn As System.Data.SqlClient.SqlConnection = Nothing) As DataTable

        ' The visa-stage argument is fixed at "2" when the text is built. The returned string
        ' contains no parameter markers, so the query runs without a parameter collection.
        Dim vSql As String = GetCaseDataSql(parAcmYear, _
                                      parAcmKidNum, _
                                      parAcmWordNum, _
                                      parAcmPassFlag, _
                                      parMarkUnitNo, _
                                      parWorkUnitNo, _
                                      parBgtUnitNo, _
                                      parAcmNo1, _
                                      parSelectTxt, _
                                      parWhereTxt, _
                                      parOrderTxt, _
                                      "2", _
                                      parBaseAcmKidNum)

        ' parCn is handed straight to GetDbTable, so a caller can run this report on a connection
        ' it already holds.
        Return MsDbFun.GetDbTable(vSql, , parCn)

    End Function

    ''' <summary>
    ''' Returns the case-summary query: an outer SELECT DISTINCT over GetProdBaseSql as the derived
    ''' table DS. Only year, kind, word number, work unit, budget unit and change number reach the
    ''' base WHERE clause. The pass flag is sent as the default -1, so no pass-flag test is added.
    ''' DISTINCT folds the rows that repeat when several visa lines share the same displayed values.
    ''' </summary>
    Public Shared Function GetCaseDataSql(parAcmYear As Integer, _
                                      Optional parAcmKidNum As String = Nothing, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmPassFlag As Integer = -1, _
                                      Optional parMarkUnitNo As String = Nothing, _
                                      Optional parWorkUnitNo As String = Nothing, _
                                      Optional parBgtUnitNo As String = Nothing, _
                                      Optional parAcmNo1 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing, _
                                      Optional parVisaStageFlag As String = "2", _
                                      Optional parBaseAcmKidNum As String = Nothing)

        Dim Sql As String = ""
        Dim strWhereTxt As String = ""

        ' acmWordNum gets "-" plus the change number whenever acmNo1 is not null. The base query
        ' turns a missing change row into 0, so an unchanged case "A100" shows as "A100-0" and its
        ' second change as "A100-2". Dates become calendar year minus 1911 followed by 年/月/日 with
        ' no zero padding, so 2023-05-07 renders as 112年5月7日. acvPlanCode is cut to four
        ' characters, but plnAliasNo falls back to the full DS code. acmEtcPayment shows 電子支付 only
        ' for '1', with null read as '0'.
        Sql = " Select Distinct (CASE WHEN ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') <> '' THEN DS.acmWordNum + '-' + ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') ELSE DS.acmWordNum END) AS acmWordNum " & vbCrLf & _
                        "             , CONVERT(VARCHAR,YEAR(DS.acmMarkDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmMarkDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmMarkDate)) + '日' AS acmMarkDate " & vbCrLf & _
                        "             , DS.WorkDepName, DS.BgtDepName, DS.acmMemo, DS.acmSubMemo " & vbCrLf & _
                        "             , DS.acmProdDepCode, DS.baiName " & vbCrLf & _
                        "             , SUBSTRING(DS.acvPlanCode,1,4) AS acvPlanCode,DS.plnPlanName " & vbCrLf & _
                        "             , acvOutlayCode, DS.oulOutlayName " & vbCrLf & _
                        "             , (SELECT pcmName FROM codProdMethod WHERE pcmCode=DS.acmProdMethod) AS pcmName " & vbCrLf & _
                        "             , CONVERT(VARCHAR,YEAR(DS.acmCreateDTime)-1911) + '年' + CONVERT(VARCHAR,MONTH(DS.acmCreateDTime)) + '月' +CONVERT(VARCHAR,DAY(DS.acmCreateDTime)) + '日' AS acmCreateDTime " & vbCrLf & _
                        "             , DS.acmSubMemo " & vbCrLf & _
                        "             , (Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf & _
                        "             , (Case When IsNull(DS.acmEtcPayment,'0')='1' Then '電子支付' Else '' End ) As acmEtcPayment" & vbCrLf & _
                        "             , IsNull(plnAliasNo, acvPlanCode) As plnAliasNo " & vbCrLf & _
                        "             , DS.acvMoney,DS.acvMemo " & vbCrLf & _
                        "             , DS.acvBgtMonth,DS.acmYear2 " & vbCrLf & _
                        "     From ( " & vbCrLf
        ' The pass-flag slot is left empty, so GetProdBaseSql uses its default -1. parAcmNo1 is
        ' forwarded. A value of 0 or more restricts the change number, and a positive value also
        ' switches word-number matching to the top or source word number.
        Sql += GetProdBaseSql(parAcmYear, parAcmKidNum, parAcmWordNum, , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1)
        Sql += " ) DS " & vbCrLf
        Sql += strWhereTxt

        Return Sql

    End Function

    ''' <summary>
    ''' Runs GetProdDataSql and returns the matched requests joined to their product detail lines.
    ''' parAcmNo is the only value sent as a parameter; the other filters are written into the text.
    ''' </summary>
    Public Shared Function GetProdDataDT(parAcmYear As Integer, _
                              Optional parAcmKidNum As String = Nothing, _
                              Optional parAcmWordNum As String = Nothing, _
                              Optional parAcmPassFlag As Integer = -1, _
                              Optional parMarkUnitNo As String = Nothing, _
                              Optional parWorkUnitNo As String = Nothing, _
                              Optional parBgtUnitNo As String = Nothing, _
                              Optional parAcmNo1 As Integer = -1, _
                              Optional parSelectTxt As String = Nothing, _
                              Optional parWhereTxt As String = Nothing, _
                              Optional parOrderTxt As String = Nothing, _
                              Optional parVisaStageFlag As String = "2", _
                              Optional parBaseAcmKidNum As String = Nothing, _
                              Optional parCn As System.Data.SqlClient.SqlConnection = Nothing, _
                              Optional parAcmNo As Integer = 0) As DataTable

        Dim vSql As String = GetProdDataSql(parAcmYear, _
                                      parAcmKidNum, _
                                      parAcmWordNum, _
                                      parAcmPassFlag, _
                                      parMarkUnitNo, _
                                      parWorkUnitNo, _
                                      parBgtUnitNo, _
                                      parAcmNo1, _
                                      parSelectTxt, _
                                      parWhereTxt, _
                                      parOrderTxt, _
                                      "2", _
                                      parBaseAcmKidNum, _
                                      parAcmNo)

        ' @parAcmNo is always added, but the text refers to it only when parAcmNo is greater than
        ' 0. With the default 0 the parameter is sent and simply not referenced.
        Dim vWPs As New ToolsFun.DbClass.ParameterCollection
        vWPs.Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
        Return MsDbFun.GetDbTable(vSql, vWPs, parCn)

    End Function

    ''' <summary>
    ''' Builds the product-detail query from three parts: the base visa rows as DS, the request's
    ''' product header MP, and its detail lines DP. parAcmNo1 is not forwarded to GetProdBaseSql, so
    ''' there is no change-number filter. parAcmWordNum is therefore always compared with the
    ''' request's own word number, not a top or source one.
    ''' </summary>
    Public Shared Function GetProdDataSql(parAcmYear As Integer, _
                                      Optional parAcmKidNum As String = Nothing, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmPassFlag As Integer = -1, _
                                      Optional parMarkUnitNo As String = Nothing, _
                                      Optional parWorkUnitNo As String = Nothing, _
                                      Optional parBgtUnitNo As String = Nothing, _
                                      Optional parAcmNo1 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing, _
                                      Optional parVisaStageFlag As String = "2", _
                                      Optional parBaseAcmKidNum As String = Nothing, _
                                      Optional parAcmNo As Integer = 0)

        Dim Sql As String = ""
        Dim strWhereTxt As String = ""

        ' The factory and money columns take the first non-null of the main value and alternatives
        ' 1 to 3. For example, a header with only acmProdFactory2 filled reports that factory.
        ' DISTINCT collapses repeats, because each DS row, which is one per visa line, is joined
        ' to every detail line of the request.
        Sql = " Select Distinct (CASE WHEN ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') <> '' THEN DS.acmWordNum + '-' + ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') ELSE DS.acmWordNum END) AS acmWordNum " & vbCrLf & _
                        "             , CONVERT(VARCHAR,YEAR(DS.acmMarkDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmMarkDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmMarkDate)) + '日' AS acmMarkDate " & vbCrLf & _
                        "             , DS.WorkDepName, DS.BgtDepName, DS.acmMemo " & vbCrLf & _
                        "             , ISNULL(ISNULL(ISNULL(MP.acmProdFactory,MP.acmProdFactory1),MP.acmProdFactory2),MP.acmProdFactory3) AS acmProdFactory " & vbCrLf & _
                        "             , MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf & _
                        "             , ISNULL(ISNULL(ISNULL(MP.acmProdMoney,MP.acmProdMoney1),MP.acmProdMoney2),acmProdMoney3) AS acmProdMoney " & vbCrLf & _
                        "             , MP.acmProdMoney1, MP.acmProdMoney2, acmProdMoney3 " & vbCrLf & _
                        "             , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf & _
                        "             , DP.acdProdPrice, DP.acdMoney " & vbCrLf & _
                        "             , DP.acdProdPriceFac1, DP.acdProdMoneyFac1 " & vbCrLf & _
                        "             , DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf & _
                        "             , DP.acdProdPriceFac3, DP.acdProdMoneyFac3 " & vbCrLf & _
                        "             , DP.acdMemo, DP.acdProdUnit, DP.acdProdPrice, DP.acdNo, DS.acmProdDepCode, DS.baiName " & vbCrLf & _
                        "             , DS.acvPlanCode,DS.plnPlanName " & vbCrLf & _
                        "             , DS.acvOutlayCode,DS.oulOutlayName " & vbCrLf & _
                        "             , (SELECT pcmName FROM codProdMethod WHERE pcmCode=DS.acmProdMethod) AS pcmName " & vbCrLf & _
                        "             , CONVERT(VARCHAR,YEAR(DS.acmCreateDTime)-1911) + '年' + CONVERT(VARCHAR,MONTH(DS.acmCreateDTime)) + '月' +CONVERT(VARCHAR,DAY(DS.acmCreateDTime)) + '日' AS acmCreateDTime " & vbCrLf & _
                        "             , DP.acdProdName " & vbCrLf & _
                        "             , DS.acmSubMemo, DS.acvOutlayYear " & vbCrLf & _
                        "             , (Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf & _
                        "             , NULLIF(MP.acmProdResult,'') AS acmProdResult " & vbCrLf & _
                        "             , IsNull(DS.acmEtcPayment,'0') As acmEtcPayment" & vbCrLf & _
                        "             , IsNull(plnAliasNo, acvPlanCode) As plnAliasNo " & vbCrLf & _
                        "             , DS.acmProdMethod " & vbCrLf & _
                        "             , CONVERT(VARCHAR,YEAR(DS.acmRequireDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmRequireDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmRequireDate)) + '日' As acmRequireDate " & vbCrLf & _
                        "     From ( " & vbCrLf
        Sql += GetProdBaseSql(parAcmYear, parAcmKidNum, parAcmWordNum, , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo)
        Sql += " ) DS " & vbCrLf
        ' Both joins compare acmNo1 with nulls read as 0, in step with the base query's use of 0
        ' when no change row exists, so unchanged requests still find their header and detail
        ' rows. These joins use DS.acmNo, not DS.acmNoPrv.
        Sql += " Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNo And ISNULL(MP.acmNo1,0)=ISNULL(DS.acmNo1,0)  " & vbCrLf
        Sql += " Left Join actDtlProd  DP On DP.acmYear =DS.acmYear And DP.acmNo=DS.acmNo And ISNULL(DP.acmNo1,0)=ISNULL(DS.acmNo1,0)  " & vbCrLf
        ' The request-number filter sits outside the derived table, so it narrows the result to
        ' one request without changing the base query. With parAcmNo at 0 or below, every matched
        ' request for the year is returned.
        If parAcmNo > 0 Then
            Sql += " Where DS.acmNo=@parAcmNo " & vbCrLf
        End If
        ' Ordering by detail number keeps line items in entry order. A request with no detail rows
        ' has a null acdNo, and SQL Server sorts those rows first in ascending order.
        Sql += " Order By DP.acdNo "
        Sql += strWhereTxt

        Return Sql

    End Function

    ''' <summary>
    ''' Returns the names of every plan code that is a prefix of parPlanCode, ordered from the
    ''' shortest code to the longest and joined by parSeperator. parLevel picks which levels appear:
    ''' positive entries are 1-based positions, negative entries count back from the last row, and
    ''' 99 means every level after the entry that precedes it. With Nothing all levels are joined,
    ''' and with no matching codes the result is an empty string. The list passed in is rewritten
    ''' and sorted in place, so a caller reusing it sees the converted values.
    ''' </summary>
    Public Shared Function GetPordRptPlanName(parCodCodeVer As Integer, parPlanCode As String _
                                        , Optional parLevel As List(Of Integer) = Nothing, Optional parSeperator As String = "-") As String
        GetPordRptPlanName = Nothing

        ' The reversed LIKE keeps every code that is a prefix of the given one. For example,
        ' "725111" matches "72", "725" and itself. Shorter codes come first, so the rows arrive
        ' top level first.
        Dim vSql As String = "Select plnPlanCode, plnPlanName From codPlanCode PN Where PN.codCodeVer=" & parCodCodeVer & vbCrLf & _
                            "                   And @parPlanCode Like  plnPlanCode + '%' " & vbCrLf & _
                            " --          And plnLevel > (Case When Left( @parPlanCode,1)='3' then 2 Else 0 End) And  plnLevel <=4  " & vbCrLf & _
                            " Order By LEN(PN.plnPlanCode) "
        Dim vWPs As New ToolsFun.DbClass.ParameterCollection
        ' A Nothing plan code is sent as an empty string. The reversed LIKE then matches only rows
        ' whose stored code is itself empty.
        vWPs.Add(New SqlClient.SqlParameter("@parPlanCode", If(parPlanCode, "")))
        Dim vDt As DataTable = MsDbFun.GetDbTable(vSql, vWPs)
        Dim RtnVal As String = ""
        Dim RtnVal_Pre As String = ""
        ' vDelLevel is a 0-based row index after which every row is kept. It stays -1 when
        ' parLevel is Nothing, and in that case the first test in the loop already accepts every
        ' row.
        Dim vDelLevel As Integer = -1

        If parLevel IsNot Nothing Then
            '將負數轉換為正整數, 用來計算：從後往前幾筆
            Dim newLevel As List(Of Integer) = parLevel.Take(parLevel.Count).ToList()
            If parLevel.Count > 0 Then
                For Each xInt In newLevel
                    ' For example, with five rows, -1 becomes 5 (the last level) and -2 becomes 4.
                    ' -7 would give -1, so it is raised to 0, which matches no row. IndexOf finds
                    ' the first unconverted copy, so duplicate negatives are each converted once.
                    If xInt < 0 Then
                        '-1則index轉換為0，2to1, 1to0, 0 to -1 => 0
                        parLevel(parLevel.IndexOf(xInt)) = If(vDt.Rows.Count + xInt + 1 < 0, 0, vDt.Rows.Count + xInt + 1)
                    End If
                Next
            End If
            '從小到大排列：最上層level最小
            parLevel.Sort()

            ' 99 works as an open end: after sorting, the entry just before the first 99 sets the
            ' start of a kept range. {3, 99} gives vDelLevel 3, then 2 after the decrement. Row
            ' index 2 is kept by Contains and every index above 2 by the range test, so levels 3
            ' to the end are joined. A lone {99} gives 0, then -1, which keeps every row.
            Dim LevelNum As IEnumerable(Of Integer) = parLevel.Where(Function(xInt) xInt = 99)
            If LevelNum.Count > 0 Then
                Dim nextIndex As Integer = parLevel.IndexOf(LevelNum.First)
                If parLevel.Count > 1 Then
                    vDelLevel = parLevel(nextIndex - 1)
                Else
                    vDelLevel = 0
                End If
            Else
                ' Without 99 the range test starts above index 98. Only the listed positions are
                ' kept unless the lookup returns more than 99 rows: {1, 2} over five rows returns
                ' just the first two names. An empty list keeps nothing below that index and
                ' yields an empty string.
                vDelLevel = 99
            End If
            '減到最後一筆為空白
            vDelLevel = vDelLevel - 1
        End If

        ' vRowIdx is 0-based while parLevel holds 1-based positions, hence the +1 in the Contains
        ' test. Rows are visited in query order, so the names stay shortest code first.
        For vRowIdx As Integer = 0 To vDt.Rows.Count - 1
            '2 Level = 72, 725 Level = 8, 7251 Level = S, 72511 Level = P3, 725111 Level = P2
            '傳 1,2 回傳三四層 ex: 消防事業/救災救護及防護業務/災害搶救/消防車修繕/
            If parLevel Is Nothing OrElse parLevel.Contains(vRowIdx + 1) OrElse vRowIdx > vDelLevel Then
                ' The separator is added only when a name is already present, so it never leads or
                ' trails.
                If RtnVal <> "" Then RtnVal += parSeperator
                RtnVal &= vDt.Rows(vRowIdx).Item("plnPlanName")
            End If
        Next

        GetPordRptPlanName = RtnVal
    End Function

    ''' <summary>
    ''' 取得請購單資料
    ''' </summary>
    Private Shared Function GetProdBaseSql(parAcmYear As Integer, _
                                      Optional parAcmKidNum As String = Nothing, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmPassFlag As Integer = -1, _
                                      Optional parMarkUnitNo As String = Nothing, _
                                      Optional parWorkUnitNo As String = Nothing, _
                                      Optional parBgtUnitNo As String = Nothing, _
                                      Optional parAcmNo1 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing) As String

        ' Each visa line V may have a change line V1 with its change header M1, and each column
        ' prefers the change value, falling back to the original. acmNo1 is 0 when no change row
        ' exists. acmNoPrv takes V1.acmNoPrv, then V1.acmNo, then V.acmNo. acmWordNum prefers the
        ' top word number, then the source one. These aliases are the names every caller reads
        ' from DS, and GetProd01VisaData_ALVOBEX searches this text for "AS acmExt".
        Dim Sql As String = " Select " & vbCrLf & _
                            "       IsNull(V1.acmYear, V.acmYear) As acmYear " & vbCrLf & _
                            "       , IsNull(V1.acmNo, V.acmNo) As acmNo " & vbCrLf & _
                            "       , IsNull(IsNull(V1.acmNoPrv, V1.acmNo), V.acmNo) As acmNoPrv " & vbCrLf & _
                            "       , IsNull(V1.acmNo1, 0) As acmNo1  " & vbCrLf & _
                            "       , IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear " & vbCrLf & _
                            "       , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode  " & vbCrLf & _
                            "       , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
                            "       , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind  " & vbCrLf & _
                            "       , IsNull(V1.acvPrePayFlag, V.acvPrePayFlag) As acvPrePayFlag  " & vbCrLf & _
                            "       , IsNull(V1.acvMemo, V.acvMemo) As acvMemo " & vbCrLf & _
                            "       , IsNull(V1.acvMoney, V.acvMoney) As acvMoney " & vbCrLf & _
                            "       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum  " & vbCrLf & _
                            "       , IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate " & vbCrLf & _
                            "       , IsNull(M.acmEmpNo, M.acmEmpNo) As acmEmpNo, IsNull(M1.acmMemo, M.acmMemo) As acmMemo " & vbCrLf & _
                            "       , IsNull(IsNull(M1.acmSubMemo, M1.acmMemo), IsNull(M.acmSubMemo,M.acmMemo)) AS acmSubMemo " & vbCrLf & _
                            "       , IsNull(M1.acmMoney, M.acmMoney) As acmMoney " & vbCrLf & _
                            "       , IsNull(M1.acmEtcPayment, M.acmEtcPayment) As acmEtcPayment" & vbCrLf & _
                            "       , IsNull(M1.acmRequireDate, M.acmRequireDate) As acmRequireDate " & vbCrLf & _
                            "       , O.oulOutlayName, PN.plnPlanName , PN.plnAliasNo " & vbCrLf & _
                            "       , WD.dptName As WorkDepName, BD.dptName As BgtDepName " & vbCrLf & _
                            "      , ISNULL(V.acvBgtMonth,M.acmMonth) AS acvBgtMonth" & vbCrLf & _
                            "       , ISNULL(V.acvBgtYear,V.acmYear) AS acmYear2 " & vbCrLf & _
                            "       , MP.acmProdMethod, IsNull(M1.acmCreateDTime, M.acmCreateDTime) As acmCreateDTime  " & vbCrLf & _
                            "       , baiName, IsNull(M1.acmProdDepCode, M.acmProdDepCode) As acmProdDepCode " & vbCrLf & _
                            "       , ISNULL(M1.acmExt,M.acmExt) AS acmExt " & vbCrLf
        ' The year is written into the join for both tables as well as into the WHERE clause. The
        ' inner join leaves out requests that have no visa lines.
        Sql += "  FROM (actMain M INNER JOIN actVisa V ON M.acmYear=" & parAcmYear & " And V.acmYear=" & parAcmYear & " And M.acmYear = V.acmYear AND V.acmNo = M.acmNo)  " & vbCrLf
        Sql += "      Left Join  " & vbCrLf
        ' M1 and V1 are inner-joined to each other inside the parentheses first, so a change row
        ' is attached only when both its header and its visa line exist. The change header is
        ' located by acmNoPrv when set, otherwise by acmNo. The outer match is on year, request
        ' number and visa line number but not on acmNo1, so a line changed several times yields
        ' one DS row per change.
        Sql += "          (actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & parAcmYear & " And V1.acmYear=" & parAcmYear & " And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1) " & vbCrLf & _
                             "          On V.acmYear=V1.acmYear AND V.acmNo=V1.acmNo And V.acvNo=V1.acvNo " & vbCrLf
        ' The product header is found through the same acmNoPrv fallback and the change number,
        ' with 0 used when there is no change row.
        Sql += " LEFT OUTER JOIN actMainProd MP ON MP.acmYear=IsNull(V1.acmYear, V.acmYear) And MP.acmNo=IsNull(IsNull(V1.acmNoPrv, V1.acmNo), V.acmNo) And MP.acmNo1=IsNull(V1.acmNo1,0) " & vbCrLf
        Sql += " LEFT OUTER JOIN codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
        ' The budget department falls back to the work unit when no budget unit is set. The change
        ' header is checked first, then the original.
        Sql += " LEFT OUTER JOIN codDepartName BD ON IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = BD.dptCode " & vbCrLf
        ' The base-item lookup uses only the original header's department code and kind, even
        ' though the reported acmProdDepCode prefers the change header.
        Sql += " Left Join codBaseItems BI On  M.acmProdDepCode=BI.baiCode And M.acmBaseItemsKindCode=BI.bakCode " & vbCrLf
        ' Plan and outlay names are resolved in the code version given by the line's outlay year,
        ' with 0 when that year is absent, not in the version of the request year.
        Sql += " Left Join codPlanCode PN On IsNull(IsNull(V1.acvPlanCode, V.acvPlanCode),'') = PN.plnPlanCode   And IsNull(IsNull(V1.acvOutlayYear, V.acvOutlayYear),0) = PN.codCodeVer " & vbCrLf
        Sql += " Left Join codOutlayCode O On IsNull(IsNull(V1.acvOutlayYear, V.acvOutlayYear),0) = O.codCodeVer And IsNull(V1.acvOutlayCode, V.acvOutlayCode) = O.oulOutlayCode " & vbCrLf
        ' "Where 1=1" lets each optional filter below begin with And. GetProd01VisaData_ALVOBEX
        ' finds this exact text with IndexOf and inserts a join in front of it. Its spelling and
        ' spacing must therefore stay as they are, and no earlier part of the text may contain it.
        Sql += " Where 1=1  And   M.acmYear =" & parAcmYear

        ' The pass flag is compared as text, with a null flag read as an empty string. The default
        ' -1 skips the test, and 0 keeps only requests whose flag is '0'.
        If parAcmPassFlag > -1 Then
            Sql += "   And (ISNULL(M.acmPassFlag,'') = '" & parAcmPassFlag & "') " & vbCrLf
        End If
        ' In Visual Basic, comparing a String with Nothing through <> treats Nothing as an empty
        ' string, so both Nothing and "" skip this filter. The same holds for the unit and
        ' word-number tests below. Single quotes are doubled before the value goes inside the
        ' literal.
        If parAcmKidNum <> Nothing Then
            Sql += " And M.acmKidNum='" & parAcmKidNum.Replace("'", "''") & "'" & vbCrLf
        End If

        If parWorkUnitNo <> Nothing Then
            Sql += " And  M.acmWorkUnitNo  = '" & parWorkUnitNo.Replace("'", "''") & "'" & vbCrLf
        End If
        If parBgtUnitNo <> Nothing Then
            Sql += " And    IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & parBgtUnitNo.Replace("'", "''") & "'" & vbCrLf
        End If

        ' A positive change number matches against the word number the base select reports (top,
        ' then source, then own). A changed request can thus be found by the number printed on its
        ' report. With 0 or -1, only the request's own word number is compared.
        If parAcmNo1 > 0 Then
            If parAcmWordNum <> Nothing Then
                Sql += "  And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)='" & parAcmWordNum.Replace("'", "''") & "'" & vbCrLf
            End If
        Else
            If parAcmWordNum <> Nothing Then
                Sql += "  And M.acmWordNum='" & parAcmWordNum.Replace("'", "''") & "'" & vbCrLf
            End If
        End If

        ' Any value from 0 up limits rows to that change number, where 0 means rows with no change
        ' record. Requests of kind TCase or TOther bypass the test and keep all their change rows.
        ' With -1, every change row is returned.
        If parAcmNo1 > -1 Then
            Sql += " And (IsNull(M1.acmNo1,0)=" & parAcmNo1 & " Or M.acmKidNum in ('TCase','TOther')) "
        End If

        Return Sql

    End Function

    ''' <summary>
    ''' Returns the request-level report: DISTINCT rows of visa values together with the product
    ''' header's factories, amounts and result, ordered by plan code and outlay code. Unlike
    ''' GetProdDataSql, this method forwards parAcmNo1, so GetProdBaseSql's change-number and
    ''' word-number rules apply. The text runs without parameters or a caller connection.
    ''' </summary>
    Public Shared Function GetProd01VisaData(parAcmYear As Integer, _
                                      Optional parAcmKidNum As String = Nothing, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmPassFlag As Integer = -1, _
                                      Optional parMarkUnitNo As String = Nothing, _
                                      Optional parWorkUnitNo As String = Nothing, _
                                      Optional parBgtUnitNo As String = Nothing, _
                                      Optional parAcmNo1 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing) As DataTable

        Dim Sql As String = ""
        Sql = " Select Distinct " & vbCrLf & _
                       "               (CASE WHEN ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') <> '' THEN DS.acmWordNum + '-' + ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') ELSE DS.acmWordNum END) AS acmWordNum " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmMarkDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmMarkDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmMarkDate)) + '日' AS acmMarkDate " & vbCrLf & _
                       "             , DS.WorkDepName, DS.BgtDepName, DS.acmMemo " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(MP.acmProdFactory,MP.acmProdFactory1),MP.acmProdFactory2),MP.acmProdFactory3) AS acmProdFactory " & vbCrLf & _
                       "             , MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(MP.acmProdMoney,MP.acmProdMoney1),MP.acmProdMoney2),acmProdMoney3) AS acmProdMoney " & vbCrLf & _
                       "             , MP.acmProdMoney1, MP.acmProdMoney2, acmProdMoney3 " & vbCrLf & _
                       "             , DS.acmProdDepCode, DS.baiName " & vbCrLf & _
                       "             , DS.acvPlanCode,DS.plnPlanName " & vbCrLf & _
                       "             , DS.acvOutlayCode,DS.oulOutlayName " & vbCrLf & _
                       "             , (SELECT pcmName FROM codProdMethod WHERE pcmCode=DS.acmProdMethod) AS pcmName " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmCreateDTime)-1911) + '年' + CONVERT(VARCHAR,MONTH(DS.acmCreateDTime)) + '月' +CONVERT(VARCHAR,DAY(DS.acmCreateDTime)) + '日' AS acmCreateDTime " & vbCrLf & _
                       "             , DS.acmSubMemo, DS.acvOutlayYear " & vbCrLf & _
                       "             , (Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf & _
                       "             , NULLIF(MP.acmProdResult,'') AS acmProdResult " & vbCrLf & _
                       "             , IsNull(DS.acmEtcPayment,'0') As acmEtcPayment" & vbCrLf & _
                       "             , IsNull(plnAliasNo, acvPlanCode) As plnAliasNo " & vbCrLf & _
                       "             , DS.acmProdMethod " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmRequireDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmRequireDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmRequireDate)) + '日' As acmRequireDate " & vbCrLf & _
                       "             , DS.acmExt" & vbCrLf & _
                       "     From ( " & vbCrLf
        Sql += GetProdBaseSql(parAcmYear, parAcmKidNum, parAcmWordNum, , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1)
        Sql += " ) DS " & vbCrLf
        ' Here the header is matched on DS.acmNoPrv, so a request recorded under a previous number
        ' still finds the header stored under that number. acmNo1 nulls are read as 0 on both
        ' sides.
        Sql += " Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNoPrv And ISNULL(MP.acmNo1,0)=ISNULL(DS.acmNo1,0)  " & vbCrLf
        Sql += " Order By  acvPlanCode, acvOutlayCode "

        Return MsDbFun.GetDbTable(Sql)

    End Function

    ''' <summary>
    ''' A variant of GetProd01VisaData that drops DISTINCT, so every visa line keeps its own row
    ''' even when its displayed values repeat. It also adds acvMoney, acmYear and an account-kind
    ''' name, and gives the mark date the suffix 日前. The account-kind name needs a join that
    ''' GetProdBaseSql lacks, so this method edits the base text before wrapping it.
    ''' </summary>
    Public Shared Function GetProd01VisaData_ALVOBEX(parAcmYear As Integer, _
                                      Optional parAcmKidNum As String = Nothing, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmPassFlag As Integer = -1, _
                                      Optional parMarkUnitNo As String = Nothing, _
                                      Optional parWorkUnitNo As String = Nothing, _
                                      Optional parBgtUnitNo As String = Nothing, _
                                      Optional parAcmNo1 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing) As DataTable

        Dim Sql As String = ""
        Sql = " Select  " & vbCrLf & _
                       "               (CASE WHEN ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') <> '' THEN DS.acmWordNum + '-' + ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') ELSE DS.acmWordNum END) AS acmWordNum " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmMarkDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmMarkDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmMarkDate)) + '日前' AS acmMarkDate " & vbCrLf & _
                       "             , DS.WorkDepName, DS.BgtDepName, DS.acmMemo " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(MP.acmProdFactory,MP.acmProdFactory1),MP.acmProdFactory2),MP.acmProdFactory3) AS acmProdFactory " & vbCrLf & _
                       "             , MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(MP.acmProdMoney,MP.acmProdMoney1),MP.acmProdMoney2),acmProdMoney3) AS acmProdMoney " & vbCrLf & _
                       "             , MP.acmProdMoney1, MP.acmProdMoney2, acmProdMoney3 " & vbCrLf & _
                       "             , DS.acmProdDepCode, DS.baiName " & vbCrLf & _
                       "             , DS.acvPlanCode,DS.plnPlanName " & vbCrLf & _
                       "             , DS.acvOutlayCode,DS.oulOutlayName " & vbCrLf & _
                       "             , (SELECT pcmName FROM codProdMethod WHERE pcmCode=DS.acmProdMethod) AS pcmName " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmCreateDTime)-1911) + '年' + CONVERT(VARCHAR,MONTH(DS.acmCreateDTime)) + '月' +CONVERT(VARCHAR,DAY(DS.acmCreateDTime)) + '日' AS acmCreateDTime " & vbCrLf & _
                       "             , DS.acmSubMemo, DS.acvOutlayYear " & vbCrLf & _
                       "             , (Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf & _
                       "             , NULLIF(MP.acmProdResult,'') AS acmProdResult " & vbCrLf & _
                       "             , IsNull(DS.acmEtcPayment,'0') As acmEtcPayment" & vbCrLf & _
                       "             , IsNull(plnAliasNo, acvPlanCode) As plnAliasNo " & vbCrLf & _
                       "             , DS.acmProdMethod " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmRequireDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmRequireDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmRequireDate)) + '日' As acmRequireDate " & vbCrLf & _
                       "             , DS.acmExt, DS.acvMoney, DS.acmYear, DS.accKindName " & vbCrLf & _
                       "     From ( " & vbCrLf
        Sql += GetProdBaseSql(parAcmYear, parAcmKidNum, parAcmWordNum, , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1)
        Dim vIdxWhere As Integer = -1
        ' Both positions are read from the unedited base text. "AS acmExt" is first found at the
        ' last column of the base select, which is where the new column is appended.
        vIdxWhere = Sql.IndexOf("Where 1=1")
        Dim vIdxSelect As Integer = -1
        vIdxSelect = Sql.IndexOf("AS acmExt")
        ' The join is inserted first because it lies after the select-list position. Inserting at
        ' the later point leaves vIdxSelect valid, whereas inserting the column first would shift
        ' vIdxWhere. For example, if "AS acmExt" starts at 1500 and "Where 1=1" at 3000, the join
        ' goes in at 3000 and the column then at 1509. The outer select reads DS.accKindName, so
        ' if either text is not found the query fails on an unknown column.
        If vIdxWhere > -1 Then
            ' A missing account kind is compared as an empty string, so only a K row with an empty
            ' accKind could match it.
            Dim vStrSub = "Left Join codAccKindName K On IsNull(IsNull(V1.acvAccKind, V.acvAccKind),'') = K.accKind " & vbCrLf
            Sql = Sql.Insert(vIdxWhere, vStrSub)

            '頂加欄位
            If vIdxSelect > -1 Then
                Dim vSelectSub = " ,k.accKindName As accKindName " & vbCrLf
                Sql = Sql.Insert(vIdxSelect + "AS acmExt".Length, vSelectSub)
            End If
        End If
        Sql += " ) DS " & vbCrLf
        Sql += " Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNoPrv And ISNULL(MP.acmNo1,0)=ISNULL(DS.acmNo1,0)  " & vbCrLf
        Sql += " Order By  acvPlanCode, acvOutlayCode "

        Return MsDbFun.GetDbTable(Sql)

    End Function

    ''' <summary>
    ''' Returns the product detail lines of requests in a year, filtered by word number, request
    ''' number, change number and second sequence number, ordered by detail number. It reads
    ''' actDtlProd directly, not the visa base query, so it returns line items whether or not the
    ''' request has visa rows.
    ''' </summary>
    Public Shared Function GetProd01ProdData(parAcmYear As Integer, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmNo As Integer = 0, _
                                              Optional parAcmNo1 As Integer = -1, _
                                              Optional parAcmNo2 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing) As DataTable

        Dim vWPs As New ToolsFun.DbClass.ParameterCollection
        Dim Sql As String = ""
        ' The right join keeps every detail line even when no header row matches, and then the
        ' factory and money columns are null. Header and detail must agree on all four keys,
        ' including acmNo1 and acmNo2, with no null handling, so each key has to be equal and
        ' non-null to match.
        Sql = " Select Distinct " & vbCrLf & _
                    "              ISNULL(ISNULL(ISNULL(MP.acmProdFactory,MP.acmProdFactory1),MP.acmProdFactory2),MP.acmProdFactory3) AS acmProdFactory " & vbCrLf & _
                       "             , MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(MP.acmProdMoney,MP.acmProdMoney1),MP.acmProdMoney2),acmProdMoney3) AS acmProdMoney " & vbCrLf & _
                       "             , MP.acmProdMoney1, MP.acmProdMoney2, acmProdMoney3 " & vbCrLf & _
                       "             , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf & _
                       "             , DP.acdProdPrice, DP.acdMoney " & vbCrLf & _
                       "             , DP.acdProdPriceFac1, DP.acdProdMoneyFac1 " & vbCrLf & _
                       "             , DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf & _
                       "             , DP.acdProdPriceFac3, DP.acdProdMoneyFac3 " & vbCrLf & _
                       "             , DP.acdMemo, DP.acdProdUnit, DP.acdProdPrice, DP.acdNo" & vbCrLf & _
                       "             , DP.acdProdName " & vbCrLf & _
                       "             , DP.acdControlledItem " & vbCrLf & _
                       "     From actMainProd MP " & vbCrLf & _
                       "             Right Join actDtlProd DP On DP.acmYear =MP.acmYear And DP.acmNo=MP.acmNo And DP.acmNo1=MP.acmNo1 And DP.acmNo2=MP.acmNo2 " & vbCrLf & _
                       "     Where 1=1 And DP.acmYear=" & parAcmYear
        ' The word number goes in as the @acmWordNum parameter. With a positive change number, the
        ' subquery compares the top, then source, then own word number, mirroring GetProdBaseSql;
        ' otherwise it compares only the own word number. Nothing equals "" in this test, so a
        ' missing word number adds no filter.
        If parAcmNo1 > 0 Then
            If parAcmWordNum <> "" Then
                Sql += " And DP.acmNo In (Select acmNo From actMain MD Where MD.acmYear=DP.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum)=@acmWordNum)"
                vWPs.Add(New SqlClient.SqlParameter("@acmWordNum", parAcmWordNum))
            End If
        Else
            If parAcmWordNum <> "" Then
                Sql += " And DP.acmNo In (Select acmNo From actMain MD Where MD.acmYear=DP.acmYear And MD.acmWordNum=@acmWordNum)"
                vWPs.Add(New SqlClient.SqlParameter("@acmWordNum", parAcmWordNum))
            End If
        End If

        ' These numeric filters are concatenated. The defaults 0, -1 and -1 leave each filter out,
        ' while a change number of 0 still filters to rows whose acmNo1 is 0.
        If parAcmNo > 0 Then
            Sql += " And DP.acmNo=" & parAcmNo
        End If

        If parAcmNo1 > -1 Then
            Sql += " And DP.acmNo1=" & parAcmNo1
        End If
        If parAcmNo2 > -1 Then
            Sql += " And DP.acmNo2=" & parAcmNo2
        End If

        Sql += " Order By DP.acdNo "

        Return MsDbFun.GetDbTable(Sql, vWPs)

    End Function


    ''' <summary>
    ''' Returns the product lines recorded for a payment: headers from actPayProd with their lines
    ''' from actPayDtlProd, for the given request year, payment year and payment number. Payment
    ''' year and number are always in the WHERE clause, so leaving them at 0 selects only payment
    ''' rows stored with 0. Unlike GetProd01ProdData, the word-number subquery here always uses the
    ''' top, source, then own word number.
    ''' </summary>
    Public Shared Function GetAcpPayProd01ProdData(parAcmYear As Integer, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmNo As Integer = 0, _
                                              Optional parAcmNo1 As Integer = -1, _
                                              Optional parAcmNo2 As Integer = -1, _
                                      Optional parAcpPayYear As Integer = 0, _
                                              Optional parAcpPayNo As Integer = 0, _
                                              Optional parAcpPayNo1 As Integer = 0, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing) As DataTable

        Dim vWPs As New ToolsFun.DbClass.ParameterCollection
        Dim Sql As String = ""
        ' Inside the ON clause, "--" starts a SQL comment that runs to the end of that line, so
        ' the acmNo2 comparison is not part of the join. The vbCrLf ends the comment, so the
        ' payment-key comparisons on the next line still apply. Removing that line break would
        ' drop them as well. Being a left join, a header without lines still yields one row, with
        ' null detail columns.
        Sql = " Select Distinct " & vbCrLf & _
                    "              ISNULL(ISNULL(ISNULL(MP.acmProdFactory,MP.acmProdFactory1),MP.acmProdFactory2),MP.acmProdFactory3) AS acmProdFactory " & vbCrLf & _
                       "             , MP.acmProdFactory1, MP.acmProdFactory2, MP.acmProdFactory3 " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(MP.acmProdMoney,MP.acmProdMoney1),MP.acmProdMoney2),acmProdMoney3) AS acmProdMoney " & vbCrLf & _
                       "             , MP.acmProdMoney1, MP.acmProdMoney2, acmProdMoney3 " & vbCrLf & _
                       "             , DP.acdProdName, DP.acdProdRule, DP.acdProdSup, DP.acdProdQry, DP.acdProdUnit " & vbCrLf & _
                       "             , DP.acdProdPrice, DP.acdMoney " & vbCrLf & _
                       "             , DP.acdProdPriceFac1, DP.acdProdMoneyFac1 " & vbCrLf & _
                       "             , DP.acdProdPriceFac2, DP.acdProdMoneyFac2 " & vbCrLf & _
                       "             , DP.acdProdPriceFac3, DP.acdProdMoneyFac3 " & vbCrLf & _
                       "             , DP.acdMemo, DP.acdProdUnit, DP.acdProdPrice, DP.acdNo" & vbCrLf & _
                       "             , DP.acdProdName " & vbCrLf & _
                       "     From actPayProd MP " & vbCrLf & _
                       "             Left Join actPayDtlProd DP On DP.acmYear =MP.acmYear And DP.acmNo=MP.acmNo And DP.acmNo1=MP.acmNo1 --And DP.acmNo2=MP.acmNo2 " & vbCrLf & _
                       "                         And DP.acpPayYear=MP.acpPayYear And DP.acpPayNo=MP.acpPayNo And DP.acpPayNo1=MP.acpPayNo1 " & vbCrLf & _
                       "     Where 1=1 And MP.acmYear=" & parAcmYear & " And MP.acpPayYear=" & parAcpPayYear & " And MP.acpPayNo=" & parAcpPayNo
        If parAcmWordNum <> "" Then
            Sql += " And MP.acmNo In (Select acmNo From actMain MD Where MD.acmYear=MP.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum)=@acmWordNum)"
            vWPs.Add(New SqlClient.SqlParameter("@acmWordNum", parAcmWordNum))
        End If

        If parAcmNo > 0 Then
            Sql += " And MP.acmNo=" & parAcmNo
        End If

        If parAcmNo1 > -1 Then
            Sql += " And MP.acmNo1=" & parAcmNo1
        End If
        If parAcmNo2 > -1 Then
            Sql += " And MP.acmNo2=" & parAcmNo2
        End If

        ' A payment sub-number of 0 or less covers every sub-number of the payment.
        If parAcpPayNo1 > 0 Then
            Sql += " And MP.acpPayNo1=" & parAcpPayNo1
        End If

        Sql += " Order By DP.acdNo "

        Return MsDbFun.GetDbTable(Sql, vWPs)

    End Function

    ''' <summary>
    ''' Returns the payment-level report: GetActPayProdBaseSql as DS, joined to the payment's
    ''' product header PP and ordered by plan and outlay code. The pass flag and change number are
    ''' not forwarded and stay -1, so neither adds a filter.
    ''' </summary>
    Public Shared Function GetAcpPayProd01VisaData(parAcmYear As Integer, _
                                              Optional parAcmNo As Integer = 0, _
                                              Optional parAcpPayYear As Integer = 0, _
                                              Optional parAcpPayNo As Integer = 0, _
                                              Optional parAcpPayNo1 As Integer = 0, _
                                      Optional parAcmKidNum As String = Nothing, _
                                      Optional parAcmWordNum As String = Nothing, _
                                      Optional parAcmPassFlag As Integer = -1, _
                                      Optional parMarkUnitNo As String = Nothing, _
                                      Optional parWorkUnitNo As String = Nothing, _
                                      Optional parBgtUnitNo As String = Nothing, _
                                      Optional parAcmNo1 As Integer = -1, _
                                      Optional parSelectTxt As String = Nothing, _
                                      Optional parWhereTxt As String = Nothing, _
                                      Optional parOrderTxt As String = Nothing) As DataTable

        Dim Sql As String = ""
        ' The displayed number appends the payment number after the request number and change:
        ' "A100" with change 1 and payment 3 gives "A100-1-3". When acpPayNo is null, '-' plus
        ' null is null, and IsNull turns the suffix into ''. Method, creation date and required
        ' date come from the payment's product header. The column named acmCreateDTime holds the
        ' formatted acmProdDate.
        Sql = " Select Distinct " & vbCrLf & _
                       "               (CASE WHEN ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') <> '' THEN DS.acmWordNum + '-' + ISNULL(CONVERT(VARCHAR,DS.acmNo1),'') ELSE DS.acmWordNum END) + IsNull( '-' + CONVERT(VARCHAR,DS.acpPayNo),'') AS acmWordNum " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(DS.acmMarkDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(DS.acmMarkDate)) + '月' + CONVERT(VARCHAR,DAY(DS.acmMarkDate)) + '日' AS acmMarkDate " & vbCrLf & _
                       "             , DS.WorkDepName, DS.BgtDepName, DS.acmMemo " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(PP.acmProdFactory,PP.acmProdFactory1),PP.acmProdFactory2),PP.acmProdFactory3) AS acmProdFactory " & vbCrLf & _
                       "             , PP.acmProdFactory1, PP.acmProdFactory2, PP.acmProdFactory3 " & vbCrLf & _
                       "             , ISNULL(ISNULL(ISNULL(PP.acmProdMoney,PP.acmProdMoney1),PP.acmProdMoney2),acmProdMoney3) AS acmProdMoney " & vbCrLf & _
                       "             , PP.acmProdMoney1, PP.acmProdMoney2, acmProdMoney3 " & vbCrLf & _
                       "             , DS.acmProdDepCode " & vbCrLf & _
                       "             , DS.acvPlanCode,DS.plnPlanName " & vbCrLf & _
                       "             , DS.acvOutlayCode,DS.oulOutlayName " & vbCrLf & _
                       "             , (SELECT pcmName FROM codProdMethod WHERE pcmCode=PP.acmProdMethod) AS pcmName " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(PP.acmProdDate)-1911) + '年' + CONVERT(VARCHAR,MONTH(PP.acmProdDate)) + '月' +CONVERT(VARCHAR,DAY(PP.acmProdDate)) + '日' AS acmCreateDTime " & vbCrLf & _
                       "             , DS.acmSubMemo, DS.acvOutlayYear " & vbCrLf & _
                       "             , (Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf & _
                       "             , NULLIF(PP.acmProdResult,'') AS acmProdResult " & vbCrLf & _
                       "             , IsNull(DS.acmEtcPayment,'0') As acmEtcPayment" & vbCrLf & _
                       "             , IsNull(plnAliasNo, acvPlanCode) As plnAliasNo " & vbCrLf & _
                       "             , PP.acmProdMethod " & vbCrLf & _
                       "             , PP.acmProdDate " & vbCrLf & _
                       "             , CONVERT(VARCHAR,YEAR(PP.acmRequireDate)-1911) + '年' +CONVERT(VARCHAR,MONTH(PP.acmRequireDate)) + '月' + CONVERT(VARCHAR,DAY(PP.acmRequireDate)) + '日' As acmRequireDate " & vbCrLf & _
                       "     From ( " & vbCrLf
        Sql += GetActPayProdBaseSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmKidNum, parAcmWordNum, , parMarkUnitNo, parWorkUnitNo, parBgtUnitNo)
        Sql += " ) DS " & vbCrLf
        ' PP is found by acmNoPrv when present, else by acmNo, and by the change number and all
        ' three payment keys. DS reports acpPayNo1 as 0 when there is no payment change row.
        Sql += " LEFT OUTER JOIN actPayProd PP ON PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo) And PP.acmNo1=DS.acmNo1 And PP.acpPayYear=DS.acpPayYear And PP.acpPayNo=DS.acpPayNo And PP.acpPayNo1=DS.acpPayNo1 " & vbCrLf
        Sql += " Order By  acvPlanCode, acvOutlayCode "

        Return MsDbFun.GetDbTable(Sql)

    End Function

    ''' <summary>
    ''' 取得請購單資料
    ''' </summary>
    Private Shared Function GetActPayProdBaseSql(parAcmYear As Integer, _
                                              Optional parAcmNo As Integer = 0, _
                                              Optional parAcpPayYear As Integer = 0, _
                                              Optional parAcpPayNo As Integer = 0, _
                                              Optional parAcpPayNo1 As Integer = 0, _
                                              Optional parAcmKidNum As String = Nothing, _
                                              Optional parAcmWordNum As String = Nothing, _
                                              Optional parAcmPassFlag As Integer = -1, _
                                              Optional parMarkUnitNo As String = Nothing, _
                                              Optional parWorkUnitNo As String = Nothing, _
                                              Optional parBgtUnitNo As String = Nothing, _
                                              Optional parAcmNo1 As Integer = -1, _
                                              Optional parSelectTxt As String = Nothing, _
                                              Optional parWhereTxt As String = Nothing, _
                                              Optional parOrderTxt As String = Nothing) As String

        ' Builds the payment version of GetProdBaseSql. Each payment visa line PV may have a
        ' payment change line PV1 with header P1, and each column prefers the change value.
        ' acpPayNo1 is 0 when no change row exists. Memo, sub-memo and amount come from the
        ' payment headers, while dates, departments and acmEtcPayment come from the request
        ' headers M and M1. The budget month and year columns sit behind SQL comment marks, so DS
        ' exposes neither.
        Dim Sql As String = " Select " & vbCrLf & _
                            "       IsNull(PV1.acmYear, PV.acmYear) As acmYear " & vbCrLf & _
                            "       , IsNull(PV1.acmNo, PV.acmNo) As acmNo " & vbCrLf & _
                            "       , IsNull(PV1.acmNo1, PV.acmNo1) As acmNo1  " & vbCrLf & _
                            "       , IsNull(PV1.acmNo2, PV.acmNo2) As acmNo2  " & vbCrLf & _
                            "       , IsNull(PV1.acpPayYear, PV.acpPayYear) As acpPayYear  " & vbCrLf & _
                            "       , IsNull(PV1.acpPayNo, PV.acpPayNo) As acpPayNo  " & vbCrLf & _
                            "       , IsNull(PV1.acpPayNo1, 0) As acpPayNo1  " & vbCrLf & _
                            "       , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear " & vbCrLf & _
                            "       , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode  " & vbCrLf & _
                            "       , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
                            "       , IsNull(PV1.acvAccKind, PV.acvAccKind) As acvAccKind  " & vbCrLf & _
                            "       , IsNull(PV1.acvPrePayFlag, PV.acvPrePayFlag) As acvPrePayFlag  " & vbCrLf & _
                            "       , IsNull(PV1.acvMemo, PV.acvMemo) As acvMemo " & vbCrLf & _
                            "       , IsNull(PV1.acvMoney, PV.acvMoney) As acvMoney " & vbCrLf & _
                            "       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum  " & vbCrLf & _
                            "       , IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate " & vbCrLf & _
                            "       , IsNull(M.acmEmpNo, M.acmEmpNo) As acmEmpNo " & vbCrLf & _
                            "       , IsNull(P1.acpMemo, P.acpMemo) As acmMemo  " & vbCrLf & _
                            "       , IsNull(IsNull(P1.acpSubMemo, P1.acpMemo), IsNull(P.acpSubMemo,P.acpMemo)) AS acmSubMemo  " & vbCrLf & _
                            "       , IsNull(P1.acpMoney, P.acpMoney) As acmMoney  " & vbCrLf & _
                            "       , IsNull(M1.acmEtcPayment, M.acmEtcPayment) As acmEtcPayment" & vbCrLf & _
                            "       , IsNull(M1.acmRequireDate, M.acmRequireDate) As acmRequireDate " & vbCrLf & _
                            "       , O.oulOutlayName, PN.plnPlanName , PN.plnAliasNo " & vbCrLf & _
                            "       , WD.dptName As WorkDepName, BD.dptName As BgtDepName " & vbCrLf & _
                            "      --, ISNULL(PV.acvBgtMonth,M.acmMonth) AS acvBgtMonth" & vbCrLf & _
                            "       --, ISNULL(PV.acvBgtYear,PV.acmYear) AS acmYear2 " & vbCrLf & _
                            "       , IsNull(M1.acmCreateDTime, M.acmCreateDTime) As acmCreateDTime  " & vbCrLf & _
                            "       , IsNull(M1.acmProdDepCode, M.acmProdDepCode) As acmProdDepCode " & vbCrLf & _
                            "       , IsNull(PV1.acmNoPrv, PV.acmNoPrv) As acmNoPrv " & vbCrLf
        ' The payment header is matched by the visa line's acmNoPrv when it has one, otherwise by
        ' acmNo, plus payment year and number. The year is also written into the join for both
        ' tables.
        Sql += "  FROM (actPay P INNER JOIN actPayVisa PV ON P.acmYear=" & parAcmYear & " And PV.acmYear=" & parAcmYear & " And P.acmYear = PV.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo )  " & vbCrLf
        Sql += "      Left Join  " & vbCrLf
        ' As in GetProdBaseSql, P1 and PV1 are joined to each other before being attached. The
        ' attachment matches request, visa, change and second sequence numbers and the payment
        ' keys, but not acpPayNo1. A payment line with several change rows therefore appears once
        ' per change.
        Sql += "          (actPay1 P1 Join actPayVisa1 PV1 On P1.acmYear=" & parAcmYear & " And PV1.acmYear=" & parAcmYear & " And P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1) " & vbCrLf & _
                             "          On PV.acmYear=PV1.acmYear And PV.acmNo=PV1.acmNo And PV.acvNo=PV1.acvNo And PV.acmNo1=PV1.acmNo1 And PV.acvNo1=PV1.acvNo1 And PV.acmNo2=PV1.acmNo2 And PV.acvNo2=PV1.acvNo2 And PV.acpPayYear =PV1.acpPayYear And PV.acpPayNo=PV1.acpPayNo  " & vbCrLf
        ' Request headers are reached from the payment header. The change header is matched by
        ' P.acmNo1, with null read as 0.
        Sql += " Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo " & vbCrLf
        Sql += " Left Join actMain1 M1 On M1.acmYear=P.acmYear And M1.acmNo=P.acmNo And M1.acmNo1=IsNull(P.acmNo1,0) " & vbCrLf
        Sql += " LEFT OUTER JOIN codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode " & vbCrLf
        Sql += " LEFT OUTER JOIN codDepartName BD ON IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = BD.dptCode " & vbCrLf
        Sql += " Left Join codPlanCode PN On IsNull(IsNull(PV1.acvPlanCode, PV.acvPlanCode),'') = PN.plnPlanCode And IsNull(IsNull(PV1.acvOutlayYear, PV.acvOutlayYear),0) = PN.codCodeVer " & vbCrLf
        Sql += " Left Join codOutlayCode O On IsNull(IsNull(PV1.acvOutlayYear, PV.acvOutlayYear),0) = O.codCodeVer And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) = O.oulOutlayCode " & vbCrLf
        Sql += " Where 1=1  And   P.acmYear =" & parAcmYear

        ' Numeric filters are added only for positive values. The exception is the change number,
        ' where 0 already filters to payment headers whose acmNo1 is 0 or null.
        If parAcmNo > 0 Then
            Sql += " And P.acmNo=" & parAcmNo
        End If

        If parAcmNo1 > -1 Then
            Sql += " And IsNull(P.acmNo1,0)=" & parAcmNo1
        End If

        If parAcpPayYear > 0 Then
            Sql += " And P.acpPayYear=" & parAcpPayYear
        End If
        If parAcpPayNo > 0 Then
            Sql += " And P.acpPayNo=" & parAcpPayNo
        End If
        ' This test is on P1, the right side of a left join. When it applies, payment lines
        ' without a matching change row drop out.
        If parAcpPayNo1 > 0 Then
            Sql += " And P1.acpPayNo1=" & parAcpPayNo1
        End If


        ' Compared as text against the payment header's acpPassFlag, not the request's pass flag.
        If parAcmPassFlag > -1 Then
            Sql += "   And (ISNULL(P.acpPassFlag,'') = '" & parAcmPassFlag & "') " & vbCrLf
        End If

        If parWorkUnitNo <> Nothing Then
            Sql += " And  M.acmWorkUnitNo  = '" & parWorkUnitNo.Replace("'", "''") & "'" & vbCrLf
        End If
        If parBgtUnitNo <> Nothing Then
            Sql += " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)  ='" & parBgtUnitNo.Replace("'", "''") & "'" & vbCrLf
        End If

        '分號
        If parAcmWordNum <> Nothing Then
            ' The word number is embedded with quotes doubled. It is compared against the
            ' request's top, then source, then own word number, whatever the change number.
            Sql += " And P.acmNo In (Select acmNo From actMain MD Where MD.acmYear=P.acmYear And IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum)='" & parAcmWordNum.Replace("'", "''") & "')" & vbCrLf
        End If


        Return Sql

    End Function


    ''' <summary>
    ''' Returns the single-request summary shown with a payment: request memo, amount, date,
    ''' applicant, extension and department, plus the matching payment's date, amount and payee.
    ''' </summary>
    Public Shared Function GetCase02DataDT(parAcmYear As Integer, _
                                              Optional parAcmNoPrv As Integer = 0, _
                                              Optional parAcmNo As Integer = -1, _
                                              Optional parAcmNo1 As Integer = -1, _
                                              Optional parAcpPayYear As Integer = 0, _
                                              Optional parAcpPayNo As Integer = 0, _
                                              Optional parAcpPayNo1 As Integer = 0, _
                                              Optional parAcpPayNoPrv As Integer = 0, _
                                              Optional parVisaStage As String = Nothing, _
                                              Optional parCn As System.Data.SqlClient.SqlConnection = Nothing) As DataTable

        ' The query text refers to exactly these five parameter names. They must stay in step with
        ' GetCase02DataSql.
        Dim vWPs As New ToolsFun.DbClass.ParameterCollection
        With vWPs
            .Add(New SqlClient.SqlParameter("@acmYear", parAcmYear))
            .Add(New SqlClient.SqlParameter("@acmNo", parAcmNo))
            .Add(New SqlClient.SqlParameter("@acmNo1", parAcmNo1))
            .Add(New SqlClient.SqlParameter("@acpPayYear", parAcpPayYear))
            .Add(New SqlClient.SqlParameter("@acpPayNo", parAcpPayNo))
        End With
        Dim vSql As String = GetCase02DataSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayNoPrv, parVisaStage)

        Return MsDbFun.GetDbTable(vSql, vWPs, parCn)

    End Function

    ''' <summary>
    ''' 底層流
    ''' </summary>
    Public Shared Function GetCase02DataSql(parAcmYear As Integer, _
                                              Optional parAcmNoPrv As Integer = 0, _
                                              Optional parAcmNo As Integer = -1, _
                                              Optional parAcmNo1 As Integer = -1, _
                                              Optional parAcpPayYear As Integer = 0, _
                                              Optional parAcpPayNo As Integer = 0, _
                                              Optional parAcpPayNo1 As Integer = 0, _
                                              Optional parAcpPayNoPrv As Integer = 0, _
                                              Optional parVisaStage As String = Nothing)

        Dim Sql As String = ""
        ' Columns are aliased with Chinese report labels, which callers read by name. The form
        ' number appends "-" and the change number only when it is non-zero, with LTRIM turning
        ' the number into text: "A100" with change 2 becomes "A100-2", and an unchanged request
        ' stays "A100". When no actMain1 row has the @acmNo1 change number, every field falls back
        ' to actMain.
        Sql = "select ISNULL(M1.acmSubMemo,M.acmSubMemo) as 事由,ISNULL(M1.acmMoney,M.acmMoney) as 請示金額 " & vbCrLf _
            & "       ,ISNULL(M1.acmMarkDate,M.acmMarkDate) as 填寫日期" & vbCrLf _
            & "       ,M.acmWordNum+(CASE WHEN ISNULL(M1.acmNo1,0)!=0 THEN '-'+LTRIM(ISNULL(M1.acmNo1,0)) ELSE '' END) as 表單編號 " & vbCrLf _
            & "       ,ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) as 申請人,ISNULL(M1.acmExt,M.acmExt) as 分機號碼, CN.dptName as 請修單位 " & vbCrLf _
            & "       ,P.acpMarkDate as 核銷日,P.acpMoney as 核銷金額,P.acpPayName as 廠商名稱,P.acpPayNo " & vbCrLf _
            & "from actMain M " & vbCrLf _
            & "LEFT JOIN actMain1 M1 ON M.acmYear=M1.acmYear " & vbCrLf _
            & "and M.acmNo=M1.acmNo and M1.acmNo1=@acmNo1 " & vbCrLf _
            & "left join actPay P ON M.acmYear=P.acmYear and M.acmNo=P.acmNo " & vbCrLf _
            & "and P.acpPayYear=@acpPayYear and P.acpPayNo=@acpPayNo " & vbCrLf _
            & "left join codDepartName CN ON ISNULL(M1.acmWorkUnitNo,M.acmWorkUnitNo)=CN.dptCode " & vbCrLf
        ' The request is selected by year and number alone. Change and payment keys act only on
        ' the joins, so a missing change or payment row leaves those columns null rather than
        ' removing the request. Several actPay rows with the same payment year and number each
        ' repeat the request data.
        Sql += "where M.acmYear=@acmYear "
        Sql += vbCrLf & "and M.acmNo=@acmNo "

        Return Sql

    End Function

    ''' <summary>
    ''' Lists the outlay codes and names on a payment's visa lines for one request, payment year and
    ''' payment number. There is one row per visa line and no DISTINCT, so repeated codes repeat.
    ''' All four values are concatenated into the text as integers.
    ''' </summary>
    Public Shared Function GetCase02OulDataDT(parAcmYear As Integer, _
                                              Optional parAcmNoPrv As Integer = 0, _
                                              Optional parAcmNo As Integer = -1, _
                                              Optional parAcmNo1 As Integer = -1, _
                                              Optional parAcpPayYear As Integer = 0, _
                                              Optional parAcpPayNo As Integer = 0, _
                                              Optional parAcpPayNo1 As Integer = 0, _
                                              Optional parAcpPayNoPrv As Integer = 0, _
                                              Optional parVisaStage As String = Nothing, _
                                              Optional parCn As System.Data.SqlClient.SqlConnection = Nothing) As DataTable
        Dim Sql As String = ""
        ' Outlay names are looked up in the code version equal to the request year, whereas the
        ' base queries use each line's outlay year. A code with no match leaves oulOutlayName
        ' null.
        Sql = "select PV.acvOutlayCode,CO.oulOutlayName " & vbCrLf _
            & "from actPayVisa PV " & vbCrLf _
            & "left join codOutlayCode CO ON PV.acmYear=CO.codCodeVer " & vbCrLf _
            & "and PV.acvOutlayCode=CO.oulOutlayCode " & vbCrLf
        Sql += "where PV.acmyear=" & parAcmYear
        Sql += vbCrLf & "and PV.acmno=" & parAcmNo
        Sql += vbCrLf & "and PV.acppayyear=" & parAcpPayYear
        Sql += vbCrLf & "and PV.acppayno=" & parAcpPayNo

        Return MsDbFun.GetDbTable(Sql)

    End Function

End Class
