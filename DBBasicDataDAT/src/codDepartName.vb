Imports ToolsFun
Imports ToolsFun.MsDbFun

Public Class codDepartName

#Region "IO除SQL之外的函数  "

    ''' <summary>
    ''' Chooses how DepName is built in the default select list. The two values that include the
    ''' upper-level name also cause the query to join the parent row as D3.
    ''' </summary>
    Enum ShowNameType
        LastLevelNameOnly = 1               '只显示最后一级的名称
        LastLevelNameWithUpLevelNameOnly = 2    '只显示最后一级的名称带上上一级的名称
        LastLevelNameWithCode = 11          '只显示带编码的最后一级的名称
        LastLevelNameWithUpLevelNameWithCode = 21  '只显示带编码的最后一级的名称带上上一级的名称
    End Enum
    ''' <summary>
    ''' 获取最底层的部门名称
    ''' </summary>
    Public Shared Function GetUseDepartNameSql(Optional ByVal parDepCode As String = Nothing, _
                                               Optional ByVal parDepName As String = Nothing, _
                                               Optional ByVal parStopDate As String = Nothing, _
                                               Optional ByVal parSelectTxt As String = Nothing, _
                                               Optional ByVal parWhereTxt As String = Nothing, _
                                               Optional ByVal parOrderTxt As String = Nothing, _
                                               Optional ByVal parShowNameType As ShowNameType = ShowNameType.LastLevelNameOnly _
                                               ) As String
        Dim strSql As String
        Dim tmpNowCreateEndDate As String
        If parSelectTxt <> Nothing Then
            ' A custom select starting with a comma adds columns after the fixed Distinct DepCode
            ' column. Any other custom text replaces the whole select clause, so it must begin
            ' with Select itself.
            If Trim(parSelectTxt).IndexOf(",") = 0 Then
                strSql = " Select Distinct D1.dptCode As DepCode " & vbCrLf & _
                    parSelectTxt
            Else
                strSql = parSelectTxt
            End If
        Else
            ' Distinct collapses repeated rows that the joins can produce for one department.
            strSql = " Select Distinct D1.dptCode As DepCode " & vbCrLf
            Select Case parShowNameType
                Case ShowNameType.LastLevelNameOnly
                    strSql = strSql & ", D1.dptName As DepName " & vbCrLf
                Case ShowNameType.LastLevelNameWithUpLevelNameOnly
                    ' The parent name and a '─' separator go before the leaf name only when the
                    ' parent name is non-empty. For example, parent Sales and leaf East give
                    ' Sales─East, while a leaf with no parent row gives just East.
                    strSql = strSql & ", (Case When  IsNull(D3.dptName ,'') <>'' Then   IsNull(D3.dptName ,'')+  " & _
                        " '─'   else '' End )  + D1.dptName  As DepName " & vbCrLf
                Case ShowNameType.LastLevelNameWithCode
                    ' The code is followed directly by the name with no separator, e.g. 0102 and
                    ' East give 0102East.
                    strSql = strSql & ", D1.dptCode + D1.dptName  As DepName " & vbCrLf
                Case ShowNameType.LastLevelNameWithUpLevelNameWithCode
                    strSql = strSql & ", D1.dptCode +  (Case When  IsNull(D3.dptName ,'') <>'' Then   IsNull(D3.dptName ,'')+  " & _
                        " '─'   else '' End )  + D1.dptName  As DepName " & vbCrLf
            End Select
        End If
        strSql = strSql & " From codDepartName D1 " & vbCrLf
        ' D2 matches any department whose code starts with D1's code and is at least one character
        ' longer. With the Is Null test below, only departments without such descendants remain,
        ' so codes 01, 0101 and 0102 yield 0101 and 0102.
        strSql = strSql & " Left Join codDepartName D2  On D2.dptCode Like D1.dptCode +'_%'  " & vbCrLf
        Select Case parShowNameType
            ' This join depends on parShowNameType even when parSelectTxt is given, so custom
            ' columns can refer to D3 only with these two types.
            Case ShowNameType.LastLevelNameWithUpLevelNameOnly, ShowNameType.LastLevelNameWithUpLevelNameWithCode
                ' The parent is the row whose code is a strict prefix of D1's code and whose
                ' dptLevel is exactly one lower.
                strSql = strSql & " Left Join   codDepartName D3  On D1.dptCode Like D3.dptCode +'_%' And D1.dptLevel = D3.dptLevel +1 " & vbCrLf
        End Select
        strSql = strSql & " Where D2.dptCode Is Null " & vbCrLf
        ' The filter compares against the exact converted date rather than a month window. If the
        ' conversion gives an empty result, the filter is left out.
        If parStopDate <> Nothing Then
            tmpNowCreateEndDate = WebDateFun.StrToDate(parStopDate)
            If tmpNowCreateEndDate <> Nothing Then
                ' A department counts if it was created on or before the date and is either not
                ' stopped or stopped after that date.
                strSql = strSql & " And (IsNull(D1.dptCreateDate,'')<='" & tmpNowCreateEndDate & _
                "'  And (IsNull(D1.dptStopFlag,'')<>'1' OR D1.dptStopDate>'" & tmpNowCreateEndDate & "')) "
            End If
        End If
        If parDepCode <> Nothing Then
            strSql = strSql & " And D1.dptCode='" & Replace(parDepCode, "'", "''") & "'"
        End If
        If parDepName <> Nothing Then
            ' The name is matched as a prefix only, e.g. East finds Eastern but not NorthEast.
            strSql = strSql & " And D1.dptName Like '" & Replace(parDepName, "'", "''") & "%'"
        End If
        If parWhereTxt <> Nothing Then
            ' Appended raw after the previous condition, so the text must start with its own And.
            strSql = strSql & parWhereTxt
        End If
        strSql = strSql & " Order By  "
        If parOrderTxt <> Nothing Then
            strSql = strSql & parOrderTxt
        Else
            ' The default order sorts by the first selected column, DepCode in the built-in select
            ' lists.
            strSql = strSql & " 1 "
        End If

        Return strSql
    End Function
    ''' <summary>
    ''' 获取用户查看的部门名称数据表
    ''' </summary>
    Public Shared Function GetUserDepNameDT(Optional ByVal parDepCode As String = Nothing, _
                                            Optional ByVal parDepName As String = Nothing, _
                                            Optional ByVal parStopDate As String = Nothing, _
                                            Optional ByVal parSelectTxt As String = Nothing, _
                                            Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing, _
                                            Optional ByVal parShowNameType As ShowNameType = ShowNameType.LastLevelNameOnly _
                                            ) As DataTable
        Dim strSql As String
        ' All arguments pass through unchanged, so the table matches exactly the SQL from
        ' GetUseDepartNameSql.
        strSql = GetUseDepartNameSql(parDepCode, parDepName, parStopDate, parSelectTxt, parWhereTxt, parOrderTxt, parShowNameType)
        Return GetDbTable(strSql)
    End Function

#End Region
 

End Class
