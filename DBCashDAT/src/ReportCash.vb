' Builds and runs the SQL Server queries behind four petty-cash reports. Each report has a pair of
' shared methods: a *SqlCm method assembles the T-SQL text and its typed parameters, and a *DT
' method passes that command to MsDbFun.GetDbTable and returns the DataTable. The Cash01 query
' unions cash-in rows, per-voucher payout rows and, for one table kind, per-batch subtotal rows,
' then orders them by batch and row kind. Cash02 and Cash03 summarise a single cashMain1 batch by
' plan and outlay code, and Cash04 returns one row of balances for a batch. The class keeps no
' state between calls.
Imports ToolsFun

''' <summary>
''' All members are Shared and the class declares no fields, so callers use it without creating an
''' instance.
''' </summary>
Public Class ReportCash

#Region "Cash01-零用金一覽表"

    ''' <summary>
    ''' Returns an unexecuted command for the Cash01 ledger. parTableKind "1" makes the query read
    ''' cashMain1/cashDtl1, use the replenishment title and add per-batch subtotal rows; any other
    ''' value reads cashMain/cashDtl. A negative parBatNo selects by date range and the optional
    ''' filters. Zero or more selects that single batch number, and the date range and filters are
    ''' then left out of the text.
    ''' </summary>
    Public Shared Function GetCash01SqlCm(ByVal parCsmYear As Integer, ByVal parSDate As String, ByVal parEDate As String, _
                                                              Optional ByVal parBgtDepNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
                                                              Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, _
                                                              Optional ByVal parBatNo As Integer = -1, Optional parTableKind As String = "") As SqlClient.SqlCommand

        ' strSql holds the cash-in branch, strSql1 the voucher-line branch, strSql2 the
        ' batch-subtotal branch, and strSql4 the outer query that wraps their union. strSDate and
        ' strEDate are split on "/" below and are read as year/month/day.
        Dim strSql As String = "", strSql1 As String = "", strSql2 As String = "", strSql4 As String = "", _
                    strCDate As String = "", strRtpTitle As String = "", _
                    strSDate As String = WebDateFun.StrToDate(parSDate, 0), strEDate As String = WebDateFun.StrToDate(parEDate, 0)


        ' parTableKind is concatenated straight into table names such as "cashMain" &
        ' parTableKind. Any value other than "1" is cleared, so the only names that can be
        ' produced are cashMain/cashDtl and cashMain1/cashDtl1.
        If parTableKind <> "1" Then parTableKind = ""

        ' The title keeps its surrounding single quotes because it is spliced into the SELECT list
        ' as a SQL string literal and not sent as a parameter.
        If parTableKind = "1" Then
            strRtpTitle = "'零用金撥還控制備查簿'"
        Else
            strRtpTitle = "'零用金領用控制備查簿'"
        End If

        ' Builds the period caption sent as @parCDate. For example, strSDate "2023/05/01" and
        ' strEDate "2023/05/31" produce the prefix, then "112年05月01日起至112年05月31日止", because 2023 −
        ' 1911 = 112 and the month and day text is copied as given.
        strCDate = "中華民國"

        If If(strSDate, "") <> "" Then
            ' Val reads the year part as a number so that 1911 can be subtracted. The month and
            ' day parts keep any leading zeros.
            strCDate &= Val(strSDate.Split("/")(0)) - 1911 & "年" & strSDate.Split("/")(1) & "月" & strSDate.Split("/")(2) & "日"
        End If

        ' An end date alone gives the prefix plus "…日止". A start date alone gives "…日起". "起至"
        ' joins the two only when both dates are present.
        If If(strEDate, "") <> "" Then
            If If(strSDate, "") <> "" Then
                strCDate &= "起至"
            End If
            strCDate &= Val(strEDate.Split("/")(0)) - 1911 & "年" & strEDate.Split("/")(1) & "月" & strEDate.Split("/")(2) & "日止"
        Else
            If If(strSDate, "") <> "" Then
                strCDate &= "起"
            Else
                ' With neither date given, the caption is cleared so the bare prefix never appears
                ' by itself.
                strCDate = ""
            End If
        End If

        ' Cash-in rows are included only when no batch is requested. Their columns line up by
        ' position with strSql1, because UNION matches columns by order and not by name. OrderFlag
        ' is 0 for cash-ins with no batch (csmNo NULL or 0) and 2 otherwise, so unassigned
        ' cash-ins sort ahead of batch 0's other rows.
        If parBatNo < 0 Then
            strSql = " Select  " & vbCrLf & _
                          "                  IsNull(CI.csmNo,0) As csmNo  " & vbCrLf & _
                          "                  , cinYear As acvOutlayYear, '' As acvOutlayCode " & vbCrLf & _
                          "                  ,  cinMemo As CashMemo " & vbCrLf & _
                          "                  , '' As PayName, cinMoney As MoneyIn, Null As  MoneyOut, Null  As MoneyLeft  " & vbCrLf & _
                          "                  , '' As csmInFlag " & vbCrLf & _
                          "                  , '' As acvPlanCode, '' As PlanName  " & vbCrLf & _
                          "                  , '' As OulCode1,  '' As OulName1 " & vbCrLf & _
                          "                  , '' As OulCode2,  '' As OulName2 " & vbCrLf & _
                          "                  , '' As OulCode3,  '' As OulName3 " & vbCrLf & _
                          "                  , '' As OulCode4,  '' As OulName4 " & vbCrLf & _
                          "                  , (Case When IsNull(csmNo,0)=0 Then 0  Else 2   End )  As OrderFlag " & vbCrLf & _
                          "                  , cinDate As CashDate " & vbCrLf & _
                          "                  , @parCDate As CDate " & vbCrLf & _
                          "                  , " & strRtpTitle & " As RptTitle " & vbCrLf & _
                          "  From cashIn CI " & vbCrLf & _
                          "  Where cinYear=@parCsmYear " & vbCrLf
            If parBatNo >= 0 Then
                strSql &= " AND IsNull(CI.csmNo,0)=@parBatNo " & vbCrLf
            Else
                ' Cash-ins are limited to cinDate between the two dates. If either parameter is
                ' NULL the comparison is unknown, so no cash-in row passes.
                strSql &= " And cinDate>=@parSDate And cinDate<=@parEDate " & vbCrLf
            End If
        End If


        ' Produces one row per actPayVisa line attached to a batch through cashDtl, with the
        ' amount in MoneyOut. The memo falls back to the actPay memo when the line's memo is NULL
        ' or empty. The tick mark appears when the batch's csmInFlag is 1.
        strSql1 = " Select " & _
                            "                     IsNull(CM.csmNo,0) As csmNo  " & vbCrLf & _
                            "                  , PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
                            "                 ,  IsNull(NullIF(PV.acvMemo,''), P.acpMemo) As CashMemo " & vbCrLf & _
                            "                  , '' As PayName, Null As MoneyIn, PV.acvMoney As  MoneyOut, Null  As MoneyLeft  " & vbCrLf & _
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
        ' For kind "1", CashDate is the csmSDate of the cashMain batch whose cashDtl row has the
        ' same voucher-line key, so the date comes from the unsuffixed batch tables. For other
        ' kinds it is the listed batch's own start date.
        If parTableKind = "1" Then
            strSql1 &= "                   , (  " & vbCrLf & _
                            "                         Select IsNull(AA.csmSDate,'')   " & vbCrLf & _
                            "                             From cashMain AA  " & vbCrLf & _
                            "                                 join cashDtl BB on AA.csmYear = BB.csmYear AND AA.csmNo = BB.csmNo  " & vbCrLf & _
                            "                               Where BB.acmNo=CD.acmNo And BB.acvNo=CD.acvNo " & vbCrLf & _
                            "                                    And BB.acmNo1=CD.acmNo1 And BB.acvNo1=CD.acvNo1 And BB.acmNo2=CD.acmNo2 And BB.acvNo2=CD.acvNo2  " & vbCrLf & _
                            "                                   And  BB.acpPayYear=CD.acpPayYear  And BB.acpPayNo=CD.acpPayNo And BB.acvSubNo=CD.acvSubNo " & vbCrLf & _
                            "                       )  As CashDate " & vbCrLf
        Else
            strSql1 &= "                  , CM.csmSDate As CashDate  " & vbCrLf
        End If

        strSql1 &= "                  , @parCDate As CDate " & vbCrLf & _
                            "                  , " & strRtpTitle & " As RptTitle " & vbCrLf

        ' The table suffix is applied to both cashMain and cashDtl, so a batch and its detail rows
        ' always come from the same pair of tables. cashDtl links to actPayVisa on the full line
        ' key, and the line links to its actPay payment.
        strSql1 &= " From cashMain" & parTableKind & " CM  " & vbCrLf & _
                    "           Join cashDtl" & parTableKind & " CD On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & vbCrLf & _
                    "           Join actPayVisa PV On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo " & vbCrLf & _
                    "                             And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                    "                             And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                    "           Join actPay P On PV.acmYear=P.acmYear And PV.acmNo=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo " & vbCrLf & _
                    "           Join   " & vbCrLf & _
                    "               ( actMain M Left Join actMain1 M1 On M.acmYear =@parCsmYear And M1.acmYear=M.acmYear and M1.acmNo=M.acmNo ) " & vbCrLf & _
                    "               On P.acmYear=IsNull(M1.acmYear, M.acmYear) And P.acmNo=IsNull(M1.acmNo, M.acmNo) And P.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf & _
                    " Where CM.csmYear=@parCsmYear  " & vbCrLf

        ' Without a batch, a line is kept when its batch start date lies in the range, so a batch
        ' that starts inside the range is listed whole. The plan and outlay filters use LIKE, so a
        ' caller can pass a pattern such as "A01%".
        If parBatNo < 0 Then
            strSql1 &= " And CM.csmSDate >=@parSDate And CM.csmSDate<=@parEDate  " & vbCrLf

            ' In Visual Basic, comparing a String with Nothing treats Nothing as an empty string.
            ' Both Nothing and "" therefore leave this filter out, and the matching parameter test
            ' further down behaves the same way.
            If parBgtDepNo <> Nothing Then
                strSql1 &= " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) = @parBgtDepNo " & vbCrLf
            End If

            If parWorkUnitNo <> Nothing Then
                strSql1 &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkUnitNo " & vbCrLf
            End If

            If parPlanCode <> Nothing Then
                strSql1 &= " And PV.acvPlanCode Like @parPlanCode  " & vbCrLf
            End If

            If parOulCode <> Nothing Then
                strSql1 &= " And PV.acvOutlayCode Like @parOulCode  " & vbCrLf
            End If
        Else
            ' In batch mode IsNull maps a NULL csmNo to 0, so parBatNo 0 also matches batches
            ' stored with no number.
            strSql1 &= " And IsNull(CM.csmNo,0)=@parBatNo " & vbCrLf
        End If

        ' Subtotal rows are built only for kind "1" and only when no single batch is requested.
        If parTableKind = "1" Then
            If parBatNo < 0 Then
                strSql2 = " Select " & vbCrLf & _
                           "           IsNull(CM.csmNo,0) As csmNo  " & vbCrLf & _
                           "           , CM.csmYear As acvOutlayYear, '' As acvOutlayCode " & vbCrLf & _
                           "           , ( " & vbCrLf & _
                           "               Select Top 1 Convert(varchar(3), Year(CMD.csmSDate)-1911) + '年' + Convert(varchar(3), Month(CMD.csmSDate)) + '月' +  Convert(varchar(3), Day(CMD.csmSDate)) + '日至'  " & vbCrLf & _
                           "                          + Convert(varchar(3), Year(CMD.csmEDate)-1911) + '年' + Convert(varchar(3), Month(CMD.csmEDate)) + '月' +  Convert(varchar(3), Day(CMD.csmEDate)) + '日'  " & vbCrLf & _
                           "                          + '第 '+ Convert(varchar(10), CMD.csmNo) +' 批，共付零用金合計'  " & vbCrLf & _
                           "                   From cashMain" & parTableKind & " CMD Where CMD.csmYear = CM.csmYear And CMD.csmNo = CM.csmNo " & vbCrLf & _
                           "               ) As CashMemo " & vbCrLf & _
                           "                  , '' As PayName, Null As MoneyIn, Sum(PV.acvMoney) As  MoneyOut " & vbCrLf & _
                           "           , (  " & vbCrLf & _
                           "               Select IsNull(Sum(cinMoney),0)  " & vbCrLf & _
                           "                               -( Select IsNull(Sum(csmMoney),0) From cashMain" & parTableKind & " C Where C.csmYear=CM.csmYear And C.csmNo<=CM.csmNo)  " & vbCrLf & _
                           "                       From CashIn  Where IsNull(csmYear, cinYear)=@parCsmYear And IsNull(csmNo,0) <= CM.csmNo  " & vbCrLf & _
                           "               ) As MoneyLeft  " & vbCrLf & _
                           "           , '' As csmInFlag " & vbCrLf & _
                           "           , '' As acvPlanCode, '' As PlanName  " & vbCrLf & _
                           "           , '' As OulCode1,  '' As OulName1 " & vbCrLf & _
                           "           , '' As OulCode2,  '' As OulName2 " & vbCrLf & _
                           "           , '' As OulCode3,  '' As OulName3 " & vbCrLf & _
                           "           , '' As OulCode4,  '' As OulName4 " & vbCrLf & _
                           "           , 3 As OrderFlag " & vbCrLf & _
                           "           , Null As CashDate " & vbCrLf & _
                           "           , @parCDate As CDate " & vbCrLf & _
                           "           , " & strRtpTitle & " As RptTitle " & vbCrLf & _
                           " From cashMain" & parTableKind & " CM  " & vbCrLf & _
                           "           Join cashDtl" & parTableKind & " CD On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & vbCrLf & _
                           "           Join actPayVisa PV On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acvNo=PV.acvNo " & vbCrLf & _
                           "                             And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                           "                             And CD.acpPayYear=PV.acpPayYear And CD.acpPayNo=PV.acpPayNo And CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                           "           Join actPay P On PV.acmYear=P.acmYear And PV.acmNo=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo " & vbCrLf & _
                           "           Join   " & vbCrLf & _
                           "               ( actMain M Left Join actMain1 M1 On M.acmYear =@parCsmYear And M1.acmYear=M.acmYear and M1.acmNo=M.acmNo ) " & vbCrLf & _
                           "               On P.acmYear=IsNull(M1.acmYear, M.acmYear) And P.acmNo=IsNull(M1.acmNo, M.acmNo) And P.acmNo1=IsNull(M1.acmNo1, 0)  " & vbCrLf & _
                           " Where CM.csmYear=@parCsmYear  " & vbCrLf

                ' These filters repeat strSql1's, so the summed MoneyOut covers the same lines
                ' that are listed. The MoneyLeft subquery does not apply them.
                If parBatNo < 0 Then
                    strSql2 &= " And CM.csmSDate >=@parSDate And CM.csmSDate<=@parEDate  " & vbCrLf

                    If parBgtDepNo <> Nothing Then
                        strSql2 &= " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) = @parBgtDepNo " & vbCrLf
                    End If

                    If parWorkUnitNo <> Nothing Then
                        strSql2 &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkUnitNo " & vbCrLf
                    End If

                    If parPlanCode <> Nothing Then
                        strSql2 &= " And PV.acvPlanCode Like @parPlanCode  " & vbCrLf
                    End If

                    If parOulCode <> Nothing Then
                        strSql2 &= " And PV.acvOutlayCode Like @parOulCode  " & vbCrLf
                    End If

                Else
                    strSql2 &= " And IsNull(CM.csmNo,0)=@parBatNo " & vbCrLf
                End If

                ' Grouping by year and batch gives one subtotal per batch. CashMemo and MoneyLeft
                ' are allowed in the SELECT list because their subqueries refer only to these
                ' grouped CM columns.
                strSql2 &= " Group By  CM.csmYear,CM.csmNo   "
            End If
        End If

        ' The outer query shows CashDate as month/day without the year, for example "5/3", and a
        ' blank when it is NULL. It joins the plan name and the four outlay names into
        ' SubjectTitle, turning NULL parts into empty text.
        strSql4 = " Select " & vbCrLf & _
                        "       (Case When CashDate Is Not Null Then Convert(varchar(10), Month(CashDate)) + '/' + Convert(varchar(10), Day(CashDate))  " & vbCrLf & _
                        "               Else ''  " & vbCrLf & _
                        "        End) As CashDate  " & vbCrLf & _
                        "       , IsNull(PlanName,'') + IsNull(OulName1,'') + IsNull(OulName2,'') + IsNull(OulName3,'') + IsNull(OulName4,'') As SubjectTitle  " & vbCrLf & _
                        "       , CashMemo, PayName, MoneyIn, MoneyOut, MoneyLeft, CDate, acvOutlayYear, RptTitle  " & vbCrLf & _
                        "   From (  " & vbCrLf
        ' When strSql is empty (batch mode), no leading Union is written, so the derived table
        ' starts with strSql1. UNION, as opposed to UNION ALL, merges rows that are identical in
        ' every column.
        strSql4 &= strSql & vbCrLf & IIf(If(strSql, "") <> "", " Union ", "") & vbCrLf & strSql1 & vbCrLf

        If strSql2 <> "" Then
            strSql4 &= " Union " & vbCrLf & strSql2
        End If

        ' DS.CashDate refers to the derived table's raw date and not to the "m/d" text alias.
        ' Sorting by the text would put "10/1" before "9/30".
        strSql4 &= " ) DS Order By csmNo, OrderFlag, DS.CashDate "

        ' The command has no connection attached here. The *DT method, or any other caller,
        ' decides where it runs.
        Dim cm As New SqlClient.SqlCommand
        With cm
            .CommandType = CommandType.Text
            .CommandText = strSql4
            With .Parameters
                ' Year and batch number are sent as SmallInt, so values must fit in −32768..32767.
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                cm.Parameters("@parCsmYear").Value = parCsmYear

                ' @parSDate and @parEDate take the converted strSDate/strEDate, so a date in the
                ' local calendar works too; a missing date is sent as NULL.
                .Add(New SqlClient.SqlParameter("@parSDate", SqlDbType.DateTime))
                ' Both date parameters are always added, even in batch mode where the text may not
                ' use them.
                cm.Parameters("@parSDate").Value = If(String.IsNullOrEmpty(strSDate), CObj(DBNull.Value), strSDate)

                .Add(New SqlClient.SqlParameter("@parEDate", SqlDbType.DateTime))
                cm.Parameters("@parEDate").Value = If(String.IsNullOrEmpty(strEDate), CObj(DBNull.Value), strEDate)

                ' NVarChar keeps the Chinese caption as Unicode text.
                .Add(New SqlClient.SqlParameter("@parCDate", SqlDbType.NVarChar))
                cm.Parameters("@parCDate").Value = strCDate

                ' Each filter parameter is added under the same "<> Nothing" test that adds its
                ' condition in date mode, so every @name written into the text has a value. In
                ' batch mode the conditions are left out, but these parameters are still added.
                If parBgtDepNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parBgtDepNo", SqlDbType.VarChar))
                    cm.Parameters("@parBgtDepNo").Value = parBgtDepNo
                End If

                If parWorkUnitNo <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parWorkUnitNo", SqlDbType.VarChar))
                    cm.Parameters("@parWorkUnitNo").Value = parWorkUnitNo
                End If

                If parPlanCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parPlanCode", SqlDbType.VarChar))
                    cm.Parameters("@parPlanCode").Value = parPlanCode
                End If

                If parOulCode <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar))
                    cm.Parameters("@parOulCode").Value = parOulCode
                End If

                ' parBatNo > -1 matches the ">= 0" batch branch above, so @parBatNo is present
                ' exactly when the text references it.
                If parBatNo > -1 Then
                    .Add(New SqlClient.SqlParameter("@parBatNo", SqlDbType.SmallInt))
                    cm.Parameters("@parBatNo").Value = parBatNo
                End If
            End With
        End With

        Return cm
    End Function

    ''' <summary>
    ''' Builds the Cash01 command from the same arguments and hands it to MsDbFun.GetDbTable with
    ''' connection and transaction variables set to Nothing and a final argument of -1. It returns
    ''' the resulting DataTable.
    ''' </summary>
    Public Shared Function GetCash01DT(ByVal parCsmYear As Integer, ByVal parSDate As String, ByVal parEDate As String, _
                                                              Optional ByVal parBgtDepNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
                                                              Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, _
                                                              Optional ByVal parBatNo As Integer = -1, Optional parTableKind As String = "") As DataTable

        Dim cm As SqlClient.SqlCommand = GetCash01SqlCm(parCsmYear, parSDate, parEDate, _
                                                                                      parBgtDepNo, parWorkUnitNo, _
                                                                                      parPlanCode, parOulCode, _
                                                                                      parBatNo, parTableKind)
        Dim cn As SqlClient.SqlConnection = Nothing, tran As SqlClient.SqlTransaction = Nothing
        Return MsDbFun.GetDbTable(cm, cn, tran, -1)
    End Function


#End Region

#Region "Cash02--零用金領還日報表"

    ''' <summary>
    ''' Returns the Cash02 command for one cashMain1 batch. Three grouped queries are unioned. Level
    ''' one groups lines by the first 2 characters of the outlay code, level two by the first 4, and
    ''' level three lists individual voucher lines by the full 8-character code. SpaceCnt 0, 1 and 2
    ''' mark the levels. Payments whose acpPayKind is '2' are left out, and a NULL kind counts as
    ''' '0'. The query has no ORDER BY.
    ''' </summary>
    Public Shared Function GetCash02SqlCm(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As SqlClient.SqlCommand
        Dim strSql As String = ""
        ' Level-one summary. acvMoney and Qty are the sum and count of the batch's lines that
        ' share the year, plan and 2-character outlay prefix. CDate is built from the batch dates;
        ' for example, start 2023-05-01 gives "中華民國112年5月1日起至…".
        Dim strSql1 As String = " Select  " & vbCrLf & _
                                              "       DS1.acvOutlayYear, DS1.acvPlanCode, DS1.acvOutlayCode " & vbCrLf & _
                                              "       , (Select Top 1 plnPlanName From codPlanCode PN Where PN.codCodeVer=DS1.acvOutlayYear And PN.plnPlanCode=DS1.acvPlanCode ) As PlanName  " & vbCrLf & _
                                              "       , (Select Top 1 oulOutlayName From codOutlayCode O Where O.codCodeVer=DS1.acvOutlayYear And O.oulOutlayCode=DS1.acvOutlayCode ) As OulName  " & vbCrLf & _
                                              "       , Sum(DS1.acvMoney) As acvMoney, Count(*) As Qty, '' As acvMemo, '' As PayName, '張' As Unit, 1 As DataFalg " & vbCrLf & _
                                              "       , '中華民國' + convert(varchar(3), Year( Max(DS1.csmSDate))-1911) + '年' + convert(varchar(3), Month(Max( DS1.csmSDate))) + '月' +  convert(varchar(3), Day(Max( DS1.csmSDate ))) + '日起至'  +  convert(varchar(3), Year( Max(DS1.csmEDate))-1911) + '年' + convert(varchar(3), Month( Max(DS1.csmEDate))) + '月' +  convert(varchar(3), Day(Max( DS1.csmEDate))) + '日'   As  CDate  " & vbCrLf & _
                                              "       , Max( DS1.csmNo ) As csmNo , Max(csmBatchNo) As csmBatchNo, '' As acmWordNum   " & vbCrLf & _
                                              "       , '' As acmWorkUserNo,  '' As FullAcmWordNum, 0 As SpaceCnt, Max(acmYear) As acmYear , Null As DetailNo   " & vbCrLf & _
                                              " From ( " & vbCrLf
        ' The inner row set is shared in shape by all three levels and differs only in the
        ' outlay-prefix length. The actPay join uses acmNoPrv when it is not NULL and acmNo
        ' otherwise.
        Dim strSql1_1 As String = "           Select " & vbCrLf & _
                                                        "                     PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 2) AS acvOutlayCode " & vbCrLf & _
                                                        "                   , PV.acvMemo, PV.acvMoney, CM.csmSDate, CM.csmEDate, CM.csmNo , CM.csmBatchNo, PV.acmYear  " & vbCrLf & _
                                                        "           FROM  cashMain1 CM  " & vbCrLf & _
                                                        "                   Join  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo  " & vbCrLf & _
                                                        "                   Join  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
                                                        "                                   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2  " & vbCrLf & _
                                                        "                                   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo  " & vbCrLf & _
                                                        "                   Join actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo   " & vbCrLf & _
                                                        "           Where IsNull(P.acpPayKind,'0') <>'2' And  CM.csmYear = @parCsmYear And CM.csmNo = @parCsmNo " & vbCrLf
        ' Because the group key is year, plan and truncated outlay code, every line sharing a
        ' 2-character prefix folds into one row.
        Dim strSql1_2 As String = " ) DS1  " & vbCrLf & _
                                              "  Group By DS1.acvOutlayYear, DS1.acvPlanCode, DS1.acvOutlayCode "

        ' Level two matches level one except that SpaceCnt is 1. Its inner query uses the
        ' 4-character prefix, so each first-level group splits into its second-level children.
        Dim strSql2 As String = " Select  " & vbCrLf & _
                                            "       DS1.acvOutlayYear, DS1.acvPlanCode, DS1.acvOutlayCode " & vbCrLf & _
                                            "       , (Select Top 1 plnPlanName From codPlanCode PN Where PN.codCodeVer=DS1.acvOutlayYear And PN.plnPlanCode=DS1.acvPlanCode ) As PlanName  " & vbCrLf & _
                                            "       , (Select Top 1 oulOutlayName From codOutlayCode O Where O.codCodeVer=DS1.acvOutlayYear And O.oulOutlayCode=DS1.acvOutlayCode ) As OulName  " & vbCrLf & _
                                            "       , Sum(DS1.acvMoney) As acvMoney, Count(*) As Qty, '' As acvMemo, '' As PayName, '張' As Unit, 1 As DataFalg " & vbCrLf & _
                                            "       , '中華民國' + convert(varchar(3), Year( Max(DS1.csmSDate))-1911) + '年' + convert(varchar(3), Month(Max( DS1.csmSDate))) + '月' +  convert(varchar(3), Day(Max( DS1.csmSDate ))) + '日起至'  +  convert(varchar(3), Year( Max(DS1.csmEDate))-1911) + '年' + convert(varchar(3), Month( Max(DS1.csmEDate))) + '月' +  convert(varchar(3), Day(Max( DS1.csmEDate))) + '日'   As  CDate  " & vbCrLf & _
                                            "       , Max( DS1.csmNo ) As csmNo, Max(csmBatchNo) As csmBatchNo, '' As acmWordNum     " & vbCrLf & _
                                            "       , '' As acmWorkUserNo ,'' As FullAcmWordNum, 1 As SpaceCnt, Max(acmYear) As acmYear , Null As DetailNo    " & vbCrLf & _
                                            " From ( " & vbCrLf
        Dim strSql2_1 As String = "           Select " & vbCrLf & _
                                                        "                     PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 4) AS acvOutlayCode " & vbCrLf & _
                                                        "                   , PV.acvMemo, PV.acvMoney, CM.csmSDate, CM.csmEDate, CM.csmNo , CM.csmBatchNo, PV.acmYear    " & vbCrLf & _
                                                        "           FROM  cashMain1 CM  " & vbCrLf & _
                                                        "                   Join  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo  " & vbCrLf & _
                                                        "                   Join  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
                                                        "                                   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2  " & vbCrLf & _
                                                        "                                   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo  " & vbCrLf & _
                                                        "                   Join actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo   " & vbCrLf & _
                                                        "           Where IsNull(P.acpPayKind,'0') <>'2' And  CM.csmYear = @parCsmYear And CM.csmNo = @parCsmNo " & vbCrLf
        Dim strSql2_2 As String = " ) DS1  " & vbCrLf & _
                                            "  Group By DS1.acvOutlayYear, DS1.acvPlanCode, DS1.acvOutlayCode "

        ' Level three has one row per voucher group, with DataFalg 0 instead of 1. FullAcmWordNum
        ' appends acvSubNo×100 + acpPayNo to the document number. For example, acvSubNo 3 and
        ' acpPayNo 12 give "…-312".
        Dim strSql3 As String = " Select  " & vbCrLf & _
                                        "       DS1.acvOutlayYear, DS1.acvPlanCode, DS1.acvOutlayCode " & vbCrLf & _
                                        "       , (Select Top 1 plnPlanName From codPlanCode PN Where PN.codCodeVer=DS1.acvOutlayYear And PN.plnPlanCode=DS1.acvPlanCode ) As PlanName  " & vbCrLf & _
                                        "       --, (Select Top 1 oulOutlayName From codOutlayCode O Where O.codCodeVer=DS1.acvOutlayYear And O.oulOutlayCode=DS1.acvOutlayCode ) As OulName  " & vbCrLf & _
                                        "       , '' As OulName  " & vbCrLf & _
                                        "       , Sum(DS1.acvMoney) As acvMoney, Count(*) As Qty, Max(acvMemo) As acvMemo, '詳零用金備查簿' As PayName, '張' As Unit, 0 As DataFalg " & vbCrLf & _
                                        "       , '中華民國' + convert(varchar(3), Year( Max(DS1.csmSDate))-1911) + '年' + convert(varchar(3), Month(Max( DS1.csmSDate))) + '月' +  convert(varchar(3), Day(Max( DS1.csmSDate ))) + '日起至'  +  convert(varchar(3), Year( Max(DS1.csmEDate))-1911) + '年' + convert(varchar(3), Month( Max(DS1.csmEDate))) + '月' +  convert(varchar(3), Day(Max( DS1.csmEDate))) + '日'   As  CDate  " & vbCrLf & _
                                        "       , Max( DS1.csmNo ) As csmNo, Max(csmBatchNo) As csmBatchNo, Max(acmWordNum) As acmWordNum  " & vbCrLf & _
                                        "       , Max(acmWorkUserNo) As acmWorkUserNo,  convert(varchar, Max(acmWordNum) + '-' + Convert(varChar, acvSubNo*100+acpPayNo)) As FullAcmWordNum " & vbCrLf & _
                                        "       , 2 As SpaceCnt, Max(acmYear) As acmYear, FK_DetailNo As DetailNo " & vbCrLf & _
                                        " From ( " & vbCrLf
        ' The memo falls back from the line memo to the payment memo to the actMain memo, treating
        ' empty strings as missing. The document number prefers acmTopWordNum, then
        ' acmSourWordNum, then acmWordNum.
        Dim strSql3_1 As String = "           Select " & vbCrLf & _
                                                        "                     PV.acvOutlayYear, PV.acvPlanCode, SUBSTRING(PV.acvOutlayCode, 1, 8) AS acvOutlayCode " & vbCrLf & _
                                                        "                   , ISNULL(IsNull(NULLIF (PV.acvMemo, ''), NullIF(P.acpMemo,'')), M.acmMemo) As acvMemo, PV.acvMoney, CM.csmSDate, CM.csmEDate, CM.csmNo , CM.csmBatchNo   " & vbCrLf & _
                                                        "                   , PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo  " & vbCrLf & _
                                                        "                   , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf & _
                                                        "                   , M.acmWorkUserNo , PV.acmYear, PV.FK_DetailNo    " & vbCrLf & _
                                                        "           FROM  cashMain1 CM  " & vbCrLf & _
                                                        "                   Join  cashDtl1 CD ON CM.csmYear = CD.csmYear AND  CM.csmNo = CD.csmNo  " & vbCrLf & _
                                                        "                   Join  actPayVisa PV ON CD.acmYear = PV.acmYear AND CD.acmNo = PV.acmNo AND  CD.acvNo = PV.acvNo " & vbCrLf & _
                                                        "                                   And CD.acmNo1=PV.acmNo1 And CD.acvNo1=PV.acvNo1 And CD.acmNo2=PV.acmNo2 And CD.acvNo2=PV.acvNo2  " & vbCrLf & _
                                                        "                                   And CD.acpPayYear = PV.acpPayYear AND CD.acpPayNo = PV.acpPayNo  AND CD.acvSubNo = PV.acvSubNo  " & vbCrLf & _
                                                        "                   Join actPay P On PV.acmYear = P.acmYear AND P.acmNo = IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear = PV.acpPayYear AND P.acpPayNo = PV.acpPayNo   " & vbCrLf & _
                                                        "                   Left Join actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                                                        "           Where IsNull(P.acpPayKind,'0') <>'2' And  CM.csmYear = @parCsmYear And CM.csmNo = @parCsmNo " & vbCrLf
        ' The group key includes the voucher identifiers and FK_DetailNo, so lines are combined
        ' only when they share all of these values.
        Dim strSql3_2 As String = " ) DS1  " & vbCrLf & _
                                        "  Group By DS1.acvOutlayYear, DS1.acvPlanCode, DS1.acvOutlayCode, acmNo, acvNo, acpPayYear, acpPayNo, acvSubNo, FK_DetailNo "

        ' The three levels are joined with UNION. Rows from different levels always differ in
        ' SpaceCnt, so duplicate removal can only merge rows within one level.
        strSql = strSql1 & strSql1_1 & strSql1_2 & vbCrLf & " Union " & vbCrLf & _
                strSql2 & strSql2_1 & strSql2_2 & vbCrLf & " Union " & vbCrLf & _
                strSql3 & strSql3_1 & strSql3_2

        ' Both parameters are SmallInt and are referenced in all three inner queries.
        Dim cm As New SqlClient.SqlCommand
        With cm
            .CommandType = CommandType.Text
            .CommandText = strSql
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                cm.Parameters("@parCsmYear").Value = parCsmYear
                .Add(New SqlClient.SqlParameter("@parCsmNo", SqlDbType.SmallInt))
                cm.Parameters("@parCsmNo").Value = parCsmNo
            End With
        End With

        Return cm
    End Function

    ''' <summary>
    ''' Builds the Cash02 command for the given year and batch and returns the DataTable from
    ''' MsDbFun.GetDbTable.
    ''' </summary>
    Public Shared Function GetCash02DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As DataTable
        Dim cm As SqlClient.SqlCommand = GetCash02SqlCm(parCsmYear, _
                                                                                      parCsmNo)
        Dim cn As SqlClient.SqlConnection = Nothing, tran As SqlClient.SqlTransaction = Nothing
        Return MsDbFun.GetDbTable(cm, cn, tran, -1)
    End Function
#End Region


#Region "Cash03--零用金領還日報表粗統計表"

    ''' <summary>
    ''' Returns the Cash03 command, which rolls up one cashMain1 batch by plan and outlay hierarchy.
    ''' Each line joins every plan code that is a prefix of its own plan code, and every outlay code
    ''' that is a prefix of its 8-character outlay code. ROLLUP then adds subtotals and a grand
    ''' total, and HAVING trims the result to the rows the report shows.
    ''' </summary>
    Public Shared Function GetCash03SqlCm(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As SqlClient.SqlCommand
        Dim strSql As String = ""
        strSql = " Select  " & vbCrLf & _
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
                        " From ( " & vbCrLf
        ' The inner row set is the same as Cash02's level three: one row per voucher line in the
        ' batch, excluding payment kind '2'.
        strSql &= "           Select " & vbCrLf & _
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
                           "           Where IsNull(P.acpPayKind,'0') <>'2' And  CM.csmYear = @parCsmYear And CM.csmNo = @parCsmNo " & vbCrLf
        ' The extra O row with a NULL version and an empty code matches every line through LIKE
        ' '%' and IsNull. O rows attach only where the joined plan code equals the line's own plan
        ' code.
        strSql &= " ) DS  " & vbCrLf & _
                          "   Left Join codPlanCode PN On PN.codCodeVer=DS.acvOutlayYear And DS.acvPlanCode Like PN.plnPlanCode + '%' --And plnLevel >=1 And plnLevel <=2 " & vbCrLf & _
                          "   Left Join  (" & vbCrLf & _
                          "               Select codCodeVer, oulOutlayCode, oulOutlayName, oulLevel From codOutlayCode " & vbCrLf & _
                          "                   Union" & vbCrLf & _
                          "               Select  Null As codCodeVer, '' As oulOutlayCode, '' As oulOutlayName , 0 As oulLevel " & vbCrLf & _
                          "               ) O On IsNull(O.codCodeVer, DS.acvOutlayYear) =DS.acvOutlayYear And DS.acvOutlayCode Like  O.oulOutlayCode +'%' And PN.plnPlanCode=DS.acvPlancode --  And oulLevel>=1 And oulLevel<=2" & vbCrLf
        ' WITH ROLLUP adds NULL-keyed subtotal rows. HAVING keeps rows grouped by an outlay code,
        ' plus the grand total, and of those keeps only the line's own plan with a first-level
        ' outlay code. Ordering by Grouping(...) descending puts the grand total first.
        strSql &= "  Group By DS.acvOutlayYear, plnPlanCode, oulOutlayCode " & vbCrLf & _
                          "   With RollUp " & vbCrLf & _
                          "   Having 1=1 And (Grouping(oulOutlayCode)=0 Or Grouping(acvOutlayYear)=1)" & vbCrLf & _
                          "            --顯示計畫  And  ( (Max(acvPlanCode) = plnPlanCode  And IsNull(oulOutlayCode, '') ='' ) Or Grouping(acvOutlayYear)=1 )" & vbCrLf & _
                          "              And  ( (Max(acvPlanCode) = plnPlanCode  And Max(oulLevel)=1 ) Or Grouping(acvOutlayYear)=1 )  --計畫+一級用途別  " & vbCrLf & _
                          "   Order By Grouping(acvOutlayYear) Desc , DS.acvOutlayYear, plnPlanCode, oulOutlayCode "

        ' Both parameters are SmallInt, and the text refers to each of them.
        Dim cm As New SqlClient.SqlCommand
        With cm
            .CommandType = CommandType.Text
            .CommandText = strSql
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                cm.Parameters("@parCsmYear").Value = parCsmYear
                .Add(New SqlClient.SqlParameter("@parCsmNo", SqlDbType.SmallInt))
                cm.Parameters("@parCsmNo").Value = parCsmNo
            End With
        End With

        Return cm
    End Function

    ''' <summary>
    ''' Builds the Cash03 command and returns the DataTable from MsDbFun.GetDbTable.
    ''' </summary>
    Public Shared Function GetCash03DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As DataTable
        Dim cm As SqlClient.SqlCommand = GetCash03SqlCm(parCsmYear, _
                                                                                      parCsmNo)
        Dim cn As SqlClient.SqlConnection = Nothing, tran As SqlClient.SqlTransaction = Nothing
        Return MsDbFun.GetDbTable(cm, cn, tran, -1)
    End Function
#End Region

#Region "Cash04--零用金收支狀況表"

    ''' <summary>
    ''' Returns a one-row command with four columns for a cashMain1 batch. Opening balance is
    ''' cash-ins dated before the batch start minus csmMoney of earlier batches. Income is cash-ins
    ''' dated within the batch period. Outgo is the batch's csmMoney. Closing balance is cash-ins up
    ''' to the batch end minus csmMoney of batches up to and including this one. A cash-in's year is
    ''' csmYear when set and cinYear otherwise.
    ''' </summary>
    Public Shared Function GetCashStatusSqlCm(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As SqlClient.SqlCommand
        Dim strSql As String = ""
        ' Worked example: cash-ins of 10000 on Jan 5 and 5000 on Mar 10; batch 1 (Jan 1–Feb 28,
        ' 3000); batch 2 (Mar 1–Mar 31, 4000). For batch 2: opening 10000 − 3000 = 7000, income
        ' 5000, outgo 4000, closing 15000 − 7000 = 8000, which equals 7000 + 5000 − 4000. If the
        ' batch does not exist, the date comparisons are unknown and the outgo column is NULL.
        strSql = " Select " & vbCrLf & _
                        "         ( " & vbCrLf & _
                        "               Select " & vbCrLf & _
                        "                       IsNull(Sum(cinMoney),0) " & vbCrLf & _
                        "                               - (Select IsNull(Sum(csmMoney),0) From cashMain1 where csmNo<@parCsmNo And csmYear=@parCsmYear ) " & vbCrLf & _
                        "                   From CashIn  " & vbCrLf & _
                        "                   Where IsNull(csmYear, cinYear)=@parCsmYear " & vbCrLf & _
                        "                               And cinDate < (Select csmSDate From cashMain1 Where csmYear=@parCsmYear  And csmNo=@parCsmNo ) " & vbCrLf & _
                        "           ) As 上期結存  " & vbCrLf & _
                        "          , (  " & vbCrLf & _
                        "               Select  " & vbCrLf & _
                        "                       IsNull(Sum(cinMoney),0)  " & vbCrLf & _
                        "                   From CashIn  " & vbCrLf & _
                        "                   Where IsNull(csmYear, cinYear)=@parCsmYear " & vbCrLf & _
                        "                               And cinDate >= (Select Top 1 csmSDate From cashMain1 where csmYear=@parCsmYear And csmNo=@parCsmNo )  " & vbCrLf & _
                        "                               And cinDate <= (Select Top 1 csmEDate From cashMain1 where csmYear=@parCsmYear And csmNo=@parCsmNo )  " & vbCrLf & _
                        "           ) as 本期收入 " & vbCrLf & _
                        "           , ( " & vbCrLf & _
                        "               Select " & vbCrLf & _
                        "                       IsNull(csmMoney,0) " & vbCrLf & _
                        "                   From cashMain1 where csmYear = @parCsmYear And csmNo=@parCsmNo " & vbCrLf & _
                        "           ) as 本期支出  " & vbCrLf & _
                        "           , (  " & vbCrLf & _
                        "               Select  " & vbCrLf & _
                        "                       IsNull(Sum(cinMoney),0)  " & vbCrLf & _
                        "                               - (Select IsNull(Sum(csmMoney),0) From cashMain1 where csmNo<=@parCsmNo And csmYear=@parCsmYear) " & vbCrLf & _
                        "                   From CashIn   " & vbCrLf & _
                        "                   Where IsNull(csmYear, cinYear)=@parCsmYear " & vbCrLf & _
                        "                               And cinDate <= (Select csmEDate From cashMain1 where csmYear=@parCsmYear And csmNo=@parCsmNo)  " & vbCrLf & _
                        "               ) as 本期結存 "

        ' Both parameters are SmallInt and are reused across every subquery.
        Dim cm As New SqlClient.SqlCommand
        With cm
            .CommandType = CommandType.Text
            .CommandText = strSql
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parCsmYear", SqlDbType.SmallInt))
                cm.Parameters("@parCsmYear").Value = parCsmYear
                .Add(New SqlClient.SqlParameter("@parCsmNo", SqlDbType.SmallInt))
                cm.Parameters("@parCsmNo").Value = parCsmNo
            End With
        End With

        Return cm
    End Function

    ''' <summary>
    ''' Builds the Cash04 command and returns the DataTable from MsDbFun.GetDbTable.
    ''' </summary>
    Public Shared Function GetCashStatusDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As DataTable
        Dim cm As SqlClient.SqlCommand = GetCashStatusSqlCm(parCsmYear, _
                                                                                              parCsmNo)
        Dim cn As SqlClient.SqlConnection = Nothing, tran As SqlClient.SqlTransaction = Nothing
        Return MsDbFun.GetDbTable(cm, cn, tran, -1)
    End Function
#End Region

End Class
