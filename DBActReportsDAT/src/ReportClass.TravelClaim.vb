' Turns travel-expense detail rows from ReportTravel.GetTrl01DT into a claim-form table.
' Consecutive source rows with the same plan and outlay code form a group, and each output row
' holds up to five trips in numbered slot columns. When a group ends, every output row in it gets
' the same date-range sentence, a written total and one digit per column. Grouping, slot position
' and totals all come from running counters in a single loop, so the source row order decides both
' the groups and the slot order.
Imports System.Data.SqlClient
Imports DB.AttItems.DAT
Imports DB.BaseSql.DAT

Partial Public Class ReportClass

    ''' <summary>
    ''' Passes every filter and SQL fragment unchanged to ReportTravel.GetTrl01DT and only reshapes
    ''' what comes back. An empty result gives an empty table that still has all the columns.
    ''' </summary>
    Public Shared Function GetTrl01DT(ByVal parAcmYear As Integer, ByVal parAcmNoPrv As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim vDT As DataTable = ReportTravel.GetTrl01DT(parAcmYear, parAcmNoPrv, parAcpPayYear, parAcpPayNo, parAcmNo1, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parSelectTxt, parWhereTxt, parOrderTxt)

        ' All columns are untyped, so they hold strings. The numbers written into them, such as
        ' totals and fares, end up as text.
        Dim vNewDT As New DataTable
        Dim vNewRow As DataRow
        Dim I As Integer
        Dim K As Integer
        With vNewDT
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
            ' D1 to D10 hold the group total one digit per column, with D1 as the units digit.
            .Columns.Add("D1")
            .Columns.Add("D2")
            .Columns.Add("D3")
            .Columns.Add("D4")
            .Columns.Add("D5")
            .Columns.Add("D6")
            .Columns.Add("D7")
            .Columns.Add("D8")
            .Columns.Add("D9")
            .Columns.Add("D10")
            .Columns.Add("WorkDepName")
            .Columns.Add("StaffName")
            .Columns.Add("StaffID")
            .Columns.Add("RankName")
            .Columns.Add("acpMemo")
            ' CTravelDate and CMoney are shared by every output row of a group and are filled only
            ' once the group's last row is known.
            .Columns.Add("CTravelDate")
            .Columns.Add("trlMemo")
            .Columns.Add("trlMonth1")
            .Columns.Add("trlDay1")
            .Columns.Add("trlLocation1")
            .Columns.Add("trlAir1")
            .Columns.Add("trlCar1")
            .Columns.Add("trlTran1")
            .Columns.Add("trlStay1")
            .Columns.Add("trlMisce1")
            .Columns.Add("trlMonth2")
            .Columns.Add("trlDay2")
            .Columns.Add("trlLocation2")
            .Columns.Add("trlAir2")
            .Columns.Add("trlCar2")
            .Columns.Add("trlTran2")
            .Columns.Add("trlStay2")
            .Columns.Add("trlMisce2")
            .Columns.Add("trlMonth3")
            .Columns.Add("trlDay3")
            .Columns.Add("trlLocation3")
            .Columns.Add("trlAir3")
            .Columns.Add("trlCar3")
            .Columns.Add("trlTran3")
            .Columns.Add("trlStay3")
            .Columns.Add("trlMisce3")
            .Columns.Add("trlMonth4")
            .Columns.Add("trlDay4")
            .Columns.Add("trlLocation4")
            .Columns.Add("trlAir4")
            .Columns.Add("trlCar4")
            .Columns.Add("trlTran4")
            .Columns.Add("trlStay4")
            .Columns.Add("trlMisce4")
            .Columns.Add("trlMonth5")
            .Columns.Add("trlDay5")
            .Columns.Add("trlLocation5")
            .Columns.Add("trlAir5")
            .Columns.Add("trlCar5")
            .Columns.Add("trlTran5")
            .Columns.Add("trlStay5")
            .Columns.Add("trlMisce5")
            .Columns.Add("CMoney")
        End With

        ' Key of the group being built, written as "plan:outlay". It starts empty, so the first
        ' source row always starts a group.
        Dim vPreData As String = ""
        ' Running total of acdMoney for the current group, reset after each group is written out.
        Dim vChgMoneny As Double
        Dim vGroupNo As Integer = 0
        Dim vDataNo As Integer = 0
        ' Trip days in the current group, counted in half-day steps.
        Dim vSumDayInt As Double = 0

        With vDT
            ' Index in vNewDT of the first output row of the current group. It starts at 0, which
            ' matches the first group.
            Dim vRowFlag As Integer

            For I = 0 To vDT.Rows.Count - 1
                ' A new group starts only when the key differs from the previous row's key. If the
                ' same plan and outlay code turns up again after another key, it forms a separate
                ' group.
                If vPreData <> .Rows(I).Item("acvPlanCode") & ":" & .Rows(I).Item("acvOutlayCode") Then
                    vPreData = .Rows(I).Item("acvPlanCode") & ":" & .Rows(I).Item("acvOutlayCode")
                    ' Row 0 has no previous group to close, so closing happens only from the
                    ' second group on.
                    If I > 0 Then
                        ' A group whose trip count is not a multiple of five leaves its last row
                        ' half filled and not yet added. Adding it here before the totals loop
                        ' makes sure that row gets the totals too.
                        If vNewRow.RowState = DataRowState.Detached Then vNewDT.Rows.Add(vNewRow)
                        '件數加入
                        Dim vPreMonth As String = vNewDT.Rows(vRowFlag).Item("trlMonth1")
                        Dim vPreDay As String = vNewDT.Rows(vRowFlag).Item("trlDay1")
                        Dim vAftMonth As String
                        Dim vAftDay As String
                        ' The end of the range uses row I-1, the last trip of the group being
                        ' closed, not the current row. A missing date leaves the end month and day
                        ' blank.
                        If vDT.Rows(I - 1).Item("acdTrlDate") & "" <> "" Then
                            vAftMonth = Format(vDT.Rows(I - 1).Item("acdTrlDate"), "MM")
                            vAftDay = Format(vDT.Rows(I - 1).Item("acdTrlDate"), "dd")
                        Else
                            vAftMonth = ""
                            vAftDay = ""
                        End If
                        ' Builds the sentence with the year, start and end dates, total days and
                        ' receipt count. The receipt count comes from the group's last source row.
                        Dim vCTravelDate As String = "中華民國 " & parAcmYear & " 年 " & vPreMonth & " 月 " & vPreDay & " 日起至 " & vAftMonth & " 月 " & vAftDay & " 日止，共計 " & vSumDayInt & " 日，附單據 " & Val(vDT.Rows(I - 1)("acpPayCnt") & "") & " 張 "
                        ' Goes back over every output row added since vRowFlag. With 7 trips that
                        ' is two rows, slots 1-5 and slots 1-2.
                        For K = vNewDT.Rows.Count - 1 To vRowFlag Step -1
                            vNewDT.Rows(K).Item("CTravelDate") = vCTravelDate
                            vNewDT.Rows(K).Item("CMoney") = "新台幣" & ReportFun.WNumToChtNum(vChgMoneny) & "正"

                            ' "#0" renders the total as a whole number with no separators. For
                            ' example, 1234.6 becomes "1235".
                            Dim vCMoneyStr As String = Format(Val((vChgMoneny & "")), "#0")
                            ' Fills the unused high-order columns with a dash. For "1235", the
                            ' columns D10 down to D5 get "－".
                            For J As Integer = 10 To vCMoneyStr.Length + 1 Step -1
                                vNewDT.Rows(K).Item("D" & J) = "－"
                            Next
                            ' Reads the string left to right while J counts down. For "1235", D4
                            ' gets "1", D3 "2", D2 "3" and D1 "5".
                            For J As Integer = vCMoneyStr.Length To 1 Step -1
                                vNewDT.Rows(K).Item("D" & J) = Mid(vCMoneyStr, vCMoneyStr.Length - J + 1, 1)
                            Next
                        Next

                        ' Resets the counters so the current row starts slot 1 of a new group.
                        ' vRowFlag now points to the next row that will be added.
                        vGroupNo += 1
                        vDataNo = 0
                        vChgMoneny = 0
                        vRowFlag = vNewDT.Rows.Count
                        vSumDayInt = 0
                    End If
                End If
                ' Counts the row in its group before the slot is chosen, so the first trip of a
                ' group is number 1.
                vDataNo += 1
                vChgMoneny += Val((.Rows(I).Item("acdMoney") & ""))

                ' An empty AM or PM flag counts as 0. When both flags are 0 or both are 1, the
                ' trip counts as a full day.
                If IIf((.Rows(I).Item("acdTrlAM") & "") = "", 0, (.Rows(I).Item("acdTrlAM") & "")) = 0 And IIf((.Rows(I).Item("acdTrlPM") & "") = "", 0, (.Rows(I).Item("acdTrlPM") & "")) = 0 Then
                    vSumDayInt += 1
                ElseIf IIf((.Rows(I).Item("acdTrlAM") & "") = "", 0, (.Rows(I).Item("acdTrlAM") & "")) = 1 And IIf((.Rows(I).Item("acdTrlPM") & "") = "", 0, (.Rows(I).Item("acdTrlPM") & "")) = 1 Then
                    vSumDayInt += 1
                Else
                    ' Mixed flags, one half set and the other not, count as half a day. For
                    ' example, trips flagged (0,0), (1,0) and (1,1) add up to 2.5 days.
                    vSumDayInt += 0.5
                End If


                ' A fresh output row starts at trip 1, 6, 11 and so on. Trips in between reuse the
                ' same row, so its header fields end up holding the values of the latest trip
                ' written into it.
                If vDataNo Mod 5 = 1 Then vNewRow = vNewDT.NewRow
                vNewRow.Item("GroupNo") = vGroupNo
                vNewRow.Item("DataNo") = vDataNo
                ' acpPayCnt is stored per output row. The sentence, however, uses the value from
                ' the group's last source row.
                vNewRow.Item("acpPayCnt") = Val((.Rows(I).Item("acpPayCnt") & ""))
                vNewRow.Item("acmYear") = .Rows(I).Item("acmYear")
                vNewRow.Item("acmMonth") = .Rows(I).Item("acmMonth")
                vNewRow.Item("acmWordNum") = .Rows(I).Item("acmWordNum")
                vNewRow.Item("acvMemo") = .Rows(I).Item("acvMemo")
                vNewRow.Item("acvOutlayCode") = .Rows(I).Item("acvOutlayCode")
                vNewRow.Item("acvPlanCode") = .Rows(I).Item("acvPlanCode")
                vNewRow.Item("OulName") = .Rows(I).Item("OulName")
                vNewRow.Item("PlanName") = .Rows(I).Item("PlanName")
                vNewRow.Item("WorkDepName") = .Rows(I).Item("WorkDepName")
                vNewRow.Item("StaffName") = .Rows(I).Item("acmWorkUserNo")
                vNewRow.Item("StaffID") = .Rows(I).Item("acmWorkUserNo")
                vNewRow.Item("RankName") = .Rows(I).Item("acmWorkLevelName")
                vNewRow.Item("acpMemo") = .Rows(I).Item("acpMemo")

                Dim vMonth As String
                Dim vDay As String
                ' A missing trip date is stored as "0" in the slot. The end-of-range text uses a
                ' blank instead.
                If .Rows(I).Item("acdTrlDate") & "" <> "" Then
                    vMonth = Format(.Rows(I).Item("acdTrlDate"), "MM")
                    vDay = Format(.Rows(I).Item("acdTrlDate"), "dd")
                Else
                    vMonth = 0
                    vDay = 0
                End If
                ' trlMemo has one column per output row, so the last trip placed in that row
                ' decides its value.
                vNewRow.Item("trlMemo") = .Rows(I).Item("acdMemo")
                ' vDataNo Mod 5 picks the slot: remainders 1 to 4 map to slots 1 to 4, and 0 maps
                ' to slot 5. For example, trip 7 gives remainder 2 and goes into slot 2 of the
                ' group's second row.
                Select Case vDataNo Mod 5
                    Case 1
                        vNewRow.Item("trlMonth1") = vMonth
                        vNewRow.Item("trlDay1") = vDay
                        vNewRow.Item("trlLocation1") = .Rows(I).Item("acdTrlAddrS") & "-" & .Rows(I).Item("acdTrlAddrE")
                        ' The air column is the sum of the air and boat fares. Each fare that is
                        ' empty or not numeric becomes 0 through Val.
                        vNewRow.Item("trlAir1") = Val((.Rows(I).Item("acdTrlTAir") & "")) + Val((.Rows(I).Item("acdTrlTBoats") & ""))
                        vNewRow.Item("trlCar1") = Val((.Rows(I).Item("acdTrlTCar") & ""))
                        vNewRow.Item("trlTran1") = Val((.Rows(I).Item("acdTrlTRail") & ""))
                        vNewRow.Item("trlStay1") = Val((.Rows(I).Item("acdTrlStay") & ""))
                        vNewRow.Item("trlMisce1") = Val((.Rows(I).Item("acdTrlFMisce") & ""))
                    Case 2
                        vNewRow.Item("trlMonth2") = vMonth
                        vNewRow.Item("trlDay2") = vDay

                        vNewRow.Item("trlLocation2") = .Rows(I).Item("acdTrlAddrS") & "-" & .Rows(I).Item("acdTrlAddrE")
                        vNewRow.Item("trlAir2") = Val((.Rows(I).Item("acdTrlTAir") & "")) + Val((.Rows(I).Item("acdTrlTBoats") & ""))
                        vNewRow.Item("trlCar2") = Val((.Rows(I).Item("acdTrlTCar") & ""))
                        vNewRow.Item("trlTran2") = Val((.Rows(I).Item("acdTrlTRail") & ""))
                        vNewRow.Item("trlStay2") = Val((.Rows(I).Item("acdTrlStay") & ""))
                        vNewRow.Item("trlMisce2") = Val((.Rows(I).Item("acdTrlFMisce") & ""))
                    Case 3
                        vNewRow.Item("trlMonth3") = vMonth
                        vNewRow.Item("trlDay3") = vDay

                        vNewRow.Item("trlLocation3") = .Rows(I).Item("acdTrlAddrS") & "-" & .Rows(I).Item("acdTrlAddrE")
                        vNewRow.Item("trlAir3") = Val((.Rows(I).Item("acdTrlTAir") & "")) + Val((.Rows(I).Item("acdTrlTBoats") & ""))
                        vNewRow.Item("trlCar3") = Val((.Rows(I).Item("acdTrlTCar") & ""))
                        vNewRow.Item("trlTran3") = Val((.Rows(I).Item("acdTrlTRail") & ""))
                        vNewRow.Item("trlStay3") = Val((.Rows(I).Item("acdTrlStay") & ""))
                        vNewRow.Item("trlMisce3") = Val((.Rows(I).Item("acdTrlFMisce") & ""))
                    Case 4
                        vNewRow.Item("trlMonth4") = vMonth
                        vNewRow.Item("trlDay4") = vDay

                        vNewRow.Item("trlLocation4") = .Rows(I).Item("acdTrlAddrS") & "-" & .Rows(I).Item("acdTrlAddrE")
                        vNewRow.Item("trlAir4") = Val((.Rows(I).Item("acdTrlTAir") & "")) + Val((.Rows(I).Item("acdTrlTBoats") & ""))
                        vNewRow.Item("trlCar4") = Val((.Rows(I).Item("acdTrlTCar") & ""))
                        vNewRow.Item("trlTran4") = Val((.Rows(I).Item("acdTrlTRail") & ""))
                        vNewRow.Item("trlStay4") = Val((.Rows(I).Item("acdTrlStay") & ""))
                        vNewRow.Item("trlMisce4") = Val((.Rows(I).Item("acdTrlFMisce") & ""))
                    Case 0
                        vNewRow.Item("trlMonth5") = vMonth
                        vNewRow.Item("trlDay5") = vDay

                        vNewRow.Item("trlLocation5") = .Rows(I).Item("acdTrlAddrS") & "-" & .Rows(I).Item("acdTrlAddrE")
                        vNewRow.Item("trlAir5") = Val((.Rows(I).Item("acdTrlTAir") & "")) + Val((.Rows(I).Item("acdTrlTBoats") & ""))
                        vNewRow.Item("trlCar5") = Val((.Rows(I).Item("acdTrlTCar") & ""))
                        vNewRow.Item("trlTran5") = Val((.Rows(I).Item("acdTrlTRail") & ""))
                        vNewRow.Item("trlStay5") = Val((.Rows(I).Item("acdTrlStay") & ""))
                        vNewRow.Item("trlMisce5") = Val((.Rows(I).Item("acdTrlFMisce") & ""))
                End Select

                ' A row is added once its fifth slot is filled, or when the source runs out. A
                ' partial row is otherwise added when the next group starts.
                If I = vDT.Rows.Count - 1 OrElse vDataNo Mod 5 = 0 Then vNewDT.Rows.Add(vNewRow)

                ' The last source row closes its group right away, because there is no later row
                ' whose key change would close it.
                If I = vDT.Rows.Count - 1 Then
                    '件數加入
                    Dim vPreMonth As String = vNewDT.Rows(vRowFlag).Item("trlMonth1")
                    Dim vPreDay As String = vNewDT.Rows(vRowFlag).Item("trlDay1")
                    Dim vAftMonth As String
                    Dim vAftDay As String
                    ' The end date here comes from the current row, since it is the group's last
                    ' trip.
                    If .Rows(I).Item("acdTrlDate") & "" <> "" Then
                        vAftMonth = Format(.Rows(I).Item("acdTrlDate"), "MM")
                        vAftDay = Format(.Rows(I).Item("acdTrlDate"), "dd")
                    Else
                        vAftMonth = ""
                        vAftDay = ""
                    End If
                    Dim vCTravelDate As String = "中華民國 " & parAcmYear & " 年 " & vPreMonth & " 月 " & vPreDay & " 日起至 " & vAftMonth & " 月 " & vAftDay & " 日止，共計 " & vSumDayInt & " 日，附單據 " & Val(.Rows(I).Item("acpPayCnt") & "") & " 張 "
                    For K = vNewDT.Rows.Count - 1 To vRowFlag Step -1
                        vNewDT.Rows(K).Item("CTravelDate") = vCTravelDate
                        vNewDT.Rows(K).Item("CMoney") = "新台幣" & ReportFun.WNumToChtNum(vChgMoneny) & "正"

                        Dim vCMoneyStr As String = Format(Val((vChgMoneny & "")), "#0")
                        For J As Integer = 10 To vCMoneyStr.Length + 1 Step -1
                            vNewDT.Rows(K).Item("D" & J) = "－"
                        Next
                        For J As Integer = vCMoneyStr.Length To 1 Step -1
                            vNewDT.Rows(K).Item("D" & J) = Mid(vCMoneyStr, vCMoneyStr.Length - J + 1, 1)
                        Next
                    Next

                    vGroupNo += 1
                    vDataNo = 0
                    vChgMoneny = 0
                    ' Resetting after the final group has no later effect, because the loop ends
                    ' at this row.
                    vRowFlag = vNewDT.Rows.Count
                    vSumDayInt = 0
                End If
            Next
        End With
        ' The output has one row per five trips or fewer in each group, and each group is numbered
        ' from 0 in GroupNo.
        Return vNewDT
    End Function

End Class
