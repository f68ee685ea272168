' Builds SQL text for plan-code and outlay-code hierarchies and for payment and visa report data,
' runs it through GetDbTable, and turns stored HTML templates into plain print text. The private
' Sql builders only assemble strings, splicing integer keys and caller-supplied clauses directly,
' while GetGen03DT and GetGen031DT run their queries and then append derived columns row by row.
' Template text flows from HtmlToTxt to setPrintTextFirst, which splits it into sections, then to
' setPrintText, which asks getTagValue for each tag's printed form. get_RangeValue pulls attribute
' values out of the tag text. The DelNonCheck flag, passed down this chain, decides how checkboxes
' print.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports DBParUtility
Imports UI.FlowWebService
Imports myLibrary
Imports ExcelHelper
Imports System.Text.RegularExpressions
Imports DB.BaseSql.DAT
Imports DB.Prod.DAT

Partial Public Class DALRIVIK

  ''' <summary>
  ''' 取 年度科目計劃巢狀架構 各階層資料SQL
  ''' </summary>
  ''' <param name="parCodCodeVer">計畫版本</param>
  ''' <param name="parPlanCode">計畫代碼</param>
  ''' <param name="parMinLevel">最小機構階層</param>
  ''' <param name="parMaxLevel">最大機構階層</param>
  ''' <param name="parWhereTxt">查詢條件</param>
  ''' <param name="parOrderTxt">排序</param>
  ''' <param name="parSelectTxt">指定selelct內容</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function GetPlanAllLevelDataSQL(ByVal parCodCodeVer As Integer, ByVal parPlanCode As String _
                                                , Optional ByVal parMinLevel As Integer = 0, Optional ByVal parMaxLevel As Integer = 0 _
                                                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing) As String
    ' Builds, but does not run, a query over codPlanCode for one code version that returns every
    ' row whose plnPlanCode is a prefix of parPlanCode, so the code and its ancestors; e.g.
    ' parPlanCode "4100" matches codes "4", "41" and "4100" but not "42". Only parPlanCode is
    ' quote-escaped; parSelectTxt, parWhereTxt and parOrderTxt go in verbatim.
    Dim mySql As String

    ' Comparing a string with Nothing in Visual Basic treats an empty string as equal, so an empty
    ' parSelectTxt also falls back to the default Select; a supplied Select replaces the whole
    ' clause and must name its own columns.
    If parSelectTxt <> Nothing Then
      mySql = parSelectTxt & vbCrLf
    Else
      mySql = " Select Distinct " & vbCrLf &
              "           plnPlanCode, plnPlanName  " & vbCrLf
    End If
    mySql &= "       From codPlanCode  " & vbCrLf &
             "       Where codCodeVer=" & parCodCodeVer & vbCrLf &
             "            And '" & Replace(parPlanCode, "'", "''") & "' Like plnPlanCode +'%' " & vbCrLf
    ' The level tests sit inside "( 1=1 ... )" so each optional test can start with And whether or
    ' not the other one is present; the group is closed right after them.
    mySql &= " And ( 1=1 " & vbCrLf
    '最小階層(有取最小階層 則順便處理 加行)
    If parMinLevel > 0 Then
      ' A row whose plnLevel is below the minimum still passes when its plnLevelEnd is 99, because
      ' the Case substitutes the minimum itself; e.g. with parMinLevel 3, a row at level 1 ending
      ' at 99 yields 3 >= 3 and is kept, while a row at level 1 ending at 2 yields 1 and is
      ' dropped.
      mySql &= " And (Case When plnLevel < " & parMinLevel & " And plnLevelEnd=99 Then " & parMinLevel & " Else plnLevel End )   >= " & parMinLevel
    End If
    '最大階層(有取階層 則順便處理 加行)
    If parMaxLevel > 0 Then
      ' The upper test uses plnLevelEnd, except that a row starting at or below the maximum with
      ' plnLevelEnd 99 counts as ending at the maximum; e.g. parMaxLevel 4 keeps a row spanning 2
      ' to 99, while a row spanning 2 to 5 fails 5 <= 4.
      mySql &= " And (Case when plnLevel <=" & parMaxLevel & " And plnLevelEnd=99 Then " & parMaxLevel & " Else plnLevelEnd End) <= " & parMaxLevel
    End If
    mySql &= " ) " & vbCrLf
    ' parWhereTxt is appended after the closing parenthesis with no connector, so it must begin
    ' with its own And.
    If parWhereTxt <> Nothing Then
      mySql &= parWhereTxt
    End If
    ' With no parOrderTxt the query orders by its first select column.
    mySql &= " Order By  "
    If parOrderTxt <> Nothing Then
      mySql &= parOrderTxt
    Else
      mySql &= " 1 "
    End If

    Return mySql
  End Function

  ''' <summary>
  ''' 取 年度科目用途別巢狀架構 各階層資料SQL
  ''' </summary>
  ''' <param name="parCodCodeVer">計畫版本</param>
  ''' <param name="parOulCode">用途別代碼</param>
  ''' <param name="parMinLevel">最小機構階層</param>
  ''' <param name="parMaxLevel">最大機構階層</param>
  ''' <param name="parWhereTxt">查詢條件</param>
  ''' <param name="parOrderTxt">排序</param>
  ''' <param name="parSelectTxt">指定 select content </param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function GetOulAllLevelDataSql(ByVal parCodCodeVer As Integer, ByVal parOulCode As String _
                                                , Optional ByVal parMinLevel As Integer = 0, Optional ByVal parMaxLevel As Integer = 0 _
                                                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing) As String
    ' Same shape as the plan query but against codOutlayCode: a prefix match on oulOutlayCode,
    ' then plain level tests with no special case, oulLevel >= minimum and oulLevelEnd <= maximum;
    ' a bound of zero or less omits its test.
    Dim mySql As String
    If parSelectTxt <> Nothing Then
      mySql = parSelectTxt & vbCrLf
    Else
      mySql = " Select Distinct " & vbCrLf &
              "           oulOutlayCode, oulOutlayName  " & vbCrLf
    End If
    mySql &= "       From codOutlayCode  " & vbCrLf &
             "       Where codCodeVer=" & parCodCodeVer & vbCrLf &
             "            And '" & Replace(parOulCode, "'", "''") & "' Like oulOutlayCode +'%' " & vbCrLf
    '最小階層(有取最小階層 則順便處理 加行)
    If parMinLevel > 0 Then
      mySql &= " And oulLevel >= " & parMinLevel & vbCrLf
    End If
    '最大階層(有取階層 則順便處理 加行)
    If parMaxLevel > 0 Then
      mySql &= " And oulLevelEnd <=" & parMaxLevel & vbCrLf
    End If
    ' The level tests here are not grouped, so parWhereTxt likewise needs its own leading And.
    If parWhereTxt <> Nothing Then
      mySql &= parWhereTxt
    End If
    mySql &= " Order By  "
    If parOrderTxt <> Nothing Then
      mySql &= parOrderTxt
    Else
      mySql &= " 1 "
    End If

    Return mySql
  End Function


  ''' <summary>
  ''' 取用途別巢狀名稱 代碼+名稱
  ''' </summary>
  ''' <param name="parCodCodeVer"></param>
  ''' <param name="parOulCode"></param>
  ''' <param name="parOrderTxt"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function GetOulAllLevelNameDT(ByVal parCodCodeVer As Integer, ByVal parOulCode As String _
                                               , Optional ByVal parMinLevel As Integer = 0, Optional ByVal parMaxLevel As Integer = 0 _
                                               , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                               , Optional ByVal parOrderTxt As String = Nothing) As DataTable
    Dim mySql As String
    ' All arguments pass straight through, so the table has whatever columns the Select produces,
    ' by default oulOutlayCode and oulOutlayName.
    mySql = GetOulAllLevelDataSql(parCodCodeVer, parOulCode, parMinLevel, parMaxLevel, parSelectTxt, parWhereTxt, parOrderTxt)

    Dim dbCn As SqlConnection = Nothing
    Dim dbTran As SqlTransaction = Nothing
    ' Both a connection and a transaction are passed as Nothing here, whereas the report loaders
    ' below pass the caller's connection.
    Return GetDbTable(mySql, Nothing, dbCn, dbTran, -1)
  End Function

  ''' <summary>
  ''' 取用途別巢狀名稱 代碼+名稱
  ''' </summary>
  ''' <param name="parCodCodeVer"></param>
  ''' <param name="parOulCode"></param>
  ''' <param name="parSplitFlag"></param>
  ''' <param name="parOrderTxt"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function GetOulAllLevelName(ByVal parCodCodeVer As Integer, ByVal parOulCode As String _
                                             , Optional ByVal parMinLevel As Integer = 0, Optional ByVal parMaxLevel As Integer = 0 _
                                             , Optional ByVal parSplitFlag As String = "─" _
                                             , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                                             , Optional ByVal parOrderTxt As String = Nothing) As String
    ' A custom parSelectTxt must still return an oulOutlayName column, which the loop reads by
    ' name. With the default order by oulOutlayCode, shorter prefixes sort first, so names run
    ' from the top ancestor down to the code itself.
    Dim dt As DataTable = GetOulAllLevelNameDT(parCodCodeVer, parOulCode, parMinLevel, parMaxLevel, parSelectTxt, parWhereTxt, parOrderTxt)

    Dim vResultText As String = ""
    For i As Integer = 0 To dt.Rows.Count - 1
      ' The separator goes only between names: rows named A and B give "A─B" with the default
      ' flag, and an empty table gives an empty string.
      If vResultText <> "" Then vResultText &= parSplitFlag
      vResultText &= dt.Rows(i).Item("oulOutlayName")
    Next

    Return vResultText
  End Function


  ''取得已過濾文字
  Public Shared Function setPrintTextFirst(ByVal htmlText As String, ByVal Optional DelNonCheck As Boolean = True) As String

    ' Renders an HTML template to print text, treating each section between "<!-- 分隔 -->" markers
    ' separately; the marker is first turned into the single character 〒 so the text can be split
    ' on it.
    htmlText = Trim(htmlText).Replace("<!-- 分隔 -->", "〒")

    '有分隔符號
    If htmlText.IndexOf("〒") <> -1 Then

      Dim f() As String = htmlText.Split("〒")
      Dim fText As String = ""
      Dim qty As Integer = 0

      ' Matching is case-sensitive and literal: a section counts as having a checkbox only with
      ' type='checkbox' in single quotes, and as checked only with CHECKED in capitals. Checked
      ' sections are kept and counted in qty, unchecked ones only when DelNonCheck is False, and
      ' sections without a checkbox are rendered with True (the 1 converts to True).
      For i As Integer = 0 To UBound(f)
        '有check box
        If f(i).IndexOf("type='checkbox'") <> -1 Then
          'has checked
          If f(i).IndexOf("CHECKED") <> -1 Then
            fText &= setPrintText(f(i), DelNonCheck)
            qty += 1
          Else
            '有勾選項
            If DelNonCheck = False Then
              fText &= setPrintText(f(i), DelNonCheck)
            End If
          End If
        Else
          '沒有勾選項
          fText &= setPrintText(f(i), 1)
        End If
      Next

      ' When unchecked sections are dropped and none was checked, the result is empty even if
      ' plain sections exist; e.g. a plain section "Note" plus one unchecked box with DelNonCheck
      ' True gives "".
      If DelNonCheck = True AndAlso qty = 0 Then
        Return ""
      Else
        Return RTrim(fText)
      End If

    End If

    ' Without a marker the text is rendered once as a whole; each of the three returns that follow
    ' makes the same call, trimming only trailing spaces.
    If htmlText.IndexOf("type='checkbox'") <> -1 AndAlso htmlText.IndexOf("CHECKED") <> -1 Then
      Return RTrim(setPrintText(htmlText, DelNonCheck))
    End If

    '列印有勾選項 + 分隔符號
    If htmlText.IndexOf("type='checkbox'") <> -1 Then
      'has checked
      Return RTrim(setPrintText(htmlText, DelNonCheck))
    End If

    Return RTrim(setPrintText(htmlText, DelNonCheck))

  End Function

  '替換文字
  Public Shared Function setPrintText(htmlText As String, Optional DelNonCheck As Boolean = True) As String
    ' Tags are found in the original text but replaced in this escaped copy. Each tag's inner
    ' text becomes its printed value, and the &lt; and &gt; left around it are stripped at the
    ' end. For example, <input type='checkbox' CHECKED>Yes with DelNonCheck False prints ■Yes.
    Dim tmpText As String = Trim(htmlText).Replace("<", "&lt;").Replace(">", "&gt;")

    ' Matches come from the unescaped text but each Replace acts on tmpText, so it changes every
    ' occurrence of a tag's inner text, including identical words outside tags.
    Dim s As String = ""
    Dim rep As String = ""
    '取tag內容
    Dim com_str As String = "<((\s|\S)+?)>"
    Dim com As New Regex(com_str)
    Dim mc As MatchCollection = com.Matches(htmlText)
    For Each m As Match In mc
      s = m.Groups(1).Value
      ' getTagValue returns Nothing for any tag that is neither a checkbox nor a text input, so
      ' Replace deletes its inner text and the tag vanishes once the brackets are stripped; e.g.
      ' <br> prints nothing.
      rep = getTagValue(s, DelNonCheck)
      If (Left(rep, 7) <> "REMOVE:") Then
        tmpText = tmpText.Replace(s, rep)
      Else
        ' A REMOVE: result carries the escaped tag plus the box's value attribute, so the box and
        ' a following label equal to that value are erased, tried first with a half-width colon,
        ' then a full-width one, then bare; e.g. <input type='checkbox' value='A'>A：x leaves x.
        tmpText = tmpText.Replace(rep.Replace("REMOVE:", "") & ":", "")
        tmpText = tmpText.Replace(rep.Replace("REMOVE:", "") & "：", "")
        tmpText = tmpText.Replace(rep.Replace("REMOVE:", ""), "")
      End If

    Next

    ' Any &lt; or &gt; already written in the template is dropped as well.
    Return tmpText.Replace("&lt;", "").Replace("&gt;", "")

  End Function


  '取tag內容
  Public Shared Function getTagValue(tagText As String, Optional DelNonCheck As Boolean = False, Optional textWithSpace As Boolean = True) As String

    ' Maps one tag's inner text to its printed form. A checked box prints ■, or a single space
    ' when DelNonCheck is True; an unchecked box prints □, or with DelNonCheck True returns the
    ' REMOVE: instruction that setPrintText uses to erase the box and its label.
    If tagText.IndexOf("type='checkbox'") <> -1 Then
      If tagText.IndexOf("CHECKED") <> -1 Then
        Return IIf(DelNonCheck = False, "■", " ")
      Else
        Return IIf(DelNonCheck = False, "□", "REMOVE:&lt;" & tagText & "&gt;" & get_RangeValue(tagText, "value='", "'"))
      End If
    End If

    ' Text inputs print their value, or a line of underscores when the value is empty or only
    ' spaces.
    If tagText.IndexOf("type='text'") <> -1 Then
      Dim v As String = ""
      Try
        v = get_RangeValue(tagText, "value='", "'")
        If Trim(v) <> "" Then
          ' Padding keeps a filled value apart from the surrounding template words: value='12'
          ' prints " 12 ".
          If textWithSpace = True Then
            Return " " & v & " "
          Else
            Return v
          End If
        End If

        Dim sz As Integer = 0
        Try
          ' Val gives 0 for a missing or non-numeric size, and a size with no closing quote makes
          ' get_RangeValue fail inside this Try, so each of these falls back to 20.
          sz = Val(get_RangeValue(tagText, "size='", "'"))
        Catch

        End Try
        If sz = 0 Then sz = 20

        ' One more underscore than the size: size='5' gives 6 underscores, the default gives 21.
        Return StrDup(sz + 1, "_")
      Catch

        ' Reached when reading the value fails, for instance when value=' has no closing quote; a
        ' full-width space is printed in place of the field.
        Return "　"
      End Try
    End If

  End Function

  ''' <summary>
  ''' Returns the text between the first startStr and the next endStr after it; e.g. targetStr
  ''' "input value='12' size='5'" with startStr "value='" gives "12". A missing startStr gives an
  ''' empty string.
  ''' </summary>
  Public Shared Function get_RangeValue(targetStr As String, startStr As String, Optional endStr As String = "'") As String
    Dim vResult As String = ""
    Dim vPosMark As Integer

    '起始
    If True Then
      vPosMark = targetStr.IndexOf(startStr)
      If vPosMark = -1 Then
        Return ""
      End If

      '截取  場所用
      vPosMark += Len(startStr)

      ' Right keeps only what follows the start marker, so the end marker is searched only there;
      ' if it is absent, vPosMark becomes -1 and Left raises an exception.
      targetStr = Right(targetStr, Len(targetStr) - vPosMark)
      vPosMark = targetStr.IndexOf(endStr)
    End If

    vResult = Left(targetStr, vPosMark)

    Return vResult
  End Function

  Public Shared Function ReplaceItemContent(ByVal parTxt As String) As String

  End Function

  ''' <summary>
  ''' Builds the plain-text memo for one atkCode from the rendered atdNameHtml of each main row's
  ''' detail rows. Both tables' DefaultView.RowFilter stay set to the last filters applied, which
  ''' affects anything that later reads those views.
  ''' </summary>
  Public Shared Function HtmlToTxt(ByVal parAtkCode As String _
                     , ByRef parMainDT As DataTable, ByRef parDtlDT As DataTable _
                     , ByRef parRptStype As String, Optional ByVal parVisaMoney As Double = 0) As String
    Dim vResultText As String
    Dim vMemoTxt As String
    Dim vContentText As String
    Dim vItemNo As Integer = 0

    vResultText = ""
    parMainDT.DefaultView.RowFilter = "atkCode='" & parAtkCode & "'"

    For i As Integer = 0 To parMainDT.DefaultView.Count - 1
      ' Detail rows are tied to the current main row by atmCode, and the filter is rebuilt for
      ' each main row.
      parDtlDT.DefaultView.RowFilter = "atmCode='" & parMainDT.DefaultView(i).Item("atmCode") & "'"

      vMemoTxt = ""
      vContentText = ""
      For x As Integer = 0 To parDtlDT.DefaultView.Count - 1

        ' Passing False keeps unchecked sections and shows their boxes as □, so every option of a
        ' detail appears in the memo.
        Dim tmp As String = Trim(setPrintTextFirst(parDtlDT.DefaultView(x).Item("atdNameHtml"), False))

        ' An empty string equals Nothing in this comparison, so details that render to nothing add
        ' neither text nor a separator.
        If tmp <> Nothing Then
          If vContentText <> "" Then
            ' Details within one item are separated by a blank line.
            vContentText &= vbLf & vbLf
          End If

          ' The $簽證總金額$ placeholder becomes parVisaMoney with thousands separators and no
          ' decimals, e.g. 1234567.6 prints 1,234,568.
          tmp = tmp.Replace("$簽證總金額$", Format(Val(parVisaMoney & ""), "#,0"))
          vContentText &= Trim(tmp)
        End If
      Next

      If vContentText <> Nothing Then
        ' Item numbers appear only when the atkCode has more than one main row, and only rows with
        ' content are counted: rows A (empty), B and C give "1.B：…" and "2.C：…".
        If parMainDT.DefaultView.Count > 1 Then
          vItemNo += 1
          vMemoTxt = vItemNo & "." & Trim(parMainDT.DefaultView(i).Item("atmName")) & "："
        Else
          vMemoTxt = ""
        End If

        '合併項次內容 + 項次說明
        If vResultText <> "" Then
          ' Items are separated by a single line feed, unlike the blank line between details.
          vResultText &= vbLf
        End If
        vResultText &= vMemoTxt & vContentText
      Else
        vMemoTxt = ""
      End If

    Next

    HtmlToTxt = vResultText
  End Function

  ''' <summary>
  ''' Builds the detail query for one payment, identified by parAcmYear, parAcmNo, parAcpPayYear and
  ''' parAcpPayNo, listing its actPayVisa rows with plan and outlay names. The integer keys are
  ''' spliced directly into the text, and the same four filters appear both in the actPay join and
  ''' in the Where.
  ''' </summary>
  Private Shared Function GetGen03Sql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                      , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                      , Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0 _
                                      , Optional ByVal parPlanLevel As Integer = 0 _
                                      , Optional ByVal parOulLevel As Integer = 0) As String
    Dim mySql As String
    mySql = " Select Distinct " & vbCrLf
    ' With a positive parAcpPayNo1, the plan and outlay columns come from the sub-payment tables
    ' where a match exists, falling back to actPayVisa through IsNull. In both branches
    ' plnCategory takes the non-empty category of the longest plnPlanCode prefixing the plan code,
    ' since prefixes sort shortest first and the subquery orders descending.
    If parAcpPayNo1 > 0 Then
      mySql &= "         IsNull(PV1.acvMemo, IsNull(P1.acpSubMemo, P1.acpMemo)) As acvMemo, M.acmWordNum, P1.acpMoney  " & vbCrLf &
               "       , IsNull(PV1.acvPlanCateCode, PV.acvPlanCateCode) As acvPlanCateCode  " & vbCrLf &
               "       , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf &
               "       , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear " & vbCrLf &
               "       , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode " & vbCrLf &
               "       , PN.plnPlanName As PlanName, IsNull(NullIF(PN.plnAliasNo,''), plnPlanCode) As plnAliasNo " & vbCrLf &
               "       , PN.plnAliasNo1, PN.plnAliasNo2 " & vbCrLf &
               "       , O.oulOutlayName As OulName, PV1.acvMoney " & vbCrLf &
               "       , Convert(varChar,P1.acmYear) + '年'+ Convert(varChar,P1.acpPayMonth) +'月' + Convert(varChar,P1.acpPayDay) + '日' AS acpPayDate " & vbCrLf &
               "       , '所屬年度月份：'+(Convert(varChar, P1.acmYear) +'年度' + Convert(varChar, P1.acpPayMonth)  +'月份') As DataYearMonth " & vbCrLf &
               "       , (Select Top 1 plnCategory " & vbCrLf &
               "                       From codPlanCode " & vbCrLf &
               "               Where codCodeVer = PV.acvOutlayYear And ( PV.acvPlanCode LIKE plnPlanCode + '%')    " & vbCrLf &
               "                 And  ISNULL(plnCategory, '') <> '' " & vbCrLf &
               "               Order By plnPlanCode DESC  " & vbCrLf &
               "          )  As plnCategory  " & vbCrLf &
               "       ,(Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf &
               "       ,(SELECT SUBSTRING(plnPlanCode,1,5) FROM codPlanCode A WHERE A.codCodeVer=PV.acvOutlayYear AND A.plnPlanCode=PV.acvPlanCode) + ' ' + " & vbCrLf &
               "        (SELECT plnPlanName FROM codPlanCode A WHERE A.codCodeVer=PV.acvOutlayYear AND A.plnPlanCode=SUBSTRING(PV.acvPlanCode,1,5)) AS '計畫名稱' " & vbCrLf &
               vbTab & vbTab & " ,(SELECT SUBSTRING(oulOutlayCode,1,2) FROM codOutlayCode B WHERE B.codCodeVer=PV.acvOutlayYear AND B.oulOutlayCode=PV.acvOutlayCode) + ' ' + " & vbCrLf &
               vbTab & vbTab & "  (SELECT oulOutlayName FROM codOutlayCode B WHERE B.codCodeVer=PV.acvOutlayYear AND B.oulOutlayCode=SUBSTRING(PV.acvOutlayCode,1,2)) AS '用途別名稱' " & vbCrLf &
               "       , M.acmWordNum +'-'+ Convert(varchar, IsNull(PV.acmNo1,0)) + '-' + Convert(varchar, PV1.acpPayNo) +'-'+ Convert(varchar, PV1.acpPayNo1) As 動支編號 " & vbCrLf &
               "       , (CASE WHEN Not IsNull(PV1.acvPlanCode,PV.acvPlanCode ) LIKE '4%' " & vbCrLf &
               "                  THEN  SUBSTRING(IsNull(PV1.acvPlanCode,PV.acvPlanCode ) + '0000',6,4)  " & vbCrLf &
               "                  Else '' " & vbCrLf &
               "          End) AS PrintPlanCode " & vbCrLf
    Else
      ' Without a sub-payment number the columns come from actPayVisa and actPay, and plan and
      ' outlay codes get their own columns (計畫代碼, 用途別代碼) instead of being joined to the names.
      ' PrintPlanCode is empty for plan codes starting with 4; otherwise it is four characters
      ' from position 6 of the code padded with '0000', e.g. "12345678" gives "6780" and "12345"
      ' gives "0000".
      mySql &= "           IsNull(PV.acvMemo, IsNull(P.acpSubMemo, P.acpMemo)) As acvMemo, M.acmWordNum, P.acpMoney  " & vbCrLf &
               "       , PV.acvPlanCateCode , PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf &
               "       , PN.plnPlanName As PlanName, IsNull(NullIF(PN.plnAliasNo,''), plnPlanCode) As plnAliasNo " & vbCrLf &
               "       , PN.plnAliasNo1, PN.plnAliasNo2 " & vbCrLf &
               "       , O.oulOutlayName As OulName, PV.acvMoney " & vbCrLf &
               "       , Convert(varChar,M.acmYear) + '年'+ Convert(varChar,P.acpPayMonth) +'月' + Convert(varChar,P.acpPayDay) + '日' AS acpPayDate " & vbCrLf &
               "       , '所屬年度月份：'+(Convert(varChar, PV.acmYear) +'年度' + Convert(varChar, P.acpPayMonth)  +'月份') As DataYearMonth " & vbCrLf &
               "       , (Select Top 1 plnCategory " & vbCrLf &
               "                       From codPlanCode " & vbCrLf &
               "               Where codCodeVer = PV.acvOutlayYear And ( PV.acvPlanCode LIKE plnPlanCode + '%')    " & vbCrLf &
               "                 And  ISNULL(plnCategory, '') <> '' " & vbCrLf &
               "               Order By plnPlanCode DESC  " & vbCrLf &
               "          )  As plnCategory  " & vbCrLf &
               "       ,(Select Top 1 sysOrgName From basBaseData) AS AgentName " & vbCrLf &
               "       ,(SELECT SUBSTRING(plnPlanCode,1,5) FROM codPlanCode A WHERE A.codCodeVer=PV.acvOutlayYear AND A.plnPlanCode=PV.acvPlanCode) AS '計畫代碼' " & vbCrLf &
               "       ,(SELECT plnPlanName FROM codPlanCode A WHERE A.codCodeVer=PV.acvOutlayYear AND A.plnPlanCode=SUBSTRING(PV.acvPlanCode,1,5)) AS '計畫名稱' " & vbCrLf &
               vbTab & vbTab & " ,(SELECT SUBSTRING(oulOutlayCode,1,2) FROM codOutlayCode B WHERE B.codCodeVer=PV.acvOutlayYear AND B.oulOutlayCode=PV.acvOutlayCode) AS '用途別代碼' " & vbCrLf &
               vbTab & vbTab & " ,(SELECT oulOutlayName FROM codOutlayCode B WHERE B.codCodeVer=PV.acvOutlayYear AND B.oulOutlayCode=SUBSTRING(PV.acvOutlayCode,1,2)) AS '用途別名稱' " & vbCrLf &
               "       , M.acmWordNum +'-'+ Convert(varchar, IsNull(P.acmNo1,0))  +'-'+ Convert(varchar, PV.acpPayNo)  As 動支編號 " & vbCrLf &
               "       , (CASE WHEN Not IsNull(PV1.acvPlanCode,PV.acvPlanCode ) LIKE '4%' " & vbCrLf &
               "                  THEN  SUBSTRING(IsNull(PV1.acvPlanCode,PV.acvPlanCode ) + '0000',6,4)  " & vbCrLf &
               "                  Else '' " & vbCrLf &
               "          End) AS PrintPlanCode " & vbCrLf
    End If
    ' actPay is matched on acmNoPrv when that is set, otherwise on acmNo. The sub-payment pair is
    ' inner-joined inside the parentheses and then left-joined as a unit, so a visa row without a
    ' sub-payment gets NULL for every P1 and PV1 column; a positive parAcpPayNo1 narrows the pair
    ' to one sub-payment.
    mySql &= "          From actPayVisa PV " & vbCrLf &
             "               Join actPay P ON P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear = PV.acpPayYear And P.acpPayNo =PV.acpPayNo " & vbCrLf &
             "                            And P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & " And P.acpPayYear =" & parAcpPayYear & " And P.acpPayNo=" & parAcpPayNo & vbCrLf &
             "               Left Join ( " & vbCrLf &
             "                               actPay1 P1 Join actPayVisa1 PV1 On P1.acmYear=PV1.acmYear And P1.acmNo= IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf &
             "                                                              And P1.acpPayYear =PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf &
             "                                                              And P1.acmYear=" & parAcmYear & " And P1.acmNo=" & parAcmNo & " And P1.acpPayYear =" & parAcpPayYear & " And P1.acpPayNo=" & parAcpPayNo & If(parAcpPayNo1 > 0, " And P1.acpPayNo1=" & parAcpPayNo1, "") & vbCrLf &
             "                         ) " & vbCrLf &
             "                   On PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo " & vbCrLf &
             "                   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1  " & vbCrLf &
             "                   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  " & vbCrLf &
             "                   And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo " & vbCrLf &
             "               Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo " & vbCrLf
    ' The name lookups follow the same choice as the code columns, so PlanName and OulName
    ' describe the code actually shown.
    If parAcpPayNo1 > 0 Then
      mySql &= "               Left Join codPlanCode PN On PN.codCodeVer=PV.acvOutlayYear And PN.plnPlanCode=IsNull(PV1.acvPlanCode, PV.acvPlanCode) " & vbCrLf &
               "               Left Join codOutlayCode O On O.codCodeVer=PV.acvOutlayYear And O.oulOutlayCode=IsNull(PV1.acvOutlayCode, PV.acvOutlayCode)  " & vbCrLf
    Else
      mySql &= "               Left Join codPlanCode PN On PN.codCodeVer=PV.acvOutlayYear And PN.plnPlanCode=PV.acvPlanCode " & vbCrLf &
               "               Left Join codOutlayCode O On O.codCodeVer=PV.acvOutlayYear And O.oulOutlayCode=PV.acvOutlayCode  " & vbCrLf
    End If
    mySql &= "       Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo _
             & " And P.acpPayYear =" & parAcpPayYear & " And P.acpPayNo=" & parAcpPayNo
    Return mySql
  End Function

  ''' <summary>
  ''' Runs the detail query on parSqlCn and adds four string columns, filled row by row: GroupNo and
  ''' DataNo split the rows into pages of parPage1Qty, CTotalMoney holds ReportFun.WNumToChtNum of
  ''' acpMoney, and SubTotal copies acpMoney.
  ''' </summary>
  Public Shared Function GetGen03DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                             , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                             , Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0 _
                             , Optional ByVal parPage1Qty As Integer = 5 _
                             , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
    Dim oSql As String
    oSql = GetGen03Sql(parAcmYear, parAcmNo _
                             , parAcpPayYear, parAcpPayNo _
                             , parAcpPayNo1, parAcmNo1 _
                             , 0, 0)
    Dim myDt As DataTable
    Dim dbTran As SqlTransaction = Nothing
    myDt = GetDbTable(oSql, Nothing, parSqlCn, dbTran, -1)

    With myDt
      .Columns.Add("GroupNo")
      .Columns.Add("DataNo")
      .Columns.Add("CTotalMoney")
      .Columns.Add("SubTotal")
    End With

    Dim vGroupNo As Integer = 1
    Dim vDataNo As Integer = 0
    Dim vSubTotal As Double = 0
    With myDt
      ' With parPage1Qty 5 and 12 rows, GroupNo is 1 for rows 1–5, 2 for rows 6–10 and 3 for rows
      ' 11–12, with DataNo restarting at 1 in each group. A parPage1Qty of 0 or less is never
      ' matched, so all rows stay in group 1.
      For i As Integer = 0 To myDt.Rows.Count - 1
        vDataNo += 1
        vSubTotal += Val(myDt.Rows(i).Item("acvMoney") & "")
        .Rows(i).Item("GroupNo") = vGroupNo
        .Rows(i).Item("DataNo") = vDataNo
        .Rows(i).Item("CTotalMoney") = ReportFun.WNumToChtNum(myDt.Rows(i).Item("acpMoney"))
        .Rows(i).Item("SubTotal") = myDt.Rows(i).Item("acpMoney")
        If vDataNo = parPage1Qty Then
          vDataNo = 0
          vGroupNo += 1
          vSubTotal = 0
        End If
      Next
    End With

    Return myDt
  End Function

  ''' <summary>
  ''' Builds a one-payment summary query over actPay, optionally left-joined to actPay1, reading the
  ''' date parts and amount from the alias named by parVisaStage.
  ''' </summary>
  Private Shared Function GetGen031Sql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                      , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                      , Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0 _
                                      , Optional ByVal parVisaStage As String = "P") As String
    Dim mySql As String
    ' parVisaStage is spliced into the SQL as a table alias, so it is trimmed and limited to P or
    ' P1, ignoring case; anything else raises ArgumentException before any SQL is built.
    parVisaStage = Trim(parVisaStage)
    If Not (String.Equals(parVisaStage, "P", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(parVisaStage, "P1", StringComparison.OrdinalIgnoreCase)) Then
      Throw New ArgumentException("parVisaStage must be P or P1.", "parVisaStage")
    End If
    ' The acpMoney column reports acpPassMoney, falling back to acpMoney when that is NULL.
    mySql = "SELECT " & parVisaStage & ".acmYear," & parVisaStage & ".acmNo," & parVisaStage & ".acpPayYear," & parVisaStage & ".acpPayMonth," & parVisaStage & ".acpPayDay " & vbCrLf &
            "       ,ISNULL(" & parVisaStage & ".acpPassMoney," & parVisaStage & ".acpMoney) AS acpMoney " & vbCrLf &
            "       ,(SELECT Top 1 sysOrgName FROM basBaseData) AS AgentName " & vbCrLf &
            "FROM   actPay P LEFT JOIN actPay1 P1 On P.acmYear =P1.acmYear And P.acmNo=P1.acmNo " & vbCrLf &
            "                                     And P.acpPayYear=P1.acpPayYear And P.acpPayNo=P1.acpPayNo " & If(parAcpPayNo1 > 0, " And P1.acpPayNo1=" & parAcpPayNo1, "") & vbCrLf &
            "WHERE 1=1 " & vbCrLf
    ' With stage P1, the year, acmNo and pay-year tests apply to P1 columns, which are NULL for
    ' payments without a matching sub-payment, so those payments return no rows; acpPayNo is
    ' tested on P in both stages.
    mySql &= " AND " & parVisaStage & ".acmYear=" & parAcmYear & " AND " & parVisaStage & ".acmNo=" & parAcmNo _
             & " AND " & parVisaStage & ".acpPayYear=" & parAcpPayYear & " AND P.acpPayNo=" & parAcpPayNo

    Return mySql
  End Function

  ''' <summary>
  ''' Runs the summary query on parSqlCn and adds two text columns derived from the pay date.
  ''' </summary>
  Public Shared Function GetGen031DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                    , ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer _
                                    , Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = 0 _
                                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing _
                                    , Optional ByVal parVisaStage As String = "P") As DataTable
    Dim oSql As String
    oSql = GetGen031Sql(parAcmYear, parAcmNo _
                             , parAcpPayYear, parAcpPayNo _
                             , parAcpPayNo1, parAcmNo1, parVisaStage)
    Dim myDt As DataTable
    Dim dbTran As SqlTransaction = Nothing
    myDt = GetDbTable(oSql, Nothing, parSqlCn, dbTran, -1)

    With myDt
      .Columns.Add("支出日期")
      .Columns.Add("所屬年度月份")
    End With

    With myDt
      For i As Integer = 0 To myDt.Rows.Count - 1
        ' Concatenating with "" turns a DBNull part into an empty string; e.g. year 113, month 5,
        ' day 20 gives "113年5月20日" and "所屬年度月份：113年度5月份". The year here is acpPayYear, whereas
        ' GetGen03Sql builds its matching texts from acmYear.
        .Rows(i).Item("支出日期") = .Rows(i).Item("acpPayYear") & "" & "年" & .Rows(i).Item("acpPayMonth") & "" & "月" & .Rows(i).Item("acpPayDay") & "" & "日"
        .Rows(i).Item("所屬年度月份") = "所屬年度月份：" & .Rows(i).Item("acpPayYear") & "" & "年度" & .Rows(i).Item("acpPayMonth") & "" & "月份"
      Next
    End With

    Return myDt
  End Function

End Class
