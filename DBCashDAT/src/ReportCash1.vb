Imports System.Data.SqlClient

Imports DB.ActReports.DAT

Imports BL.Emp.BIZ

''' <summary>
''' ReportCash1 holds only Shared functions, so it keeps no state between calls and they can run in
''' any order. Most reports come in pairs. A *SqlCm function builds an unexecuted SqlCommand: text
''' and parameters, no connection. The matching *DT function hands that command to
''' ToolsFun.MsDbFun.GetDbTable to get a DataTable. GetCash02editSql and GetCash02editSql_NORVIREX
''' return bare SQL text instead, and GetCash02editDT binds their placeholders. Nearly every query
''' joins the batch detail tables to actPayVisa on the same long composite key, so a key change has
''' to be repeated in every copy.
''' </summary>
Public Class ReportCash1

    ''' <summary>
    ''' 依查詢條件 產生 '零用金淽撥控制備查簿'(零用金清單_撥還資料) SqlCommand
    ''' </summary>
    ''' <param name="parCsmYear">年度</param>
    ''' <param name="parSDate">起始撥交日期</param>
    ''' <param name="parEDate">截止撥交日期</param>
    ''' <param name="parCsCode">帳戶代號</param>
    ''' <param name="parBgtDepNo">主管機關</param>
    ''' <param name="parWorkUnitNo">執行機關</param>
    ''' <param name="parPlanCode">業務計畫</param>
    ''' <param name="parOulCode">用途別科目</param>
    ''' <param name="parBatNo">零用金批號</param>
    ''' <param name="parTableKind">零用金撥還資料來源，0:零用金撥還線上資料,1:零用金撥還歷史資料</param>
    ''' <param name="parCreateUser">建檔者</param>
    ''' <param name="parTableName">--</param>
    ''' <param name="parPayName">支付對象</param>
    ''' <param name="parAcpSubMemo">用途說明</param>
    ''' <param name="parStatus">撥還狀態 0:臨時狀態 1:已撥還</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash01SqlCm(ByVal parCsmYear As Integer, ByVal parSDate As String, ByVal parEDate As String, ByVal parCsCode As String _
                                          , Optional ByVal parBgtDepNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing _
                                          , Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                                          , Optional ByVal parBatNo As Integer = -1 _
                                          , Optional ByVal parTableKind As String = "" _
                                          , Optional ByVal parCsmKind As String = "0" _
                                          , Optional ByVal parCreateUser As String = Nothing _
                                          , Optional ByVal parTableName As String = "" _
                                          , Optional ByVal parPayName As String = Nothing _
                                          , Optional ByVal parAcpSubMemo As String = Nothing _
                                          , Optional ByVal parStatus As String = Nothing _
                                          , Optional ByVal parAcmWorkUserNo As String = Nothing _
                                          ) As SqlClient.SqlCommand

        ' parCsCode is concatenated verbatim into every "csCode IN (...)" list below. Callers must
        ' therefore pass ready-made quoted SQL literals such as 'A','B'. An empty value becomes ''
        ' so the list reads IN ('') and matches nothing, instead of producing IN (), which SQL
        ' Server rejects. Visual Basic compares Nothing equal to "" for strings, so an omitted
        ' code takes the same path.
        If parCsCode = "" Then parCsCode = "''"

        ' The result comes from up to three SELECTs that share one 25-column layout: qrySum gives
        ' one opening-balance row, qryIn gives receipts in the period, and qryEx gives the
        ' spending lines. They are stacked with UNION / UNION ALL inside the derived table DS of
        ' qrySelAll, which formats the date and adds the title columns. UNION matches columns by
        ' position, not name. A column added to one branch must be added at the same place in
        ' every branch.
        Dim qrySum As String = "" '期初、本期實支、結存
        ' qryIn is left empty in batch mode and for kind "1". The union assembly checks for that
        ' before writing its joiner.
        Dim qryIn As String = "" '本期撥入零用金
        ' qryEx is always built and is the only branch present when a batch number is given.
        Dim qryEx As String = ""  '本期內支出
        Dim qryExAll As String = ""
        ' qrySelAll receives the outer SELECT, then the branches, then the closing ORDER BY, in
        ' that order. Its text becomes CommandText as is.
        Dim qrySelAll As String = ""
        ' qryCDate and qryRptTitle hold complete SQL string literals, quotes included, because
        ' they are pasted into the outer SELECT as constant column expressions rather than bound
        ' as parameters. Without the quotes SQL Server would read the text as column names.
        Dim qryCDate As String = ""
        Dim qryRptTitle As String = ""

        ' The code below treats S1 and S2 as slash-separated year/month/day text with a Gregorian
        ' year. It guards against Nothing as well as empty with If(S, ""). The same converted
        ' values are later bound to @parSDate and @parEDate, so one conversion drives both the
        ' printed period caption and the SQL date range.
        Dim S1 As String = ToolsFun.WebDateFun.StrToDate(parSDate, 0)
        Dim S2 As String = ToolsFun.WebDateFun.StrToDate(parEDate, 0)

        ' Only "1" survives. Every other value, including Nothing, becomes "". This matters
        ' because parTableKind is appended to table names ("cashMain" & parTableKind), so the
        ' query can only address cashMain/cashDtl or cashMain1/cashDtl1. Later tests then need to
        ' distinguish just "" and "1".
        If parTableKind <> "1" Then parTableKind = ""

        ' History data ("1") gets one of two headings depending on parCsmKind, with "1" selecting
        ' the electronic-payment heading. Online data always gets the collection heading, whatever
        ' the kind.
        If parTableKind = "1" Then
            If parCsmKind = "1" Then
                qryRptTitle = "'電子支付撥還控制備查簿'"
            Else
                qryRptTitle = "'零用金撥還控制備查簿'"
            End If

        Else
            ' This heading is used for every parTableKind other than "1", since the normalisation
            ' above leaves only "" here.
            qryRptTitle = "'零用金領用控制備查簿'"
        End If

        ' The period caption is written in ROC form: 1911 is subtracted from the year, and month
        ' and day are copied as they appear in S1/S2. A start year of 2015 gives 中華民國104年. Both
        ' dates give …起至…止'. Only a start gives …起'. Only an end gives the end date followed by
        ' 止'. Neither date resets the whole value to the empty literal ''.
        qryCDate = "'中華民國"
        If If(S1, "") <> "" Then
            ' Val reads the leading number of the year part, so "2015" yields 104. A year part
            ' with no digits would give 0 - 1911 = -1911 rather than raise an error.
            qryCDate += (Val(S1.Split("/"c)(0)) - 1911) & "年" & S1.Split("/"c)(1) & "月" & S1.Split("/"c)(2) & "日"
        End If
        ' The end date is appended whether or not a start date exists. The connecting 起至 is
        ' written only when both are present, so a lone end date reads as a plain 'until' caption.
        If If(S2, "") <> "" Then
            If If(S1, "") <> "" Then
                qryCDate += "起至"
            End If
            ' Every path that keeps the opening quote also appends exactly one closing quote, here
            ' or in the ElseIf, so the literal stays balanced inside the outer SELECT.
            qryCDate += (Val(S2.Split("/"c)(0)) - 1911) & "年" & S2.Split("/"c)(1) & "月" & S2.Split("/"c)(2) & "日止'"
        ElseIf If(S1, "") <> "" Then
            qryCDate += "起'"
        Else
            ' With neither date, the partial text '中華民國 is thrown away; keeping it would leave an
            ' unterminated SQL literal.
            qryCDate = "''"
        End If

        ' The opening-balance row is built only when no batch number is requested and the kind is
        ' not "1". qryIn is guarded by exactly the same two tests, so the two branches are either
        ' both present or both absent, which the union assembly relies on.
        If parBatNo < 0 Then
            If parCsmKind <> "1" Then  '電子支付資料不需要顯示 前期結存
                ' This is one aggregate SELECT with no GROUP BY, so SQL Server always returns
                ' exactly one row, even when nothing matches; ISNULL then turns empty sums into 0.
                ' MoneyIn totals cashIn before @parSDate for phase '2' order numbers of this kind
                ' and these codes. MoneyOut1 totals actPayVisa amounts of batches started before
                ' @parSDate. MoneyLeft is MoneyIn minus MoneyOut1: 50000 received and 12000 spent
                ' gives 38000. csmNo 0 and OrderFlag 0 sort the row to the top, and CashDate is
                ' the start date itself.
                qrySum = "Select DISTINCT  0 As csmNo " & vbCrLf & _
                "      , " & parCsmYear & " As acvOutlayYear, '' As acvOutlayCode " & vbCrLf & _
                "      , @parSDateText + ' 前結存' As CashMemo " & vbCrLf & _
                "      , '' As PayName,'' AS acmWorkUserNo " & vbCrLf & _
                "      , ISNULL((SELECT SUM(cinMoney) FROM cashIn CI INNER JOIN cashOrderNo CO ON CO.cnPhase='2' AND CO.cskKind='" & parCsmKind & "' AND CO.csCode IN (" & parCsCode & ") AND CI.cinYear=CO.cnYear AND CI.cinNo=CO.csmNo AND CI.cinDate < @parSDate),0) As MoneyIn " & vbCrLf & _
                "      , 0 As  MoneyOut " & vbCrLf & _
                "      , ISNULL(SUM(PV.acvMoney),0) AS MoneyOut1 " & vbCrLf & _
                "      , ISNULL((SELECT SUM(cinMoney) FROM cashIn CI INNER JOIN cashOrderNo CO ON CO.cnPhase='2' AND CO.cskKind='" & parCsmKind & "' AND CO.csCode IN (" & parCsCode & ") AND CI.cinYear=CO.cnYear AND CI.cinNo=CO.csmNo AND CI.cinDate < @parSDate ),0)-ISNULL(SUM(PV.acvMoney),0)  As MoneyLeft " & vbCrLf & _
                "      , '' As csmInFlag " & vbCrLf & _
                "      , '' As acvPlanCode, '' As PlanName " & vbCrLf & _
                "      , '' As OulCode1,  '' As OulName1 " & vbCrLf & _
                "      , '' As OulCode2,  '' As OulName2 " & vbCrLf & _
                "      , '' As OulCode3,  '' As OulName3 " & vbCrLf & _
                "      , '' As OulCode4,  '' As OulName4 " & vbCrLf & _
                "      , 0  As OrderFlag " & vbCrLf & _
                "      , @parSDate As CashDate " & vbCrLf & _
                "      , 0  AS cnOrderNo " & vbCrLf & _
                "      , '' AS acpSubMemo " & vbCrLf


                ' Unlike qryEx, this part always reads the online cashMain/cashDtl tables. Only
                ' the cashOrderNo phase follows parTableKind: '1' for history, otherwise '0'.
                ' actPay is matched through ISNULL(PV.acmNoPrv, PV.acmNo), so a visa line carrying
                ' a previous number is tied to the payment under that number. parCsmYear is
                ' written into this text as a bare number, while qryEx uses the @parCsmYear
                ' parameter.
                qrySum &= "From cashMain CM " & vbCrLf & _
                "           Join cashDtl CD On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & vbCrLf & _
                "           Join actPayVisa PV On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo " & vbCrLf & _
                "                             And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                "                             And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                "           Join actPay P On PV.acmYear=P.acmYear And ISNULL(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo " & vbCrLf & _
                "           left Join " & vbCrLf & _
                "               ( actMain M Left Join actMain1 M1 On M.acmYear = " & parCsmYear & " And M1.acmYear=M.acmYear and M1.acmNo=M.acmNo ) " & vbCrLf & _
                "               On P.acmYear=IsNull(M1.acmYear, M.acmYear) And P.acmNo=IsNull(M1.acmNo, M.acmNo) And P.acmNo1=IsNull(M1.acmNo1, 0) " & vbCrLf & _
                "           INNER JOIN cashOrderNo O ON O.cnPhase='" & IIf(parTableKind = "1", parTableKind, "0") & "' AND O.cskKind='" & parCsmKind & "' AND O.cnYear=CM.csmYear AND O.csmNo=CM.csmNo AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
                "WHERE 1=1 " & vbCrLf

                ' The comparison is strictly earlier, so a batch starting exactly on @parSDate
                ' belongs to the period rows, not to the balance. Without a start date, @parSDate
                ' is bound as DBNull. Every comparison with it is then unknown, and both sums fall
                ' back to 0 through ISNULL.
                qrySum += " AND CM.csmYear=" & parCsmYear & " And CM.csmSDate < @parSDate"
            End If
        End If

        '電子支付資料不需要顯示 本期撥入零用金
        If parBatNo < 0 Then
            ' Receipts in the period: one row per cashIn record linked to a phase '2' order number
            ' of this kind and these codes. A blank or NULL cinMemo shows the default text.
            ' OrderFlag is 0 when the receipt has no csmNo and 2 otherwise. Unbatched receipts
            ' therefore sort with the opening row under csmNo 0, while batched ones interleave by
            ' date with that batch's spending, which also carries OrderFlag 2.
            If parCsmKind <> "1" Then
                '本期撥入零用金
                qryIn = " Select  " & vbCrLf & _
                    "                  IsNull(CI.csmNo,0) As csmNo  " & vbCrLf & _
                    "                  , cinYear As acvOutlayYear, '' As acvOutlayCode " & vbCrLf & _
                    "                  , ISNULL(NULLIF(cinMemo,''),'撥入零用金') As CashMemo " & vbCrLf & _
                    "                  , '' As PayName,'' AS acmWorkUserNo, cinMoney As MoneyIn, Null As  MoneyOut,NULL AS MoneyOut1, Null  As MoneyLeft  " & vbCrLf & _
                    "                  , '' As csmInFlag " & vbCrLf & _
                    "                  , '' As acvPlanCode, '' As PlanName  " & vbCrLf & _
                    "                  , '' As OulCode1,  '' As OulName1 " & vbCrLf & _
                    "                  , '' As OulCode2,  '' As OulName2 " & vbCrLf & _
                    "                  , '' As OulCode3,  '' As OulName3 " & vbCrLf & _
                    "                  , '' As OulCode4,  '' As OulName4 " & vbCrLf & _
                    "                  , (Case When IsNull(CI.csmNo,0)=0 Then 0  Else 2   End )  As OrderFlag " & vbCrLf & _
                    "                  , cinDate As CashDate " & vbCrLf & _
                    "                  , O.cnOrderNo,'' AS acpSubMemo " & vbCrLf

                ' The order number is matched to the receipt through O.csmNo = CI.cinNo, not
                ' CI.csmNo. CI.csmNo only feeds the csmNo column used for sorting.
                qryIn += "  From cashIn CI INNER JOIN cashOrderNo O ON O.cnPhase='2' AND O.cskKind='" & parCsmKind & "' AND O.cnYear=CI.cinYear AND O.csmNo=CI.cinNo AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
                    "  Where cinYear=@parCsmYear " & vbCrLf

                ' Both ends are inclusive. A missing bound is bound as DBNull, which makes the
                ' condition unknown and returns no receipts.
                qryIn += " And cinDate>=@parSDate And cinDate<=@parEDate " & vbCrLf

                ' parCreateUser is pasted into an IN list like parCsCode, so it must already be a
                ' list of quoted literals. A Visual Basic string compared with Nothing is also
                ' tested against "", so an empty string adds no filter, exactly like an omitted
                ' argument.
                If parCreateUser <> Nothing Then
                    qryIn += " AND CI.CreateUser IN (" & parCreateUser & ")" & vbCrLf
                End If
            End If
        End If
        '本期實支
        qryEx = " Select                        IsNull(CM.csmNo,0) As csmNo  " & vbCrLf & _
                "                  , PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
                "                  , ISNULL(IsNull(P.acpSubMemo,NullIF(PV.acvMemo,'')), P.acpMemo) As CashMemo " & vbCrLf & _
                "                  , P.acpPayName As PayName " & vbCrLf & _
                "                  , ((select dptName from codDepartName where dptCode= M.acmWorkUnitNo) + '－' + M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                "                  , Null As MoneyIn " & vbCrLf & _
                "                  , PV.acvMoney As  MoneyOut " & vbCrLf

        If parTableKind = "" Then
            qryEx += "                  ,PV.acvMoney AS MoneyOut1 "
        Else
            qryEx += "                  ,PV.acvMoney AS MoneyOut1 "
        End If

        ' csmInFlag shows a check mark only when the batch flag is 1. PlanName is the first
        ' codPlanCode name for the plan code in the outlay year. The outlay code is cut into 2-,
        ' 4-, 6- and 8-character prefixes, each looked up in codOutlayCode: 02030101 gives 02,
        ' 0203, 020301 and 02030101. Each name gets a full-width backslash in front. The outer
        ' SELECT strings PlanName and the four names into SubjectTitle, treating NULL parts as
        ' empty.
        qryEx += "                  , Null  As MoneyLeft  " & vbCrLf & _
                "                  , (Case When IsNull(CM.csmInFlag,'0') = 1 Then '√'   Else '' End ) As csmInFlag " & vbCrLf & _
                "                  , PV.acvPlanCode " & vbCrLf & _
                "                  ,  (Select Top 1 plnPlanName From codPlanCode Where plnPlanCode=PV.acvPlanCode AND codCodeVer= PV.acvOutlayYear) As PlanName  " & vbCrLf & _
                "                  ,  SUBSTRING(acvOutlayCode,1,2) As OulCode1  " & vbCrLf & _
                "                  , '＼'+(Select oulOutlayName From codOutlayCode O Where O.codCodeVer = PV.acvOutlayYear And O.oulOutlayCode=SUBSTRING(PV.acvOutlayCode,1,2)) As OulName1 " & vbCrLf & _
                "                  ,  SUBSTRING(acvOutlayCode,1,4) As OulCode2  " & vbCrLf & _
                "                  , '＼'+(Select oulOutlayName From codOutlayCode O Where O.codCodeVer = PV.acvOutlayYear And O.oulOutlayCode=SUBSTRING(PV.acvOutlayCode,1,4)) As OulName2 " & vbCrLf & _
                "                  ,  SUBSTRING(acvOutlayCode,1,6) As OulCode3  " & vbCrLf & _
                "                  , '＼'+(Select oulOutlayName From codOutlayCode O Where O.codCodeVer = PV.acvOutlayYear And O.oulOutlayCode=SUBSTRING(PV.acvOutlayCode,1,6)) As OulName3 " & vbCrLf & _
                "                  ,  SUBSTRING(acvOutlayCode,1,8) As OulCode4  " & vbCrLf & _
                "                  , '＼'+(Select oulOutlayName From codOutlayCode O Where O.codCodeVer = PV.acvOutlayYear And O.oulOutlayCode=SUBSTRING(PV.acvOutlayCode,1,8)) As OulName4 " & vbCrLf & _
                "                  , 2  As OrderFlag " & vbCrLf

        ' For history data of any kind but "1", CashDate comes from a correlated subquery over
        ' cashMain1/cashDtl1, matched on the full detail key plus csmYear and csmNo. Electronic
        ' payment and online data use the batch's own csmSDate. As a scalar subquery it must find
        ' at most one row, or SQL Server raises an error at run time.
        If parTableKind = "1" Then
            If parCsmKind <> "1" Then '考慮線上未確認狀況解決 電子支付傳回欄位 CashDate 須由cashMain取得 2015.08.12
                qryEx += "                   , (  " & vbCrLf & _
                         "                         Select IsNull(AA.csmSDate,'')   " & vbCrLf & _
                         "                             From cashMain" & parTableKind & " AA  " & vbCrLf & _
                         "                                 join cashDtl" & parTableKind & " BB on AA.csmYear = BB.csmYear AND AA.csmNo = BB.csmNo  " & vbCrLf & _
                         "                               Where BB.acmYear=CD.acmYear AND BB.acmNo=CD.acmNo And BB.acvNo=CD.acvNo " & vbCrLf & _
                         "                                    And BB.acmNo1=CD.acmNo1 And BB.acvNo1=CD.acvNo1 And BB.acmNo2=CD.acmNo2 And BB.acvNo2=CD.acvNo2  " & vbCrLf & _
                         "                                   And  BB.acpPayYear=CD.acpPayYear  And BB.acpPayNo=CD.acpPayNo And BB.acvSubNo=CD.acvSubNo " & vbCrLf & _
                         "                                   AND BB.csmYear=CD.csmYear AND BB.csmNo=CD.csmNo " & vbCrLf & _
                         "                       )  As CashDate " & vbCrLf
            Else
                ' For electronic payment on history tables the date is read straight from the
                ' batch row.
                qryEx += "                  , CM.csmSDate As CashDate  " & vbCrLf
            End If
        Else
            ' Online tables always take the batch start date; this is also the column the date
            ' range filter uses.
            qryEx += "                  , CM.csmSDate As CashDate  " & vbCrLf
        End If


        ' cnOrderNo and acpSubMemo close the column list in the same positions as in qrySum and
        ' qryIn, which supply zero/NULL or '' there.
        qryEx += "                  , O.cnOrderNo " & vbCrLf
        qryEx += "                  ,P.acpSubMemo " & vbCrLf

        ' The batch tables follow parTableKind: cashMain/cashDtl or cashMain1/cashDtl1. actMain is
        ' matched on the visa line's year, ISNULL(acmNoPrv, acmNo) and acmNo1, whereas qrySum
        ' matches on actPay columns. The "--On …" text is a SQL line comment that ends at its
        ' vbCrLf. That line break keeps the next ON clause active, so it must survive any edit.
        qryEx &= " From cashMain" & parTableKind & " CM  " & vbCrLf & _
                "           Join cashDtl" & parTableKind & " CD On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & vbCrLf & _
                "           Join actPayVisa PV On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo " & vbCrLf & _
                "                             And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                "                             And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                "           Join actPay P On PV.acmYear=P.acmYear And ISNULL(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo " & vbCrLf & _
                "           left Join   " & vbCrLf & _
                "               ( actMain M Left Join actMain1 M1 On M.acmYear =@parCsmYear And M1.acmYear=M.acmYear and M1.acmNo=M.acmNo ) " & vbCrLf & _
                "               --On P.acmYear=IsNull(M1.acmYear, M.acmYear) And P.acmNo=IsNull(M1.acmNo, M.acmNo) And P.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf & _
                "               On PV.acmYear=IsNull(M1.acmYear, M.acmYear) And ISNULL(PV.acmNoPrv,PV.acmNo)=IsNull(M1.acmNo, M.acmNo) And PV.acmNo1=IsNull(M1.acmNo1, 0) " & vbCrLf & _
                "           INNER JOIN cashOrderNo O ON O.cnPhase='" & IIf(parTableKind = "1", parTableKind, "0") & "' AND O.cskKind='" & parCsmKind & "' AND O.cnYear=CM.csmYear AND O.csmNo=CM.csmNo AND O.csCode IN (" & parCsCode & ") " & vbCrLf

        ' qryLeft carries an extra WHERE condition that parStatus can demand. It is added only
        ' after every other filter so it always lands inside the WHERE clause. For online data,
        ' status "0" keeps lines with no matching cashDtl1 row and status "1" keeps only lines
        ' that have one. For history data, the same split is made on whether the batch has a
        ' cashIn row. Any other status, Nothing included, adds neither join nor condition.
        Dim qryLeft As String = ""
        If parTableKind = "" Then
            ' The Nothing check comes first so the string comparison is never made on a missing
            ' status.
            If Not (parStatus Is Nothing) AndAlso parStatus = "0" Then
                ' The left join matches on the full detail key but not on batch numbers, so a line
                ' counts as present in cashDtl1 under any batch.
                qryEx += "           LEFT JOIN cashDtl1 CD1 ON CD.acmYear=CD1.acmYear AND CD.acmNo=CD1.acmNo AND CD.acvNo=CD1.acvNo " & vbCrLf & _
                            "                                 AND CD.acmNo1=CD1.acmNo1 AND CD.acvNo1=CD1.acvNo1 AND CD.acmNo2=CD1.acmNo2 " & vbCrLf & _
                            "                                 AND CD.acvNo2=CD1.acvNo2 AND CD.acpPayYear=CD1.acpPayYear AND CD.acpPayNo=CD1.acpPayNo " & vbCrLf & _
                            "                                 AND CD.acvSubNo=CD1.acvSubNo " & vbCrLf

                ' The IS NULL test has to stay in WHERE. Placed in the LEFT JOIN's ON clause it
                ' would drop nothing, because a left join keeps every left-hand row.
                qryLeft = " AND CD1.csmNo IS NULL "
            ElseIf Not (parStatus Is Nothing) AndAlso parStatus = "1" Then
                ' The inner join keeps only lines that already have a cashDtl1 counterpart; no
                ' extra WHERE condition is needed.
                qryEx += "           INNER JOIN cashDtl1 CD1 ON CD.acmYear=CD1.acmYear AND CD.acmNo=CD1.acmNo AND CD.acvNo=CD1.acvNo " & vbCrLf & _
                            "                                 AND CD.acmNo1=CD1.acmNo1 AND CD.acvNo1=CD1.acvNo1 AND CD.acmNo2=CD1.acmNo2 " & vbCrLf & _
                            "                                 AND CD.acvNo2=CD1.acvNo2 AND CD.acpPayYear=CD1.acpPayYear AND CD.acpPayNo=CD1.acpPayNo " & vbCrLf & _
                            "                                 AND CD.acvSubNo=CD1.acvSubNo " & vbCrLf
            End If

        ElseIf parTableKind = "1" Then
            If Not (parStatus Is Nothing) AndAlso parStatus = "0" Then
                ' On history tables the status is judged per batch through cashIn.csmYear/csmNo,
                ' not per detail line. This join text has no trailing line break; the WHERE that
                ' follows begins with a space, which keeps the words apart.
                qryEx += "           LEFT JOIN cashIn CI ON CM.csmYear=CI.csmYear AND CM.csmNo=CI.csmNo"
                qryLeft = " AND CI.csmNo IS NULL "
            ElseIf Not (parStatus Is Nothing) AndAlso parStatus = "1" Then
                ' Inner join: only batches that have at least one matching cashIn row remain.
                qryEx += "           INNER JOIN cashIn CI ON CM.csmYear=CI.csmYear AND CM.csmNo=CI.csmNo"
            End If
        End If

        ' @parCsmYear limits spending to batches of the requested year in every mode, batch mode
        ' included.
        qryEx += " Where CM.csmYear=@parCsmYear  " & vbCrLf

        ' Batch mode: a non-negative parBatNo replaces every other filter. The date range, kind,
        ' unit, plan, outlay, creator, payee, memo and work-user conditions are all skipped.
        ' qrySum and qryIn are also not built in this mode, so the report contains only that
        ' batch's spending lines, narrowed only by the status condition.
        If parBatNo >= 0 Then
            qryEx += " And IsNull(CM.csmNo,0)=@parBatNo " & vbCrLf
        Else
            ' The date range is inclusive and applies to the batch start date. A missing bound
            ' arrives as DBNull and removes every spending row.
            qryEx += " And CM.csmSDate >=@parSDate And CM.csmSDate<=@parEDate  " & vbCrLf

            ' Electronic payment keeps csmKind '1' only. History data of other kinds excludes '1'
            ' and '2'. Online data of other kinds relies only on the cskKind match in the
            ' cashOrderNo join.
            If parCsmKind = "1" Then
                qryEx += " AND CM.csmKind='1' " & vbCrLf
            ElseIf parTableKind = "1" Then

                qryEx += " AND CM.csmKind NOT IN ('1','2') " & vbCrLf
            End If

            ' The budget unit falls back from acpBgtUnitNo to acpMarkUnitNo when the former is
            ' NULL. The value is bound as @parBgtDepNo further down, under the same test.
            If parBgtDepNo <> Nothing Then
                qryEx += " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) = @parBgtDepNo " & vbCrLf
            End If

            ' The work unit is taken from actMain1 when a matching actMain1 row exists, otherwise
            ' from actMain.
            If parWorkUnitNo <> Nothing Then
                qryEx += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkUnitNo " & vbCrLf
            End If

            ' LIKE is used with the raw parameter and no wildcard is added. Callers must include
            ' '%' themselves to match a prefix; without it the test is an exact match. The
            ' parameter is declared VarChar(30).
            If parPlanCode <> Nothing Then
                qryEx += " And PV.acvPlanCode Like @parPlanCode  " & vbCrLf
            End If

            ' Same rule as the plan code: wildcards come from the caller, and the value is limited
            ' to 30 characters.
            If parOulCode <> Nothing Then
                qryEx += " And PV.acvOutlayCode Like @parOulCode  " & vbCrLf
            End If

            ' This is the same spliced IN list as for receipts, here applied to the batch creator.
            If parCreateUser <> Nothing Then
                qryEx += " AND CM.CreateUser IN (" & parCreateUser & ")" & vbCrLf
            End If

            ' Payee and memo filters are substring matches. The wildcards are added inside SQL, so
            ' the caller passes plain text. Neither appended string ends with a line break, which
            ' works because each following piece begins with a space.
            If parPayName <> Nothing Then
                qryEx += " AND P.acpPayName LIKE '%' + @parPayName + '%'"
            End If

            If parAcpSubMemo <> Nothing Then
                qryEx += " AND P.acpSubMemo LIKE '%' + @parAcpSubMemo + '%'"
            End If

            ' Equality is tested on actMain only, not actMain1. actMain comes from a LEFT JOIN, so
            ' this condition also drops lines that have no actMain row.
            If parAcmWorkUserNo <> Nothing Then
                qryEx += " AND M.acmWorkUserNo=@parAcmWorkUserNo " & vbCrLf
            End If
        End If

        ' The status condition goes last so it joins whatever WHERE conditions were added above.
        qryEx += qryLeft

        '本期內支出 
        If parTableKind = "1" Then
            If parBatNo < 0 Then

                '產生　實支累計　之　Sql
                qryExAll = " Select " & vbCrLf & _
                    "           IsNull(CM.csmNo,0) As csmNo  " & vbCrLf & _
                    "           , CM.csmYear As acvOutlayYear, '' As acvOutlayCode " & vbCrLf & _
                    "           , ( " & vbCrLf & _
                    "               Select Top 1 Convert(varchar(3), Year(CMD.csmSDate)-1911) + '年' + Convert(varchar(3), Month(CMD.csmSDate)) + '月' +  Convert(varchar(3), Day(CMD.csmSDate)) + '日至'  " & vbCrLf & _
                    "                          + Convert(varchar(3), Year(CMD.csmEDate)-1911) + '年' + Convert(varchar(3), Month(CMD.csmEDate)) + '月' +  Convert(varchar(3), Day(CMD.csmEDate)) + '日'  " & vbCrLf & _
                    "                          + '，合計'  " & vbCrLf & _
                    "                   From cashMain" & parTableKind & " CMD Where CMD.csmYear = CM.csmYear And CMD.csmNo = CM.csmNo " & vbCrLf & _
                    "               ) As CashMemo " & vbCrLf & _
                    "                  , '' As PayName, '' AS acmWorkUserNo " & vbCrLf & _
                    "          , (SELECT SUM(cinMoney) from cashIn CI LEFT JOIN cashOrderNo O ON O.cnPhase='2' AND O.cskKind='" & parCsmKind & "' AND O.cnYear=CI.cinYear AND O.csmNo=CI.cinNo AND O.csCode IN (" & parCsCode & ")) AS MoneyIn--,Null As MoneyIn " & vbCrLf & _
                    "          , Sum(PV.acvMoney) As  MoneyOut " & vbCrLf

                qryExAll += "                  ,Sum(CASE WHEN ISNULL(CD.csmReturnFlag,0)=0 THEN 0 ELSE PV.acvMoney END) AS MoneyOut1 " & vbCrLf

                If parCsmKind = "1" Then
                    qryExAll += "           ,'' AS MoneyLeft " & vbCrLf
                Else
                    qryExAll &= "           , (  " & vbCrLf & _
                    "               Select IsNull(Sum(cinMoney),0)  " & vbCrLf & _
                    "                               -( Select IsNull(Sum(csmMoney),0) From cashMain" & parTableKind & " C LEFT JOIN cashOrderNo O ON O.cnPhase='" & IIf(parTableKind = "", "0", parTableKind) & "' AND O.cskKind='" & parCsmKind & "' AND O.cnYear=C.csmYear AND O.csmNo=C.csmNo Where C.csmYear=CM.csmYear And C.csmNo<=CM.csmNo AND O.csCode IN (" & parCsCode & "))   " & vbCrLf & _
                    "                       From CashIn CI LEFT JOIN cashOrderNo O ON O.cnPhase='2' AND O.cskKind='0' AND O.cnYear=CI.cinYear AND O.csmNo=CI.cinNo Where IsNull(csmYear, cinYear)=@parCsmYear And IsNull(CI.csmNo,0) <= CM.csmNo  AND O.csCode IN (" & parCsCode & ")  " & vbCrLf & _
                    "               ) As MoneyLeft  " & vbCrLf
                End If

                qryExAll &= "           , '' As csmInFlag " & vbCrLf & _
                    "           , '' As acvPlanCode, '' As PlanName  " & vbCrLf & _
                    "           , '' As OulCode1,  '' As OulName1 " & vbCrLf & _
                    "           , '' As OulCode2,  '' As OulName2 " & vbCrLf & _
                    "           , '' As OulCode3,  '' As OulName3 " & vbCrLf & _
                    "           , '' As OulCode4,  '' As OulName4 " & vbCrLf & _
                    "           , 3 As OrderFlag " & vbCrLf & _
                    "           , Null As CashDate " & vbCrLf & _
                    "           , NULL AS cnOrderNo,NULL AS acpSubMemo " & vbCrLf & _
                    " From cashMain" & parTableKind & " CM  " & vbCrLf & _
                    "           Join cashDtl" & parTableKind & " CD On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & vbCrLf & _
                    "           Join actPayVisa PV On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo " & vbCrLf & _
                    "                             And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                    "                             And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                    "           Join actPay P On PV.acmYear=P.acmYear And PV.acmNo=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo " & vbCrLf & _
                    "           left Join   " & vbCrLf & _
                    "               ( actMain M Left Join actMain1 M1 On M.acmYear =@parCsmYear And M1.acmYear=M.acmYear and M1.acmNo=M.acmNo ) " & vbCrLf & _
                    "               On P.acmYear=IsNull(M1.acmYear, M.acmYear) And P.acmNo=IsNull(M1.acmNo, M.acmNo) And P.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf & _
                    "           INNER JOIN cashOrderNo O ON O.cnPhase='" & IIf(parTableKind = "1", parTableKind, "0") & "' AND O.cskKind='" & parCsmKind & "' AND O.cnYear=CM.csmYear AND O.csmNo=CM.csmNo AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
                    " Where CM.csmYear=@parCsmYear  " & vbCrLf

                qryExAll += " And CM.csmSDate >=@parSDate And CM.csmSDate<=@parEDate  " & vbCrLf

                If parCsmKind = "1" Then
                    qryExAll += " AND CM.csmKind='1' " & vbCrLf
                Else
                    qryExAll += " AND CM.csmKind NOT IN ('1','2') " & vbCrLf
                End If

                If parBgtDepNo <> Nothing Then
                    qryExAll += " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) = @parBgtDepNo " & vbCrLf
                End If

                If parWorkUnitNo <> Nothing Then
                    qryExAll += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkUnitNo " & vbCrLf
                End If

                If parPlanCode <> Nothing Then
                    qryExAll += " And PV.acvPlanCode Like @parPlanCode  " & vbCrLf
                End If

                If parOulCode <> Nothing Then
                    qryExAll += " And PV.acvOutlayCode Like @parOulCode  " & vbCrLf
                End If

                If parCreateUser <> Nothing Then
                    qryExAll += " AND CM.CreateUser IN (" & parCreateUser & ")" & vbCrLf
                End If

                qryExAll += " Group By  CM.csmYear,CM.csmNo   "
            End If
        End If

        '所有子查詢的 Select 欄位 -------
        qrySelAll = " Select " & vbCrLf & _
            "       (Case When CashDate Is Not Null Then Convert(varchar(10), Month(CashDate)) + '/' + Convert(varchar(10), Day(CashDate))  " & vbCrLf & _
            "               Else ''  " & vbCrLf & _
            "        End) As CashDate  " & vbCrLf & _
            "       , IsNull(PlanName,'') + IsNull(OulName1,'') + IsNull(OulName2,'') + IsNull(OulName3,'') + IsNull(OulName4,'') As SubjectTitle  " & vbCrLf & _
            "       , CashMemo, PayName,acmWorkUserNo, MoneyIn, MoneyOut,MoneyOut1, MoneyLeft, acvOutlayYear  " & vbCrLf & _
            "       , " & qryCDate & " As CDate " & vbCrLf & _
            "       , " & qryRptTitle & " As RptTitle " & vbCrLf & _
            "       ,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "       , cnOrderNo,acpSubMemo " & vbCrLf & _
            "   From (  " & vbCrLf


        '依序轉合   sql 轉合   Sum -前期結存、 In- 本期撥入零用金、 Ex-本期實支
        qrySelAll &= qrySum & vbCrLf & IIf(If(qrySum, "") <> "", "UNION", "") & vbCrLf
        ' With the opening-balance pair present, the text reads qrySum UNION qryIn UNION ALL
        ' qryEx, evaluated left to right, so only the first two parts are de-duplicated. In batch
        ' mode or for kind "1" both are empty and DS is qryEx alone. Each joiner is written only
        ' when the part before it is non-empty, which keeps a dangling UNION out of the text.
        qrySelAll &= qryIn & vbCrLf & IIf(If(qryIn, "") <> "", " Union ALL", "") & vbCrLf & qryEx & vbCrLf

        ' The order uses DS.CashDate, the datetime column inside the derived table, not the "M/D"
        ' text of the same name in the select list. Sorting that text would put "10/1" before
        ' "9/30". csmNo then OrderFlag put the opening row (0, 0) ahead of everything else.
        qrySelAll &= " ) DS Order By csmNo, OrderFlag, DS.CashDate "

        ' No connection is set here. Whoever executes the command, such as GetDbTable in
        ' GetCash01DT, must supply one.
        Dim SqlCm As New SqlClient.SqlCommand()

        With SqlCm
            .CommandType = CommandType.Text
            .CommandText = qrySelAll  '產生 SqlCommand.CommandText

            With .Parameters
                ' These four parameters are bound on every call. @parSDateText appears only in
                ' qrySum, and the date bounds are not referenced in batch mode; the text simply
                ' ignores those it does not use.
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                SqlCm.Parameters("@parCsmYear").Value = parCsmYear

                .Add(New SqlClient.SqlParameter("@parSDate", SqlDbType.DateTime))
                ' An empty converted date is bound as DBNull rather than text, so the date
                ' comparisons above return no rows instead of failing a conversion.
                SqlCm.Parameters("@parSDate").Value = IIf(If(S1, "") <> "", S1, DBNull.Value) '起始撥交日

                ' The caller's original text, not the converted date, is used for the caption of
                ' the opening row; Nothing becomes an empty string.
                .Add(New SqlClient.SqlParameter("@parSDateText", SqlDbType.NVarChar))
                SqlCm.Parameters("@parSDateText").Value = If(parSDate, "")

                .Add(New SqlClient.SqlParameter("@parEDate", SqlDbType.DateTime))
                SqlCm.Parameters("@parEDate").Value = IIf(If(S2, "") <> "", S2, DBNull.Value) '截止撥交日

                ' Each optional parameter is added under the same test that added its condition,
                ' keeping text and parameters in step. In batch mode they may be bound although
                ' their conditions were skipped.
                If parWorkUnitNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkUnitNo", SqlDbType.VarChar))
                    SqlCm.Parameters("@parWorkUnitNo").Value = parWorkUnitNo
                End If

                If parBgtDepNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtDepNo", SqlDbType.VarChar))
                    SqlCm.Parameters("@parBgtDepNo").Value = parBgtDepNo
                End If

                If parPlanCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parPlanCode", SqlDbType.VarChar, 30))
                    SqlCm.Parameters("@parPlanCode").Value = parPlanCode
                End If

                If parOulCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar, 30))
                    SqlCm.Parameters("@parOulCode").Value = parOulCode
                End If

                ' This test is equivalent to parBatNo >= 0, so @parBatNo exists exactly when the
                ' batch condition is in the text.
                If parBatNo > -1 Then
                    .Add(New SqlClient.SqlParameter("@parBatNo", SqlDbType.SmallInt))
                    SqlCm.Parameters("@parBatNo").Value = parBatNo
                End If

                If parPayName <> Nothing Then
                    ' String parameters with a declared size are truncated by SqlParameter to 100
                    ' and 255 characters before the LIKE match is run.
                    .Add(New SqlClient.SqlParameter("@parPayName", SqlDbType.NVarChar, 100))
                    SqlCm.Parameters("@parPayName").Value = parPayName
                End If

                If parAcpSubMemo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcpSubMemo", SqlDbType.NVarChar, 255))
                    SqlCm.Parameters("@parAcpSubMemo").Value = parAcpSubMemo
                End If

                If parAcmWorkUserNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWorkUserNo", SqlDbType.VarChar))
                    SqlCm.Parameters("@parAcmWorkUserNo").Value = parAcmWorkUserNo
                End If
            End With
        End With

        ' The caller owns the returned command and is responsible for executing and disposing it.
        Return SqlCm

    End Function

    ''' <summary>
    ''' GetCash01DT passes every argument through to GetCash01SqlCm unchanged and executes the
    ''' command it gets back. The same input rules therefore apply, including the pre-quoted lists
    ''' expected in parCsCode and parCreateUser.
    ''' </summary>
    Public Shared Function GetCash01DT(ByVal parCsmYear As Integer, ByVal parSDate As String, ByVal parEDate As String, ByVal parCsCode As String _
                                       , Optional ByVal parBgtDepNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing _
                                       , Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                                       , Optional ByVal parBatNo As Integer = -1 _
                                       , Optional ByVal parTableKind As String = "" _
                                       , Optional ByVal parCsmKind As String = "0" _
                                       , Optional ByVal parCreateUser As String = Nothing _
                                       , Optional ByVal parTableName As String = "" _
                                       , Optional ByVal parPayName As String = Nothing _
                                       , Optional ByVal parAcpSubMemo As String = Nothing _
                                       , Optional ByVal parStatus As String = Nothing _
                                       , Optional ByVal parAcmWorkUserNo As String = Nothing _
                                       ) As DataTable

        Return ToolsFun.MsDbFun.GetDbTable(GetCash01SqlCm(parCsmYear, parSDate, parEDate, parCsCode _
                                                 , parBgtDepNo, parWorkUnitNo _
                                                 , parPlanCode, parOulCode, parBatNo _
                                                 , parTableKind _
                                                 , parCsmKind _
                                                 , parCreateUser _
                                                 , parTableName _
                                                 , parPayName _
                                                 , parAcpSubMemo _
                                                 , parStatus _
                                                 , parAcmWorkUserNo), Nothing, Nothing, -1)

    End Function

    Public Shared Function GetCash02SqlCm(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal tableKind As String = Nothing _
                                           , Optional ByVal parCsmKind As String = "0" _
                                           , Optional ByVal parCsCode As String = Nothing) As SqlClient.SqlCommand

        ' PreMoney and InMoney share one cut-off: the csmEDate of the highest earlier batch number
        ' (below @parCsmNo) in phase '1' for this kind and these codes. When there is no earlier
        ' batch, this batch's csmSDate is used instead. PreMoney sums receipts up to and including
        ' the cut-off; InMoney sums those after it, up to this batch's csmEDate. Dates are
        ' compared as CONVERT style 111 text (yyyy/mm/dd), which sorts the same way as the dates
        ' themselves.
        Dim qryStrSql As String = ""
        ' PreTotalPay sums visa amounts of earlier batches whose pass and return flags are '1' or
        ' NULL. It skips any detail that also appears in the current batch, so that detail is not
        ' counted twice. DISTINCT PV.* collapses visa lines reached through several detail rows.
        ' The RIGHT OUTER JOIN lets details without a visa contribute NULL, which SUM ignores.
        Dim qryStrSql2 As String = ""

        '先把 前一批的 期差,已確認的零用金，也要累加，才是正本清源的 期初 
        qryStrSql = _
        "SELECT DISTINCT codCodeVer,planCode,MAX(planName) AS planName,SUM(acvMoney) AS acvMoney,Level AS SpaceCnt,csmNo, " & vbCrLf & _
            "				'中華民國 '+ CONVERT(CHAR(3),YEAR(MAX(csmSDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(csmSDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(csmSDate))) +'日' + " & vbCrLf & _
            "				'至 '+CONVERT(CHAR(3),YEAR(MAX(csmEDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(csmEDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(csmEDate))) +'日' AS CDate, " & vbCrLf & _
            "               (SELECT SUM(cinMoney) " & vbCrLf & _
            "                FROM CashIn CI INNER JOIN cashOrderNo O " & vbCrLf & _
            "                  ON O.cnPhase='2' AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "                 AND O.cskKind='" & parCsmKind & "' AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo " & vbCrLf & _
            "               WHERE CONVERT(CHAR(10),cinDate,111) <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "															     AND csmNo=( " & vbCrLf & _
            "															  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "															     AND O.cskKind='" & parCsmKind & "' " & vbCrLf & _
            "															     AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "															     AND csmNo < @parCsmNo " & vbCrLf & _
            "															  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "                ) AS PreMoney, " & vbCrLf & _
            "                (SELECT ISNULL(SUM(cinMoney),0) " & vbCrLf & _
            "                 FROM CashIn INNER JOIN cashOrderNo O ON O.cnPhase='2' AND O.cskKind='" & parCsmKind & "' " & vbCrLf & _
            "                  AND O.cnYear=cinYear AND cinNo=O.csmNo AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "                 WHERE CONVERT(CHAR(10),cinDate,111) > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "															     AND csmNo=( " & vbCrLf & _
            "															  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "															     AND O.cskKind='" & parCsmKind & "' " & vbCrLf & _
            "															     AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "															     AND csmNo < @parCsmNo " & vbCrLf & _
            "															  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "                                                         AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),csmEDate,111) " & vbCrLf & _
            "                ) AS InMoney, " & vbCrLf & _
            "                csmMoney AS TotalOutMoney, " & vbCrLf & _
            "                (  " & vbCrLf & _
            "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
            "                   FROM ( " & vbCrLf & _
            "                   SELECT DISTINCT PV.* " & vbCrLf & _
            "					FROM   actPayVisa PV " & vbCrLf & _
            "										  RIGHT OUTER JOIN cashDtl" & tableKind & " C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "															 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "															 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "															 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind='" & parCsmKind & "' AND csCode IN (" & parCsCode & ") AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "					WHERE C.csmNo < @parCsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
            "					AND NOT EXISTS( " & vbCrLf & _
            "					SELECT 1 FROM " & vbCrLf & _
            "					( " & vbCrLf & _
            "						SELECT PV.* " & vbCrLf & _
            "						FROM   actPayVisa PV " & vbCrLf & _
            "						  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "									 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "									 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "									 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "									 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "						 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind='" & parCsmKind & "' AND csCode IN (" & parCsCode & ") AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "						WHERE C.csmNo = @parCsmNo " & vbCrLf & _
            "					) A " & vbCrLf & _
            "					 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
            "								 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
            "								 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
            "								 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
            "								 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
            "					) " & vbCrLf & _
            "                   ) B " & vbCrLf & _
            "				) AS PreTotalPay,csmKind,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "               ,(CASE WHEN SUM(DS.acpPayCnt)=0 THEN '' ELSE CONVERT(VARCHAR,SUM(DS.acpPayCnt)) END) AS acpPayCnt " & vbCrLf & _
            "               ,'' AS acvMemo,'' AS acmWordNum  " & vbCrLf & _
            "               ,MAX(cYear) AS cYear,'' AS cMonth,'' AS cDay " & vbCrLf & _
            "               ,DS.csmBatchNo " & vbCrLf & _
            "               ,0 AS acmYear, 0 AS acmNo, 0 AS acvNo, 0 AS acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo " & vbCrLf & _
            "FROM " & vbCrLf & _
            "( " & vbCrLf & _
            "	SELECT " & vbCrLf & _
            "		P.codCodeVer " & vbCrLf & _
            "		,(CASE WHEN O.oulOutlayCode IS NOT NULL THEN P.plnPlanCode +'.'+ O.oulOutlayCode ELSE P.plnPlanCode END) AS planCode " & vbCrLf & _
            "		,(CASE WHEN P.plnLevel=3 THEN plnAliasNo " & vbCrLf & _
            "			   WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayCode " & vbCrLf & _
            "			   --WHEN LEN(O.oulOutlayCode)=2 THEN O.oulOutlayCode+'00' " & vbCrLf & _
            "		  ELSE SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) END) +' '+ " & vbCrLf & _
            "		 (CASE WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayName ELSE P.plnPlanName END) + " & vbCrLf & _
            "		 (CASE WHEN O.oulLevel=1 THEN '-' + SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) ELSE '' END) AS planname " & vbCrLf & _
            "		,CD.acvMoney " & vbCrLf & _
            "		,P.plnplancode,O.oulOutlayCode,ISNULL(oulLevel+1,plnLevel-3) AS Level,csmNo,csmSDate,csmEDate " & vbCrLf & _
            "       ,CD.csmMoney,CD.csmKind,CD.acpPayCnt,CD.acvMemo,CD.acmWordNum,CD.cYear " & vbCrLf & _
            "       ,CD.csmBatchNo " & vbCrLf & _
            "	FROM " & vbCrLf & _
            "	( " & vbCrLf & _
            "		 SELECT " & vbCrLf & _
            "				 PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
            "			   , ISNULL(ISNULL(P.acpSubMemo,PV.acvMemo),P.acpMemo) AS acvMemo, PV.acvMoney, CM.csmMoney,CM.csmSDate, CM.csmEDate, CM.csmNo,CM.csmKind, CM.csmBatchNo " & vbCrLf & _
            "			   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf & _
            "              , ISNULL(P.acpPayCnt,0) AS acpPayCnt, YEAR(csmSDate)-1911 AS cYear " & vbCrLf & _
            "		  FROM  cashMain" & tableKind & " CM " & vbCrLf & _
            "			   JOIN  cashDtl" & tableKind & " CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo " & vbCrLf & _
            "			   JOIN  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
            "							   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2  " & vbCrLf & _
            "							   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo " & vbCrLf & _
            "			   JOIN actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo " & vbCrLf & _
            "			   LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
            "		 WHERE ISNULL(P.acpPayKind,'0') <>'1' AND  CM.csmYear = @parCsmYear AND CM.csmNo = @parCsmNo --AND ISNULL(CD.csmReturnFlag,'0') = '1' " & vbCrLf

        ' This join fan-out produces the subtotals. A detail row joins every codPlanCode row whose
        ' code is a prefix of its plan code: plnLevel 3 or above, or any level when the outlay
        ' code is empty. At its own plan code it also joins every codOutlayCode row whose code is
        ' a prefix of its outlay code. A 500 line coded 02030101 thus adds 500 to each matching
        ' plan row and to outlay rows 02, 0203, 020301 and 02030101 where they exist; GROUP BY
        ' sums each. Level is oulLevel+1 for outlay rows, else plnLevel-3.
        qryStrSql += _
            "	) AS CD " & vbCrLf & _
            "	JOIN codPlanCode P ON CD.acvOutlayYear=P.codCodeVer AND CD.acvPlanCode LIKE P.plnPlanCode + '%' AND (plnLevel >= 3 or isnull(CD.acvOutlayCode,'')='') --AND plnLevel < 5 " & vbCrLf & _
            "	LEFT OUTER JOIN " & vbCrLf & _
            "	(	--select 98 as codcodever,NULL as ouloutlayCode,NULL as oulOutlayName,0 as oullevel " & vbCrLf & _
            "		--UNION " & vbCrLf & _
            "		SELECT codCodeVer,oulOutlayCode,oulOutlayName,oulLevel " & vbCrLf & _
            "		FROM codOutlayCode " & vbCrLf & _
            "	)  O " & vbCrLf & _
            "	ON P.codCodeVer=ISNULL(O.codCodeVer,P.codCodeVer) " & vbCrLf & _
            "	   AND CD.acvPlanCode = P.plnPlanCode AND CD.acvOutlayCode LIKE ISNULL(O.oulOutlayCode,'')+'%' " & vbCrLf & _
            ")  DS " & vbCrLf & _
            "GROUP BY codCodeVer,planCode,Level,csmNo,csmMoney,csmSDate,csmEDate,csmKind,csmBatchNo " & vbCrLf & _
            "--ORDER BY codCodeVer,planCode " & vbCrLf

        ' The detail half uses the same inner selection, but plan and outlay codes must match
        ' exactly, so each visa line joins once and keeps its own amount, memo and voucher word
        ' number. The word number gets '-' and acmNo1 appended when an actMain1 row exists. Its
        ' date parts are the ROC mark date from acpMarkDate. SpaceCnt is fixed at 9999. A detail's
        ' planCode equals that of its outlay subtotal, and the final ORDER BY sorts by codCodeVer,
        ' planCode, SpaceCnt, so each detail group prints right after its subtotal.
        qryStrSql2 = _
            "SELECT DISTINCT codCodeVer,planCode,MAX(planName) AS planName,acvMoney,9999 AS SpaceCnt,csmNo, " & vbCrLf & _
            "				'中華民國 '+ CONVERT(CHAR(3),YEAR(MAX(csmSDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(csmSDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(csmSDate))) +'日' + " & vbCrLf & _
            "				'至 '+CONVERT(CHAR(3),YEAR(MAX(csmEDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(csmEDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(csmEDate))) +'日' AS CDate, " & vbCrLf & _
            "               (SELECT SUM(cinMoney) " & vbCrLf & _
            "                FROM CashIn CI INNER JOIN cashOrderNo O " & vbCrLf & _
            "                  ON O.cnPhase='2' AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "                 AND O.cskKind='" & parCsmKind & "' AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo " & vbCrLf & _
            "               WHERE CONVERT(CHAR(10),cinDate,111) <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "															     AND csmNo=( " & vbCrLf & _
            "															  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "															     AND O.cskKind='" & parCsmKind & "' " & vbCrLf & _
            "															     AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "															     AND csmNo < @parCsmNo " & vbCrLf & _
            "															  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "                ) AS PreMoney, " & vbCrLf & _
            "                (SELECT ISNULL(SUM(cinMoney),0) " & vbCrLf & _
            "                 FROM CashIn INNER JOIN cashOrderNo O ON O.cnPhase='2' AND O.cskKind='" & parCsmKind & "' " & vbCrLf & _
            "                  AND O.cnYear=cinYear AND cinNo=O.csmNo AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "                 WHERE CONVERT(CHAR(10),cinDate,111) > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "															     AND csmNo=( " & vbCrLf & _
            "															  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "															     AND O.cskKind='" & parCsmKind & "' " & vbCrLf & _
            "															     AND O.csCode IN (" & parCsCode & ") " & vbCrLf & _
            "															     AND csmNo < @parCsmNo " & vbCrLf & _
            "															  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "                                                         AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),csmEDate,111) " & vbCrLf & _
            "                ) AS InMoney, " & vbCrLf & _
            "                csmMoney AS TotalOutMoney, " & vbCrLf & _
            "                ( " & vbCrLf & _
            "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
            "                   FROM ( " & vbCrLf & _
            "                   SELECT DISTINCT PV.* " & vbCrLf & _
            "					FROM   actPayVisa PV " & vbCrLf & _
            "										  RIGHT OUTER JOIN cashDtl" & tableKind & " C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "															 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "															 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "															 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind='" & parCsmKind & "' AND csCode IN (" & parCsCode & ") AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "					WHERE C.csmNo < @parCsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
            "					AND NOT EXISTS( " & vbCrLf & _
            "					SELECT 1 FROM " & vbCrLf & _
            "					( " & vbCrLf & _
            "						SELECT PV.* " & vbCrLf & _
            "						FROM   actPayVisa PV " & vbCrLf & _
            "						  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "									 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "									 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "									 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "									 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "						 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind='" & parCsmKind & "' AND csCode IN (" & parCsCode & ") AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "						WHERE C.csmNo = @parCsmNo " & vbCrLf & _
            "					) A " & vbCrLf & _
            "					 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
            "								 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
            "								 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
            "								 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
            "								 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
            "					) " & vbCrLf & _
            "                   ) B " & vbCrLf & _
            "				) AS PreTotalPay,csmKind,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "                ,(CASE WHEN DS.acpPayCnt=0 THEN '' ELSE CONVERT(VARCHAR,DS.acpPayCnt) END) AS acpPayCnt " & vbCrLf & _
            "                ,DS.acvMemo,DS.acmWordNum " & vbCrLf & _
            "                ,CONVERT(VARCHAR,DS.cYear) AS cYear ,CONVERT(VARCHAR,DS.cMonth) AS cMonth ,CONVERT(VARCHAR,DS.cDay) AS cDay " & vbCrLf & _
            "                ,DS.csmBatchNo " & vbCrLf & _
            "                ,DS.acmYear, DS.acmNo, DS.acvNo, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
            "FROM " & vbCrLf & _
            "( " & vbCrLf & _
            "	SELECT " & vbCrLf & _
            "		P.codCodeVer " & vbCrLf & _
            "		,(CASE WHEN O.oulOutlayCode IS NOT NULL THEN P.plnPlanCode +'.'+ O.oulOutlayCode ELSE P.plnPlanCode END) AS planCode " & vbCrLf & _
            "		,(CASE WHEN P.plnLevel=3 THEN plnAliasNo " & vbCrLf & _
            "			   WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayCode " & vbCrLf & _
            "			   --WHEN LEN(O.oulOutlayCode)=2 THEN O.oulOutlayCode+'00' " & vbCrLf & _
            "		  ELSE SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) END) +' '+ " & vbCrLf & _
            "		 (CASE WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayName ELSE P.plnPlanName END) + " & vbCrLf & _
            "		 (CASE WHEN O.oulLevel=1 THEN '-' + SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) ELSE '' END) AS planname " & vbCrLf & _
            "		,CD.acvMoney " & vbCrLf & _
            "		,P.plnplancode,O.oulOutlayCode,ISNULL(oulLevel+1,plnLevel-3) AS Level,csmNo,csmSDate,csmEDate " & vbCrLf & _
            "       ,CD.csmMoney,CD.csmKind ,CD.acpPayCnt,CD.acvMemo,CD.acmWordNum  " & vbCrLf & _
            "       ,CD.cYear,CD.cMonth,CD.cDay " & vbCrLf & _
            "       ,CD.csmBatchNo " & vbCrLf & _
            "       ,CD.acmYear, CD.acmNo, CD.acvNo, CD.acpPayYear, CD.acpPayNo, CD.acvSubNo " & vbCrLf & _
            "	FROM " & vbCrLf & _
            "	( " & vbCrLf & _
            "		 SELECT " & vbCrLf & _
            "				 PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
            "			   , ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo, PV.acvMoney, CM.csmMoney,CM.csmSDate, CM.csmEDate, CM.csmNo,CM.csmKind, CM.csmBatchNo " & vbCrLf & _
            "			   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
            "              , ISNULL(P.acpPayCnt,0) AS acpPayCnt " & vbCrLf & _
            "              , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) " & vbCrLf & _
            "              + ISNULL('-'+CONVERT(VARCHAR,(SELECT TOP 1 acmNo1 FROM actMain1 M1 WHERE M1.acmYear=M.acmYear AND M1.acmNo=M.acmNo)),'')  As acmWordNum " & vbCrLf & _
            "              --, YEAR(csmSDate)-1911 AS cYear,MONTH(csmSDate) AS cMonth,DAY(csmSDate) AS cDay " & vbCrLf & _
            "              , YEAR(P.acpMarkDate)-1911 AS cYear,MONTH(P.acpMarkDate) AS cMonth,DAY(P.acpMarkDate) AS cDay " & vbCrLf & _
            "		  FROM  cashMain" & tableKind & " CM " & vbCrLf & _
            "			   JOIN  cashDtl" & tableKind & " CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo " & vbCrLf & _
            "			   JOIN  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
            "							   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
            "							   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo " & vbCrLf & _
            "			   JOIN actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo " & vbCrLf & _
            "			   LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
            "		 WHERE ISNULL(P.acpPayKind,'0') <>'1' AND  CM.csmYear = @parCsmYear AND CM.csmNo = @parCsmNo " & vbCrLf

        ' The ORDER BY at the end of this half sorts the whole UNION ALL result. SQL Server allows
        ' ORDER BY only after the last member of a union, so the first half must not carry one.
        ' Column names come from the first SELECT, so both halves must keep the same column order.
        qryStrSql2 += _
            "	) AS CD " & vbCrLf & _
            "	JOIN codPlanCode P ON CD.acvOutlayYear=P.codCodeVer AND CD.acvPlanCode = P.plnPlanCode AND (plnLevel >= 3 or isnull(CD.acvOutlayCode,'')='') --AND plnLevel < 5 " & vbCrLf & _
            "	LEFT OUTER JOIN " & vbCrLf & _
            "	(	--select 98 as codcodever,NULL as ouloutlayCode,NULL as oulOutlayName,0 as oullevel " & vbCrLf & _
            "		--UNION " & vbCrLf & _
            "		SELECT codCodeVer,oulOutlayCode,oulOutlayName,oulLevel " & vbCrLf & _
            "		FROM codOutlayCode " & vbCrLf & _
            "	)  O " & vbCrLf & _
            "	ON P.codCodeVer=ISNULL(O.codCodeVer,P.codCodeVer) " & vbCrLf & _
            "	   AND CD.acvPlanCode = P.plnPlanCode AND CD.acvOutlayCode = ISNULL(O.oulOutlayCode,'') " & vbCrLf & _
            ")  DS " & vbCrLf & _
            "GROUP BY codCodeVer,planCode,acvMoney,Level,csmNo,csmMoney,csmSDate,csmEDate,csmKind,DS.acpPayCnt,DS.acvMemo,acmWordNum,DS.cYear,DS.cMonth,DS.cDay,DS.csmBatchNo " & vbCrLf & _
            "         ,DS.acmYear, DS.acmNo, DS.acvNo, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
            "ORDER BY codCodeVer,planCode,SpaceCnt " & vbCrLf

        Dim SqlCm As New SqlClient.SqlCommand()

        With SqlCm

            .CommandType = CommandType.Text

            ' UNION ALL keeps every row, so a subtotal row and a detail row are never merged even
            ' when all their values happen to coincide.
            .CommandText = (qryStrSql & " UNION ALL " & vbCrLf & qryStrSql2)

            With .Parameters

                ' Only year and batch number are parameters; kind and codes are already in the
                ' text. Both are SmallInt, so values outside -32768 to 32767 fail when the command
                ' is executed.
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                SqlCm.Parameters("@parCsmYear").Value = parCsmYear

                .Add(New SqlClient.SqlParameter("@parCsmNo", SqlDbType.SmallInt))
                SqlCm.Parameters("@parCsmNo").Value = parCsmNo

            End With

        End With

        Return SqlCm


    End Function


    ''' <summary>
    ''' GetCash02DT fixes tableKind to "1" (history tables) and the kind to "0". parCsCode is still
    ''' spliced into the text, so it must be quoted literals.
    ''' </summary>
    Public Shared Function GetCash02DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsCode As String) As DataTable

        Return ToolsFun.MsDbFun.GetDbTable(GetCash02SqlCm(parCsmYear, parCsmNo, "1", "0", parCsCode), Nothing, Nothing, -1)

    End Function

    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 零用金清單 其用於報表資料來源 (兩段式報表報表)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash02editSql() As String

        '用途別可顯示到第5層 If-R1, R2 取代 oulLevel <2
        Dim strSQL As String = ""
        ' GetCash02editSql follows the same subtotal-plus-detail layout as GetCash02SqlCm, but
        ' always over cashMain1/cashDtl1. It returns bare text with @parCsmYear, @parCsmNo,
        ' @parCsCode and @parCsmKind placeholders, which GetCash02editDT binds. Every lookup here
        ' is also confined to @parCsmYear. Because @parCsCode is a single parameter, IN
        ' (@parCsCode) compares against one value; a comma-separated list would be compared as one
        ' whole string.
        Dim strSQL2 As String = ""


        ' The printed period CDate comes from QcsmSDate/QcsmEDate of subquery Q, not from the
        ' batch's own dates. Receipts and earlier payments are split as in GetCash02SqlCm.
        ' PreMoney runs up to the previous batch's end date, and InMoney runs from there to this
        ' batch's csmEDate. PreTotalPay covers earlier batches of the same year, excluding details
        ' reused in this batch. cnOrderBatchNo is part of the GROUP BY, so two order batch numbers
        ' on one batch would split every subtotal in two.
        strSQL = "SELECT DISTINCT codCodeVer,planCode,MAX(planName) AS planName " & vbCrLf & _
                      "               ,SUM(acvMoney) AS acvMoney,Level AS SpaceCnt,DS.csmNo " & vbCrLf & _
            "			    ,'中華民國 '+ CONVERT(CHAR(3),YEAR(MAX(QcsmSDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmSDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmSDate))) +'日' + " & vbCrLf & _
            "				'至 '+CONVERT(CHAR(3),YEAR(MAX(QcsmEDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmEDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmEDate))) +'日' AS CDate " & vbCrLf & _
            "               ,(SELECT SUM(cinMoney) " & vbCrLf & _
            "					FROM CashIn CI INNER JOIN cashOrderNo O " & vbCrLf & _
            "					  ON O.cnPhase='2' AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "					 AND O.cskKind=@parCsmKind AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo " & vbCrLf & _
            "				   WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "                        CONVERT(CHAR(10),cinDate,111) <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "																 AND csmNo=( " & vbCrLf & _
            "																  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "																 AND O.cskKind=@parCsmKind " & vbCrLf & _
            "																 AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "																 AND csmNo < @parCsmNo " & vbCrLf & _
            "                                                                    AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "																  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "					) AS PreMoney " & vbCrLf & _
            "                ,(SELECT ISNULL(SUM(cinMoney),0) " & vbCrLf & _
            "					 FROM CashIn INNER JOIN cashOrderNo O ON O.cnYear=cinYear AND O.cnPhase='2' AND O.cskKind=@parCsmKind " & vbCrLf & _
            "					  AND cinNo=O.csmNo AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "				    WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "					       CONVERT(CHAR(10),cinDate,111) > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "																 AND csmNo=( " & vbCrLf & _
            "																  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "																 AND O.cskKind=@parCsmKind " & vbCrLf & _
            "																 AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "																 AND csmNo < @parCsmNo " & vbCrLf & _
            "                                                                    AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "																  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "															 AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),csmEDate,111) " & vbCrLf & _
            "					) AS InMoney " & vbCrLf & _
            "                , csmMoney AS TotalOutMoney " & vbCrLf & _
            "                , ( " & vbCrLf & _
            "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
            "                   FROM ( " & vbCrLf & _
            "                   SELECT DISTINCT PV.* " & vbCrLf & _
            "					FROM   actPayVisa PV " & vbCrLf & _
            "										  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "																 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "																 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "																 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "					WHERE C.csmYear =@parCsmYear AND --1000121 " & vbCrLf & _
            "                         C.csmNo < @parCsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
            "					AND NOT EXISTS( " & vbCrLf & _
            "					SELECT 1 FROM " & vbCrLf & _
            "					( " & vbCrLf & _
            "						SELECT PV.* " & vbCrLf & _
            "						FROM   actPayVisa PV " & vbCrLf & _
            "						  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "									 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "									 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "									 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "									 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "						 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "						WHERE C.csmYear =@parCsmYear AND --1000121 " & vbCrLf & _
            "                             C.csmNo = @parCsmNo " & vbCrLf & _
            "					) A " & vbCrLf & _
            "					 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
            "								 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
            "								 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
            "								 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
            "								 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
            "					) " & vbCrLf & _
            "                   ) B " & vbCrLf & _
            "				) AS PreTotalPay " & vbCrLf & _
            "               ,csmKind,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "               ,(CASE WHEN SUM(DS.acpPayCnt)=0 THEN '' ELSE CONVERT(VARCHAR,SUM(DS.acpPayCnt)) END) AS acpPayCnt " & vbCrLf & _
            "               ,'' AS acvMemo,'' AS acmWordNum " & vbCrLf & _
            "               ,MAX(cYear) AS cYear,'' AS cMonth,'' AS cDay " & vbCrLf & _
            "               ,DS.csmBatchNo, DS.cnOrderBatchNo " & vbCrLf & _
            "               ,0 AS acmYear, 0 AS acmNo, 0 AS acvNo, 0 AS acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo " & vbCrLf & _
            "FROM " & vbCrLf & _
            "( " & vbCrLf
        ' The middle layer labels each fan-out row. planCode is the plan code, with '.' and the
        ' outlay code appended on outlay rows. The visible label starts with plnAliasNo for
        ' level-3 plans, the outlay code for outlay rows, otherwise the last two characters of the
        ' plan code; the name follows. First-level outlay rows also get '-' and those two
        ' characters, so equal outlay names under different plans stay distinguishable.
        strSQL += "	--第二段 " & vbCrLf & _
                  "	SELECT " & vbCrLf & _
                  "			 P.codCodeVer " & vbCrLf & _
                  "			,(CASE WHEN O.oulOutlayCode IS NOT NULL THEN P.plnPlanCode +'.'+ O.oulOutlayCode ELSE P.plnPlanCode END) AS planCode " & vbCrLf & _
                  "			,(CASE WHEN P.plnLevel=3 THEN plnAliasNo " & vbCrLf & _
                  "				   WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayCode " & vbCrLf & _
                  "			  ELSE SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) END) +' '+ " & vbCrLf & _
                  "			 (CASE WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayName ELSE P.plnPlanName END) + " & vbCrLf & _
                  "			 (CASE WHEN O.oulLevel=1 THEN '-' + SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) ELSE '' END) AS planname " & vbCrLf & _
                  "			, CD.acvMoney " & vbCrLf & _
                  "			, P.plnplancode,O.oulOutlayCode,ISNULL(oulLevel+1,plnLevel-3) AS Level " & vbCrLf & _
                  "			, csmNo,CD.csmSDate,CD.csmEDate " & vbCrLf & _
                  "           , CD.QcsmSDate,CD.QcsmEDate " & vbCrLf & _
                  "			, CD.csmMoney,CD.csmKind " & vbCrLf & _
                  "			, ISNULL(NULLIF(CD.acpPayCnt,''),1) AS acpPayCnt " & vbCrLf & _
                  "           , CD.acvMemo,CD.acmWordNum,CD.cYear " & vbCrLf & _
                  "			, CD.csmBatchNo, CD.cnOrderBatchNo " & vbCrLf & _
                  "	FROM " & vbCrLf & _
                  "	( " & vbCrLf
        ' The inner layer gives one row per visa line of the batch, leaving out payments whose
        ' acpPayKind is '1'. cashOrderNo is inner-joined in phase '1' on year, batch and kind, so
        ' a batch without such an order row yields nothing. Q is one aggregate over this batch's
        ' cashDtl1 rows and the online batches holding the same details. Without GROUP BY it
        ' returns one row, whose MAX(csmYear)/MAX(csmNo) equal the parameters, so every detail row
        ' gets the same earliest and latest online start dates.
        strSQL += "		--第一段 " & vbCrLf & _
                  "		SELECT " & vbCrLf & _
                  "				 PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
                  "			   , ISNULL(ISNULL(P.acpSubMemo,PV.acvMemo),P.acpMemo) AS acvMemo, PV.acvMoney,CM.csmMoney " & vbCrLf & _
                  "              , CM.csmSDate, CM.csmEDate " & vbCrLf & _
                  "              , Q.QcsmSDate, Q.QcsmEDate " & vbCrLf & _
                  "			   , CM.csmNo,CM.csmKind, CM.csmBatchNo, CO.cnOrderBatchNo " & vbCrLf & _
                  "			   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                  "			   , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf & _
                  "			   , ISNULL(NULLIF(P.acpPayCnt,''),0) AS acpPayCnt " & vbCrLf & _
                  "			   , YEAR(CM.csmSDate)-1911 AS cYear " & vbCrLf & _
                  "		FROM  cashMain1 CM " & vbCrLf & _
                  "		   --要 JOIN cashOrderNo 表抓取 個別的 No 號。 In 105/08/25" & vbCrLf & _
                  "		   JOIN  cashOrderNo CO ON CO.cnPhase='1' And CM.csmYear = CO.cnYear And  CM.csmNo = CO.csmNo And CM.csmKind = CO.cskKind" & vbCrLf & _
                  "		   JOIN  cashDtl1 CD On CM.csmYear = CD.csmYear And  CM.csmNo = CD.csmNo " & vbCrLf & _
                  "		   JOIN  actPayVisa PV On CD.acmYear = PV.acmYear And CD.acmNo = PV.acmNo And  CD.acvNo = PV.acvNo " & vbCrLf & _
                  "						   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                  "						   And CD.acpPayYear = PV.acpPayYear And CD.acpPayNo = PV.acpPayNo  And CD.acvSubNo = PV.acvSubNo " & vbCrLf & _
                  "		   JOIN actPay P On PV.acmYear = P.acmYear And P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear = PV.acpPayYear And P.acpPayNo = PV.acpPayNo " & vbCrLf & _
                  "		   LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                  "           LEFT JOIN (Select MAX(D1.csmYear) As csmYear,MAX(D1.csmNo) As csmNo " & vbCrLf & _
                  "							   ,MIN(M.csmSDate) As QcsmSDate,MAX(M.csmSDate) As QcsmEDate " & vbCrLf & _
                  "							FROM cashDtl1 D1 LEFT JOIN (cashDtl D INNER JOIN cashMain M On D.csmYear=M.csmYear And D.csmNo=M.csmNo) " & vbCrLf & _
                  "							On D1.acmYear=D.acmYear And D1.acmNo=D.acmNo And D1.acvNo=D.acvNo And D1.acmNo1=D.acmNo1 " & vbCrLf & _
                  "							And D1.acvNo1=D.acvNo1 And D1.acmNo2=D.acmNo2 And D1.acvNo2=D.acvNo2 " & vbCrLf & _
                  "							And D1.acpPayYear=D.acpPayYear And D1.acpPayNo=D.acpPayNo And D1.acvSubNo=D.acvSubNo " & vbCrLf & _
                  "							And D1.acpPayNo1=D.acpPayNo1 And D1.acvSubNo1=D.acvSubNo1 " & vbCrLf & _
                  "							WHERE D1.csmYear=@parCsmYear And D1.csmNo=@parCsmNo) Q " & vbCrLf & _
                  "					 On CD.csmYear=Q.csmYear And CD.csmNo=Q.csmNo " & vbCrLf & _
                  "		WHERE ISNULL(P.acpPayKind,'0') <>'1' AND  CM.csmYear = @parCsmYear AND CM.csmNo = @parCsmNo " & vbCrLf & _
                  "		--第一段結束 " & vbCrLf
        ' The prefix joins create the per-level fan-out that the GROUP BY below sums. The detail
        ' half uses exact matches instead.
        strSQL += "		) AS CD " & vbCrLf & _
                  "		JOIN codPlanCode P ON CD.acvOutlayYear=P.codCodeVer AND CD.acvPlanCode LIKE P.plnPlanCode + '%' " & vbCrLf & _
                  "         AND (plnLevel >= 3 or isnull(CD.acvOutlayCode,'')='') --AND plnLevel < 5 " & vbCrLf & _
                  "		LEFT OUTER JOIN " & vbCrLf & _
                  "		( " & vbCrLf & _
                  "			SELECT codCodeVer,oulOutlayCode,oulOutlayName,oulLevel " & vbCrLf & _
                  "			FROM codOutlayCode " & vbCrLf & _
                  "		)  O " & vbCrLf & _
                  "		ON P.codCodeVer=ISNULL(O.codCodeVer,P.codCodeVer) " & vbCrLf & _
                  "		   AND CD.acvPlanCode = P.plnPlanCode " & vbCrLf & _
                  "           AND CD.acvOutlayCode LIKE ISNULL(O.oulOutlayCode,'')+'%' " & vbCrLf & _
                  "	--第二段結束 " & vbCrLf
        ' There is one subtotal row per code version, planCode and level within the batch.
        ' csmMoney, the dates, the kind and the batch numbers are constant for a batch and are
        ' listed only so they can be selected.
        strSQL += ")  DS " & vbCrLf & _
                  "GROUP BY codCodeVer, planCode, Level, DS.csmNo, csmMoney,  " & vbCrLf & _
                  "         csmSDate, csmEDate, csmKind, csmBatchNo, cnOrderBatchNo "

        ' In the detail half, SpaceCnt 9999 places each line after the subtotal with the same
        ' planCode. The header subqueries are repeated so detail rows carry the same header values
        ' as subtotal rows.
        strSQL2 = "--第三段計算金額 " & vbCrLf & _
            "SELECT DISTINCT  codCodeVer,planCode " & vbCrLf & _
            "               , MAX(planName) AS planName,acvMoney " & vbCrLf & _
            "               , 9999 AS SpaceCnt,csmNo " & vbCrLf & _
            "			    , '中華民國 '+ CONVERT(CHAR(3),YEAR(MAX(QcsmSDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmSDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmSDate))) +'日' + " & vbCrLf & _
            "				 '至 '+CONVERT(CHAR(3),YEAR(MAX(QcsmEDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmEDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmEDate))) +'日' AS CDate " & vbCrLf & _
            "               , (SELECT SUM(cinMoney) " & vbCrLf & _
            "                    FROM CashIn CI INNER JOIN cashOrderNo O " & vbCrLf & _
            "                      ON O.cnPhase='2' AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "                     AND O.cskKind=@parCsmKind AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo " & vbCrLf & _
            "				    WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "                         CONVERT(CHAR(10),cinDate,111) " & vbCrLf & _
            "                         <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "									     AND csmNo=( " & vbCrLf & _
            "									  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "									     AND O.cskKind=@parCsmKind " & vbCrLf & _
            "									     AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "									     AND csmNo < @parCsmNo " & vbCrLf & _
            "                                        AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "									  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "                  ) AS PreMoney " & vbCrLf & _
            "                , (SELECT ISNULL(SUM(cinMoney),0) " & vbCrLf & _
            "					 FROM CashIn INNER JOIN cashOrderNo O ON O.cnYear=cinYear AND O.cnPhase='2' AND O.cskKind=@parCsmKind " & vbCrLf & _
            "					  AND cinNo=O.csmNo AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "				    WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "					      CONVERT(CHAR(10),cinDate,111) " & vbCrLf & _
            "                          > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "										 AND csmNo=( " & vbCrLf & _
            "									  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "										 AND O.cskKind=@parCsmKind " & vbCrLf & _
            "										 AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "										 AND csmNo < @parCsmNo " & vbCrLf & _
            "                                        AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "									  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "								 AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),csmEDate,111) " & vbCrLf & _
            "                   ) AS InMoney " & vbCrLf & _
            "                , csmMoney AS TotalOutMoney " & vbCrLf & _
            "                , ( " & vbCrLf & _
            "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
            "                      FROM ( " & vbCrLf & _
            "						   SELECT DISTINCT PV.* " & vbCrLf & _
            "							FROM   actPayVisa PV " & vbCrLf & _
            "										  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "																 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "																 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "																 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "					WHERE C.csmYear =@parCsmYear AND --1000121" & vbCrLf & _
            "                         C.csmNo < @parCsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
            "					AND NOT EXISTS( " & vbCrLf & _
            "						SELECT 1 FROM " & vbCrLf & _
            "						( " & vbCrLf & _
            "							SELECT PV.* " & vbCrLf & _
            "							FROM   actPayVisa PV " & vbCrLf & _
            "							  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "										 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "										 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "										 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "										 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "							 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "							WHERE  C.csmYear =@parCsmYear AND --1000121 " & vbCrLf & _
            "                                  C.csmNo = @parCsmNo " & vbCrLf & _
            "						) A " & vbCrLf & _
            "						 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
            "									 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
            "									 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
            "									 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
            "									 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
            "						) " & vbCrLf & _
            "					   ) B " & vbCrLf & _
            "				  ) AS PreTotalPay " & vbCrLf & _
            "                ,csmKind " & vbCrLf & _
            "                ,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "                ,(CASE WHEN DS.acpPayCnt=0 THEN '' ELSE CONVERT(VARCHAR,DS.acpPayCnt) END) AS acpPayCnt " & vbCrLf & _
            "                ,DS.acvMemo,DS.acmWordNum " & vbCrLf & _
            "                ,CONVERT(VARCHAR,DS.cYear) AS cYear ,CONVERT(VARCHAR,DS.cMonth) AS cMonth ,CONVERT(VARCHAR,DS.cDay) AS cDay " & vbCrLf & _
            "                ,DS.csmBatchNo, DS.cnOrderBatchNo " & vbCrLf & _
            "                ,DS.acmYear, DS.acmNo, DS.acvNo, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
            "FROM " & vbCrLf & _
            "( " & vbCrLf
        ' The labels are built exactly as in the subtotal half, but here each row keeps its own
        ' date parts and voucher keys.
        strSQL2 += "	--第二段JOIN計畫及用途別的科目名稱及代碼 " & vbCrLf & _
                   "	SELECT " & vbCrLf & _
                   "			 P.codCodeVer " & vbCrLf & _
                   "			,(CASE WHEN O.oulOutlayCode IS NOT NULL THEN P.plnPlanCode +'.'+ O.oulOutlayCode ELSE P.plnPlanCode END) AS planCode " & vbCrLf & _
                   "			,(CASE WHEN P.plnLevel=3 THEN plnAliasNo " & vbCrLf & _
                   "				   WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayCode " & vbCrLf & _
                   "			  ELSE SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) END) +' '+ " & vbCrLf & _
                   "			 (CASE WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayName ELSE P.plnPlanName END) + " & vbCrLf & _
                   "			 (CASE WHEN O.oulLevel=1 THEN '-' + SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) ELSE '' END) AS planname " & vbCrLf & _
                   "			, CD.acvMoney " & vbCrLf & _
                   "			, P.plnplancode,O.oulOutlayCode,ISNULL(oulLevel+1,plnLevel-3) AS Level " & vbCrLf & _
                   "           , csmNo,CD.csmSDate,CD.csmEDate " & vbCrLf & _
                   "           , CD.QcsmSDate,CD.QcsmEDate " & vbCrLf & _
                   "			, CD.csmMoney,CD.csmKind ,CD.acpPayCnt,CD.acvMemo,CD.acmWordNum " & vbCrLf & _
                   "			, CD.cYear,CD.cMonth,CD.cDay " & vbCrLf & _
                   "			, CD.csmBatchNo, CD.cnOrderBatchNo " & vbCrLf & _
                   "			, CD.acmYear, CD.acmNo, CD.acvNo, CD.acpPayYear, CD.acpPayNo, CD.acvSubNo " & vbCrLf & _
                   "	FROM " & vbCrLf & _
                   "	( " & vbCrLf
        ' cYear, cMonth and cDay come from DM, the online cashMain entry that holds the same
        ' detail. It is matched on the full key, including acpPayNo1/acvSubNo1, and 1911 is
        ' subtracted from the year. Without such an entry the date parts are NULL. The pay count
        ' defaults to 1 here, whereas the subtotal half starts from 0 before summing.
        strSQL2 += "		--第一段零用金清單左方之日期改撈「支付日期」" & vbCrLf & _
                   "		SELECT " & vbCrLf & _
                   "				 PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
                   "			   , ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo, PV.acvMoney, CM.csmMoney " & vbCrLf & _
                   "              , CM.csmSDate,CM.csmEDate " & vbCrLf & _
                   "              , Q.csmSDate AS QcsmSDate,Q.csmEDate AS QcsmEDate " & vbCrLf & _
                   "			   , CM.csmNo,CM.csmKind, CM.csmBatchNo, CO.cnOrderBatchNo " & vbCrLf & _
                   "			   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                   "			   , ISNULL(NULLIF(P.acpPayCnt,''),1) AS acpPayCnt " & vbCrLf & _
                   "			   , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) " & vbCrLf & _
                   "				 + ISNULL('-'+CONVERT(VARCHAR,(SELECT TOP 1 acmNo1 FROM actMain1 M1 WHERE M1.acmYear=M.acmYear AND M1.acmNo=M.acmNo)),'')  As acmWordNum " & vbCrLf & _
                   "			   , YEAR(DM.csmSDate)-1911 AS cYear,MONTH(DM.csmSDate) AS cMonth,DAY(DM.csmSDate) AS cDay " & vbCrLf & _
                   "		FROM  cashMain1 CM " & vbCrLf & _
                   "		   JOIN  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo " & vbCrLf & _
                   "		   --要 JOIN cashOrderNo 表抓取 個別的 No 號。 In 105/08/25" & vbCrLf & _
                   "		   JOIN  cashOrderNo CO ON CO.cnPhase='1' And CM.csmYear = CO.cnYear And  CM.csmNo = CO.csmNo And CM.csmKind = CO.cskKind" & vbCrLf & _
                   "		   JOIN  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
                   "						   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                   "						   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo " & vbCrLf & _
                   "		   JOIN actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo " & vbCrLf & _
                   "		   LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                   "		   LEFT JOIN (cashDtl D INNER JOIN cashMain DM ON D.csmYear=DM.csmYear AND D.csmNo=DM.csmNo) " & vbCrLf & _
                   "				ON CD.acmYear=D.acmYear AND CD.acmNo=D.acmNo AND CD.acvNo=D.acvNo AND CD.acmNo1=D.acmNo1 " & vbCrLf & _
                   "				AND CD.acvNo1=D.acvNo1 AND CD.acmNo2=D.acmNo2 AND CD.acvNo2=D.acvNo2 " & vbCrLf & _
                   "				AND CD.acpPayYear=D.acpPayYear AND CD.acpPayNo=D.acpPayNo AND CD.acvSubNo=D.acvSubNo " & vbCrLf & _
                   "				AND CD.acpPayNo1=D.acpPayNo1 AND CD.acvSubNo1=D.acvSubNo1 " & vbCrLf & _
                   "          LEFT JOIN (SELECT MAX(D1.csmYear) AS csmYear,MAX(D1.csmNo) AS csmNo " & vbCrLf & _
                   "                      ,MIN(M.csmSDate) AS csmSDate,MAX(M.csmSDate) AS csmEDate " & vbCrLf & _
                   "					FROM cashDtl1 D1 LEFT JOIN (cashDtl D INNER JOIN cashMain M ON D.csmYear=M.csmYear AND D.csmNo=M.csmNo) " & vbCrLf & _
                   "					ON D1.acmYear=D.acmYear AND D1.acmNo=D.acmNo AND D1.acvNo=D.acvNo AND D1.acmNo1=D.acmNo1 " & vbCrLf & _
                   "					AND D1.acvNo1=D.acvNo1 AND D1.acmNo2=D.acmNo2 AND D1.acvNo2=D.acvNo2 " & vbCrLf & _
                   "					AND D1.acpPayYear=D.acpPayYear AND D1.acpPayNo=D.acpPayNo AND D1.acvSubNo=D.acvSubNo " & vbCrLf & _
                   "					AND D1.acpPayNo1=D.acpPayNo1 AND D1.acvSubNo1=D.acvSubNo1 " & vbCrLf & _
                   "					WHERE D1.csmYear=@parCsmYear AND D1.csmNo=@parCsmNo) Q " & vbCrLf & _
                   "            ON CD.csmYear=Q.csmYear AND CD.csmNo=Q.csmNo " & vbCrLf & _
                   "		WHERE ISNULL(P.acpPayKind,'0') <>'1' AND  CM.csmYear = @parCsmYear AND CM.csmNo = @parCsmNo " & vbCrLf & _
                   "		--第一段結束 " & vbCrLf
        ' Plan and outlay codes must match exactly, so each line joins only its own leaf codes and
        ' is not multiplied across levels.
        strSQL2 += "	) AS CD " & vbCrLf & _
                   "	JOIN codPlanCode P ON CD.acvOutlayYear=P.codCodeVer AND CD.acvPlanCode = P.plnPlanCode AND (plnLevel >= 3 or isnull(CD.acvOutlayCode,'')='') --AND plnLevel < 5 " & vbCrLf & _
                   "	LEFT OUTER JOIN " & vbCrLf & _
                   "	( " & vbCrLf & _
                   "		SELECT codCodeVer,oulOutlayCode,oulOutlayName,oulLevel " & vbCrLf & _
                   "		FROM codOutlayCode " & vbCrLf & _
                   "	)  O " & vbCrLf & _
                   "	ON P.codCodeVer=ISNULL(O.codCodeVer,P.codCodeVer) " & vbCrLf & _
                   "	   AND CD.acvPlanCode = P.plnPlanCode AND CD.acvOutlayCode = ISNULL(O.oulOutlayCode,'') " & vbCrLf & _
                   "	--第二段結束 " & vbCrLf
        ' Grouping includes the visa keys, so each visa line stays its own row. The closing ORDER
        ' BY sorts the whole union by codCodeVer, planCode, SpaceCnt.
        strSQL2 += ")  DS " & vbCrLf & _
                   "GROUP BY codCodeVer,planCode,acvMoney,Level,csmNo,csmMoney,csmSDate,csmEDate,csmKind,DS.acpPayCnt,DS.acvMemo,acmWordNum,DS.cYear,DS.cMonth,DS.cDay, DS.csmBatchNo, DS.cnOrderBatchNo " & vbCrLf & _
                   "         ,DS.acmYear, DS.acmNo, DS.acvNo, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
                   "ORDER BY codCodeVer,planCode,SpaceCnt " & vbCrLf

        ' The subtotal half has no ORDER BY of its own, which is what lets it stand first in the
        ' union.
        Return strSQL & vbCrLf & "UNION ALL " & vbCrLf & strSQL2
    End Function
    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 零用金清單 其用於報表資料來源 (兩段式報表報表)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash02editSql_NORVIREX() As String

        '用途別可顯示到第5層 If-R1, R2 取代 oulLevel <2
        Dim strSQL As String = ""
        ' GetCash02editSql_NORVIREX takes the same four placeholders as GetCash02editSql, with
        ' these differences. It adds a crName column and a '總計' row from level-1 plans. Level-4
        ' plans are not split by outlay code, and subtotal amounts are kept only on the level-1
        ' row. Batch numbers are rebuilt from cashOrderNo, there is no cnOrderBatchNo column, and
        ' details are also ordered by voucher numbers. The two texts return different column sets,
        ' so a report bound to one cannot read the other.
        Dim strSQL2 As String = ""

        ' crName is the first cashRoster name linked through cashKindUser to this kind and code.
        ' It is a scalar subquery repeated on every row and does not depend on the batch.
        strSQL = "Select DISTINCT codCodeVer, planCode, MAX(planName) As planName " & vbCrLf & _
                      "               , SUM(acvMoney) As acvMoney, Level As SpaceCnt, DS.csmNo " & vbCrLf & _
            "			    ,'中華民國 '+ CONVERT(CHAR(3),YEAR(MAX(QcsmSDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmSDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmSDate))) +'日' + " & vbCrLf & _
            "				'至 '+CONVERT(CHAR(3),YEAR(MAX(QcsmEDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmEDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmEDate))) +'日' AS CDate " & vbCrLf & _
            "               ,(SELECT SUM(cinMoney) " & vbCrLf & _
            "					FROM CashIn CI INNER JOIN cashOrderNo O " & vbCrLf & _
            "					  ON O.cnPhase='2' AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "					 AND O.cskKind=@parCsmKind AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo " & vbCrLf & _
            "				   WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "                        CONVERT(CHAR(10),cinDate,111) <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "																 AND csmNo=( " & vbCrLf & _
            "																  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "																 AND O.cskKind=@parCsmKind " & vbCrLf & _
            "																 AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "																 AND csmNo < @parCsmNo " & vbCrLf & _
            "                                                                    AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "																  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "					) AS PreMoney " & vbCrLf & _
            "                ,(SELECT ISNULL(SUM(cinMoney),0) " & vbCrLf & _
            "					 FROM CashIn INNER JOIN cashOrderNo O ON O.cnYear=cinYear AND O.cnPhase='2' AND O.cskKind=@parCsmKind " & vbCrLf & _
            "					  AND cinNo=O.csmNo AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "				    WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "					       CONVERT(CHAR(10),cinDate,111) > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "																 AND csmNo=( " & vbCrLf & _
            "																  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "																 AND O.cskKind=@parCsmKind " & vbCrLf & _
            "																 AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "																 AND csmNo < @parCsmNo " & vbCrLf & _
            "                                                                    AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "																  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "															 AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),csmEDate,111) " & vbCrLf & _
            "					) AS InMoney " & vbCrLf & _
            "                , csmMoney AS TotalOutMoney " & vbCrLf & _
            "                , ( " & vbCrLf & _
            "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
            "                   FROM ( " & vbCrLf & _
            "                   SELECT DISTINCT PV.* " & vbCrLf & _
            "					FROM   actPayVisa PV " & vbCrLf & _
            "										  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "																 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "																 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "																 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "					WHERE C.csmYear =@parCsmYear AND --1000121 " & vbCrLf & _
            "                         C.csmNo < @parCsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
            "					AND NOT EXISTS( " & vbCrLf & _
            "					SELECT 1 FROM " & vbCrLf & _
            "					( " & vbCrLf & _
            "						SELECT PV.* " & vbCrLf & _
            "						FROM   actPayVisa PV " & vbCrLf & _
            "						  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "									 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "									 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "									 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "									 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "						 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "						WHERE C.csmYear =@parCsmYear AND --1000121 " & vbCrLf & _
            "                             C.csmNo = @parCsmNo " & vbCrLf & _
            "					) A " & vbCrLf & _
            "					 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
            "								 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
            "								 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
            "								 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
            "								 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
            "					) " & vbCrLf & _
            "                   ) B " & vbCrLf & _
            "				) AS PreTotalPay " & vbCrLf & _
            "               ,csmKind,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "               ,(CASE WHEN SUM(DS.acpPayCnt)=0 THEN '' ELSE CONVERT(VARCHAR,SUM(DS.acpPayCnt)) END) AS acpPayCnt " & vbCrLf & _
            "               ,'' AS acvMemo,'' AS acmWordNum " & vbCrLf & _
            "               ,MAX(cYear) AS cYear,'' AS cMonth,'' AS cDay " & vbCrLf & _
            "               ,DS.csmBatchNo " & vbCrLf & _
            "               ,0 AS acmYear, 0 AS acmNo, 0 AS acvNo, 0 AS acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo " & vbCrLf & _
            "               ,(SELECT TOP 1 ZR.crName FROM cashRoster ZR JOIN cashKindUser ZU ON ZU.crCode=ZR.crCode WHERE ZU.cskKind=@parCsmKind AND ZU.csCode IN (@parCsCode)) as crName --###(devA)所屬帳別 " & vbCrLf & _
            "FROM " & vbCrLf & _
            "( " & vbCrLf
        ' Level-4 plans keep their plain plan code, so every outlay row under them falls into one
        ' group. Level-1 plans become the '總計' row with an empty code prefix. acvMoney and
        ' acpPayCnt are kept only on level-1 rows and are NULL elsewhere, so SUM yields NULL on
        ' every other subtotal. In csmBatchNo, kind '0' is written as '9' before cnOrderBatchNo
        ' and other kinds keep their own character: kind '0' with '005' gives '9005'. Without a
        ' match it falls back to the batch's csmBatchNo.
        strSQL += "	--第二段 " & vbCrLf & _
                  "	SELECT " & vbCrLf & _
                  "			 P.codCodeVer " & vbCrLf & _
                  "			,(CASE WHEN O.oulOutlayCode IS NOT NULL  " & vbCrLf & _
                  "			       AND P.plnLevel!=4 --###(devA)[add](示範機關):讓分支計畫合併105.6.24 " & vbCrLf & _
                  "               THEN P.plnPlanCode +'.'+ O.oulOutlayCode ELSE P.plnPlanCode END) AS planCode " & vbCrLf & _
                  "			,(CASE WHEN P.plnLevel=3 THEN " & vbCrLf & _
                  "				   ---###(devA)[del]:NULL無法顯示:plnAliasNo  " & vbCrLf & _
                  "				   ISNULL(plnAliasNo,P.plnPlanCode)  --###(devA)[add]:NULL無法顯示:ISNULL(plnAliasNo,P.plnPlanCode) " & vbCrLf & _
                  "				   WHEN P.plnLevel=1 THEN '' --###(devA)[add](示範機關):列總計 " & vbCrLf & _
                  "				   WHEN P.plnLevel!=4 and --###(devA)[add](示範機關) " & vbCrLf & _
                  "				        O.oulOutlayCode IS NOT NULL THEN O.oulOutlayCode " & vbCrLf & _
                  "			  ELSE SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) END) +' '+ " & vbCrLf & _
                  "			 (CASE WHEN P.plnLevel=1 THEN '總計' --###(devA)[add](示範機關):列總計   " & vbCrLf & _
                  "			       WHEN P.plnLevel=4 THEN P.plnPlanName  --###(devA)[add](示範機關)   " & vbCrLf & _
                  "			       WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayName ELSE P.plnPlanName END) + " & vbCrLf & _
                  "			 (CASE WHEN P.plnLevel=4 THEN ''  --###(devA)[add](示範機關) " & vbCrLf & _
                  "			       WHEN O.oulLevel=1 THEN '-' + SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) ELSE '' END) AS planname " & vbCrLf & _
                  "			, (CASE WHEN P.plnLevel=1 THEN --###(devA)[add](示範機關):列總計金額 " & vbCrLf & _
                  "			  CD.acvMoney " & vbCrLf & _
                  "			  ELSE NULL END) as acvMoney --###(devA)[add](示範機關):列總計金額 " & vbCrLf & _
                  "			, P.plnplancode,O.oulOutlayCode,ISNULL(oulLevel+1,plnLevel-3) AS Level " & vbCrLf & _
                  "			, csmNo,CD.csmSDate,CD.csmEDate " & vbCrLf & _
                  "           , CD.QcsmSDate,CD.QcsmEDate " & vbCrLf & _
                  "			, CD.csmMoney,CD.csmKind " & vbCrLf & _
                  "			, (CASE WHEN P.plnLevel=1 THEN --###(devA)[add](示範機關):列總計數量 " & vbCrLf & _
                  "			  ISNULL(NULLIF(CD.acpPayCnt,''),1)  " & vbCrLf & _
                  "			   ELSE NULL END) --###(devA)[add](示範機關):列總計數量 " & vbCrLf & _
                  "			   AS acpPayCnt  " & vbCrLf & _
                  "           , CD.acvMemo,CD.acmWordNum,CD.cYear " & vbCrLf & _
                  "			--###(devA)[del](示範機關):改用各別批號105.6.24:, CD.csmBatchNo " & vbCrLf & _
                  "        --   ,(SELECT TOP 1 ISNULL(Z.cskKind+Z.cnOrderBatchNo,CD.csmBatchNo) FROM cashOrderNo Z WHERE Z.cnPhase=1 and CD.cYear = Z.cnYear AND  CD.csmNo = Z.csmNo and CD.csmKind=Z.cskKind) as csmBatchNo  --###(devA)[add](示範機關):改用各別批號105.6.24 " & vbCrLf & _
                  "           ,(SELECT TOP 1 ISNULL( case when  Z.cskKind='0' then '9' else  Z.cskKind end +Z.cnOrderBatchNo,CD.csmBatchNo)" & vbCrLf & _
                  "               FROM cashOrderNo Z" & vbCrLf & _
                  "                   WHERE Z.cnPhase=1" & vbCrLf & _
                  "                       --20161230 17.5 作業年度@parCsmYear，因為沒有Select出撥付年度所以才用作業年度 " & vbCrLf & _
                  "                       and @parCsmYear = Z.cnYear AND  CD.csmNo = Z.csmNo and CD.csmKind=Z.cskKind) as csmBatchNo" & vbCrLf & _
                  "           --###(devB)[add](示範機關):改用各別批號105.7.24" & vbCrLf & _
                  "	FROM " & vbCrLf & _
                  "	( " & vbCrLf
        ' The inner layer matches GetCash02editSql's, except that it has no cashOrderNo join. A
        ' batch therefore appears even without a phase '1' order row.
        strSQL += "		--第一段 " & vbCrLf & _
                  "		SELECT " & vbCrLf & _
                  "				 PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
                  "			   , ISNULL(ISNULL(P.acpSubMemo,PV.acvMemo),P.acpMemo) AS acvMemo, PV.acvMoney,CM.csmMoney " & vbCrLf & _
                  "              , CM.csmSDate, CM.csmEDate " & vbCrLf & _
                  "              , Q.QcsmSDate, Q.QcsmEDate " & vbCrLf & _
                  "			   , CM.csmNo,CM.csmKind, CM.csmBatchNo " & vbCrLf & _
                  "			   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                  "			   , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf & _
                  "			   , ISNULL(NULLIF(P.acpPayCnt,''),0) AS acpPayCnt " & vbCrLf & _
                  "			   , YEAR(CM.csmSDate)-1911 AS cYear " & vbCrLf & _
                  "		FROM  cashMain1 CM " & vbCrLf & _
                  "		   JOIN  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo " & vbCrLf & _
                  "		   JOIN  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
                  "						   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                  "						   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo " & vbCrLf & _
                  "		   JOIN actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo " & vbCrLf & _
                  "		   LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                  "           LEFT JOIN (SELECT MAX(D1.csmYear) AS csmYear,MAX(D1.csmNo) AS csmNo " & vbCrLf & _
                  "							   ,MIN(M.csmSDate) AS QcsmSDate,MAX(M.csmSDate) AS QcsmEDate " & vbCrLf & _
                  "							FROM cashDtl1 D1 LEFT JOIN (cashDtl D INNER JOIN cashMain M ON D.csmYear=M.csmYear AND D.csmNo=M.csmNo) " & vbCrLf & _
                  "							ON D1.acmYear=D.acmYear AND D1.acmNo=D.acmNo AND D1.acvNo=D.acvNo AND D1.acmNo1=D.acmNo1 " & vbCrLf & _
                  "							AND D1.acvNo1=D.acvNo1 AND D1.acmNo2=D.acmNo2 AND D1.acvNo2=D.acvNo2 " & vbCrLf & _
                  "							AND D1.acpPayYear=D.acpPayYear AND D1.acpPayNo=D.acpPayNo AND D1.acvSubNo=D.acvSubNo " & vbCrLf & _
                  "							AND D1.acpPayNo1=D.acpPayNo1 AND D1.acvSubNo1=D.acvSubNo1 " & vbCrLf & _
                  "							WHERE D1.csmYear=@parCsmYear AND D1.csmNo=@parCsmNo) Q " & vbCrLf & _
                  "					 ON CD.csmYear=Q.csmYear AND CD.csmNo=Q.csmNo " & vbCrLf & _
                  "		WHERE ISNULL(P.acpPayKind,'0') <>'1' AND  CM.csmYear = @parCsmYear AND CM.csmNo = @parCsmNo " & vbCrLf & _
                  "		--第一段結束 " & vbCrLf
        ' An extra OR admits level-1 plans so the total row exists. The outlay match is LIKE
        ' without a trailing '%', so an outlay row joins only when its code equals the line's
        ' outlay code. Each line therefore reaches just its own outlay level, not its parents.
        strSQL += "		) AS CD " & vbCrLf & _
                  "		JOIN codPlanCode P ON CD.acvOutlayYear=P.codCodeVer AND CD.acvPlanCode LIKE P.plnPlanCode + '%' " & vbCrLf & _
                  "         AND (plnLevel >= 3 or isnull(CD.acvOutlayCode,'')=''  " & vbCrLf & _
                  "                      OR plnLevel=1 --###(devA)[add](示範機關):列總計 " & vbCrLf & _
                  "                      ) --AND plnLevel < 5  " & vbCrLf & _
                  "		LEFT OUTER JOIN " & vbCrLf & _
                  "		( " & vbCrLf & _
                  "			SELECT codCodeVer,oulOutlayCode,oulOutlayName,oulLevel " & vbCrLf & _
                  "			FROM codOutlayCode " & vbCrLf & _
                  "		)  O " & vbCrLf & _
                  "		ON P.codCodeVer=ISNULL(O.codCodeVer,P.codCodeVer) " & vbCrLf & _
                  "		   AND CD.acvPlanCode = P.plnPlanCode " & vbCrLf & _
                  "           AND CD.acvOutlayCode LIKE ISNULL(O.oulOutlayCode,'') " & vbCrLf & _
                  "          --###(devA)[del](示範機關):用途別只列最後一層:+'%' " & vbCrLf & _
                  "	--第二段結束 " & vbCrLf
        ' csmBatchNo in this GROUP BY is the rebuilt value from the middle layer, so batches that
        ' share cashOrderNo data group the same way in both halves.
        strSQL += ")  DS " & vbCrLf & _
                  "GROUP BY codCodeVer,planCode,Level,DS.csmNo,csmMoney " & vbCrLf & _
                  "        ,csmSDate,csmEDate,csmKind,csmBatchNo "

        ' The detail half matches GetCash02editSql's detail half, plus the rebuilt csmBatchNo and
        ' the repeated crName. The pay count defaults to 1 per line.
        strSQL2 = "--第三段計算金額 " & vbCrLf & _
            "SELECT DISTINCT  codCodeVer,planCode " & vbCrLf & _
            "               , MAX(planName) AS planName,acvMoney " & vbCrLf & _
            "               , 9999 AS SpaceCnt,csmNo " & vbCrLf & _
            "			    , '中華民國 '+ CONVERT(CHAR(3),YEAR(MAX(QcsmSDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmSDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmSDate))) +'日' + " & vbCrLf & _
            "				 '至 '+CONVERT(CHAR(3),YEAR(MAX(QcsmEDate))-1911) +'年 '+ CONVERT(CHAR(2),MONTH(MAX(QcsmEDate))) +'月'+ CONVERT(CHAR(2),DAY(MAX(QcsmEDate))) +'日' AS CDate " & vbCrLf & _
            "               , (SELECT SUM(cinMoney) " & vbCrLf & _
            "                    FROM CashIn CI INNER JOIN cashOrderNo O " & vbCrLf & _
            "                      ON O.cnPhase='2' AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "                     AND O.cskKind=@parCsmKind AND CI.cinYear=O.cnYear AND CI.cinNo=O.csmNo " & vbCrLf & _
            "				    WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "                         CONVERT(CHAR(10),cinDate,111) " & vbCrLf & _
            "                         <= ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "									     AND csmNo=( " & vbCrLf & _
            "									  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "									     AND O.cskKind=@parCsmKind " & vbCrLf & _
            "									     AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "									     AND csmNo < @parCsmNo " & vbCrLf & _
            "                                        AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "									  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "                  ) AS PreMoney " & vbCrLf & _
            "                , (SELECT ISNULL(SUM(cinMoney),0) " & vbCrLf & _
            "					 FROM CashIn INNER JOIN cashOrderNo O ON O.cnYear=cinYear AND O.cnPhase='2' AND O.cskKind=@parCsmKind " & vbCrLf & _
            "					  AND cinNo=O.csmNo AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "				    WHERE cinYear=@parCsmYear AND--1000121 " & vbCrLf & _
            "					      CONVERT(CHAR(10),cinDate,111) " & vbCrLf & _
            "                          > ISNULL((SELECT CONVERT(CHAR(10),csmEDate,111) FROM cashMain1 WHERE csmYear=@parCsmYear " & vbCrLf & _
            "										 AND csmNo=( " & vbCrLf & _
            "									  SELECT TOP 1 csmNo FROM cashOrderNo O WHERE O.cnPhase='1' " & vbCrLf & _
            "										 AND O.cskKind=@parCsmKind " & vbCrLf & _
            "										 AND O.csCode IN (@parCsCode) " & vbCrLf & _
            "										 AND csmNo < @parCsmNo " & vbCrLf & _
            "                                        AND cnYear=@parCsmYear--1000121 " & vbCrLf & _
            "									  ORDER BY csmNo DESC)),CONVERT(CHAR(10),DS.csmSDate,111)) " & vbCrLf & _
            "								 AND CONVERT(CHAR(10),cinDate,111) <= CONVERT(CHAR(10),csmEDate,111) " & vbCrLf & _
            "                   ) AS InMoney " & vbCrLf & _
            "                , csmMoney AS TotalOutMoney " & vbCrLf & _
            "                , ( " & vbCrLf & _
            "					SELECT SUM(B.acvMoney) AS TotalPay " & vbCrLf & _
            "                      FROM ( " & vbCrLf & _
            "						   SELECT DISTINCT PV.* " & vbCrLf & _
            "							FROM   actPayVisa PV " & vbCrLf & _
            "										  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "																 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "																 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "																 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "                                                                    And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "                                         INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "					WHERE C.csmYear =@parCsmYear AND --1000121" & vbCrLf & _
            "                         C.csmNo < @parCsmNo AND ISNULL(C.csmPassFlag,'1')='1' AND ISNULL(C.csmReturnFlag,'1')='1' " & vbCrLf & _
            "					AND NOT EXISTS( " & vbCrLf & _
            "						SELECT 1 FROM " & vbCrLf & _
            "						( " & vbCrLf & _
            "							SELECT PV.* " & vbCrLf & _
            "							FROM   actPayVisa PV " & vbCrLf & _
            "							  RIGHT OUTER JOIN cashDtl1 C ON  PV.acmYear = C.acmYear And PV.acmNo = C.acmNo And PV.acvNo = C.acvNo " & vbCrLf & _
            "										 And PV.acmNo1 = C.acmNo1  And PV.acvNo1 = C.acvNo1 " & vbCrLf & _
            "										 And PV.acmNo2 = C.acmNo2 And PV.acvNo2 = C.acvNo2 " & vbCrLf & _
            "										 And PV.acpPayYear = C.acpPayYear And PV.acpPayNo = C.acpPayNo " & vbCrLf & _
            "										 And PV.acvSubNo = C.acvSubNo " & vbCrLf & _
            "							 INNER JOIN cashOrderNo O ON O.cnPhase='1' AND cskKind=@parCsmKind AND csCode IN (@parCsCode) AND C.csmYear=O.cnYear AND C.csmNo=O.csmNo " & vbCrLf & _
            "							WHERE  C.csmYear =@parCsmYear AND --1000121 " & vbCrLf & _
            "                                  C.csmNo = @parCsmNo " & vbCrLf & _
            "						) A " & vbCrLf & _
            "						 WHERE C.acmYear = A.acmYear And C.acmNo = A.acmNo And C.acvNo = A.acvNo " & vbCrLf & _
            "									 And C.acmNo1 = A.acmNo1  And C.acvNo1 = A.acvNo1 " & vbCrLf & _
            "									 And C.acmNo2 = A.acmNo2 And C.acvNo2 = A.acvNo2 " & vbCrLf & _
            "									 And C.acpPayYear = A.acpPayYear And C.acpPayNo = A.acpPayNo " & vbCrLf & _
            "									 And C.acvSubNo = A.acvSubNo " & vbCrLf & _
            "						) " & vbCrLf & _
            "					   ) B " & vbCrLf & _
            "				  ) AS PreTotalPay " & vbCrLf & _
            "                ,csmKind " & vbCrLf & _
            "                ,(SELECT sysOrgName FROM basBaseData) AS DeptTitle " & vbCrLf & _
            "                ,(CASE WHEN DS.acpPayCnt=0 THEN '' ELSE CONVERT(VARCHAR,DS.acpPayCnt) END) AS acpPayCnt " & vbCrLf & _
            "                ,DS.acvMemo,DS.acmWordNum " & vbCrLf & _
            "                ,CONVERT(VARCHAR,DS.cYear) AS cYear ,CONVERT(VARCHAR,DS.cMonth) AS cMonth ,CONVERT(VARCHAR,DS.cDay) AS cDay " & vbCrLf & _
            "                --###(devA)[del](示範機關):改用各別批號105.6.24:,DS.csmBatchNo " & vbCrLf & _
            "                --,(SELECT TOP 1 ISNULL(Z.cskKind+Z.cnOrderBatchNo,DS.csmBatchNo) FROM cashOrderNo Z WHERE Z.cnPhase=1 and DS.cYear = Z.cnYear AND  DS.csmNo = Z.csmNo and DS.csmKind=Z.cskKind) as csmBatchNo  --###(devA)[add](示範機關):改用各別批號105.6.24 " & vbCrLf & _
            "                ,(SELECT TOP 1 ISNULL( case when   Z.cskKind='0' then '9'  else  Z.cskKind  end+Z.cnOrderBatchNo,DS.csmBatchNo)" & vbCrLf & _
            "                       FROM cashOrderNo Z" & vbCrLf & _
            "                       WHERE Z.cnPhase=1" & vbCrLf & _
            "                           --20161230 17.5 作業年度@parCsmYear，因為沒有Select出撥付年度所以才用作業年度 " & vbCrLf & _
            "                           and @parCsmYear = Z.cnYear AND  DS.csmNo = Z.csmNo and DS.csmKind=Z.cskKind) as csmBatchNo  " & vbCrLf & _
            "                --###(devB)[add](示範機關):改用各別批號106.7.22" & vbCrLf & _
            "                ,DS.acmYear, DS.acmNo, DS.acvNo, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
            "               ,(SELECT TOP 1 ZR.crName FROM cashRoster ZR JOIN cashKindUser ZU ON ZU.crCode=ZR.crCode WHERE ZU.cskKind=@parCsmKind AND ZU.csCode IN (@parCsCode)) as crName --###(devA)所屬帳別 " & vbCrLf & _
            "FROM " & vbCrLf & _
            "( " & vbCrLf

        strSQL2 += "	--第二段JOIN計畫及用途別的科目名稱及代碼 " & vbCrLf & _
                   "	SELECT " & vbCrLf & _
                   "			 P.codCodeVer " & vbCrLf & _
                   "			,(CASE WHEN O.oulOutlayCode IS NOT NULL THEN P.plnPlanCode +'.'+ O.oulOutlayCode ELSE P.plnPlanCode END) AS planCode " & vbCrLf & _
                   "			,(CASE WHEN P.plnLevel=3 THEN plnAliasNo " & vbCrLf & _
                   "				   WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayCode " & vbCrLf & _
                   "			  ELSE SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) END) +' '+ " & vbCrLf & _
                   "			 (CASE WHEN O.oulOutlayCode IS NOT NULL THEN O.oulOutlayName ELSE P.plnPlanName END) + " & vbCrLf & _
                   "			 (CASE WHEN O.oulLevel=1 THEN '-' + SUBSTRING(P.plnPlanCode,LEN(P.plnPlanCode)-1,2) ELSE '' END) AS planname " & vbCrLf & _
                   "			, CD.acvMoney " & vbCrLf & _
                   "			, P.plnplancode,O.oulOutlayCode,ISNULL(oulLevel+1,plnLevel-3) AS Level " & vbCrLf & _
                   "           , csmNo,CD.csmSDate,CD.csmEDate " & vbCrLf & _
                   "           , CD.QcsmSDate,CD.QcsmEDate " & vbCrLf & _
                   "			, CD.csmMoney,CD.csmKind ,CD.acpPayCnt,CD.acvMemo,CD.acmWordNum " & vbCrLf & _
                   "			, CD.cYear,CD.cMonth,CD.cDay " & vbCrLf & _
                   "			, CD.csmBatchNo " & vbCrLf & _
                   "			, CD.acmYear, CD.acmNo, CD.acvNo, CD.acpPayYear, CD.acpPayNo, CD.acvSubNo " & vbCrLf & _
                   "	FROM " & vbCrLf & _
                   "	( " & vbCrLf

        ' Date parts again come from the online batch that held the same detail, as in
        ' GetCash02editSql; no cashOrderNo join restricts the rows.
        strSQL2 += "		--第一段零用金清單左方之日期改撈「支付日期」" & vbCrLf & _
                   "		SELECT " & vbCrLf & _
                   "				 PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
                   "			   , ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo, PV.acvMoney, CM.csmMoney " & vbCrLf & _
                   "              , CM.csmSDate,CM.csmEDate " & vbCrLf & _
                   "              , Q.csmSDate AS QcsmSDate,Q.csmEDate AS QcsmEDate " & vbCrLf & _
                   "			   , CM.csmNo,CM.csmKind, CM.csmBatchNo " & vbCrLf & _
                   "			   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                   "			   , ISNULL(NULLIF(P.acpPayCnt,''),1) AS acpPayCnt " & vbCrLf & _
                   "			   , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) " & vbCrLf & _
                   "				 + ISNULL('-'+CONVERT(VARCHAR,(SELECT TOP 1 acmNo1 FROM actMain1 M1 WHERE M1.acmYear=M.acmYear AND M1.acmNo=M.acmNo)),'')  As acmWordNum " & vbCrLf & _
                   "			   , YEAR(DM.csmSDate)-1911 AS cYear,MONTH(DM.csmSDate) AS cMonth,DAY(DM.csmSDate) AS cDay " & vbCrLf & _
                   "		FROM  cashMain1 CM " & vbCrLf & _
                   "		   JOIN  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo " & vbCrLf & _
                   "		   JOIN  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
                   "						   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                   "						   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo " & vbCrLf & _
                   "		   JOIN actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo " & vbCrLf & _
                   "		   LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                   "		   LEFT JOIN (cashDtl D INNER JOIN cashMain DM ON D.csmYear=DM.csmYear AND D.csmNo=DM.csmNo) " & vbCrLf & _
                   "				ON CD.acmYear=D.acmYear AND CD.acmNo=D.acmNo AND CD.acvNo=D.acvNo AND CD.acmNo1=D.acmNo1 " & vbCrLf & _
                   "				AND CD.acvNo1=D.acvNo1 AND CD.acmNo2=D.acmNo2 AND CD.acvNo2=D.acvNo2 " & vbCrLf & _
                   "				AND CD.acpPayYear=D.acpPayYear AND CD.acpPayNo=D.acpPayNo AND CD.acvSubNo=D.acvSubNo " & vbCrLf & _
                   "				AND CD.acpPayNo1=D.acpPayNo1 AND CD.acvSubNo1=D.acvSubNo1 " & vbCrLf & _
                   "          LEFT JOIN (SELECT MAX(D1.csmYear) AS csmYear,MAX(D1.csmNo) AS csmNo " & vbCrLf & _
                   "                      ,MIN(M.csmSDate) AS csmSDate,MAX(M.csmSDate) AS csmEDate " & vbCrLf & _
                   "					FROM cashDtl1 D1 LEFT JOIN (cashDtl D INNER JOIN cashMain M ON D.csmYear=M.csmYear AND D.csmNo=M.csmNo) " & vbCrLf & _
                   "					ON D1.acmYear=D.acmYear AND D1.acmNo=D.acmNo AND D1.acvNo=D.acvNo AND D1.acmNo1=D.acmNo1 " & vbCrLf & _
                   "					AND D1.acvNo1=D.acvNo1 AND D1.acmNo2=D.acmNo2 AND D1.acvNo2=D.acvNo2 " & vbCrLf & _
                   "					AND D1.acpPayYear=D.acpPayYear AND D1.acpPayNo=D.acpPayNo AND D1.acvSubNo=D.acvSubNo " & vbCrLf & _
                   "					AND D1.acpPayNo1=D.acpPayNo1 AND D1.acvSubNo1=D.acvSubNo1 " & vbCrLf & _
                   "					WHERE D1.csmYear=@parCsmYear AND D1.csmNo=@parCsmNo) Q " & vbCrLf & _
                   "            ON CD.csmYear=Q.csmYear AND CD.csmNo=Q.csmNo " & vbCrLf & _
                   "		WHERE ISNULL(P.acpPayKind,'0') <>'1' AND  CM.csmYear = @parCsmYear AND CM.csmNo = @parCsmNo " & vbCrLf & _
                   "		--第一段結束 " & vbCrLf
        ' Plan and outlay codes must match exactly, so each visa line yields one detail row.
        strSQL2 += "	) AS CD " & vbCrLf & _
                   "	JOIN codPlanCode P ON CD.acvOutlayYear=P.codCodeVer AND CD.acvPlanCode = P.plnPlanCode AND (plnLevel >= 3 or isnull(CD.acvOutlayCode,'')='') --AND plnLevel < 5 " & vbCrLf & _
                   "	LEFT OUTER JOIN " & vbCrLf & _
                   "	( " & vbCrLf & _
                   "		SELECT codCodeVer,oulOutlayCode,oulOutlayName,oulLevel " & vbCrLf & _
                   "		FROM codOutlayCode " & vbCrLf & _
                   "	)  O " & vbCrLf & _
                   "	ON P.codCodeVer=ISNULL(O.codCodeVer,P.codCodeVer) " & vbCrLf & _
                   "	   AND CD.acvPlanCode = P.plnPlanCode AND CD.acvOutlayCode = ISNULL(O.oulOutlayCode,'') " & vbCrLf & _
                   "	--第二段結束 " & vbCrLf
        ' After SpaceCnt the order adds acmWordNum, acmNo, acvNo, acpPayNo and acvSubNo. This
        ' changes only the order of detail rows inside one subtotal group, because subtotal rows
        ' differ from their details in SpaceCnt.
        strSQL2 += ")  DS " & vbCrLf & _
                   "GROUP BY codCodeVer,planCode,acvMoney,Level,csmNo,csmMoney,csmSDate,csmEDate,csmKind,DS.acpPayCnt,DS.acvMemo,acmWordNum,DS.cYear,DS.cMonth,DS.cDay,DS.csmBatchNo " & vbCrLf & _
                   "         ,DS.acmYear, DS.acmNo, DS.acvNo, DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
                   "--ORDER BY codCodeVer,planCode,SpaceCnt " & vbCrLf & _
                   "ORDER BY codCodeVer,planCode,SpaceCnt ,acmWordNum ,acmNo,acvNo ,acpPayNo,acvSubNo --2017.07.29 [devB] 讓跟會計系統傳票一樣順序" & vbCrLf

        ' As in the other edit query, only the detail half ends with ORDER BY, and it sorts the
        ' whole union.
        Return strSQL & vbCrLf & "UNION ALL " & vbCrLf & strSQL2
    End Function

    ''' <summary>
    ''' GetCash02editDT chooses the text: an empty parReportName selects GetCash02editSql, and any
    ''' other value selects GetCash02editSql_NORVIREX. Both texts reference exactly the four
    ''' placeholders bound here. parCsCode is bound as one VarChar value, so only a single account
    ''' code can match.
    ''' </summary>
    Public Shared Function GetCash02editDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsCode As String, _
                                           Optional ByVal parCsmKind As String = "0", Optional ByVal parReportName As String = "") As DataTable
        Dim pSqlCm As New SqlClient.SqlCommand()
        Try

            If parReportName = "" Then
                pSqlCm.CommandText = GetCash02editSql()
            Else
                pSqlCm.CommandText = GetCash02editSql_NORVIREX()
            End If

            ' Year and batch are SmallInt, like in the other batch queries; values outside the
            ' SmallInt range fail at execution.
            pSqlCm.Parameters.Add("@parCsmYear", SqlDbType.SmallInt).Value = parCsmYear
            pSqlCm.Parameters.Add("@parCsmNo", SqlDbType.SmallInt).Value = parCsmNo
            pSqlCm.Parameters.Add("@parCsCode", SqlDbType.VarChar).Value = parCsCode
            ' The kind defaults to "0" and is compared as text against cskKind in every lookup.
            pSqlCm.Parameters.Add("@parCsmKind", SqlDbType.VarChar).Value = parCsmKind
            ' CommandType is left at its default, Text. No connection is set, so GetDbTable must
            ' supply one.
            Return ToolsFun.MsDbFun.GetDbTable(pSqlCm, Nothing, Nothing, -1)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 第第一笔 cscode 零用金清單 其用於報表資料來源 (兩段式報表報表)
    ''' </summary>
    ''' <param name="parCsmYear">年度</param>
    ''' <param name="parCsmNo">批號</param>
    ''' <returns>第第一笔 cscode</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCsCode(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                   , ByVal parCsmKind As String) As Object

        Dim strSQL As String

        ' The values are concatenated into the text: parCsmKind inside quotes, year and batch
        ' number as bare numbers. The phase '1' filter is fixed. Several rows may match; which
        ' value comes back is decided by GetDbVal.
        strSQL = "SELECT csCode FROM cashOrderNo WHERE cnPhase='1' AND cskKind='" & parCsmKind & "' AND cnYear=" & parCsmYear & " AND csmNo=" & parCsmNo

        ' The Object from GetDbVal is returned unchanged, so callers must be ready for whatever it
        ' gives when no row matches.
        Return ToolsFun.MsDbFun.GetDbVal(strSQL, Nothing, Nothing, Nothing, -1)

    End Function

    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 零用金清單 其用於報表資料來源 (兩段式報表表頭)
    ''' </summary>
    ''' <param name="parCsmYear">年度</param>
    ''' <param name="parCsmNo">批號</param>
    ''' <param name="parCsmKind">零用金種類</param>
    ''' <returns>零用金清單</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash03SqlCm(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                   , Optional ByVal parCsmKind As String = "") As SqlClient.SqlCommand

        ' GetCash03SqlCm uses parCsmKind only for the heading: "1" gets the electronic-payment
        ' title, and anything else, including the empty default, gets the petty-cash title.
        Dim qryExHeadTitle As String = ""
        If parCsmKind = "1" Then
            qryExHeadTitle = "'電子支付清單總表'"
        Else
            qryExHeadTitle = "'零用金清單總表'"
        End If

        Dim strSQL As String = ""

        ' ROLLUP over outlay year, plan code and outlay code yields detail groups, subtotals and
        ' one grand total. HAVING keeps the grand total and the groups where the outlay is not
        ' rolled up, the plan equals the line's own plan and the top outlay level is 1. The label
        ' gets "(N年度) " when the outlay year is earlier than the latest voucher year. Lines fan
        ' out over ancestor rows, so the grand total sums and counts only exact plan-and-outlay
        ' matches, once per line.
        strSQL = " Select  " & vbCrLf & _
            "       DS.acvOutlayYear, plnPlanCode, oulOutlayCode " & vbCrLf & _
            "       , Max(plnPlanName) As PlanName  " & vbCrLf & _
            "       , Max(oulOutlayName) As OulName  " & vbCrLf & _
            "       , (Case When acvOutlayYear <Max(acmYear) Then '('+ Convert(varchar, acvOutlayYear) +'年度) ' Else '' End ) + " & vbCrLf & _
            "         (Case When Grouping(acvOutlayYear)=1 Then '總計' Else IsNull(plnPlanCode,'') + IsNull(Max(plnPlanName),'') + IsNull(oulOutlayCode, '') + IsNull(Max(oulOutlayName),'')  End ) " & vbCrLf & _
            "         --(Case When Grouping(oulOutlayCode)=0 Then  " & vbCrLf & _
            "         --                              (Case When Max(DS.acvOutlayCode) = O.oulOutlayCode Then O.oulOutlayCode " & vbCrLf & _
            "         --                                    Else (Case When IsNull(oulOutlayCode,'')='' Then  IsNull(plnPlanCode,'') + Max(plnPlanName) " & vbCrLf & _
            "         --                                               Else  oulOutlayCode + Max(oulOutlayName) " & vbCrLf & _
            "         --                                           End)" & vbCrLf & _
            "         --                               End ) " & vbCrLf & _
            "         --      Else  (Case When Grouping(acvOutlayYear)=1 Then '總計'  " & vbCrLf & _
            "         --                  Else IsNull(plnPlanCode,'') + Max(plnPlanName)  " & vbCrLf & _
            "         --                  End ) " & vbCrLf & _
            "         --  End )  " & vbCrLf & _
            "           As FullSubjectName  " & vbCrLf & _
            "       , (Case When Grouping(oulOutlayCode)=1 THEN Sum((Case When PN.plnPlancode = DS.acvPlanCode And DS.acvOutlayCode = O.oulOutlayCode Then DS.acvMoney Else 0 End)) " & vbCrLf & _
            "               ELSE  sum(DS.acvMoney)  " & vbCrLf & _
            "           END ) As acvMoney " & vbCrLf & _
            "       , (CASE WHEN Grouping(oulOutlayCode)=1 THEN Sum((Case When PN.plnPlancode = DS.acvPlanCode   AND DS.acvOutlayCode =  O.oulOutlayCode Then 1 Else 0 End)) " & vbCrLf & _
            "               ELSE  count(*) " & vbCrLf & _
            "           END ) As Qty" & vbCrLf & _
            "       , ( Case When Grouping(acvOutlayYear)=1 Then 0 " & vbCrLf & _
            "                Else IsNull(Max(plnLevel),0) + IsNull(Max(oulLevel),0) " & vbCrLf & _
            "           End ) AS SpaceCnt " & vbCrLf & _
            "       , '詳備查簿' As PayName, '張' As Unit, 0 As DataFalg " & vbCrLf & _
            "       , '中華民國' + convert(varchar(3), Year( Max(DS.csmSDate))-1911) + '年' + convert(varchar(3), Month(Max( DS.csmSDate))) + '月' +  convert(varchar(3), Day(Max( DS.csmSDate ))) + '日起至'  +  convert(varchar(3), Year( Max(DS.csmEDate))-1911) + '年' + convert(varchar(3), Month( Max(DS.csmEDate))) + '月' +  convert(varchar(3), Day(Max( DS.csmEDate))) + '日'   As  CDate  " & vbCrLf & _
            "       , Max( DS.csmNo ) As csmNo, Max(csmBatchNo) As csmBatchNo " & vbCrLf & _
            "       ,(SELECT sysOrgName FROM basBaseData) AS DeptTitle," & qryExHeadTitle & " AS RptTitle " & vbCrLf & _
            " From ( " & vbCrLf

        ' The inner selection takes the batch's visa lines from cashMain1/cashDtl1, leaving out
        ' payments whose acpPayKind is '2'.
        strSQL += "           Select " & vbCrLf & _
        "                     PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
        "                   , PV.acvMemo, PV.acvMoney, CM.csmSDate, CM.csmEDate, CM.csmNo , CM.csmBatchNo   " & vbCrLf & _
        "                   , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf & _
        "           FROM  cashMain1 CM  " & vbCrLf & _
        "                   Join  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo  " & vbCrLf & _
        "                   Join  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
        "                                   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2  " & vbCrLf & _
        "                                   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo  " & vbCrLf & _
        "                   Join actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo   " & vbCrLf & _
        "                   Left Join actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
        "           Where IsNull(P.acpPayKind,'0') <>'2' And  CM.csmYear = @parCsmYear And CM.csmNo = @parCsmNo --AND ISNULL(CD.csmReturnFlag,'1') = '1' " & vbCrLf

        ' The union inside O adds a pseudo outlay row: NULL version, empty code, level 0. Through
        ' IsNull and LIKE '%' it matches every line, so each line keeps an O row even when its
        ' outlay code is not in codOutlayCode. The final order puts the grand total first, because
        ' Grouping is sorted descending, then sorts by year, plan and outlay.
        strSQL += " ) DS  " & vbCrLf & _
            "   Left Join codPlanCode PN On PN.codCodeVer=DS.acvOutlayYear And DS.acvPlanCode Like PN.plnPlanCode + '%' --And plnLevel >=1 And plnLevel <=2 " & vbCrLf & _
            "   Left Join  (" & vbCrLf & _
            "               Select codCodeVer, oulOutlayCode, oulOutlayName, oulLevel From codOutlayCode " & vbCrLf & _
            "                   Union" & vbCrLf & _
            "               Select  Null As codCodeVer, '' As oulOutlayCode, '' As oulOutlayName , 0 As oulLevel " & vbCrLf & _
            "               ) O On IsNull(O.codCodeVer, DS.acvOutlayYear) =DS.acvOutlayYear And DS.acvOutlayCode Like  O.oulOutlayCode +'%' And PN.plnPlanCode=DS.acvPlancode --  And oulLevel>=1 And oulLevel<=2" & vbCrLf & _
            "  Group By DS.acvOutlayYear, plnPlanCode, oulOutlayCode " & vbCrLf & _
            "   With RollUp " & vbCrLf & _
            "   Having 1=1 And (Grouping(oulOutlayCode)=0 Or Grouping(acvOutlayYear)=1)" & vbCrLf & _
            "            --顯示計畫  And  ( (Max(acvPlanCode) = plnPlanCode  And IsNull(oulOutlayCode, '') ='' ) Or Grouping(acvOutlayYear)=1 )" & vbCrLf & _
            "              And  ( (Max(acvPlanCode) = plnPlanCode  And Max(oulLevel)=1 ) Or Grouping(acvOutlayYear)=1 )  --計畫+一級用途別  " & vbCrLf & _
            "   Order By Grouping(acvOutlayYear) Desc , DS.acvOutlayYear, plnPlanCode, oulOutlayCode "

        Dim SqlCm As New SqlClient.SqlCommand()

        With SqlCm
            .CommandType = CommandType.Text
            .CommandText = strSQL

            With .Parameters
                ' Only year and batch are bound, both SmallInt; the heading literal is already in
                ' the text.
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                SqlCm.Parameters("@parCsmYear").Value = parCsmYear
                .Add(New SqlClient.SqlParameter("@parCsmNo", SqlDbType.SmallInt))
                SqlCm.Parameters("@parCsmNo").Value = parCsmNo
            End With
        End With

        Return SqlCm

    End Function

    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 零用金清單 其用於報表資料來源 (兩段式報表表頭)
    ''' </summary>
    ''' <param name="parCsmYear">年度</param>
    ''' <param name="parCsmNo">批號</param>
    ''' <param name="parCsmKind">零用金種類</param>
    ''' <returns>零用金清單</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash03DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer _
                                       , Optional ByVal parCsmKind As String = "0") As DataTable

        ' GetCash03DT defaults the kind to "0", while GetCash03SqlCm defaults to "". Both defaults
        ' produce the petty-cash heading.
        Return ToolsFun.MsDbFun.GetDbTable(GetCash03SqlCm(parCsmYear, parCsmNo, parCsmKind), Nothing, Nothing, -1)

    End Function

    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 零用金清單 其用於報表資料來源 (兩段式報表表尾)
    ''' </summary>
    ''' <param name="csmYear">年度</param>
    ''' <param name="parCsmNo">批號</param>
    ''' <param name="parCsmKind">零用金種類</param>
    ''' <returns>零用金清單</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash04SqlCm(ByVal csmYear As Integer, ByVal parCsmNo As Integer _
                                          , Optional ByVal parCsmKind As String = Nothing) As SqlClient.SqlCommand

        ' GetCash04SqlCm returns one row per cashDtl1 line of the batch. The amount comes from
        ' actPayVisa1 when a row matches the detail key, with acpPayNo1/acvSubNo1 compared after
        ' turning NULL into 0; otherwise it comes from actPayVisa. csmKind reads 0 as 零用金, 1 as
        ' 電子支付, anything else as empty. Mark date and work user prefer actMain1. MakeDate is today
        ' as yyyy/mm/dd text, padded by the unsized CHAR.
        Dim strSQL As String = _
                    "SELECT CM1.csmMoney,(CASE WHEN csmKind = 0 THEN '零用金' WHEN csmKind = 1 THEN '電子支付' ELSE '' END) AS csmKind " & vbCrLf & _
                    "      ,PV.acvPlanCode,PV.acvOutlayCode,PN.plnPlanName,O.oulOutlayName " & vbCrLf & _
                    "      ,P.acpSubMemo,P.acpMemo,PV.acvMemo " & vbCrLf & _
                    "      ,ISNULL(PV1.acvMoney,PV.acvMoney) AS acvMoney " & vbCrLf & _
                    "      ,P.acpPayName " & vbCrLf & _
                    "      ,ISNULL(M1.acmMarkDate,M.acmMarkDate) AS acmMarkDate,ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                    "      ,P.acmYear,P.acpPayYear,M.acmMonth,P.acpPayMonth " & vbCrLf & _
                    "      ,CONVERT(CHAR,GETDATE(),111) AS MakeDate " & vbCrLf & _
                    "      ,(SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName " & vbCrLf

        ' actPayVisa is left-joined, but actPay is inner-joined on its columns, so a detail line
        ' without a visa row drops out. Plan and outlay names are exact lookups; missing ones come
        ' back NULL.
        strSQL += "FROM cashMain1 CM1 " & vbCrLf & _
                  "                  INNER JOIN cashDtl1 D1 ON CM1.csmYear=D1.csmYear AND CM1.csmNo=D1.csmNo " & vbCrLf & _
                  "                  LEFT JOIN actPayVisa PV ON D1.acmYear=PV.acmYear AND D1.acmNo=PV.acmNo AND D1.acvNo=PV.acvNo " & vbCrLf & _
                  "                                         AND D1.acmNo1=PV.acmNo1 AND D1.acvNo1=PV.acvNo1 AND D1.acmNo2=PV.acmNo2 " & vbCrLf & _
                  "                                         AND D1.acvNo2=PV.acvNo2 AND D1.acpPayYear=PV.acpPayYear " & vbCrLf & _
                  "                                         AND D1.acpPayNo=PV.acpPayNo AND D1.acvSubNo=PV.acvSubNo " & vbCrLf & _
                  "                                         --AND ISNULL(D1.acmNoPrv,D1.acmNo)=ISNULL(PV.acmNoPrv,0) " & vbCrLf & _
                  "                  INNER JOIN actPay P ON P.acmYear =PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                  "                  LEFT JOIN actPayVisa1 PV1 ON D1.acmYear=PV1.acmYear " & vbCrLf & _
                  "                                         AND D1.acmNo=PV1.acmNo " & vbCrLf & _
                  "                                         AND D1.acvNo=PV1.acvNo " & vbCrLf & _
                  "                                         AND D1.acmNo1=PV1.acmNo1 " & vbCrLf & _
                  "                                         AND D1.acvNo1=PV1.acvNo1 " & vbCrLf & _
                  "                                         AND D1.acmNo2=PV1.acmNo2 " & vbCrLf & _
                  "                                         AND D1.acvNo2=PV1.acvNo2 " & vbCrLf & _
                  "                                         AND D1.acpPayYear=PV1.acpPayYear " & vbCrLf & _
                  "                                         AND D1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                  "                                         AND D1.acvSubNo=PV1.acvSubNo " & vbCrLf & _
                  "                                         AND ISNULL(PV1.acpPayNo1,0)=ISNULL(D1.acpPayNo1,0) " & vbCrLf & _
                  "                                         AND ISNULL(PV1.acvSubNo1,0)=ISNULL(D1.acvSubNo1,0) " & vbCrLf & _
                  "                  LEFT JOIN actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                  "                  LEFT JOIN actMain1 M1 ON M1.acmYear=PV.acmYear AND M1.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND M1.acmNo1=PV.acmNo1 " & vbCrLf & _
                  "                  LEFT JOIN codPlanCode PN On PN.codCodeVer=PV.acvOutlayYear And PN.plnPlanCode=PV.acvPlanCode " & vbCrLf & _
                  "                  LEFT JOIN codOutlayCode O On O.codCodeVer=PV.acvOutlayYear And O.oulOutlayCode=PV.acvOutlayCode " & vbCrLf & _
                  "WHERE 1=1 " & vbCrLf

        ' The year is bound as Int here but compared with the same csmYear column the other
        ' queries bind as SmallInt.
        strSQL += " AND D1.csmYear=@csmYear " & vbCrLf
        strSQL += " AND D1.csmNo=@parCsmNo " & vbCrLf
        ' The kind filter is added only when parCsmKind is non-empty. Nothing and "" both mean all
        ' kinds.
        If parCsmKind <> Nothing Then
            strSQL += " AND CM1.csmKind=@parCsmKind " & vbCrLf
        End If

        Dim SqlCm As New SqlClient.SqlCommand()

        With SqlCm
            .CommandType = CommandType.Text
            .CommandText = strSQL

            With .Parameters
                .Add(New SqlClient.SqlParameter("@csmYear", SqlDbType.Int))
                SqlCm.Parameters("@csmYear").Value = csmYear

                .Add(New SqlClient.SqlParameter("@parCsmNo", SqlDbType.SmallInt))
                SqlCm.Parameters("@parCsmNo").Value = parCsmNo
                .Add(New SqlClient.SqlParameter("@parCsmKind", SqlDbType.VarChar))
                ' @parCsmKind is always bound, as DBNull when no kind is given; the text then does
                ' not reference it.
                SqlCm.Parameters("@parCsmKind").Value = IIf(parCsmKind <> Nothing, parCsmKind, DBNull.Value)

            End With
        End With


        Return SqlCm

    End Function
    ''' <summary>
    ''' 依 csmYear, csmNo 傳回 零用金清單 其用於報表資料來源 (兩段式報表表尾)
    ''' </summary>
    ''' <param name="csmYear">年度</param>
    ''' <param name="parCsmNo">批號</param>
    ''' <param name="parCsmKind">零用金種類</param>
    ''' <returns>零用金清單</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCash04DT(ByVal csmYear As Integer, ByVal parCsmNo As Integer _
                                      , Optional ByVal parCsmKind As String = Nothing) As DataTable


        ' GetCash04DT executes the command, then adds the column 業務計畫. Its value is plnPlanName, a
        ' line break, then oulOutlayName. The & "" after each value keeps every part a string, so
        ' a NULL name contributes nothing.
        Dim tblRet As DataTable = ToolsFun.MsDbFun.GetDbTable(GetCash04SqlCm(csmYear, parCsmNo, parCsmKind), Nothing, Nothing, -1)

        '將計畫及內容組合成業務計畫欄位
        tblRet.Columns.Add("業務計畫")
        With tblRet
            ' The loop covers every row. On an empty table the column is still added, so consumers
            ' can always rely on it being present.
            For index As Integer = 0 To tblRet.Rows.Count - 1
                .Rows(index)("業務計畫") = .Rows(index)("plnPlanName") & "" & vbNewLine & .Rows(index)("oulOutlayName") & ""
            Next
        End With

        Return tblRet
    End Function
End Class
