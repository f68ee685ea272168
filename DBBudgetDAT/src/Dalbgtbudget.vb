Public Class DALBgtBudgetSet
    Public Shared Function GetDeleteSql() As String

        Dim sql As String
        sql = " Delete From  bgtBudgetSet" & vbCrLf
        ' The "Where 1=1" seed lets every later condition start with And whether or not earlier
        ' ones were added, and every builder here uses the same pattern.
        sql += "               Where 1=1 " & vbCrLf
        sql += "                   And bgsYear = @parbgsYear" & vbCrLf
        sql += "                   And bgsNo = @parbgsNo" & vbCrLf
        GetDeleteSql = sql
    End Function
    Public Shared Function GetEditSql() As String

        Dim sql As String
        sql = " Update bgtBudgetSet Set " & vbCrLf
        sql += "               bgsYear = @parbgsYear, bgsNo = @parbgsNo " & vbCrLf
        sql += ", bgsDate = @parbgsDate, bgsTeaCode = @parbgsTeaCode " & vbCrLf
        sql += ", bgsMarkUnitNo = @parbgsMarkUnitNo, bgsMarkUnitSubNo = @parbgsMarkUnitSubNo " & vbCrLf
        sql += ", bgsMarkUserNo = @parbgsMarkUserNo, bgsOutlayYear = @parbgsOutlayYear " & vbCrLf
        sql += ", bgsBgtSourceCode = @parbgsBgtSourceCode, bgsKind = @parbgsKind " & vbCrLf
        sql += ", bgsValKind = @parbgsValKind, bgsTotal = @parbgsTotal " & vbCrLf
        sql += ", bgsMemo = @parbgsMemo, bgmNo = @parbgmNo " & vbCrLf
        sql += ", bgsRateFlag = @parbgsRateFlag, bgsEditName = @parbgsEditName " & vbCrLf
        sql += ", bgsEditDtime = @parbgsEditDtime, bgsBidFlag = @parbgsBidFlag " & vbCrLf
        sql += ", acmNo1 = @paracmNo1, acmNo2 = @paracmNo2 " & vbCrLf
        sql += ", acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf
        sql += ", bgsSubKind=@parBgsSubKind " & vbCrLf
        sql += "                    Where 1=1 " & vbCrLf
        sql += "                And bgsYear = @parOldbgsYear And bgsNo = @parOldbgsNo" & vbCrLf
        GetEditSql = sql
    End Function
    ''' <summary>
    ''' Columns and placeholders match by position, so a new column needs its placeholder at the
    ''' same place in the Values list and, to stay editable, a matching assignment in GetEditSql.
    ''' </summary>
    Public Shared Function GetInsertSql() As String

        Dim sql As String
        sql = " Insert Into bgtBudgetSet ( " & vbCrLf
        sql += "bgsYear , bgsNo , bgsDate" & vbCrLf
        sql += " , bgsTeaCode , bgsMarkUnitNo , bgsMarkUnitSubNo" & vbCrLf
        sql += " , bgsMarkUserNo , bgsOutlayYear , bgsBgtSourceCode" & vbCrLf
        sql += " , bgsKind , bgsValKind , bgsTotal" & vbCrLf
        sql += " , bgsMemo , bgmNo , bgsRateFlag" & vbCrLf
        sql += " , bgsEditName , bgsEditDtime , bgsBidFlag" & vbCrLf
        sql += " , acmNo1 , acmNo2 , acmYear" & vbCrLf
        sql += " , acmNo, bgsSubKind                       " & vbCrLf
        sql += "                                  ) Values (" & vbCrLf
        sql += "@parbgsYear , @parbgsNo , @parbgsDate" & vbCrLf
        sql += " , @parbgsTeaCode , @parbgsMarkUnitNo , @parbgsMarkUnitSubNo" & vbCrLf
        sql += " , @parbgsMarkUserNo , @parbgsOutlayYear , @parbgsBgtSourceCode" & vbCrLf
        sql += " , @parbgsKind , @parbgsValKind , @parbgsTotal" & vbCrLf
        sql += " , @parbgsMemo , @parbgmNo , @parbgsRateFlag" & vbCrLf
        sql += " , @parbgsEditName , @parbgsEditDtime , @parbgsBidFlag" & vbCrLf
        sql += " , @paracmNo1 , @paracmNo2 , @paracmYear" & vbCrLf
        sql += " , @paracmNo, @parBgsSubKind                       " & vbCrLf
        sql += "                            )"
        GetInsertSql = sql
    End Function
    Public Shared Function GetSelectSql(Optional ByVal parbgsYear As Int32 = 0, Optional ByVal parbgsNo As Int32 = 0, _
    Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing) As String

        Dim sql As String
        ' With <>, VB treats a Nothing string as empty, so an empty parSelectTxt also falls back
        ' to Select *. Text that is supplied replaces the whole select clause, so it must include
        ' the Select keyword, because " From" is appended directly after it.
        If parSelectTxt <> Nothing Then
            sql = parSelectTxt
        Else
            sql = " Select * "
        End If
        sql += "  From  bgtBudgetSet" & vbCrLf
        sql += "                                Where 1=1 " & vbCrLf

        If parbgsYear > 0 Then
            sql += " And bgsYear =  @parbgsYear"
        End If
        If parbgsNo > 0 Then
            sql += " And bgsNo =  @parbgsNo"
        End If


        ' The caller's text is appended with no separator after the last condition, so it needs
        ' its own leading space and normally begins with And.
        If parWhereTxt <> Nothing Then
            sql += parWhereTxt
        End If
        ' Order By is always emitted, so parOrderTxt must hold only the sort list; with none
        ' given, ordinal 1 sorts by the first selected column.
        sql += "  Order By  "
        If parOrderTxt <> Nothing Then
            sql += parOrderTxt
        Else
            sql += "  1  "
        End If
        GetSelectSql = sql
    End Function
End Class
Public Class DALBgtBudget
    Public Shared Function GetDeleteSql(Optional ByVal parBgsNo As Int32 = 0, Optional ByVal parBgtNo As Int32 = 0) As String

        Dim sql As String
        sql = " Delete From  bgtBudget" & vbCrLf
        sql += "               Where 1=1 And bgtYear=@parBgtYear " & vbCrLf
        If parBgsNo > 0 Then
            sql += " And bgsNo=@parBgsNo " & vbCrLf
        End If
        If parBgtNo > 0 Then
            sql += " And bgtNo=@parBgtNo " & vbCrLf
        End If

        GetDeleteSql = sql
    End Function
    Public Shared Function GetEditSql() As String

        Dim sql As String
        sql = " Update bgtBudget Set " & vbCrLf
        sql += "               bgtYear = @parbgtYear, bgtNo = @parbgtNo " & vbCrLf
        sql += ", bgtTeaCode = @parbgtTeaCode, bgtMarkUnitNo = @parbgtMarkUnitNo " & vbCrLf
        sql += ", bgtMarkUnitSubNo = @parbgtMarkUnitSubNo, bgtMarkUserNo = @parbgtMarkUserNo " & vbCrLf
        sql += ", bgtDepCode = @parbgtDepCode, bgtDptwCode = @parbgtDptwCode " & vbCrLf
        sql += ", bgtWorkUnitNo = @parbgtWorkUnitNo, bgtWorkUnitSubNo = @parbgtWorkUnitSubNo " & vbCrLf
        sql += ", bgtOutlayYear = @parbgtOutlayYear, bgtPlanCode = @parbgtPlanCode " & vbCrLf
        sql += ", bgtOutlayCode = @parbgtOutlayCode, bgtBgtSourceCode = @parbgtBgtSourceCode " & vbCrLf
        sql += ", bgtAccKind = @parbgtAccKind, bgtBizCode = @parbgtBizCode " & vbCrLf
        sql += ", bgtKind = @parbgtKind, bgtIndepFlag = @parbgtIndepFlag " & vbCrLf
        sql += ", bgtValKind = @parbgtValKind, bgtMoney = @parbgtMoney " & vbCrLf
        sql += ", bgtFreezeMoney = @parbgtFreezeMoney, bgtDate = @parbgtDate " & vbCrLf
        sql += ", bgtMemo = @parbgtMemo, PassFlag = @parPassFlag " & vbCrLf
        sql += ", PassDTime = @parPassDTime, PassUser = @parPassUser " & vbCrLf
        sql += ", bgsNo = @parbgsNo, CreateDTime = @parCreateDTime " & vbCrLf
        sql += ", CreateUser = @parCreateUser, ModifyDTime = @parModifyDTime " & vbCrLf
        sql += ", ModifyUser = @parModifyUser, bgtGbaFlag = @parbgtGbaFlag " & vbCrLf
        sql += ", acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf
        sql += ", bgtBidFlag = @parbgtBidFlag, acmNo1 = @paracmNo1 " & vbCrLf
        sql += ", acmNo2 = @paracmNo2, bgtMainCode = @parbgtMainCode " & vbCrLf
        sql += ", bgtWorkCode = @parbgtWorkCode, bgtOutlaySubCode = @parbgtOutlaySubCode " & vbCrLf
        sql += ", bgtSubKind=@parBgtSubKind " & vbCrLf
        sql += "                    Where 1=1 " & vbCrLf
        sql += "                And bgtYear = @parOldbgtYear And bgtNo = @parOldbgtNo" & vbCrLf
        GetEditSql = sql
    End Function
    ''' <summary>
    ''' Columns and placeholders again pair up by position, so both lists and the assignments in
    ''' GetEditSql have to change together.
    ''' </summary>
    Public Shared Function GetInsertSql() As String

        Dim sql As String
        sql = " Insert Into bgtBudget ( " & vbCrLf
        sql += "bgtYear , bgtNo , bgtTeaCode" & vbCrLf
        sql += " , bgtMarkUnitNo , bgtMarkUnitSubNo , bgtMarkUserNo" & vbCrLf
        sql += " , bgtDepCode , bgtDptwCode , bgtWorkUnitNo" & vbCrLf
        sql += " , bgtWorkUnitSubNo , bgtOutlayYear , bgtPlanCode" & vbCrLf
        sql += " , bgtOutlayCode , bgtBgtSourceCode , bgtAccKind" & vbCrLf
        sql += " , bgtBizCode , bgtKind , bgtIndepFlag" & vbCrLf
        sql += " , bgtValKind , bgtMoney , bgtFreezeMoney" & vbCrLf
        sql += " , bgtDate , bgtMemo , PassFlag" & vbCrLf
        sql += " , PassDTime , PassUser , bgsNo" & vbCrLf
        sql += " , CreateDTime , CreateUser , ModifyDTime" & vbCrLf
        sql += " , ModifyUser , bgtGbaFlag , acmYear" & vbCrLf
        sql += " , acmNo , bgtBidFlag , acmNo1" & vbCrLf
        sql += " , acmNo2 , bgtMainCode , bgtWorkCode" & vbCrLf
        sql += " , bgtOutlaySubCode, bgtSubKind                       " & vbCrLf
        sql += "                                  ) Values (" & vbCrLf
        sql += "@parbgtYear , @parbgtNo , @parbgtTeaCode" & vbCrLf
        sql += " , @parbgtMarkUnitNo , @parbgtMarkUnitSubNo , @parbgtMarkUserNo" & vbCrLf
        sql += " , @parbgtDepCode , @parbgtDptwCode , @parbgtWorkUnitNo" & vbCrLf
        sql += " , @parbgtWorkUnitSubNo , @parbgtOutlayYear , @parbgtPlanCode" & vbCrLf
        sql += " , @parbgtOutlayCode , @parbgtBgtSourceCode , @parbgtAccKind" & vbCrLf
        sql += " , @parbgtBizCode , @parbgtKind , @parbgtIndepFlag" & vbCrLf
        sql += " , @parbgtValKind , @parbgtMoney , @parbgtFreezeMoney" & vbCrLf
        sql += " , @parbgtDate , @parbgtMemo , @parPassFlag" & vbCrLf
        sql += " , @parPassDTime , @parPassUser , @parbgsNo" & vbCrLf
        sql += " , @parCreateDTime , @parCreateUser , @parModifyDTime" & vbCrLf
        sql += " , @parModifyUser , @parbgtGbaFlag , @paracmYear" & vbCrLf
        sql += " , @paracmNo , @parbgtBidFlag , @paracmNo1" & vbCrLf
        sql += " , @paracmNo2 , @parbgtMainCode , @parbgtWorkCode" & vbCrLf
        sql += " , @parbgtOutlaySubCode, @parBgtSubKind                      " & vbCrLf
        sql += "                            )"
        GetInsertSql = sql
    End Function
    ''' <summary>
    ''' Filters work as in the set select, with positive year and number each adding a condition.
    ''' With no As clause the return is typed Object, though it always holds the built string.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parbgtYear As Int32 = 0, Optional ByVal parbgtNo As Int32 = 0, _
    Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing)

        Dim sql As String
        If parSelectTxt <> Nothing Then
            sql = parSelectTxt
        Else
            sql = " Select * "
        End If
        sql += "  From  bgtBudget" & vbCrLf
        sql += "                                Where 1=1 " & vbCrLf

        If parbgtYear > 0 Then
            sql += " And bgtYear =  @parbgtYear"
        End If
        If parbgtNo > 0 Then
            sql += " And bgtNo =  @parbgtNo"
        End If


        If parWhereTxt <> Nothing Then
            sql += parWhereTxt
        End If
        sql += "  Order By  "
        If parOrderTxt <> Nothing Then
            sql += parOrderTxt
        Else
            sql += "  1  "
        End If
        Return sql
    End Function
End Class
Public Class DALBgtMonth
    Public Shared Function GetDeleteSql(Optional ByVal parBgsNo As Int32 = 0, Optional ByVal parBgtNo As Int32 = 0, _
    Optional ByVal parBgtMonth As Int32 = 0) As String

        Dim sql As String
        sql = " Delete From bgtMonth " & vbCrLf
        sql += "               Where 1=1 And bgtYear=@parBgtYear " & vbCrLf
        If parBgtMonth > 0 Then
            sql += " And bgtmMonth =@parBgtmMonth "
        End If
        If parBgsNo > 0 Then
            ' Selects the line numbers that belong to the set in that year. If the matching
            ' bgtBudget rows are deleted first, this subquery finds nothing and no month rows go,
            ' so month rows of a set must be deleted before its lines.
            sql += " And bgtNo In ( Select bgtNo From bgtBudget Where bgtYear=@parBgtYear And bgsNo=@parBgsNo ) " & vbCrLf
        End If
        If parBgtNo > 0 Then
            sql += " And bgtNo=@parBgtNo " & vbCrLf
        End If
        GetDeleteSql = sql
    End Function
    Public Shared Function GetEditSql() As String

        Dim sql As String
        sql = " Update bgtMonth Set " & vbCrLf
        sql += "               bgtYear = @parbgtYear, bgtNo = @parbgtNo " & vbCrLf
        sql += ", bgtmMonth = @parBgtmMonth, bgtmMoney = @parBgtmMoney " & vbCrLf
        sql += "                    Where 1=1 " & vbCrLf
        sql += "                And bgtYear = @parOldbgtYear And bgtNo = @parOldbgtNo And bgtmMonth=@parOldBgtmMonth " & vbCrLf
        GetEditSql = sql
    End Function
    ''' <summary>
    ''' Inserts one amount per line and month, and the four placeholders follow the column order.
    ''' </summary>
    Public Shared Function GetInsertSql() As String

        Dim sql As String
        sql = " Insert Into bgtMonth ( " & vbCrLf
        sql += "               bgtYear , bgtNo , bgtmMonth, bgtmMoney" & vbCrLf
        sql += "       ) Values (" & vbCrLf
        sql += "               @parbgtYear , @parbgtNo , @parBgtmMonth, @parBgtmMoney " & vbCrLf
        sql += "            )"
        GetInsertSql = sql
    End Function
    Public Shared Function GetSelectSql(parbgtYear As Int32, Optional ByVal parBgsNo As Int32 = 0, Optional ByVal parBgtNo As Int32 = 0, _
    Optional ByVal parBgtMonth As Int32 = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing)

        Dim sql As String
        If parSelectTxt <> Nothing Then
            sql = parSelectTxt
        Else
            sql = " Select * "
        End If
        sql += "          From  bgtMonth" & vbCrLf
        sql += "      Where 1=1 " & vbCrLf

        sql += "              And bgtYear =  @parbgtYear"
        If parBgtMonth > 0 Then
            sql += "          And bgtmMonth =@parBgtmMonth "
        End If
        ' Reuses the same set-to-lines subquery as the delete, so only months of lines in that set
        ' and year are returned.
        If parBgsNo > 0 Then
            sql += "         And bgtNo In ( Select bgtNo From bgtBudget Where bgtYear=@parBgtYear And bgsNo=@parBgsNo ) " & vbCrLf
        End If
        If parBgtNo > 0 Then
            sql += "         And bgtNo=@parBgtNo " & vbCrLf
        End If


        ' Appended raw after the last filter, so the same rule holds: the text needs its own
        ' leading space and And.
        If parWhereTxt <> Nothing Then
            sql += parWhereTxt
        End If
        sql += "  Order By  "
        If parOrderTxt <> Nothing Then
            sql += parOrderTxt
        Else
            sql += "  1  "
        End If
        GetSelectSql = sql
    End Function
End Class
