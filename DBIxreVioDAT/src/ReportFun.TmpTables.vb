' Builds report working tables by running a generated SELECT into a new, timestamp-named table and
' returning that name to the caller. The pay-detail path first looks for an earlier table with the
' same settings recorded in Cache_PayDetail, and creates that registry table on first use. After
' building a new table it records the table there and drops registered tables that were never
' reused or have been idle for an hour. DelPayDetailTmpDT removes one such table together with its
' registry row. Names starting with "#" are SQL Server temporary tables and bypass the registry.
' CreateBudgetTmpDT materialises the text returned by GetBudgetTmpSQL, and _GetBudgetTmpSQL builds
' a grouped budget-monitoring query as text.
Imports System.Web
Imports System.Data.SqlClient
Imports ToolsFun.GeneralFun
Imports ToolsFun.WebDateFun
Imports SqlDbHelper
Imports ToolsFun.FileFun
Imports ToolsFun.DbClass
Imports DB.BasicData.DAT


Partial Public Class ReportFun

#Region "賦稅收入明細..."

    '建立薪資納入收入明細暫存檔
    Public Shared Function CreatePayDetailTmpDTV1(Optional ByVal EDateStr As String = Nothing,
                                                Optional ByVal SDateStr As String = Nothing,
                                                Optional ByVal OtherFieldKind As Integer = 0,
                                                Optional ByVal acmYear As Integer = 0,
                                                Optional ByVal UserRes1Flag As Boolean = True,
                                                Optional ByVal Kind1Res2_3_11Flag As Boolean = True,
                                                Optional ByVal Kind2Res3_11Flag As Boolean = True,
                                                Optional ByVal Kind3Res11Flag As Boolean = True,
                                                Optional ByVal Kind11Res12Flag As Boolean = True,
                                                Optional ByVal TmpTableName As String = Nothing,
                                                Optional ByRef Conn As SqlConnection = Nothing,
                                                Optional ByVal parReloadFlag As Boolean = False,
                                                Optional ByVal PassMode As String = Nothing,
                                                Optional ByVal parSelectTxt As String = Nothing) As String

        ' Returns the name of a table holding pay-detail rows for the given period and flags.
        ' Unless parReloadFlag forces a rebuild, a name without a "#" prefix first tries to reuse
        ' a registered table with identical settings. Otherwise it materialises GetPayDetailSQL's
        ' query under a timestamped name, registers that table and purges old entries. It returns
        ' Nothing when the SELECT INTO fails. The parameters built here feed only that final
        ' SELECT INTO.
        Dim Params As System.Data.IDataParameterCollection
        Dim Param As System.Data.IDataParameter
        Params = New ToolsFun.DbClass.ParameterCollection

        Dim EDate As String, SDate As String
        EDate = Nothing : SDate = Nothing
        ' A converted start date becomes @SDate only when it is non-empty. VB compares a String
        ' with Nothing as if it were "", so an empty conversion result also leaves the parameter
        ' out.
        If SDateStr IsNot Nothing Then SDate = StrToDate(SDateStr, 1)
        If SDate <> Nothing Then
            Param = New SqlParameter("@SDate", SqlDbType.DateTime) : Param.Value = SDate : Params.Add(Param)
        End If
        If EDateStr IsNot Nothing Then EDate = StrToDate(EDateStr, 31)
        If EDate <> Nothing Then
            Param = New SqlParameter("@EDate", SqlDbType.DateTime) : Param.Value = EDate : Params.Add(Param)
        End If
        ' A value of -1 asks for the work year derived from the end date. Zero, or any other
        ' negative value, leaves @acmYear unset.
        If acmYear = -1 Then acmYear = GetWorkCYear(EDate)
        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt) : Param.Value = acmYear : Params.Add(Param)
        End If

        Dim rTmpTableName As String, SQL As String
        If Not parReloadFlag Then
            ' Registry reuse applies only to permanent tables. A "#" table belongs to its own
            ' session, so it is never looked up or recorded.
            If Not TmpTableName.StartsWith("#") Then
                Try
                    Dim cacheParams As System.Data.IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                    ' Each built name is the prefix plus a timestamp, so LIKE prefix% matches any
                    ' table registered under this prefix.
                    cacheParams.Add(New SqlParameter("@tmpTableName", TmpTableName & "%"))
                    If SDate <> Nothing Then cacheParams.Add(New SqlParameter("@cSDate", SDate))
                    If EDate <> Nothing Then cacheParams.Add(New SqlParameter("@cEDate", EDate))
                    If PassMode <> Nothing Then cacheParams.Add(New SqlParameter("@PassMode", PassMode))
                    ' An absent value is matched with IS NULL because "= NULL" never matches in
                    ' SQL. Integers are written into the text, and flags as '1' or '0', the same
                    ' encoding the INSERT below stores, so a later call with identical arguments
                    ' finds the row. The newest CreateDTime wins.
                    SQL = "SELECT TOP 1 tmpTableName FROM Cache_PayDetail WHERE " &
                        " tmpTableName Like @tmpTableName And ISNULL(ReNewFlag,'0')='0' And SDate" &
                         IIf(SDate = Nothing, " IS NULL", "=@cSDate") & " AND EDate" &
                          IIf(EDate = Nothing, " IS NULL", "=@cEDate") &
                          " AND OtherFieldKind=" & OtherFieldKind & " AND acmYear=" & acmYear &
                           " AND UserRes1Flag='" & IIf(UserRes1Flag, "1", "0") &
                           "' AND Kind1Res2_3_11Flag='" & IIf(Kind1Res2_3_11Flag, "1", "0") &
                             "' AND Kind2Res3_11Flag='" & IIf(Kind2Res3_11Flag, "1", "0") & "' AND Kind3Res11Flag='" & IIf(Kind3Res11Flag, "1", "0") &
                          "' AND Kind11Res12Flag='" & IIf(Kind11Res12Flag, "1", "0") &
                          "' AND PassMode" & IIf(PassMode = Nothing, " IS NULL", "=@PassMode") &
                          " ORDER BY CreateDTime DESC "
                    rTmpTableName = GetDbVal(SQL, cacheParams, Conn)
                    ' A Nothing or empty result falls through to building a new table.
                    If rTmpTableName <> "" Then
                        Try
                            Dim useParams As System.Data.IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                            useParams.Add(New SqlParameter("@tmpTableName", rTmpTableName))
                            ' Stamping UseDTime takes the entry out of the never-reused group of
                            ' the purge below, so it then survives until it has been idle for an
                            ' hour. A failure here is ignored and the cached name is still
                            ' returned.
                            SQL = "UPDATE Cache_PayDetail SET UseDTime=getdate() WHERE tmpTableName=@tmpTableName"
                            GetDbVal(SQL, useParams, Conn)
                        Catch ex As Exception

                        End Try
                        Return rTmpTableName
                    End If

                Catch ex As SqlException
                    ' Error 208 is SQL Server's invalid object name, raised here when
                    ' Cache_PayDetail does not exist yet. The registry is then created and the
                    ' method goes on to build a fresh table, which it registers. Other errors also
                    ' fall through to a rebuild.
                    If ex.Number = 208 Then '物件名稱 '資料庫名稱.擁有者.物件名稱' 不合法。
                        Dim tSQL As String
                        tSQL = " CREATE TABLE [Cache_PayDetail] (
           [tmpTableName] [varchar] (50) NOT NULL 
           , [EDate] [varchar] (50) 
           , [SDate] [varchar] (50) 
           , [OtherFieldKind] [varchar] (1) 
           , [acmYear] [smallint] 
           , [UserRes1Flag] [varchar] (1) 
           , [Kind1Res2_3_11Flag] [varchar] (1) 
           , [Kind2Res3_11Flag] [varchar] (1) 
           , [Kind3Res11Flag] [varchar] (1) 
           , [Kind11Res12Flag] [varchar] (1) 
           , [PassMode] [varchar] (50) NULL 
           , [UseDTime] [datetime] NULL 
           , [CreateDTime] [datetime] NULL  
           , [ReNewFlag] [varchar] (1)  NULL  
   PRIMARY KEY([tmpTableName])
) ; 
ALTER TABLE [dbo].[Cache_PayDetail] ADD  
       CONSTRAINT [DF_Cache_PayDetail_CreateDTime] DEFAULT (getdate()) FOR [CreateDTime] "
                        Try
                            GetDbVal(tSQL, Nothing, Conn)
                        Catch ex2 As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        SQL = GetPayDetailSQL(EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, parSelectTxt)


        ' Appends "_" plus 7 fraction-of-second digits, two digits each for second, minute, hour,
        ' day and month, and a four-digit year: 22 characters in all. This gives repeated calls
        ' with one prefix distinct names.
        rTmpTableName = TmpTableName & Format(Now, "_fffffffssmmHHddMMyyyy")
        ' SQL Server caps temporary table names at 116 characters. For example, a 100-character
        ' "#" prefix gives 122 characters, and cutting to 116 drops the last six, which are the
        ' month and year digits.
        If TmpTableName.StartsWith("#") AndAlso rTmpTableName.Length > 116 Then
            rTmpTableName = Left(rTmpTableName, 116)
        End If
        ' SELECT INTO creates the table from the query's columns. SQL Server requires the derived
        ' table to have an alias, here EV.
        SQL = "SELECT * INTO " & rTmpTableName & " FROM (" & SQL & ") EV "
        Try
            GetDbVal(SQL, Params, Conn)

            If Not TmpTableName.StartsWith("#") Then

                Try
                    Dim insParams As System.Data.IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                    insParams.Add(New SqlParameter("@tmpTableName", rTmpTableName))
                    If EDate <> Nothing Then insParams.Add(New SqlParameter("@cEDate", EDate))
                    If SDate <> Nothing Then insParams.Add(New SqlParameter("@cSDate", SDate))
                    If PassMode <> Nothing Then insParams.Add(New SqlParameter("@PassMode", PassMode))
                    ' Records the new table with the same settings the lookup above matches on,
                    ' and the column default fills CreateDTime. If this insert fails, the table
                    ' still exists and its name is returned, but it is not in the registry, so
                    ' neither reuse nor the purge will find it.
                    SQL = "INSERT Cache_PayDetail (tmpTableName,EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag,Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode)  " &
                             "VALUES (@tmpTableName," & IIf(EDate = Nothing, "NULL", "@cEDate") & "," &
                             IIf(SDate = Nothing, "NULL", "@cSDate") & "," &
                             OtherFieldKind & "," & acmYear & ",'" &
                             IIf(UserRes1Flag, "1", "0") & "','" & IIf(Kind1Res2_3_11Flag, "1", "0") & "','" &
                             IIf(Kind2Res3_11Flag, "1", "0") & "','" & IIf(Kind3Res11Flag, "1", "0") & "','" & IIf(Kind11Res12Flag, "1", "0") &
                             "'," & IIf(PassMode = Nothing, "NULL", "@PassMode") & ")"
                    GetDbVal(SQL, insParams, Conn)
                Catch ex As Exception

                End Try


                ' Picks entries never touched by a reuse (UseDTime NULL or equal to CreateDTime)
                ' and entries idle for an hour or more, other than the table just made. Each
                ' picked table is dropped with its cache row.
                SQL = " Select tmpTableName From Cache_PayDetail Where (IsNull(UseDTime, CreateDTime)=CreateDTime Or IsNull(UseDTime, CreateDTime) <= DATEADD(hh, - 1, GETDATE()) ) And tmpTableName<>@tmpTableName "
                ' A new entry has a NULL UseDTime, so a table built by one call and not yet reused
                ' is picked as soon as any other call builds a new registered table. Only the
                ' table just made is excluded.
                Dim keepParams As System.Data.IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                keepParams.Add(New SqlParameter("@tmpTableName", rTmpTableName))
                Dim dt As DataTable
                dt = GetDbTable(SQL, keepParams, Conn)

                ' Each drop runs in its own Try, so a table that is already gone, or a drop that
                ' fails, does not stop the rest of the list.
                For index As Integer = 0 To dt.Rows.Count - 1
                    Try
                        Dim delParams As System.Data.IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                        delParams.Add(New SqlParameter("@tmpTableName", dt.Rows(index)("tmpTableName")))
                        SQL = " Drop Table " & dt.Rows(index)("tmpTableName") & "; Delete From Cache_PayDetail Where tmpTableName =@tmpTableName"
                        GetDbExec(SQL, delParams, Conn)
                    Catch ex As Exception

                    End Try
                Next
            End If


            Return rTmpTableName
        Catch ex As Exception
            ' This point is reached when the SELECT INTO fails or the purge list cannot be read,
            ' and the method then returns Nothing.
            rTmpTableName = Nothing
        End Try

        Return rTmpTableName
    End Function
    ''' <summary>
    ''' Drops a table made by the pay-detail method. For a permanent name it first removes the
    ''' registry row, ignoring any failure of that delete. The ByRef name is set to Nothing after
    ''' the drop, so a repeated call with the same variable skips all work and returns True. It
    ''' returns True when the name is empty or the drop succeeds, and False when the drop throws.
    ''' </summary>
    Public Shared Function DelPayDetailTmpDT(ByRef PayDetail_TmpTableName As String, Optional ByRef Conn As SqlConnection = Nothing)
        Dim SQL As String
        Try
            If PayDetail_TmpTableName <> "" Then
                If Not PayDetail_TmpTableName.StartsWith("#") Then
                    Try
                        Dim delParams As System.Data.IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                        delParams.Add(New SqlParameter("@tmpTableName", PayDetail_TmpTableName))
                        SQL = "DELETE Cache_PayDetail WHERE tmpTableName=@tmpTableName"
                        GetDbVal(SQL, delParams, Conn)
                    Catch ex As Exception

                    End Try
                End If
                SQL = "DROP TABLE " & PayDetail_TmpTableName
                GetDbVal(SQL, Nothing, Conn)
                PayDetail_TmpTableName = Nothing
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    '預算監控表(本物件亦提供稱為:工作底稿的功能.)'建立監控暫存檔 
    Public Shared Function CreateBudgetTmpDT(ByVal acmYear As Integer,
                        Optional ByVal EDateStr As String = "",
                        Optional ByVal SDateStr As String = "",
                        Optional ByVal EMonth As Integer = 0,
                        Optional ByVal BMonth As Integer = 0,
                        Optional ByVal Kind As Integer = 1,
                        Optional ByVal GroupDateFlag As Boolean = False,
                        Optional ByVal TmpTableName As String = Nothing,
                        Optional ByRef Conn As SqlConnection = Nothing) As String


        ' The dates are converted as in the pay-detail method but are not sent as parameters; the
        ' SQL builder receives them as strings.
        Dim EDate As String, SDate As String
        EDate = Nothing : SDate = Nothing
        If SDateStr IsNot Nothing Then SDate = StrToDate(SDateStr, 1)
        If EDateStr IsNot Nothing Then EDate = StrToDate(EDateStr, 31)
        If acmYear = -1 Then acmYear = GetWorkCYear(EDate)

        ' There is no registry on this path: each call builds a new table, which nothing here
        ' records or drops.
        Dim pSQL As String, rTmpTableName As String
        pSQL = GetBudgetTmpSQL(acmYear, EDate, SDate, EMonth, BMonth, Kind, GroupDateFlag)
        ' Uses the same 22-character timestamp suffix with day and hour in the opposite order, and
        ' the same 116-character cap for "#" names.
        rTmpTableName = TmpTableName & Format(Now, "_fffffffssmmddHHMMyyyy")
        If TmpTableName.StartsWith("#") AndAlso rTmpTableName.Length > 116 Then
            rTmpTableName = Left(rTmpTableName, 116)
        End If
        pSQL = "SELECT * INTO " & rTmpTableName & " FROM (" & pSQL & ") EV "
        ' Returns Nothing when the SELECT INTO fails.
        Try
            GetDbVal(pSQL, Nothing, Conn)
            Return rTmpTableName
        Catch ex As Exception
            rTmpTableName = Nothing
        End Try
        Return rTmpTableName
    End Function

    ''' <summary>
    ''' Builds budget-monitoring query text without running it. An inner per-row SELECT over
    ''' bgtBudget computes the amount columns, and an outer SELECT sums them per budget key. Kind
    ''' chooses the optional column groups, EMonth and BMonth add month allocation columns, and
    ''' GroupDateFlag splits groups by date. Values are written into the text, so the result needs
    ''' no parameters.
    ''' </summary>
    Public Shared Function _GetBudgetTmpSQL(ByVal acmYear As Integer,
                                Optional ByVal EDate As String = "",
                                Optional ByVal SDate As String = "",
                                Optional ByVal EMonth As Integer = 0,
                                Optional ByVal BMonth As Integer = 0,
                                Optional ByVal Kind As Integer = 1,
                                Optional ByVal GroupDateFlag As Boolean = False) As String
        Dim SQL As String, sSQL As String
        ' 上層 is non-zero only for rows whose bgtIndepFlag is '2'. It counts rows BZ of the same
        ' year whose key differs, whose code columns are each a prefix of this row's, whose
        ' bgtKind, bgtBgtSourceCode and bgtAccKind are blank or equal, and whose bgtOutlayYear is
        ' 0, NULL or equal. For example, a BZ bgtPlanCode of "12" covers a B bgtPlanCode of
        ' "1234".
        SQL = "SELECT (CASE WHEN ISNULL(B.bgtIndepFlag,'0')='2'  THEN
          ISNULL((SELECT count(*) FROM bgtBudget BZ
           WHERE BZ.bgtYear= B.bgtYear
             AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)
                      AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')
                      AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')
                      AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')
                      AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')
                      AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')
                      AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')
                      AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')
                      AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')
                      AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')
                     )
             AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')
             AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))
             AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'
             AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'
             AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')+'%'
             AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')+'%'
             AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'
             AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')
             AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')
             AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'
         )
         ,0)
         ELSE 0 END) as 上層" & vbCrLf
        ' Takes bgtMoney when the source code (NULL counted as '0') is in the listed set and
        ' bgtKind (NULL counted as '0') is not 1, 2 or 4. The optional columns below use the same
        ' code list to split the remaining money.
        SQL = SQL & " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) as 預算金額" & vbCrLf
        ' Kind 1 adds the amount with a non-listed source and the kind-4 amount. Kind 2 adds the
        ' listed-source kind-4 money split into inflow and outflow, plus a description. Kind 3 or
        ' more adds both groups, and Kind 0 or less adds neither.
        If Kind = 1 OrElse Kind >= 3 Then
            SQL = SQL & " ,(CASE WHEN ISNULL(bgtBgtSourceCode,'0') NOT IN ('0','3','4','7','10','80','90') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END) AS 預備金或追加減預算金額" & vbCrLf & " ,(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END) AS 流入流出金額" & vbCrLf
        End If
        If Kind = 2 OrElse Kind >= 3 Then
            ' The outflow is negated so both columns are positive. The description falls back to
            ' the bgtBudgetSet memo for the row's bgsNo when bgtMemo is empty.
            SQL = SQL & " ,(CASE WHEN bgtKind='4' AND bgtMoney>0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney ELSE 0 END) as 原預算之流入" & vbCrLf & " ,(CASE WHEN bgtKind='4' AND bgtMoney<0 AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN bgtMoney*-1 ELSE 0 END) as 原預算之流出" & vbCrLf & " ,(CASE WHEN bgtKind='4' AND ISNULL(bgtBgtSourceCode,'0') IN ('0','3','4','7','10','80','90') THEN (CASE WHEN NULLIF(bgtMemo,'') IS NULL THEN (SELECT TOP 1 BS.bgsMemo FROM bgtBudgetSet BS WHERE B.bgtYear=BS.bgsYear AND B.bgsNo=BS.bgsNo) ELSE bgtMemo END) END) as 流入流出說明"
        End If
        ' A value of -1 asks for the month of EDate. If EDate cannot be converted, the error is
        ' swallowed and EMonth stays -1, so no cumulative column is added.
        If EMonth = -1 Then
            Try
                EMonth = CDate(EDate).Month
            Catch
            End Try
            If EMonth > 12 Then EMonth = 0
        End If
        If EMonth > 0 Then
            '累計分配數
            SQL = SQL & "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN " & vbCrLf &
                "         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo "
            ' EMonth from 1 to 11 limits the sum to months up to EMonth; for example, 3 sums
            ' months 1 to 3. A value of 12 or more applies no filter and sums the whole year.
            If EMonth < 12 AndAlso EMonth > 0 Then
                SQL = SQL & " AND BM.bgtmMonth<=" & EMonth
            End If
            SQL = SQL & "         ),0) ELSE 0 END) as 累計分配數" & vbCrLf
        End If
        ' A value of -1 reuses the resolved EMonth when it is positive, otherwise the month of
        ' EDate. If that conversion fails, BMonth stays -1 and no column is added.
        If BMonth = -1 Then
            If EMonth > 0 Then
                BMonth = EMonth
            Else
                Try
                    BMonth = CDate(EDate).Month
                Catch
                End Try
                If BMonth > 12 Then BMonth = 0
            End If
        End If
        If BMonth > 0 Then
            '月份分配數
            SQL = SQL & "  ,(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN " & vbCrLf &
             "         ISNULL((SELECT SUM(bgtmMoney) FROM bgtMonth BM WHERE B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo"
            ' BMonth from 1 to 12 selects that single month. A value above 12 applies no month
            ' filter, so the column sums every month.
            If BMonth <= 12 AndAlso BMonth > 0 Then
                SQL = SQL & " AND BM.bgtmMonth=" & BMonth
            End If
            SQL = SQL & "        ),0) ELSE 0 END) as 月分配數" & vbCrLf
        End If
        ' bgtDepCode and bgtWorkUnitNo each fall back to the other when NULL, and then to '', so
        ' the grouping key below never holds NULL in either column.
        SQL = SQL & "  ,bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '') as bgtDepCode,ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '') as bgtWorkUnitNo " & vbCrLf &
        "  ,bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag,bgtDate,bgtMoney" & vbCrLf
        SQL = SQL & "FROM   bgtBudget B" & vbCrLf
        ' A positive year filters by bgtYear. With no year but a date, "WHERE 1=1" gives the date
        ' conditions below something to append AND to. With neither, every row is read. VB treats
        ' Nothing as "" in these tests, so a Nothing date counts as absent.
        If acmYear > 0 Then
            SQL = SQL & "WHERE B.bgtYear=" & acmYear & vbCrLf
        ElseIf EDate <> "" OrElse SDate <> "" Then
            SQL = SQL & "WHERE 1=1 "
        End If
        If EDate <> "" Then
            ' The date is embedded as a literal, with single quotes doubled.
            SQL = SQL & " AND B.bgtDate<='" & EDate.Replace("'", "''") & "'" & vbCrLf
        End If
        If SDate <> "" Then
            SQL = SQL & " AND B.bgtDate>='" & SDate.Replace("'", "''") & "'" & vbCrLf
        End If

        ' The optional sums mirror the inner column choices. Both blocks test the same Kind,
        ' EMonth and BMonth conditions, because the outer query can only name columns the inner
        ' query produced.
        sSQL = "SELECT bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo " &
                    ",bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag" &
                    vbCrLf & "                ,MAX(bgtDate) as bgtDate,SUM(bgtMoney) as bgtMoney,SUM(上層) as 上層" &
                    ",ISNULL(SUM(預算金額),0) as 預算金額"
        If Kind = 1 OrElse Kind >= 3 Then
            sSQL = sSQL & ",ISNULL(SUM(預備金或追加減預算金額),0) as 預備金或追加減預算金額,ISNULL(SUM(流入流出金額),0) as 流入流出金額" & vbCrLf
        End If
        If Kind = 2 OrElse Kind >= 3 Then
            sSQL = sSQL & ",ISNULL(SUM(原預算之流入),0) as 原預算之流入,ISNULL(SUM(原預算之流出),0) as 原預算之流出,ISNULL(MAX(流入流出說明),'') as 流入流出說明" & vbCrLf
        End If
        If EMonth > 0 Then
            sSQL = sSQL & ",ISNULL(SUM(累計分配數),0) as 累計分配數" & vbCrLf
        End If
        If BMonth > 0 Then
            sSQL = sSQL & ",ISNULL(SUM(月分配數),0) as 月分配數" & vbCrLf
        End If
        sSQL = sSQL & "FROM (" & vbCrLf & SQL
        sSQL = sSQL & ") EV" & vbCrLf & "GROUP BY bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtDepCode,bgtWorkUnitNo" &
        ",bgtTeaCode,bgtBgtSourceCode,bgtAccKind,bgtBizCode,bgtKind,bgtIndepFlag"

        ' With GroupDateFlag each date forms its own group, so MAX(bgtDate) equals that date.
        ' Without it, rows across dates are summed and the latest date is reported.
        If GroupDateFlag Then
            sSQL = sSQL & ",bgtDate"
        End If
        Return sSQL

    End Function

End Class
