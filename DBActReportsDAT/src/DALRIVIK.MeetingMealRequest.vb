' Builds the data for a purchase request / meeting-meal report as a one-row DataTable whose
' columns are all strings. GetPord03DT reads product detail rows, meeting-meal rows and budget
' rows from separate queries, then flattens each into text fields. Products become a multi-line
' spec text, quantity and money totals, and up to four itemized slots. Budget rows become a
' grouped plan/subject list, and header fields come from the first budget row.
Imports System.Data.SqlClient
Imports MyLibrary.ObjectExt

Partial Public Class DALRIVIK

  ''' <summary>
  '''  請購單／會議餐敘簽呈報表資料
  ''' </summary>
  ''' <param name="parAcmYear">年度</param>
  ''' <param name="parAcmKidNum">預算號 =1 AcmKidNum</param>
  ''' <param name="parAcmNo">文號 =1 AcmNo</param>
  ''' <param name="parAcmPassFlag">簽核狀態 = IIf(parAcmPassFlag = -1, True, False)</param>
  ''' <param name="parMarkUnitNo">單位-使用單位NO =1 acmUseUnit=parMarkUnitNo</param>
  ''' <param name="parWorkUnitNo">單位-承辦單位NO =1 acmWorkUnit=parWorkUnitNO</param>
  ''' <param name="parBgtUnitNo">單位-負責單位 = con1 acmBgtUnit=parBgtUnitNO</param>
  ''' <param name="parAcmNo1">文號明細</param>
  ''' <param name="parPage1Qty">第一頁筆數</param>
  ''' <param name="parPage2Qty">換頁每頁筆數</param>
  ''' <param name="parRptStype">報表格式</param>
  ''' <param name="parSelectTxt">查詢欄位</param>
  ''' <param name="parWhereTxt">查詢SQL</param>
  ''' <param name="parOrderTxt">排序SQL</param>
  ''' <param name="parCn">DBContext</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetPord03DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                                 , Optional ByVal parAcmPassFlag As Integer = -1, Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing _
                                 , Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parPage1Qty As Integer = 6, Optional ByVal parPage2Qty As Integer = 42, Optional ByVal parRptStype As String = "0" _
                                 , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                 , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As DataTable
    ' Columns are added by name only, so each takes the default String type and numeric values are
    ' stored as text.
    Dim dt As New DataTable
    With dt
      .Columns.Add("請辦單位") '單位
      .Columns.Add("請辦日期") '請辦日期
      .Columns.Add("需要日期") '需要日期
      .Columns.Add("業務計畫") '業務計畫
      .Columns.Add("用途別") '經費別
      .Columns.Add("名稱") '項目名稱
      .Columns.Add("規格") '規格
      .Columns.Add("用途說明") '用途說明
      .Columns.Add("採購方式") '採購方式
      .Columns.Add("估價情形1") '估價情形
      .Columns.Add("估價情形2") '估價情形
      .Columns.Add("辦理結果") '辦理結果
      .Columns.Add("動支編號") '動支編號
      .Columns.Add("AgentName") '代理業務

      .Columns.Add("請購數量") '數量
      .Columns.Add("預估金額") '預估金額
      .Columns.Add("acmEtcPayment") '會議餐費-預訂金額
      .Columns.Add("分機") '分機
      .Columns.Add("預算科目") '預算科目

      .Columns.Add("單位1") '單位1
      .Columns.Add("數量1") '數量1
      .Columns.Add("單價1") '單價1
      .Columns.Add("總價1") '總價1
      .Columns.Add("單位2") '單位2
      .Columns.Add("數量2") '數量2
      .Columns.Add("單價2") '單價2
      .Columns.Add("總價2") '總價2
      .Columns.Add("單位3") '單位3
      .Columns.Add("數量3") '數量3
      .Columns.Add("單價3") '單價3
      .Columns.Add("總價3") '總價3
      .Columns.Add("單位4") '單位4
      .Columns.Add("數量4") '數量4
      .Columns.Add("單價4") '單價4
      .Columns.Add("總價4") '總價4

      .Columns.Add("會議時間") '會議時間
      .Columns.Add("用餐時間") '用餐時間
      .Columns.Add("用餐地點") '用餐地點
      .Columns.Add("檢附") '檢附
    End With

    Dim strTitle As String = ""
    Dim i As Integer
    Dim m As Integer = 0
    Dim dblMoney As Double = 0

    Dim strRemark As String = ""

    '單 身 資 料
    Dim acd_dtProd As DataTable = ReportProd_DALRIVIK.GetProd01ProdData(parAcmYear, parAcmWordNum, 0, parAcmNo1, -1, Nothing, Nothing, Nothing)
    ' The table is named here because the same name is passed to SelectDistinct on the next line.
    acd_dtProd.TableName = "PordData"

    Dim parDs As New DB.Base.BIZ.DataSetHelper
    ' Holds the acdMemo values that SelectDistinct returns for the usage description, built
    ' separately from the per-product loop.
    Dim dt_DisMemo As DataTable = parDs.SelectDistinct("PordData", acd_dtProd, "acdMemo")

    If acd_dtProd.Rows.Count > 0 Then
      With acd_dtProd
        For i = 0 To .Rows.Count - 1
          If strTitle <> "" Then strTitle += vbLf '換行
          ' Each product becomes one line separated by full-width spaces. Price uses "#,#.00" and
          ' then drops ".00", so 1500 gives "1,500" while 12.5 stays "12.50". The & "" turns
          ' DBNull into "" so Val returns 0.
          strTitle &= .Rows(i)("acdProdName") & ChrW(12288) & "規格：" & .Rows(i)("acdProdRule") & ChrW(12288) & "數量：" & .Rows(i)("acdProdQry") & "" & " " & .Rows(i)("acdProdUnit") & "" & ChrW(12288) & "單價：" & Format(Val(.Rows(i)("acdProdPrice") & ""), "#,#.00").Replace(".00", "") & ChrW(12288) & "小計：" & Format(Val(.Rows(i)("acdMoney") & ""), "#,#")
          '總數量
          m += Val(.Rows(i)("acdProdQry") & "")
          '總金額
          dblMoney += Val(.Rows(i)("acdMoney") & "")
        Next
      End With

      '用途說明
      With dt_DisMemo
        For i = 0 To .Rows.Count - 1
          ' Blank memos are skipped so they add no empty lines.
          If .Rows(i)("acdMemo") & "" <> "" Then
            If strRemark <> "" Then strRemark += vbLf '換行
            strRemark &= .Rows(i)("acdMemo") & ""
          End If
        Next
      End With
    End If

    ''會議/餐敘簽呈
    Dim acm_dtMeet As DataTable = DB.Act.DAT.SQL.actMeetingMeal.SelectData(Nothing, Nothing, Nothing, parAcmYear, parAcmNo, parAcmNo1, "")
    Dim strMeetTime As String = String.Empty
    Dim strMealTime As String = String.Empty
    Dim strMealPlace As String = String.Empty
    Dim strRemarkFile As String = String.Empty

    If acm_dtMeet IsNot Nothing AndAlso acm_dtMeet.Rows.Count > 0 Then
      strMeetTime = acm_dtMeet.Rows(0)("acmMeetSTime") & "" & " ~ " & acm_dtMeet.Rows(0)("acmMeetETime") & ""
      Dim objYmd As New MyLibrary.ObjectExt.YMD(acm_dtMeet.Rows(0)("acmMealDTime") & "")
      strMealTime = String.Format("{0} 年 {1} 月 {2} 日(星期 {3}) {4} 時 {5}分", objYmd.DateInfo.YYY, objYmd.DateInfo.MM, objYmd.DateInfo.DD, objYmd.DateInfo.DDD, objYmd.TimeInfo.HH24, objYmd.TimeInfo.mm)
      strMealPlace = acm_dtMeet.Rows(0)("acmMealPlace") & ""
      ' Attachments 1 to 4 are ticked (■) only when their flag is exactly "1". The fifth is ticked
      ' when acmAtt5 has any text, and that text is appended after "其他：". Lines are separated with
      ' vbCr.
      strRemarkFile = (If((acm_dtMeet.Rows(0)("acmAtt1") & "") = "1", "■", "□") & "開會通知單 " & If((acm_dtMeet.Rows(0)("acmAtt2") & "") = "1", "■", "□") & "簽呈影本 " & If((acm_dtMeet.Rows(0)("acmAtt3") & "") = "1", "■", "□") & "電子郵件通知開會影本 " & vbCr & If((acm_dtMeet.Rows(0)("acmAtt4") & "") = "1", "■", "□") & "以電話通知開會，另列名單 " & vbCr & If(String.IsNullOrEmpty(acm_dtMeet.Rows(0)("acmAtt5") & ""), "□", "■") & "其他：") & acm_dtMeet.Rows(0)("acmAtt5") & "" & " "
    End If

    '預算科目
    Dim strAcvPlanCode As String = ""
    Dim strPlanName As String = ""
    Dim strProjNum As String = ""
    Dim strKeepeType As String = ""
    Dim strJsonPlanName As String = ""

    ' Rows are grouped by comparing each plan code with the previous row's, so the grouping
    ' depends on the order these rows come back in.
    Dim dtAcvData As DataTable = ReportProd_DALRIVIK.GetProd01VisaData(parAcmYear, parAcmKidNum, parAcmWordNum, parAcmPassFlag, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt)
    With dtAcvData
      For i = 0 To .Rows.Count - 1
        ' A change of plan code starts a new block with the plan name plus the subject. Repeats
        ' add the subject line only. Rows A/01, A/02, B/03 give planA+01, 02, planB+03; if A
        ' returned later, its name would be written again.
        If strAcvPlanCode <> .Rows(i)("acvPlanCode") & "" Then '計畫
          '中心計畫
          If strJsonPlanName <> "" Then strJsonPlanName += vbLf '換行
          ' The list {-2, 99} and the vbCr separator are passed through unchanged to
          ' GetPordRptPlanName.
          strJsonPlanName &= ReportProd_DALRIVIK.GetPordRptPlanName(.Rows(i)("acvOutlayYear"), .Rows(i)("acvPlanCode"), New List(Of Integer)({-2, 99}), vbCr) + vbCr _
            & .Rows(i)("acvOutlayCode") & "" & " " & .Rows(i)("oulOutlayName") & ""

          strAcvPlanCode = .Rows(i)("acvPlanCode") & ""
        Else
          '科目
          If strJsonPlanName <> "" Then strJsonPlanName += vbLf '換行
          strJsonPlanName &= .Rows(i)("acvOutlayCode") & "" & " " & .Rows(i)("oulOutlayName") & ""
        End If
      Next
    End With
    Dim dtw As DataRow = dt.NewRow

    ' All header fields come from the first row only; with no budget rows an empty row stands in
    ' so the header fields come out blank.
    If dtAcvData.Rows.Count = 0 Then dtAcvData.Rows.Add(dtAcvData.NewRow)
    With dtAcvData
    dtw("請辦單位") = .Rows(0)("WorkDepName") & ""
    dtw("請辦日期") = .Rows(0)("acmMarkDate") & ""
    dtw("需要日期") = .Rows(0)("acmRequireDate") & ""
    dtw("業務計畫") = strPlanName
    dtw("用途別") = strKeepeType
    dtw("名稱") = .Rows(0)("acmSubMemo") & ""  '項目名稱
    dtw("規格") = strTitle
    dtw("用途說明") = strRemark
    dtw("採購方式") = .Rows(0)("acmProdMethod") & ""
    dtw("估價情形1") = .Rows(0)("acmProdFactory1") & "　$" & Format(Val(dtAcvData.Rows(0)("acmProdMoney1") & ""), "#,0")
    If (dtAcvData.Rows(0)("acmProdFactory2") & "") <> "" Then dtw("估價情形2") = dtAcvData.Rows(0)("acmProdFactory2") & "　$" & Format(Val(dtAcvData.Rows(0)("acmProdMoney2") & ""), "#,0")
    dtw("辦理結果") = .Rows(0)("acmProdResult") & ""
    dtw("動支編號") = .Rows(0)("acmWordNum") & ""

    dtw("AgentName") = .Rows(0)("AgentName") & ""

    ' Totals accumulated in the product loop; with no product rows they stay 0.
    dtw("請購數量") = m
    dtw("預估金額") = dblMoney
    '會議餐費
    dtw("acmEtcPayment") = .Rows(0)("acmEtcPayment") & ""

    '分機
    dtw("分機") = .Rows(0)("acmExt") & ""
    dtw("預算科目") = strJsonPlanName

    Dim intNo As Integer
    ' Itemized slots exist only for 1 to 4 products. With more than four products, every slot
    ' stays blank and the items appear only in the 規格 text. With three products, slot 4 stays
    ' empty.
    If acd_dtProd.Rows.Count <= 4 Then
      intNo = 1
      For Each drProd As DataRow In acd_dtProd.Rows
        ' Rows are read by index intNo - 1, which tracks the loop position, so slot n holds the
        ' nth product.
        dtw("單位" & intNo) = acd_dtProd.Rows(intNo - 1)("acdProdUnit") & ""
        dtw("數量" & intNo) = Val(acd_dtProd.Rows(intNo - 1)("acdProdQry") & "")
        ' Uses the same price and subtotal formatting as the spec text, so both places show the
        ' same figures.
        dtw("單價" & intNo) = Format(Val(acd_dtProd.Rows(intNo - 1)("acdProdPrice") & ""), "#,#.00").Replace(".00", "")
        dtw("總價" & intNo) = Format(Val(acd_dtProd.Rows(intNo - 1)("acdMoney") & ""), "#,#")
        intNo += 1
      Next
    End If

    dtw("會議時間") = strMeetTime
    dtw("用餐時間") = strMealTime
    dtw("用餐地點") = strMealPlace
    dtw("檢附") = strRemarkFile
    End With
    ' Exactly one row is returned in every case, even when every query returned nothing.
    dt.Rows.Add(dtw)

    Return dt
  End Function

End Class
