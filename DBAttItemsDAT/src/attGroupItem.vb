Imports System.Data.SqlClient
Imports MyDBTools
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
''' <summary>
''' 附件群组...
''' </summary>
Public Class attGroupItem

    ''' <summary>
    '''依附件種類及審核項目資料帶出主檔+明細檔的內容
    ''' </summary>
    ''' <param name="parAtkCode">附件種類</param>
    ''' <param name="parAtmCode">審核項目</param>
    ''' <param name="parStopDate">截止日</param>
    ''' <param name="parSelectTxt">查詢內容</param>
    ''' <param name="parWhereTxt">條件內容</param>
    ''' <param name="parOrderTxt">排序內容</param>
    ''' <param name="parSqlCn">連結Connection</param>
    ''' <remarks>Public 2013/12/04</remarks>
    Public Shared Function GetAttTable(ByVal parAtkCode As String, _
                                      Optional ByVal parAtmCode As String = Nothing, _
                                      Optional ByVal parStopDate As String = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing, _
                                      Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
        Dim wAtkCode() As String

        Dim wSqlTxt As String
        Dim wValTxt As String

        ' In Visual Basic a String compared with Nothing is treated as an empty string, so both
        ' Nothing and "" take the default branch here and in every similar check below.
        If parSelectTxt <> Nothing Then
            wSqlTxt = parSelectTxt & vbCrLf
        Else
            ' Default columns give each attachment kind, audit item and detail line once. Distinct
            ' removes duplicates caused by the joins.
            wSqlTxt = " Select Distinct K.atkCode, K.atkName, TM.atmCode, TM.atmName, TD.atdNo, TD.atdName  " & vbCrLf
        End If
        ' Audit items are inner-joined to their detail rows, so an item with no detail row is
        ' dropped. The kind table is left-joined, so an item whose kind code has no attKind row
        ' still appears with a null atkName. The "Where 1=1" lets every later filter be appended
        ' with a leading And.
        wSqlTxt += "           From AttMain  TM " & vbCrLf & _
                   "               Join AttDtlData TD On TM.atmCode=TD.atmCode " & vbCrLf & _
                   "               Left Join attKind K On K.atkCode=TM.atkCode " & vbCrLf & _
                   "       Where 1=1 " & vbCrLf

        If parAtkCode <> Nothing Then
            ' A comma after the first character switches to an In list. A value with no comma, or
            ' whose only comma is at position 0, is matched as one literal code.
            If parAtkCode.IndexOf(",") > 0 Then
                ' The pieces are not trimmed. "A01,B02" becomes 'A01', 'B02', but "A01, B02"
                ' yields ' B02' with its leading space kept inside the quotes.
                wAtkCode = parAtkCode.Split(",")
                wValTxt = ""
                For wi As Integer = 0 To UBound(wAtkCode)
                    ' wValTxt is empty only before the first piece, because each piece adds at
                    ' least two quote characters. So the separator goes before every piece except
                    ' the first.
                    If wValTxt <> Nothing Then
                        wValTxt += ", "
                    End If
                    ' Each single quote in a code is doubled so the value stays inside its SQL
                    ' string literal.
                    wValTxt += "'" & Replace(wAtkCode(wi), "'", "''") & "'"

                Next
                wSqlTxt += " And TM.atkCode In (" & wValTxt & ")"
            Else
                wSqlTxt += " And TM.atkCode='" & Replace(parAtkCode, "'", "''") & "'"
            End If
        End If

        ' The audit-item filter adds to the kind filter and is always a single exact code.
        If parAtmCode <> Nothing Then
            wSqlTxt += "  And TM.atmCode='" & Replace(parAtmCode, "'", "''") & "'" & vbCrLf
        End If

        If parStopDate <> Nothing Then
            ' Appending "" turns a Nothing result from StrToDate into an empty string, so the test
            ' below skips the date filter when the input gives no date.
            Dim wStopDate As String = StrToDate(parStopDate, 0) & ""
            If wStopDate <> Nothing Then
                ' wTerm is the first day of the stop date's month, and wTerm1 is built from
                ' DaysInMonth as the last day. For 2014/2/15 they are "2014/2/01" and "2014/2/28".
                ' Month and day are not zero-padded.
                Dim wTerm As String = CDate(wStopDate).Year & "/" & CDate(wStopDate).Month & "/01"
                Dim wTerm1() As String = {CDate(wStopDate).Year, "/", CDate(wStopDate).Month, "/", Date.DaysInMonth(CDate(wStopDate).Year, CDate(wStopDate).Month)}
                ' An item is kept if it was created by the month's last day and it is either not
                ' flagged '1' as stopped, or its stop date is after the month's first day. A null
                ' create date is compared as ''.
                wSqlTxt += " And (IsNull(TM.atmCreateDate,'') <='" & String.Concat(wTerm1) & "' And (IsNulL(TM.atmStopFlag,'') <>'1' Or TM.atmStopDate >'" & wTerm & "'))"
            End If

        End If

        ' Caller text is appended unchanged. It must start with its own " And ..." and may refer
        ' to aliases TM, TD and K.
        If parWhereTxt <> Nothing Then
            wSqlTxt += parWhereTxt
        End If
        ' When no order is given, "Order By 1" sorts on the first selected column.
        wSqlTxt += " Order By "
        If parOrderTxt <> Nothing Then
            wSqlTxt += parOrderTxt
        Else
            wSqlTxt += " 1 "
        End If
        ' The connection argument is not used here. The query runs through GetDbTable with the
        ' same fixed trailing arguments as the other methods in the class.
        Return GetDbTable(wSqlTxt, Nothing, Nothing, Nothing, -1)

    End Function

    ''' <summary>
    '''依年份、月份、附件種類及審核項目資料帶出該截止日的主檔+明細檔的內容
    ''' </summary>
    ''' <param name="parAtkCode">附件種類</param>
    ''' <param name="parAtmCode">審核項目</param>
    ''' <param name="parStopDate">截止日</param>
    ''' <param name="parSelectTxt">查詢內容</param>
    ''' <param name="parWhereTxt">條件內容</param>
    ''' <param name="parOrderTxt">排序內容</param>
    ''' <param name="parSqlCn">連結Connection</param>
    ''' <remarks>Public 2013/12/04</remarks>
    Public Shared Function GetAttSaveTable(ByVal parAcmYear As Integer, _
                                      ByVal parAcmNo As Integer, _
                                      Optional ByVal parAcmNo1 As Integer = 0, _
                                      Optional ByVal parAtkCode As String = Nothing, _
                                      Optional ByVal parAtmCode As String = Nothing, _
                                      Optional ByVal parStopDate As String = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing, _
                                      Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable

        ' Reads only the attachment rows already saved in actMainAtt for one record, identified by
        ' year, number and sub-number.
        Dim wSqlTxt As String

        If parSelectTxt <> Nothing Then
            wSqlTxt = parSelectTxt & vbCrLf
        Else
            wSqlTxt = " Select  atkCode,  atkName,  atmCode,  atmName,  atdNo,  atdNameHtml  " & vbCrLf
        End If
        ' The three integers are concatenated into the SQL as text. parAcmNo1 defaults to 0, so
        ' callers that omit it select only rows stored with sub-number 0.
        wSqlTxt += "           From actMainAtt MT " & vbCrLf & _
                   "       Where 1=1 And MT.acmYear =" & parAcmYear & vbCrLf & _
                   "                 And MT.acmNo=" & parAcmNo & vbCrLf & _
                   "                 And MT.acmNo1=" & parAcmNo1 & vbCrLf

        ' The filter text is raw SQL, appended after the sub-number condition. It can refer to
        ' alias MT.
        If parWhereTxt <> Nothing Then
            wSqlTxt += parWhereTxt
        End If
        wSqlTxt += " Order By "
        If parOrderTxt <> Nothing Then
            wSqlTxt += parOrderTxt
        Else
            wSqlTxt += " 1 "
        End If
        Return GetDbTable(wSqlTxt, Nothing, Nothing, Nothing, -1)

    End Function



    ''' <summary>
    '''依年份、月份、附件種類及審核項目資料帶出(新增)該截止日的主檔+明細檔的內容+(明細檔沒有存資料的附件種類,審核項目及明細)
    ''' </summary>
    ''' <param name="parAtkCode">附件種類</param>
    ''' <param name="parAtmCode">審核項目</param>
    ''' <param name="parStopDate">截止日</param>
    ''' <param name="parSelectTxt">查詢內容</param>
    ''' <param name="parWhereTxt">條件內容</param>
    ''' <param name="parOrderTxt">排序內容</param>
    ''' <param name="parSqlCn">連結Connection</param>
    ''' <remarks>Public 2013/12/05</remarks>
    Public Shared Function GetEditTable(ByVal parAcmYear As Integer, _
                                      ByVal parAcmNo As Integer, _
                                      Optional ByVal parAcmNo1 As Integer = 0, _
                                      Optional ByVal parAtkCode As String = Nothing, _
                                      Optional ByVal parAtmCode As String = Nothing, _
                                      Optional ByVal parStopDate As String = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing, _
                                      Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
        Dim wAtkCode() As String

        Dim wSqlTxt As String
        Dim wValTxt As String

        If parSelectTxt <> Nothing Then
            wSqlTxt = parSelectTxt & vbCrLf
        Else
            ' The outer select reads from the union built below. A custom parSelectTxt is used for
            ' both union branches, so its column list must fit both the template subquery and
            ' actMainAtt.
            wSqlTxt = " Select Distinct  atkCode, atkName, atmCode,  atmName,  atdNo,  atdName  " & vbCrLf
        End If
        ' The left join on kind, item, detail line and record key, combined with "MT.atdNo Is
        ' Null", keeps only template detail rows that have no saved row for this record yet. Top
        ' 100 Percent lets this subquery carry Distinct and the order-number aliases.
        wSqlTxt += "  From ( " & vbCrLf & _
                   "         Select Distinct Top 100 Percent K.atkCode, K.atkName, TM.atmCode, TM.atmName, TD.atdNo, TD.atdName, TD.atdNameHtml ,atkOrderNo As acmAtkOrderNo, atdOrderNo As acmAttOrderNo, atmOrderNo As acmAtmOrderNo " & vbCrLf & _
                   "                          From AttMain  TM " & vbCrLf & _
                   "               Join AttDtlData TD On TM.atmCode=TD.atmCode " & vbCrLf & _
                   "               Join attKind K On K.atkCode=TM.atkCode " & vbCrLf & _
                   "               Left Join  actMainAtt MT  ON MT.atkcode =TM.atkCode And MT.atmCode=TM.atmCode And MT.atdNo=TD.atdNo  " & vbCrLf & _
                   "                                        And MT.acmYear =" & parAcmYear & " And MT.acmNo=" & parAcmNo & " And MT.acmNo1=" & parAcmNo1 & vbCrLf & _
                   "       Where 1=1 And MT.atdNo Is Null " & vbCrLf


        ' Same kind-code handling as GetAttTable. These filters, and the date filter, narrow only
        ' the unsaved template rows, not the saved rows from the second branch.
        If parAtkCode <> Nothing Then
            If parAtkCode.IndexOf(",") > 0 Then
                wAtkCode = parAtkCode.Split(",")
                wValTxt = ""
                For wi As Integer = 0 To UBound(wAtkCode)
                    If wValTxt <> Nothing Then
                        wValTxt += ", "
                    End If
                    wValTxt += "'" & Replace(wAtkCode(wi), "'", "''") & "'"

                Next
                wSqlTxt += " And TM.atkCode In (" & wValTxt & ")"
            Else
                wSqlTxt += " And TM.atkCode='" & Replace(parAtkCode, "'", "''") & "'"
            End If
        End If

        If parAtmCode <> Nothing Then
            wSqlTxt += "  And TM.atmCode='" & Replace(parAtmCode, "'", "''") & "'" & vbCrLf
        End If

        ' A stop date can hide template items that were not active in that month, but saved rows
        ' are returned regardless of date.
        If parStopDate <> Nothing Then
            Dim wStopDate As String = StrToDate(parStopDate, 0) & ""
            If wStopDate <> Nothing Then
                Dim wTerm As String = CDate(wStopDate).Year & "/" & CDate(wStopDate).Month & "/01"
                Dim wTerm1() As String = {CDate(wStopDate).Year, "/", CDate(wStopDate).Month, "/", Date.DaysInMonth(CDate(wStopDate).Year, CDate(wStopDate).Month)}
                wSqlTxt += " And (IsNull(TM.atmCreateDate,'') <='" & String.Concat(wTerm1) & "' And (IsNulL(TM.atmStopFlag,'') <>'1' Or TM.atmStopDate >'" & wTerm & "'))"
            End If

        End If

        ' This caller filter reaches only the template branch, where aliases TM, TD, K and MT are
        ' in scope.
        If parWhereTxt <> Nothing Then
            wSqlTxt += parWhereTxt
        End If
        ' Closes the template subquery. Union then merges it with the saved rows and removes exact
        ' duplicate rows across both branches.
        wSqlTxt += " ) DS  "
        wSqlTxt += " Union " & vbCrLf

        If parSelectTxt <> Nothing Then
            wSqlTxt += parSelectTxt & vbCrLf
        Else
            ' The default saved-row branch reads atdNameHtml. Union takes its column names from
            ' the first branch, so parOrderTxt should use those names or column positions.
            wSqlTxt += " Select  atkCode,  atkName,  atmCode,  atmName,  atdNo,  atdNameHtml  " & vbCrLf
        End If
        ' The saved-row branch uses the same year, number and sub-number key as the left join
        ' above. Together the two branches give every applicable detail line exactly once, as
        ' either saved or not yet saved.
        wSqlTxt += "           From actMainAtt MT " & vbCrLf & _
                   "       Where 1=1 And MT.acmYear =" & parAcmYear & vbCrLf & _
                   "                 And MT.acmNo=" & parAcmNo & vbCrLf & _
                   "                 And MT.acmNo1=" & parAcmNo1 & vbCrLf
        ' The whole union is wrapped in an outer select so one Order By applies to the combined
        ' result rather than to one branch.
        wSqlTxt = " Select * From " & vbCrLf & "(" & vbCrLf & wSqlTxt & ") DS " & vbCrLf & " Order By   " & vbCrLf
        If parOrderTxt <> Nothing Then
            wSqlTxt += parOrderTxt
        Else
            wSqlTxt += " 1 "
        End If
        Return GetDbTable(wSqlTxt, Nothing, Nothing, Nothing, -1)

    End Function

    ''' <summary>
    '''依年份、月份、附件種類及審核項目資料帶出沒有付款的會計月審核的主檔+明細檔的內容+(使用截止日優先,所有沒有付款的)
    ''' </summary>
    ''' <param name="parAtkCode">附件種類</param>
    ''' <param name="parAtmCode">審核項目</param>
    ''' <param name="parStopDate">截止日</param>
    ''' <param name="parSelectTxt">查詢內容</param>
    ''' <param name="parWhereTxt">條件內容</param>
    ''' <param name="parOrderTxt">排序內容</param>
    ''' <param name="parSqlCn">連結Connection</param>
    ''' <remarks>Public 2014/04/15</remarks>
    Public Shared Function GetActPayAttTable(ByVal parAcmYear As Integer, _
                                      ByVal parAcmNo As Integer, _
                                      Optional ByVal parAcmNo1 As Integer = 0, _
                                      Optional ByVal parAcpPayYear As Integer = 0, _
                                      Optional ByVal parAcpPayNo As Integer = 0, _
                                      Optional ByVal parAcpPayNo1 As Integer = 0, _
                                      Optional ByVal parAtkCode As String = Nothing, _
                                      Optional ByVal parAtmCode As String = Nothing, _
                                      Optional ByVal parStopDate As String = Nothing, _
                                      Optional ByVal parStage As String = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                      Optional ByVal parOrderTxt As String = Nothing, _
                                      Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
        Dim wAtkCode() As String

        Dim wSqlTxt As String
        Dim wValTxt As String

        If parSelectTxt <> Nothing Then
            wSqlTxt = parSelectTxt & vbCrLf
        Else
            ' Only this outer column list is taken from parSelectTxt. The inner branches always
            ' use the fixed columns below.
            wSqlTxt = " Select Distinct  atkCode, atkName, atmCode,  atmName,  atdNo,  atdNameHtml  " & vbCrLf
        End If

        ' The middle select adds the kind, item and detail order numbers so callers can sort with
        ' parOrderTxt on atkOrderNo, atmOrderNo or atdOrderNo.
        wSqlTxt += " From ( " & vbCrLf & _
                   "          Select Distinct atkCode,  atkName,  atmCode,  atmName,  atdNo,  atdNameHtml, atkOrderNo, atmOrderNo, atdOrderNo  " & vbCrLf
        ' The template branch left-joins actPayAtt on the detail line plus both the
        ' accounting-month key and the payment key. A match means the line is already stored for
        ' this payment.
        wSqlTxt += "                  From ( " & vbCrLf & _
                    "                           Select Distinct K.atkCode, K.atkName, TM.atmCode, TM.atmName, TD.atdNo, TD.atdName, TD.atdNameHtml , atkOrderNo, atmOrderNo, atdOrderNo  " & vbCrLf & _
                    "                                            From AttMain  TM " & vbCrLf & _
                    "                                 Join AttDtlData TD On TM.atmCode=TD.atmCode " & vbCrLf & _
                    "                                 Join attKind K On K.atkCode=TM.atkCode " & vbCrLf & _
                    "                                 Left Join actPayAtt PT On PT.atkcode =TM.atkCode And PT.atmCode=TM.atmCode And PT.atdNo=TD.atdNo  " & vbCrLf & _
                    "                                                       And PT.acmYear =" & parAcmYear & " And PT.acmNo=" & parAcmNo & vbCrLf & _
                    "                                                       And PT.acmNo1=" & parAcmNo1 & vbCrLf & _
                    "                                                       And PT.acpPayYear=" & parAcpPayYear & " And PT.acpPayNo=" & parAcpPayNo & vbCrLf & _
                    "                                                       And PT.acpPayNo1=" & parAcpPayNo1 & vbCrLf & _
                    "                         Where 1=1   " & vbCrLf


        ' Only "edit" or "add" turns the join into an anti-join listing template lines not yet
        ' stored. Any other value, or none, appends "1=2", so the template branch returns nothing
        ' and only stored rows come back.
        If parStage <> Nothing Then
            If parStage = "edit" OrElse parStage = "add" Then
                wSqlTxt += "                   And PT.atdNo Is Null " & vbCrLf
            Else
                wSqlTxt += "                   And  1=2 " & vbCrLf
            End If

        Else
            wSqlTxt += "                   And 1=2 " & vbCrLf
        End If


        ' Kind, item and date filters limit the template lines offered for adding. They never hide
        ' rows already stored in actPayAtt.
        If parAtkCode <> Nothing Then
            If parAtkCode.IndexOf(",") > 0 Then
                wAtkCode = parAtkCode.Split(",")
                wValTxt = ""
                For wi As Integer = 0 To UBound(wAtkCode)
                    If wValTxt <> Nothing Then
                        wValTxt += ", "
                    End If
                    wValTxt += "'" & Replace(wAtkCode(wi), "'", "''") & "'"

                Next
                wSqlTxt += "                   And TM.atkCode In (" & wValTxt & ")"
            Else
                wSqlTxt += "                   And TM.atkCode='" & Replace(parAtkCode, "'", "''") & "'"
            End If
        End If

        If parAtmCode <> Nothing Then
            wSqlTxt += "                    And TM.atmCode='" & Replace(parAtmCode, "'", "''") & "'" & vbCrLf
        End If

        ' Same month window as GetAttTable. For 2014/4/15 it keeps items created by "2014/4/30"
        ' that are unstopped or were stopped after "2014/4/01".
        If parStopDate <> Nothing Then
            Dim wStopDate As String = StrToDate(parStopDate, 0) & ""
            If wStopDate <> Nothing Then
                Dim wTerm As String = CDate(wStopDate).Year & "/" & CDate(wStopDate).Month & "/01"
                Dim wTerm1() As String = {CDate(wStopDate).Year, "/", CDate(wStopDate).Month, "/", Date.DaysInMonth(CDate(wStopDate).Year, CDate(wStopDate).Month)}
                wSqlTxt += "                   And (IsNull(TM.atmCreateDate,'') <='" & String.Concat(wTerm1) & "' And (IsNulL(TM.atmStopFlag,'') <>'1' Or TM.atmStopDate >'" & wTerm & "'))"
            End If

        End If

        ' The same caller filter is appended to both branches. It must be valid where TM, TD, K
        ' and PT are in scope, and also where only PT is.
        If parWhereTxt <> Nothing Then
            wSqlTxt += parWhereTxt
        End If
        ' Closes the template subquery, whose alias DS is local to the middle select. The Union
        ' that follows stays inside the outer parentheses opened earlier.
        wSqlTxt += "                   ) DS  "
        wSqlTxt += "                   Union " & vbCrLf
        ' Stored rows do not carry the template order numbers, so attNo fills all three order
        ' columns. This lets the union line up and lets stored rows sort with the same column
        ' names.
        wSqlTxt += "                   Select  atkCode,  atkName,  atmCode,  atmName,  atdNo,  atdNameHtml, attNo As atkOrderNo,  attNo As atmOrderNo,  attNo As atdOrderNo   " & vbCrLf
        ' The stored-row branch uses all six key values. With defaults of 0 for the payment key
        ' and sub-number, omitted arguments match only rows stored with zeros.
        wSqlTxt += "                             From actPayAtt PT " & vbCrLf & _
                    "                         Where 1=1 And PT.acmYear =" & parAcmYear & vbCrLf & _
                    "                                   And PT.acmNo=" & parAcmNo & vbCrLf & _
                    "                                   And PT.acmNo1=" & parAcmNo1 & vbCrLf & _
                    "                                   And PT.acpPayYear=" & parAcpPayYear & vbCrLf & _
                    "                                   And PT.acpPayNo=" & parAcpPayNo & vbCrLf & _
                    "                                   And PT.acpPayNo1=" & parAcpPayNo1 & vbCrLf
        If parWhereTxt <> Nothing Then
            wSqlTxt += parWhereTxt
        End If
        ' Closes the outer subquery, so the Order By below sorts the merged, de-duplicated result.
        wSqlTxt += ")  DS "
        wSqlTxt += "                   Order By "
        If parOrderTxt <> Nothing Then
            wSqlTxt += parOrderTxt
        Else
            wSqlTxt += "                   1 "
        End If
        Return GetDbTable(wSqlTxt, Nothing, Nothing, Nothing, -1)

    End Function

    ''' <summary>
    ''' 从附件指引的參數表帶出大概的Sql
    ''' 修改：帶所有（不受審請的日期比較，供前台菜單可以選出所有的審請種類）........20140425
    ''' </summary>
    ''' <param name="parMenuName">菜單名称</param>
    ''' <remarks>6/02/2014</remarks>
    Public Shared Function GetAttItemForMenuSql(ByVal parMenuName As String) As String

        Dim wsql As String

        ' The LIKE test is reversed, matching module names against the menu name. A kind is chosen
        ' when its module's atiName occurs anywhere inside parMenuName. For example, menu "ABC報表"
        ' matches atiName "ABC". An empty atiName matches every menu, and % or _ inside atiName
        ' act as wildcards.
        wsql = " Select  * " & vbCrLf & _
                "       From attKind K  " & vbCrLf & _
                "           Join attInheritModule I ON I.atiCode = K.atkAtiCode  " & vbCrLf & _
                "       Where  '" & Replace(parMenuName, "'", "''") & "' like '%' + I.atiName + '%'"
        ' Only the SQL text is returned. GetAttItemForMenuDT and GetAttItemForMenuVal both run
        ' this same query, so both depend on its matching rule.
        Return wsql
    End Function

    ''' <summary>
    ''' 提取所有相關的菜單內容
    ''' </summary>
    ''' <param name="parMenuName">菜單名称</param>
    ''' <remarks>6/02/2014</remarks>
    Public Shared Function GetAttItemForMenuDT(ByVal parMenuName As String) As DataTable
        Dim wSql As String
        Dim wDT As DataTable
        wSql = GetAttItemForMenuSql(parMenuName)
        ' Returns every joined column, from both attKind and attInheritModule, for each matching
        ' kind.
        wDT = GetDbTable(wSql, Nothing, Nothing, Nothing, -1)
        Return wDT
    End Function
    ''' <summary>
    ''' 提取所有相關的菜單組員代碼(只有一個參數)
    ''' </summary>
    ''' <param name="parMenuName">菜單名称</param>
    ''' <remarks>12/12/2013</remarks>
    Public Shared Function GetAttItemForMenuVal(ByVal parMenuName As String) As String
        Dim wSql As String
        Dim wDT As DataTable
        Dim wi As Integer
        Dim wValue As String

        wSql = GetAttItemForMenuSql(parMenuName)
        ' Runs the same menu query as GetAttItemForMenuDT, then reduces the result to its kind
        ' codes.
        wDT = GetDbTable(wSql, Nothing, Nothing, Nothing, -1)
        wValue = ""
        ' No matching rows leaves wValue empty. A comma is added before every code after the
        ' first.
        For wi = 0 To wDT.Rows.Count - 1
            If wValue <> Nothing Then
                wValue += ","
            End If

            ' Codes keep query order and are not de-duplicated. For example, two rows with A01 and
            ' B02 give "A01,B02", which fits the comma-list form that GetAttTable accepts as
            ' parAtkCode.
            wValue &= wDT.Rows(wi).Item("atkCode")
        Next
        Return wValue
    End Function

End Class
