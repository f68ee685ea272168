' Reshapes travel-expense detail rows into a fixed-column table for a printed travel form.
' GetTrl02DT takes the rows returned by ReportTravel.GetTrl02DT and splits them into groups of
' consecutive rows that share plan code and outlay code. It packs each group's entries five to an
' output row, in numbered slots 1 to 5. When a group ends, every output row of that group gets the
' same date-range sentence, the same total in Chinese numerals and the same per-digit D1 to D10
' columns. Loop-carried counters and FlagIdx hold the group state, so a key that reappears after a
' different key starts a new group.
Partial Public Class ReportClass
    ''' <summary>
    ''' Every parameter is passed unchanged to ReportTravel.GetTrl02DT, and this method only
    ''' reformats the result. If that result has no rows, the loop never runs and the returned table
    ''' has the columns below but no rows.
    ''' </summary>
    Public Shared Function GetTrl02DT(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer,
                                      Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmKidNum As String = Nothing,
                                      Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1,
                                      Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing,
                                      Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing,
                                      Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim dt As DataTable = ReportTravel.GetTrl02DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, parOrderTxt)
        ' Columns.Add with only a name creates string columns, so the numbers written later are
        ' stored as text.
        Dim rtnDT As New DataTable

        With rtnDT
            Dim i As Integer
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("acpPayCnt")
            .Columns.Add("acmYear")
            .Columns.Add("acmMonth")
            .Columns.Add("acmWordNum")
            .Columns.Add("acvMemo")
            .Columns.Add("acvOutlayCode")
            .Columns.Add("acvPlanCode")
            .Columns.Add("OulName")
            .Columns.Add("PlanName")
            ' D1 to D10 each hold one digit of the group total, with D1 as the units digit. The
            ' fill loops further down set them.
            .Columns.Add("D1") : .Columns.Add("D2")
            .Columns.Add("D3") : .Columns.Add("D4")
            .Columns.Add("D5") : .Columns.Add("D6")
            .Columns.Add("D7") : .Columns.Add("D8")
            .Columns.Add("D9") : .Columns.Add("D10")
            .Columns.Add("WorkDepName")
            .Columns.Add("StaffName")
            .Columns.Add("StaffID")
            .Columns.Add("RankName")
            .Columns.Add("acpMemo")
            .Columns.Add("CTravelDate")
            .Columns.Add("trlMemo")
            ' Each numbered block of trl columns is one slot, and an output row carries up to five
            ' source entries.
            .Columns.Add("trlMonth1") : .Columns.Add("trlDay1")
            .Columns.Add("trlLocation1") : .Columns.Add("trlAir1")
            .Columns.Add("trlBoats1") : .Columns.Add("trlCar1")
            .Columns.Add("trlStay1") : .Columns.Add("trlAgent1")
            .Columns.Add("trlInsurance1") : .Columns.Add("trlAssign1")
            .Columns.Add("trlEntertain1") : .Columns.Add("trlMisce1")
            .Columns.Add("trlMonth2") : .Columns.Add("trlDay2")
            .Columns.Add("trlLocation2") : .Columns.Add("trlAir2")
            .Columns.Add("trlBoats2") : .Columns.Add("trlCar2")
            .Columns.Add("trlStay2") : .Columns.Add("trlAgent2")
            .Columns.Add("trlInsurance2") : .Columns.Add("trlAssign2")
            .Columns.Add("trlEntertain2") : .Columns.Add("trlMisce2")
            .Columns.Add("trlMonth3") : .Columns.Add("trlDay3")
            .Columns.Add("trlLocation3") : .Columns.Add("trlAir3")
            .Columns.Add("trlBoats3") : .Columns.Add("trlCar3")
            .Columns.Add("trlStay3") : .Columns.Add("trlAgent3")
            .Columns.Add("trlInsurance3") : .Columns.Add("trlAssign3")
            .Columns.Add("trlEntertain3") : .Columns.Add("trlMisce3")
            .Columns.Add("trlMonth4") : .Columns.Add("trlDay4")
            .Columns.Add("trlLocation4") : .Columns.Add("trlAir4")
            .Columns.Add("trlBoats4") : .Columns.Add("trlCar4")
            .Columns.Add("trlStay4") : .Columns.Add("trlAgent4")
            .Columns.Add("trlInsurance4") : .Columns.Add("trlAssign4")
            .Columns.Add("trlEntertain4") : .Columns.Add("trlMisce4")
            .Columns.Add("trlMonth5") : .Columns.Add("trlDay5")
            .Columns.Add("trlLocation5") : .Columns.Add("trlAir5")
            .Columns.Add("trlBoats5") : .Columns.Add("trlCar5")
            .Columns.Add("trlStay5") : .Columns.Add("trlAgent5")
            .Columns.Add("trlInsurance5") : .Columns.Add("trlAssign5")
            .Columns.Add("trlEntertain5") : .Columns.Add("trlMisce5")
            .Columns.Add("CMoney")

            ' Holds the plan:outlay key of the group being built. Every key contains a colon, so
            ' the empty start value guarantees that the first row opens a group without flushing
            ' anything.
            Dim trlPlanCode As String = ""
            ' trlGroupNo numbers groups from 0. trlDataNo counts entries within the current group
            ' from 1 and picks the slot each entry lands in.
            Dim trlGroupNo, trlDataNo, trlDataDay As Integer
            trlGroupNo = 0 : trlDataNo = 0 : trlDataDay = 0

            With dt
                Dim rowIdx As Integer
                Dim drNew As DataRow


                Dim TrlMonth, TrlDay As String
                Dim tmpCTD, StD, EdM, EdD As String
                ' trlMoneyAmt is the sum of acvMoney over the current group.
                Dim trlMoneyAmt As Double
                ' 主旨共計多少天 
                Dim trlAllDay As Double
                Dim strMoneyAmt As String
                ' FlagIdx is the rtnDT index of the current group's first output row. The flush
                ' loops walk from the last row back down to it.
                Dim FlagIdx As Integer

                For i = 0 To dt.Rows.Count - 1
                    ' Compares the running key with this row's key. Only a change of key ends a
                    ' group, so row order decides grouping.
                    If trlPlanCode <> .Rows(i).Item("acvPlanCode") & ":" & .Rows(i).Item("acvOutlayCode") Then
                        trlPlanCode = .Rows(i).Item("acvPlanCode") & ":" & .Rows(i).Item("acvOutlayCode")

                        ' A key change after row 0 means the previous group ended at row i-1, so
                        ' it is flushed before this row is counted into the new group.
                        If i > 0 Then
                            ' A row whose fifth slot was filled was already added at the bottom of
                            ' the loop. Only a partly filled row, still Detached, is added here,
                            ' because adding the same row twice throws.
                            If drNew.RowState = DataRowState.Detached Then rtnDT.Rows.Add(drNew)
                            ' The start date is slot 1 of the group's first output row. That slot
                            ' holds the date of the group's first entry.
                            TrlMonth = rtnDT.Rows(FlagIdx).Item("trlMonth1")
                            TrlDay = rtnDT.Rows(FlagIdx).Item("trlDay1")

                            ' The end date comes from the group's last source row, and it is left
                            ' blank when that date is empty.
                            If dt.Rows(i - 1).Item("acdTrlDate") & "" <> "" Then
                                EdM = Format(dt.Rows(i - 1).Item("acdTrlDate"), "MM")
                                EdD = Format(dt.Rows(i - 1).Item("acdTrlDate"), "dd")
                            Else
                                EdM = "" : EdD = ""
                            End If

                            ' The day count and receipt count fill the tail of the sentence. For
                            ' example, trlAllDay 2.5 and acpPayCnt 3 give "共計 2.5 日，附單據 3 張 ". The
                            ' receipt count is read from the group's last source row.
                            tmpCTD = "中華民國 " & parAcmYear & " 年 " & TrlMonth & " 月 " &
                                     TrlDay & " 日起至 " & EdM & " 月 " & EdD & " 日止，" &
                                     "共計 " & trlAllDay & " 日，附單據 " & Val(dt.Rows(i - 1).Item("acpPayCnt") & "") & " 張 "

                            ' 把所有 CTravelDate, CMoney 設定
                            For rowIdx = rtnDT.Rows.Count - 1 To FlagIdx Step -1
                                ' Every output row of the group, from the newest back to FlagIdx,
                                ' receives the same sentence and totals.
                                rtnDT.Rows(rowIdx).Item("CTravelDate") = tmpCTD
                                ' trlMoneyAmt
                                rtnDT.Rows(rowIdx).Item("CMoney") = "新台幣" & ReportFun.WNumToChtNum(trlMoneyAmt) & "正"
                                ' DX 欄位設定
                                strMoneyAmt = Format(Val(trlMoneyAmt & ""), "#0")
                                ' strMoneyAmt is the total as a whole-number string. For 1234,
                                ' this loop writes a dash to D10 down to D5. The next loop writes
                                ' D4="1", D3="2", D2="3" and D1="4", so Dn holds the digit worth
                                ' 10^(n-1). The columns cover at most ten digits.
                                For j As Integer = 10 To strMoneyAmt.Length + 1 Step -1
                                    rtnDT.Rows(rowIdx).Item("D" & j) = "－"
                                Next
                                For j As Integer = strMoneyAmt.Length To 1 Step -1
                                    rtnDT.Rows(rowIdx).Item("D" & j) = Mid(strMoneyAmt, strMoneyAmt.Length - j + 1, 1)
                                Next
                            Next

                            ' Resets the counters for the new group. FlagIdx takes the current row
                            ' count, which is the index the new group's first output row will get.
                            trlGroupNo += 1 : trlDataNo = 0
                            trlMoneyAmt = 0 : FlagIdx = rtnDT.Rows.Count
                            trlAllDay = 0
                        End If
                    End If

                    ' trlDataNo is 1-based, so the first entry of a group is 1.
                    trlDataNo += 1
                    ' Val of an empty or null amount gives 0, so such rows add nothing to the
                    ' total.
                    trlMoneyAmt += Val(.Rows(i).Item("acvMoney") & "")

                    ' Both AM and PM flags 0, or both 1, count as a full day. Any other
                    ' combination counts as half a day, and an empty flag is treated as 0. For
                    ' example, entries (0,0), (1,0) and (1,1) give 1 + 0.5 + 1 = 2.5 days.
                    If IIf(.Rows(i).Item("acdTrlAM") & "" = "", 0, .Rows(i).Item("acdTrlAM") & "") = 0 And
                        IIf(.Rows(i).Item("acdTrlPM") & "" = "", 0, .Rows(i).Item("acdTrlPM") & "") = 0 Then
                        ' 全天
                        trlAllDay += 1
                    ElseIf IIf(.Rows(i).Item("acdTrlAM") & "" = "", 0, .Rows(i).Item("acdTrlAM") & "") = 1 And
                        IIf(.Rows(i).Item("acdTrlPM") & "" = "", 0, .Rows(i).Item("acdTrlPM") & "") = 1 Then
                        ' 全天
                        trlAllDay += 1
                    Else
                        ' 半天
                        trlAllDay += 0.5
                    End If

                    ' Entries 1, 6, 11 and so on of a group start a fresh output row. Entries in
                    ' between fill the remaining slots of the current one.
                    If trlDataNo Mod 5 = 1 Then
                        '這是一張新的單據了，所以要NEW ROW一列來用
                        drNew = rtnDT.NewRow
                    End If

                    ' These header fields are rewritten by every entry, so an output row ends up
                    ' with the values of the last entry placed in it.
                    drNew("GroupNo") = trlGroupNo
                    drNew("DataNo") = trlDataNo
                    drNew("acpPayCnt") = Val(.Rows(i).Item("acpPayCnt") & "")
                    drNew("acmYear") = .Rows(i).Item("acmYear")
                    drNew("acmMonth") = .Rows(i).Item("acmMonth")
                    drNew("acmWordNum") = .Rows(i).Item("acmWordNum")
                    drNew("acvMemo") = .Rows(i).Item("acvMemo")
                    drNew("acvOutlayCode") = .Rows(i).Item("acvOutlayCode")
                    drNew("acvPlanCode") = .Rows(i).Item("acvPlanCode")
                    drNew("OulName") = .Rows(i).Item("OulName")
                    drNew("PlanName") = .Rows(i).Item("PlanName")
                    drNew("WorkDepName") = .Rows(i).Item("WorkDepName")
                    drNew("StaffName") = .Rows(i).Item("acmWorkUserNo")
                    drNew("StaffID") = .Rows(i).Item("acmWorkUserNo")
                    drNew("RankName") = .Rows(i).Item("acmWorkLevelName")
                    drNew("acpMemo") = .Rows(i).Item("acpMemo")

                    ' A missing travel date puts month and day 0 into the slot. A missing end
                    ' date, by contrast, becomes blank in the sentence.
                    If .Rows(i).Item("acdTrlDate") & "" <> "" Then
                        TrlMonth = Format(.Rows(i).Item("acdTrlDate"), "MM")
                        TrlDay = Format(.Rows(i).Item("acdTrlDate"), "dd")
                    Else
                        TrlMonth = 0
                        TrlDay = 0
                    End If

                    ' trlMemo has no slot number, so only the memo of the row's last entry
                    ' survives.
                    drNew("trlMemo") = .Rows(i).Item("acdMemo")

                    ' Remainders 1 to 4 select slots 1 to 4, and remainder 0 selects slot 5. For
                    ' example, entry 7 goes to slot 2 of the group's second output row.
                    Select Case trlDataNo Mod 5
                        Case 1
                            drNew("trlMonth1") = TrlMonth
                            drNew("trlDay1") = TrlDay
                            ' The location is shown as start address and end address joined by a
                            ' hyphen.
                            drNew("trlLocation1") = .Rows(i).Item("acdTrlAddrS") & "-" & .Rows(i).Item("acdTrlAddrE")
                            drNew("trlAir1") = Val(.Rows(i).Item("acdTrlTAir") & "")
                            drNew("trlBoats1") = Val(.Rows(i).Item("acdTrlTBoats") & "")
                            drNew("trlCar1") = Val(.Rows(i).Item("acdTrlTCar") & "")
                            drNew("trlStay1") = Val(.Rows(i).Item("acdTrlStay") & "")
                            drNew("trlAgent1") = Val(.Rows(i).Item("acdTrlFAgency") & "")
                            drNew("trlInsurance1") = Val(.Rows(i).Item("acdTrlFInsurance") & "")
                            drNew("trlAssign1") = Val(.Rows(i).Item("acdTrlFAssign") & "")
                            drNew("trlEntertain1") = Val(.Rows(i).Item("acdTrlFEntertain") & "")
                            drNew("trlMisce1") = Val(.Rows(i).Item("acdTrlFMisce") & "")
                        Case 2
                            drNew("trlMonth2") = TrlMonth
                            drNew("trlDay2") = TrlDay
                            drNew("trlLocation2") = .Rows(i).Item("acdTrlAddrS") & "-" & .Rows(i).Item("acdTrlAddrE")
                            drNew("trlAir2") = Val(.Rows(i).Item("acdTrlTAir") & "")
                            drNew("trlBoats2") = Val(.Rows(i).Item("acdTrlTBoats") & "")
                            drNew("trlCar2") = Val(.Rows(i).Item("acdTrlTCar") & "")
                            drNew("trlStay2") = Val(.Rows(i).Item("acdTrlStay") & "")
                            drNew("trlAgent2") = Val(.Rows(i).Item("acdTrlFAgency") & "")
                            drNew("trlInsurance2") = Val(.Rows(i).Item("acdTrlFInsurance") & "")
                            drNew("trlAssign2") = Val(.Rows(i).Item("acdTrlFAssign") & "")
                            drNew("trlEntertain2") = Val(.Rows(i).Item("acdTrlFEntertain") & "")
                            drNew("trlMisce2") = Val(.Rows(i).Item("acdTrlFMisce") & "")
                        Case 3
                            drNew("trlMonth3") = TrlMonth
                            drNew("trlDay3") = TrlDay
                            drNew("trlLocation3") = .Rows(i).Item("acdTrlAddrS") & "-" & .Rows(i).Item("acdTrlAddrE")
                            drNew("trlAir3") = Val(.Rows(i).Item("acdTrlTAir") & "")
                            drNew("trlBoats3") = Val(.Rows(i).Item("acdTrlTBoats") & "")
                            drNew("trlCar3") = Val(.Rows(i).Item("acdTrlTCar") & "")
                            drNew("trlStay3") = Val(.Rows(i).Item("acdTrlStay") & "")
                            drNew("trlAgent3") = Val(.Rows(i).Item("acdTrlFAgency") & "")
                            drNew("trlInsurance3") = Val(.Rows(i).Item("acdTrlFInsurance") & "")
                            drNew("trlAssign3") = Val(.Rows(i).Item("acdTrlFAssign") & "")
                            drNew("trlEntertain3") = Val(.Rows(i).Item("acdTrlFEntertain") & "")
                            drNew("trlMisce3") = Val(.Rows(i).Item("acdTrlFMisce") & "")
                        Case 4
                            drNew("trlMonth4") = TrlMonth
                            drNew("trlDay4") = TrlDay
                            drNew("trlLocation4") = .Rows(i).Item("acdTrlAddrS") & "-" & .Rows(i).Item("acdTrlAddrE")
                            drNew("trlAir4") = Val(.Rows(i).Item("acdTrlTAir") & "")
                            drNew("trlBoats4") = Val(.Rows(i).Item("acdTrlTBoats") & "")
                            drNew("trlCar4") = Val(.Rows(i).Item("acdTrlTCar") & "")
                            drNew("trlStay4") = Val(.Rows(i).Item("acdTrlStay") & "")
                            drNew("trlAgent4") = Val(.Rows(i).Item("acdTrlFAgency") & "")
                            drNew("trlInsurance4") = Val(.Rows(i).Item("acdTrlFInsurance") & "")
                            drNew("trlAssign4") = Val(.Rows(i).Item("acdTrlFAssign") & "")
                            drNew("trlEntertain4") = Val(.Rows(i).Item("acdTrlFEntertain") & "")
                            drNew("trlMisce4") = Val(.Rows(i).Item("acdTrlFMisce") & "")
                        Case 0
                            drNew("trlMonth5") = TrlMonth
                            drNew("trlDay5") = TrlDay
                            drNew("trlLocation5") = .Rows(i).Item("acdTrlAddrS") & "-" & .Rows(i).Item("acdTrlAddrE")
                            drNew("trlAir5") = Val(.Rows(i).Item("acdTrlTAir") & "")
                            drNew("trlBoats5") = Val(.Rows(i).Item("acdTrlTBoats") & "")
                            drNew("trlCar5") = Val(.Rows(i).Item("acdTrlTCar") & "")
                            drNew("trlStay5") = Val(.Rows(i).Item("acdTrlStay") & "")
                            drNew("trlAgent5") = Val(.Rows(i).Item("acdTrlFAgency") & "")
                            drNew("trlInsurance5") = Val(.Rows(i).Item("acdTrlFInsurance") & "")
                            drNew("trlAssign5") = Val(.Rows(i).Item("acdTrlFAssign") & "")
                            drNew("trlEntertain5") = Val(.Rows(i).Item("acdTrlFEntertain") & "")
                            drNew("trlMisce5") = Val(.Rows(i).Item("acdTrlFMisce") & "")
                    End Select
                    ' A row is added once slot 5 is filled, or at the last source row. A partly
                    ' filled row in the middle of the data waits for the next key change to be
                    ' added.
                    If i = dt.Rows.Count - 1 OrElse (trlDataNo Mod 5) = 0 Then
                        rtnDT.Rows.Add(drNew)
                    End If

                    ' No later key change will flush the final group, so the last source row
                    ' flushes it here, using itself as the end row.
                    If i = .Rows.Count - 1 Then
                        ' The row at FlagIdx exists at this point, because the final entry's row
                        ' has just been added above.
                        TrlMonth = rtnDT.Rows(FlagIdx).Item("trlMonth1")
                        TrlDay = rtnDT.Rows(FlagIdx).Item("trlDay1")

                        If .Rows(i).Item("acdTrlDate") & "" <> "" Then
                            EdM = Format(.Rows(i).Item("acdTrlDate"), "MM")
                            EdD = Format(.Rows(i).Item("acdTrlDate"), "dd")
                        Else
                            EdM = "" : EdD = ""
                        End If

                        tmpCTD = "中華民國 " & parAcmYear & " 年 " & TrlMonth & " 月 " &
                                 TrlDay & " 日起至 " & EdM & " 月 " & EdD & " 日止，" &
                                 "共計 " & trlAllDay & " 日，附單據 " & Val(.Rows(i).Item("acpPayCnt") & "") & " 張 "

                        ' 把所有 CTravelDate, CMoney 設定
                        For rowIdx = rtnDT.Rows.Count - 1 To FlagIdx Step -1
                            rtnDT.Rows(rowIdx).Item("CTravelDate") = tmpCTD
                            ' trlMoneyAmt
                            rtnDT.Rows(rowIdx).Item("CMoney") = "新台幣" & ReportFun.WNumToChtNum(trlMoneyAmt) & "正"
                            ' DX 欄位設定
                            strMoneyAmt = Format(Val(trlMoneyAmt & ""), "#0")
                            For j As Integer = 10 To strMoneyAmt.Length + 1 Step -1
                                rtnDT.Rows(rowIdx).Item("D" & j) = "－"
                            Next
                            For j As Integer = strMoneyAmt.Length To 1 Step -1
                                rtnDT.Rows(rowIdx).Item("D" & j) = Mid(strMoneyAmt, strMoneyAmt.Length - j + 1, 1)
                            Next
                        Next

                        ' Same reset as in the key-change branch, keeping both flush paths
                        ' identical.
                        trlGroupNo += 1 : trlDataNo = 0
                        trlMoneyAmt = 0 : FlagIdx = rtnDT.Rows.Count
                        trlAllDay = 0
                    End If

                Next
            End With
        End With

        ' Each group spans one or more rows, and all rows of a group share GroupNo, CTravelDate,
        ' CMoney and the D columns.
        Return rtnDT
    End Function

End Class
