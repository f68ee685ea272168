Option Strict Off
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports MyLibrary

Partial Public Class DALRIVIK

    ''' <summary>核定表：列印資料查詢、資料匯出</summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcpPayYear"></param>
    ''' <param name="parAcpPayNo"></param>
    ''' <param name="parAcmWordNum">動支編號</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGen01DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByVal parVisaStage As String = Nothing, Optional ByVal parPrintAddVisaFlag As String = "0") As DataTable
        ' Output has one row per plan-code group; D1 is the units digit of the amount, D2 the tens
        ' digit and so on up to D10.
        Dim Gen01DT As New DataTable
        With Gen01DT
            .Columns.Add("計畫科目")
            .Columns.Add("用途別科目")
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
            .Columns.Add("所屬年度")
            .Columns.Add("電子支付號碼")
            .Columns.Add("動支編號")
            .Columns.Add("用途摘要")
            .Columns.Add("付款說明")
            .Columns.Add("acpEtcPayment")
            .Columns.Add("GroupNo")
            .Columns.Add("AgentName")

            ' MemoFullTxt is shared by every output row, and PassFlag is shared by every group.
            Dim MemoFullTxt As String = "", FullTxtSql As String = "", FullTxtDT As DataTable
            Dim PassFlag As Boolean, GroupCount As Integer

            '最後一筆的付款說明
            FullTxtSql = "Select Top 1 PM.* 
       From actPayAttPaidFrom PM 
       Left Join actMain M On M.acmYear=PM.acmYear And M.acmNo=PM.acmNo 
           Where PM.acmYear=" & parAcmYear & "
               And PM.AcmNo=" & parAcmNo & "
               And PM.AcmNo1=" & Val(parAcmNo1 & "") & "
               And PM.acpPayYear=" & parAcpPayYear & "
               And PM.acpPayNo=" & Val(parAcpPayNo & "") & "
               And PM.acpPayNo1=" & Val(parAcpPayNo1 & "")
            ' Val(x & "") turns the optional numbers into plain numbers for the SQL text; parSqlCn
            ' is passed through so the caller can choose the connection.
            FullTxtDT = getDbTable(FullTxtSql, , parSqlCn)
            If FullTxtDT.Rows.Count > 0 Then
                ' Only the first returned row supplies the payment note; if no row comes back the
                ' note stays empty.
                MemoFullTxt = FullTxtDT.Rows(0).Item("acpFullTxt") & ""
            End If
            ' PassFlag is set once, before the group loop. Once any group sets it to False, it
            ' stays False, so the subject columns are blanked for that group and for every later
            ' group.
            PassFlag = True

            Dim ActGroup As DataTable, ActPlanDT As DataTable, PlanCode1 As String
            Dim DetailDT As DataTable

            ' Column 0 of each row in this result is used as the plan code that filters
            ' GetGen01Sql below.
            ActGroup = getDbTable(GetAcvPlanCodeGroupSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcpPayNo1, parAcmNo1, parPrintAddVisaFlag), , parSqlCn)
            GroupCount = ActGroup.Rows.Count
            If ActGroup.Rows.Count > 0 Then
                For j As Integer = 0 To ActGroup.Rows.Count - 1
                    PlanCode1 = ActGroup.Rows(j).Item(0) & ""
                    ActPlanDT = getDbTable(GetGen01Sql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcpPayNo1, parAcmNo1, PlanCode1, parVisaStage, parPrintAddVisaFlag), , parSqlCn)
                    Dim OutlayYear As Integer
                    If ActPlanDT.Rows.Count > 0 Then
                        ' The first row's outlay year selects the code version (codCodeVer) used
                        ' for both name lookups.
                        OutlayYear = ActPlanDT.Rows(0).Item("acvOutlayYear") & ""
                        DetailDT = SetBookPlanCodeName(ActPlanDT, OutlayYear)
                        DetailDT = SetBookOutlayCodeName(DetailDT, OutlayYear)
                    Else
                        ' A group that returns no detail rows adds no output row, so GroupNo
                        ' values can have gaps.
                        Continue For
                    End If

                    ' These columns are added to the detail table only as a staging area; only
                    ' Rows(0) is written and copied into the output row.
                    With DetailDT
                        .Columns.Add("GroupNo")
                        .Columns.Add("計畫科目")
                        .Columns.Add("用途別科目")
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

                        Dim i As Integer = 1, PlanComparePassFlag As Boolean = False, PlanComparePlanCode As String = "", PrintPlanCode As String = "" '計畫科目得檢查用字串
                        Dim OutlayComparePassFlag As Boolean = False, OutlayComparePlanCode As String = "", PrintOutlayCode As String = "" '用途別科目得檢查用字串
                        Dim sum As Double = 0, sum1 As Double = 0
                        'DetailDT寫入資料：查詢資料抓下來的資料為Gen01現在要回寫入Gen01的資料形式

                        For n As Integer = 0 To ActPlanDT.Rows.Count - 1
                            '檢查是否有相同PlanCode，有相同的話就不主將加入計畫科目
                            For p As Integer = 0 To PlanComparePlanCode.Split(",").Length - 1
                                ' The list starts as "", so its Split gives one empty element and
                                ' the first code always counts as new. After that the list ends
                                ' with ",", so the last element is also empty. As a result the
                                ' flag is False when the code matches an earlier entry. Otherwise
                                ' it follows that row's acmPassFlag.
                                If .Rows(n).Item("acvPlanCode") & "" <> PlanComparePlanCode.Split(",")(p) Then
                                    If (.Rows(n).Item("acmPassFlag") & "") = "1" Then
                                        PlanComparePassFlag = True
                                    Else
                                        PlanComparePassFlag = False
                                        ' Any row whose acmPassFlag is not "1" clears the shared
                                        ' PassFlag, even if its code later turns out to be a
                                        ' duplicate.
                                        PassFlag = False
                                    End If
                                Else
                                    PlanComparePassFlag = False
                                    Exit For 'PlanCode要有檢查機制
                                End If
                            Next

                            '檢查是否有相同OutlayCode，有相同的話就不主將加入用途別科目
                            For p As Integer = 0 To OutlayComparePlanCode.Split(",").Length - 1
                                ' This uses the same duplicate test as for plan codes, applied to
                                ' outlay codes and their own list.
                                If .Rows(n).Item("acvOutlayCode") & "" <> OutlayComparePlanCode.Split(",")(p) Then
                                    If (.Rows(n).Item("acmPassFlag") & "") = "1" Then
                                        OutlayComparePassFlag = True
                                    Else
                                        OutlayComparePassFlag = False
                                        PassFlag = False
                                    End If
                                Else
                                    OutlayComparePassFlag = False
                                    Exit For
                                End If
                            Next

                            sum += Val(.Rows(n).Item("acvMoney") & "") '臨時使用
                            ' Only sum1 (acvMoney1) feeds the printed digits below.
                            sum1 += Val(.Rows(n).Item("acvMoney1") & "")

                            If PlanComparePassFlag = True Then
                                PlanComparePlanCode = PlanComparePlanCode & .Rows(n).Item("acvPlanCode") & ","
                            End If
                            If OutlayComparePassFlag = True Then
                                OutlayComparePlanCode = OutlayComparePlanCode & .Rows(n).Item("acvOutlayCode") & ","
                            End If

                            If PlanComparePassFlag = True Then
                                ' Each new plan code adds PrintPlanCode followed by accKindName
                                ' and a comma.
                                PrintPlanCode = PrintPlanCode & .Rows(n).Item("PrintPlanCode") & "" & .Rows(n).Item("accKindName") & ","
                            End If

                            If OutlayComparePassFlag = True Then
                                ' Each new outlay code becomes its own line, "code name" followed
                                ' by vbLf, so the text keeps a trailing line feed.
                                PrintOutlayCode = PrintOutlayCode & .Rows(n).Item("acvOutlayCode") & " " & .Rows(n).Item("PrintOutlayName") & "" & vbLf
                            End If
                        Next

                        If Strings.Right(PrintPlanCode, 1) = "," Then
                            ' This removes only the final comma of the joined plan list.
                            PrintPlanCode = Strings.Left(PrintPlanCode, PrintPlanCode.Length - 1)
                        End If

                        'S:輸入資料，第一段
                        If PassFlag = False Then
                            .Rows(0).Item("計畫科目") = ""
                            .Rows(0).Item("用途別科目") = ""
                        Else
                            ' The result is plnAliasNo, then "－" and the trimmed plan list when it
                            ' is not empty, then a line break and the first row's plan name. For
                            ' example, alias "A1" with list "3X" gives "A1－3X", a newline and the
                            ' name.
                            .Rows(0).Item("計畫科目") = .Rows(0).Item("plnAliasNo") & "" & IIf(Trim(PrintPlanCode) <> "", "－" & Trim(PrintPlanCode), "") & vbLf & .Rows(0).Item("PrintPlanName") & ""
                            .Rows(0).Item("用途別科目") = PrintOutlayCode
                        End If


                        'S:輸入資料，第二段
                        Dim NumStr As String = Format(sum1, "#0")
                        ' The "$" goes one column above the highest digit. For example, 12345 has
                        ' length 5, so D6 gets "$". An amount of 10 or more digits gets no "$"
                        ' column.
                        If NumStr.Length + 1 < 11 Then
                            .Rows(0).Item("D" & NumStr.Length + 1) = "$" '錢符號
                        End If
                        Dim numCounter As Integer = NumStr.Length
                        If numCounter > 10 Then
                            ' With more than 10 digits only the lowest 10 are written, so higher
                            ' digits are dropped.
                            numCounter = 10
                        End If
                        For num As Integer = numCounter To 1 Step -1
                            ' num counts columns from the right. For "12345", num 5 takes
                            ' Mid(...,1,1) = "1" into D5, and num 1 takes Mid(...,5,1) = "5" into
                            ' D1.
                            .Rows(0).Item("D" & num) = Mid(NumStr, NumStr.Length - num + 1, 1)
                        Next
                        '建新的DT方便寫入資料
                        Dim row As DataRow = Gen01DT.NewRow
                        row("所屬年度") = .Rows(0).Item("acpPayYear") & ""
                        row("電子支付號碼") = .Rows(0).Item("acpEtcPayWordNum") & ""
                        row("動支編號") = .Rows(0).Item("acmWordNum") & ""
                        ' The sub-memo is used when present; otherwise the main memo is used.
                        If (.Rows(0).Item("acpSubMemo") & "") = "" Then
                            row("用途摘要") = .Rows(0).Item("acpMemo") & ""
                        Else
                            row("用途摘要") = .Rows(0).Item("acpSubMemo") & ""
                        End If
                        row("計畫科目") = .Rows(0).Item("計畫科目")
                        row("用途別科目") = .Rows(0).Item("用途別科目")
                        row("付款說明") = MemoFullTxt
                        row("D1") = .Rows(0).Item("D1")
                        row("D2") = .Rows(0).Item("D2")
                        row("D3") = .Rows(0).Item("D3")
                        row("D4") = .Rows(0).Item("D4")
                        row("D5") = .Rows(0).Item("D5")
                        row("D6") = .Rows(0).Item("D6")
                        row("D7") = .Rows(0).Item("D7")
                        row("D8") = .Rows(0).Item("D8")
                        row("D9") = .Rows(0).Item("D9")
                        row("D10") = .Rows(0).Item("D10")
                        row("acpEtcPayment") = .Rows(0).Item("acpEtcPayment") & ""
                        ' GroupNo records the index of the group within ActGroup.
                        row("GroupNo") = j
                        row("AgentName") = .Rows(0).Item("AgentName")
                        Gen01DT.Rows.Add(row)

                    End With
                Next
            End If
        End With

        Return Gen01DT
    End Function

    ''' <summary>設定帳務處理之欄位名稱、付款方式與摘要 - 計畫科目名稱</summary>
    ''' <param name="DetailDT">查詢細項</param>
    ''' <returns>代入各欄位名稱後再傳回</returns>
    ''' <remarks> </remarks>
    Public Shared Function SetBookPlanCodeName(ByVal DetailDT As DataTable, Optional ByVal PK_Year As Integer = 0)
        Dim i As Integer, sData As New DataSet, sValue As Double
        ' The lookup table holds every plan code and name for the given code version, with the
        ' code column aliased to Code. It is handed to getNameRowsAry as a DataSet.
        sData.Tables.Add(getDbTable("SELECT plnPlanCode as Code, plnPlanName FROM codPlanCode WHERE codCodeVer=" & PK_Year & " ORDER BY 1"))
        sValue = 0
        For i = 0 To DetailDT.Rows.Count - 1
            ' Plan codes starting with "3" use name ranks "3~4"; all other codes use "1~2". The
            ' selected levels are joined with "－".
            If Strings.Left(DetailDT.Rows(i).Item("acvPlanCode") & "", 1) = "3" Then
                ' setLevel gets an empty indent string here. In VB, comparing a string with =
                ' Nothing is also true for "", so setLevel returns the joined name unchanged.
                DetailDT.Rows(i).Item("PrintPlanName") = setLevel(getNameRanks(getNameRowsAry(sData, "|", DetailDT.Rows(i).Item("PrintPlanName") & ""), "3~4", "－"), "－", "", 1)
            Else
                ' The PrintPlanName column is overwritten in place, and the same table object is
                ' returned.
                DetailDT.Rows(i).Item("PrintPlanName") = setLevel(getNameRanks(getNameRowsAry(sData, "|", DetailDT.Rows(i).Item("PrintPlanName") & ""), "1~2", "－"), "－", "", 1)
            End If
        Next
        Return DetailDT
    End Function

    ''' <summary>設定帳務處理之欄位名稱、付款方式與摘要 - 用途別科目名稱</summary>
    ''' <param name="DetailDT">查詢細項</param>
    ''' <returns>代入各欄位名稱後再傳回</returns>
    ''' <remarks> </remarks>
    Public Shared Function SetBookOutlayCodeName(ByVal DetailDT As DataTable, Optional ByVal PK_Year As Integer = 0)
        Dim i As Integer, sData As New DataSet, sValue As Double
        ' The outlay names come from codOutlayCode for the same code version, aliased to Code like
        ' the plan lookup.
        sData.Tables.Add(getDbTable("SELECT oulOutlayCode as Code, oulOutlayName FROM codOutlayCode WHERE codCodeVer=" & PK_Year & " ORDER BY 1"))
        sValue = 0
        For i = 0 To DetailDT.Rows.Count - 1
            ' Outlay names always use ranks "1~3" joined with "－"; the empty indent makes setLevel
            ' a pass-through.
            DetailDT.Rows(i).Item("PrintOutlayName") = setLevel(getNameRanks(getNameRowsAry(sData, "|", DetailDT.Rows(i).Item("PrintOutlayName") & ""), "1~3", "－"), "－", "", 1)
        Next
        Return DetailDT
    End Function

    ''' <summary>設定文字縮排</summary>
    ''' <param name="oName">代入之欄位值字串</param>
    ''' <param name="oStr">作為切斷文字之字眼，所以切開之文字長度將減少一個</param>
    ''' <param name="levStr">用於縮排之字串</param>
    ''' <param name="levStart">自第幾段開始縮排</param>
    ''' <returns>傳回縮排完的文字</returns>
    ''' <remarks> </remarks>
    Public Shared Function setLevel(ByVal oName As String, ByVal oStr As String, Optional ByVal levStr As String = "　", Optional ByVal levStart As Integer = 1) As String
        ' Both a null and an empty levStr return oName as it is.
        If levStr = Nothing Then Return oName
        Dim tempAry() As String = Split(oName, oStr), tempStr As String = ""
        ' Text without the separator comes back unchanged.
        If tempAry.Length = 1 Then Return oName
        For i As Integer = 0 To tempAry.Length - 1
            tempStr &= tempAry(i) & IIf(i < tempAry.Length - 1, oStr & StrDup(i + levStart, levStr), "")
        Next
        Return tempStr
    End Function


    ''' <summary>檢機關檔撥繳款書 - 資料查詢, 資料匯出</summary>
    Public Shared Function GetGen08DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNoPrv As Integer, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parVisaStage As String = Nothing, Optional ByVal parPrintAddVisaFlag As String = "0") As Object
        ' This call passes Nothing for the connection, so the summary query runs on getDbTable's
        ' default connection.
        Dim dtPrint As DataTable = GetGen01DT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcmWordNum, parAcpPayNo1, parAcmNo1, Nothing, parVisaStage, parPrintAddVisaFlag)
        Dim dtFrom As DataTable = DB.Act.DAT.SQL.actPayAttPaidFrom.SelectData(Nothing, Nothing, Nothing, parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcpPayNoPrv, Nothing, "")
        ' The extra filter text references @acmNo, so that parameter must be added before the
        ' command runs, which the next line does.
        Dim cmStudy As SqlCommand = DB.Act.DAT.SQL.actStudy.SelectExtCmd(Nothing, " AND A.acmNo = @acmNo", Nothing, parAcmYear, Nothing)
        cmStudy.Parameters.AddWithValue("@acmNo", parAcmNo)
        Dim dtStudy As DataTable = getDbTable(cmStudy)
        Dim dt As New DataTable, dr As DataRow
        With dt
            .Columns.Add("計畫科目")
            .Columns.Add("用途別科目")

            ' 類型 is the only column here that GetGen01DT does not produce. Every other summary
            ' column is present, so the copy loop below can match columns by name.
            .Columns.Add("類型")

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
            .Columns.Add("所屬年度")
            .Columns.Add("電子支付號碼")
            .Columns.Add("動支編號")
            .Columns.Add("用途摘要")
            .Columns.Add("付款說明")

            .Columns.Add("acpEtcPayment")
            .Columns.Add("GroupNo")
            .Columns.Add("AgentName") '經辦人姓名 

        End With

        ' Columns 付款方式0–10 and 說明0–10 (eleven of each) are addressed by acpOption. An acpOption
        ' outside 0–10 names a missing column, and the assignment fails.
        For i As Integer = 0 To 10
            dt.Columns.Add("付款方式" & i)
            dt.Columns.Add("說明" & i)
        Next

        Dim fieldStr As String = "申請日期, 費用類別, 付款方式, 單位, 職稱, 姓名, 進局年月, 修習學分數, 進修類別1, 進修類別2, 學年度, 學期, 進修學校, 進修科系, 核銷金額"
        ' Splitting on both comma and space, with empty entries removed, gives 15 column names
        ' without the padding spaces.
        For Each field As String In fieldStr.Split(New String() {",", " "}, StringSplitOptions.RemoveEmptyEntries)
            dt.Columns.Add(field)
        Next

        ' Only this one row is ever filled, and it is added even when all three sources are empty.
        dr = dt.NewRow
        '處理報表資料copy to datatable
        If Not dtPrint Is Nothing AndAlso dtPrint.Rows.Count > 0 Then
            For Each col As DataColumn In dtPrint.Columns
                ' Only the first summary row is copied; any rows for later plan-code groups are
                ' ignored.
                dr(col.ColumnName) = dtPrint.Rows(0).Item(col.ColumnName)
            Next
        End If

        If Not dtFrom Is Nothing AndAlso dtFrom.Rows.Count > 0 Then
            For Each dr1 As DataRow In dtFrom.Rows
                ' Each payment-from record ticks its option column and puts acpWho in the matching
                ' 說明 column. If a later record has the same option, it overwrites the earlier one.
                dr("付款方式" & dr1.Item("acpOption")) = "ˇ"
                dr("說明" & dr1.Item("acpOption")) = dr1.Item("acpWho")
            Next
        End If

        If Not dtStudy Is Nothing AndAlso dtStudy.Rows.Count > 0 Then
            ' The apply date is parsed with MyLibrary's GetYMD extension; its year, month and day
            ' parts are formatted into the date text below.
            Dim rocDate As MyLibrary.ObjectExt.YMD = dtStudy.Rows(0).Item("Applydate").ToString.GetYMD

            dr("申請日期") = String.Format("{0} 年 {1} 月 {2} 日", rocDate.YYY, rocDate.DateInfo.MM, rocDate.DD)
            dr("費用類別") = "學分補助費"
            dr("付款方式") = dtStudy.Rows(0).Item("PaywayName")
            dr("單位") = dtStudy.Rows(0).Item("empDepName")
            dr("職稱") = dtStudy.Rows(0).Item("sGrade")
            dr("姓名") = dtStudy.Rows(0).Item("empName")
            dr("進局年月") = String.Format("{0} 年 {1} 月", dtStudy.Rows(0).Item("stayyear"), dtStudy.Rows(0).Item("staymonth"))
            dr("修習學分數") = dtStudy.Rows(0).Item("studyscore")
            ' 進修類別1 and 進修類別2 act as checkboxes: studytype "1" ticks the first and "2" ticks the
            ' second.
            dr("進修類別1") = If(dtStudy.Rows(0).Item("studytype").ToString = "1", "ˇ", String.Empty)
            dr("進修類別2") = If(dtStudy.Rows(0).Item("studytype").ToString = "2", "ˇ", String.Empty)
            dr("學年度") = dtStudy.Rows(0).Item("applyyear")
            dr("學期") = dtStudy.Rows(0).Item("applyperiod")
            dr("進修學校") = dtStudy.Rows(0).Item("studyschool")
            dr("進修科系") = String.Format("{0} 科系(班) {1} 年級(期別)", dtStudy.Rows(0).Item("studymajor"), dtStudy.Rows(0).Item("studygrade"))
            ' The total is formatted with thousands separators and no decimals, so 12345.6 shows
            ' as "12,346".
            dr("核銷金額") = MyLibrary.StringExt.GetDecimal(dtStudy.Rows(0).Item("totamount").ToString).ToString("#,0")
        End If

        ' The caller always gets exactly one row back, typed as Object.
        dt.Rows.Add(dr)
        Return dt
    End Function

End Class
