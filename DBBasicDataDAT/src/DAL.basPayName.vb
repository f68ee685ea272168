' Builds the SQL text used to read, insert, update and delete rows of basPayName. It only returns
' strings: callers run them and bind the @par... parameters named inside. GetSelectSql assembles a
' query piece by piece, adding lookup joins only when the select list refers to their aliases,
' then appends the filter and the sort. The insert, update and delete statements are fixed text
' whose parameter names must match what the caller supplies. The update finds its row by
' @parOldpayCode, so the key itself can change.
Imports Microsoft.VisualBasic
Imports ToolsFun
Imports MyDBTools
Imports MyAutoUpdateDBData
Imports DB.BasicData.DAT.DataModule.codLocalAuditName
''' <summary>
''' Table basPayName 所需的資料存取用程式 。
''' </summary>
Public Class DALbasPayName
    ''' <summary>
    ''' 取出查詢資料表 basPayName 時所需的 SELECT SQL 指令。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetSelectSql(Optional ByVal parpayCode As String = Nothing _
                , Optional ByVal parSDate As String = Nothing _
                , Optional ByVal parEDate As String = Nothing _
                , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing _
                , Optional ByVal parOrderTxt As String = Nothing) As String


        ' Both dates are passed through WebDateFun before use; parSDate is later spliced into the
        ' work-unit join filter.
        parSDate = WebDateFun.StrToDate(parSDate, 0)
        parEDate = WebDateFun.StrToDate(parEDate, 0)

        Dim strSql As String
        ' A caller-supplied select list replaces the default and must be a complete Select clause,
        ' because " From basPayName N" is appended straight after it, with N as the alias of the
        ' main table.
        If (parSelectTxt <> Nothing) Then
            strSql = parSelectTxt
        Else
            strSql = " Select  N.*, R.ranName, D.dptName, DW.dptwName  "
        End If
        strSql &= "  From  basPayName N " & vbCrLf
        ' A join is added only if its alias followed by a dot appears past position 0 of the text
        ' built so far. With the default select list all three aliases occur, so all three joins
        ' are added. Each search also covers join text appended by earlier checks, so the order of
        ' these checks matters.
        If strSql.IndexOf("D.") > 0 Then
            strSql &= " Left Join codDepartName D On D.dptCode=N.dptCode " & vbCrLf
        End If
        If strSql.IndexOf("DW.") > 0 Then
            ' The work-unit join keeps rows whose stop flag is not '1', with NULL counted as '0'.
            ' When a start date is given, it also keeps rows stopped after that date. The date is
            ' spliced in as a literal with its single quotes doubled.
            strSql &= " Left Join codDepWorkName DW On DW.dptCode=D.dptCode And D.ageAgentNo=DW.ageAgentNo " & vbCrLf & _
            "               And ( ISNULL(dptwStopFlag,'0')<>'1' "
            If parSDate <> Nothing Then strSql &= " OR dptwStopDate>'" & Replace(parSDate, "'", "''") & "' "
            strSql &= " )"
        End If
        If strSql.IndexOf("R.") > 0 Then
            strSql &= " Left Join codRankName R On N.ranCode=R.ranCode " & vbCrLf
        End If

        ' Where 1=1 lets every later condition begin with " And". This includes parWhereTxt, which
        ' is appended verbatim and so must start with its own And.
        strSql &= "                                Where 1=1 " & vbCrLf


        If parpayCode <> Nothing Then
            ' Only the placeholder is added here; the caller must bind @parpayCode whenever
            ' parpayCode is given.
            strSql &= " And payCode =  @parpayCode"
        End If


        If parWhereTxt <> Nothing Then
            strSql &= parWhereTxt
        End If


        strSql &= "  Order By  "

        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            ' Without an order text, the query sorts by the first column of the select list.
            strSql &= "  1  "
        End If

        Return strSql
    End Function

    ''' <summary>
    ''' 取出增加新資料到資料表 basPayName 時所需的 INSERT SQL 指令。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetInsertSql() As String
        Dim Result As String

        ' Columns and the @par placeholders in Values are matched by position, so adding or
        ' reordering a column means editing both lists the same way.
        Result = " Insert Into basPayName ( " & vbCrLf
        Result = Result & _
"payCode , payKind , payID" & vbCrLf & _
" , payName , payAliasNo , payTalk1" & vbCrLf & _
" , payTel1 , payTalk2 , payTel2" & vbCrLf & _
" , payEMail , payZipCode , payAddress" & vbCrLf & _
" , payShareKind , payEditKind , payDelKind" & vbCrLf & _
" , payCreateUserNo , payCreateDTime , payCreateUser" & vbCrLf & _
" , payModifyDTime , payModifyUser , payGroup, dptCode, dptWCode, ranCode " & vbCrLf


        Result = Result & "                                  ) Values (" & vbCrLf
        Result = Result & _
"@parpayCode , @parpayKind , @parpayID" & vbCrLf & _
" , @parpayName , @parpayAliasNo , @parpayTalk1" & vbCrLf & _
" , @parpayTel1 , @parpayTalk2 , @parpayTel2" & vbCrLf & _
" , @parpayEMail , @parpayZipCode , @parpayAddress" & vbCrLf & _
" , @parpayShareKind , @parpayEditKind , @parpayDelKind" & vbCrLf & _
" , @parpayCreateUserNo , @parpayCreateDTime , @parpayCreateUser" & vbCrLf & _
" , @parpayModifyDTime , @parpayModifyUser , @parpayGroup, @parDptCode, @parDptWCode, @parRanCode " & vbCrLf


        Result = Result & "                            )"


        Return Result
    End Function


    ''' <summary>
    ''' 取出更新資料到資料表 basPayName 時所需的 UPDATE SQL 指令。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetEditSql() As String
        Dim Result As String

        Result = " Update basPayName Set " & vbCrLf
        ' Every column is overwritten, including payCode and the create fields, so the caller must
        ' bind all parameters, not only the changed ones.
        Result = Result & _
"               payCode = @parpayCode, payKind = @parpayKind " & vbCrLf & _
", payID = @parpayID, payName = @parpayName " & vbCrLf & _
", payAliasNo = @parpayAliasNo, payTalk1 = @parpayTalk1 " & vbCrLf & _
", payTel1 = @parpayTel1, payTalk2 = @parpayTalk2 " & vbCrLf & _
", payTel2 = @parpayTel2, payEMail = @parpayEMail " & vbCrLf & _
", payZipCode = @parpayZipCode, payAddress = @parpayAddress " & vbCrLf & _
", payShareKind = @parpayShareKind, payEditKind = @parpayEditKind " & vbCrLf & _
", payDelKind = @parpayDelKind, payCreateUserNo = @parpayCreateUserNo " & vbCrLf & _
", payCreateDTime = @parpayCreateDTime, payCreateUser = @parpayCreateUser " & vbCrLf & _
", payModifyDTime = @parpayModifyDTime, payModifyUser = @parpayModifyUser, payGroup = @parpayGroup " & vbCrLf & _
", dptCode= @parDptCode, dptWCode=@parDptWCode, ranCode= @parRanCode " & vbCrLf
        Result = Result & "                    Where 1=1 " & vbCrLf
        ' The row is located by its old key, which lets payCode change to @parpayCode in the same
        ' statement.
        Result = Result & "                And payCode = @parOldpayCode" & vbCrLf


        Return Result
    End Function


    ''' <summary>
    ''' 取出刪除資料在資料表 basPayName 時所需的 DELETE SQL 指令。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetDeleteSql() As String
        Dim Result As String

        Result = " Delete From  basPayName" & vbCrLf
        Result = Result & _
"               Where 1=1 " & vbCrLf
        ' Removes the rows whose payCode equals @parpayCode, which the caller must bind.
        Result = Result & _
"                   And payCode = @parpayCode" & vbCrLf

        Return Result
    End Function


End Class
