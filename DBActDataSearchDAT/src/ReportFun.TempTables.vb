' Builds report result sets into SQL Server tables. CreatePayDetailTmpDT first looks in the
' Cache_PayDetail registry for an earlier table built with the same settings and reuses it.
' Otherwise it runs the detail query through SELECT INTO into a new table, and for names not
' starting with "#" it registers that table and drops stale ones. DelPayDetailTmpDT undoes one
' registration and drops its table. CreateBudgetTmpDT materializes the budget query the same way
' but never consults or updates the registry.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.FileFun
Imports ToolsFun.StringFun
Imports ToolsFun.DataFun
Imports ToolsFun.MIS_PF
Imports ToolsFun.WebDateFun

Imports ToolsFun.HttpServerFun
Imports ToolsFun.ErrFrm

Imports ToolsFun.ExcelFun
Imports ToolsFun.Publish

Partial Public Class ReportFun
    ''' <summary>
    ''' 在Cache_PayDetail中创建缓存表
    ''' </summary>
    ''' <param name="EDateStr">截止日期</param>
    ''' <param name="SDateStr">开始日期</param>
    ''' <param name="OtherFieldKind">其它类型字段</param>
    ''' <param name="acmYear">计划年份</param>
    ''' <param name="UserRes1Flag">收付责任人有效</param>
    ''' <param name="Kind1Res2_3_11Flag">收支预算分类有效</param>
    ''' <param name="Kind2Res3_11Flag">收支内容有效</param>
    ''' <param name="Kind3Res11Flag">操作内容有效</param>
    ''' <param name="Kind11Res12Flag">计量单位有效</param>
    ''' <param name="TmpTableName">缓存表名</param>
    ''' <param name="parReloadFlag">强制重新创建缓存表</param>
    ''' <returns>创建成功缓存表名,失败,返回空字符串</returns>
    Public Shared Function CreatePayDetailTmpDT(
  Optional ByVal EDateStr As String = Nothing, _
  Optional ByVal SDateStr As String = Nothing, _
  Optional ByVal OtherFieldKind As Integer = 0, _
  Optional ByVal acmYear As Integer = 0, _
  Optional ByVal UserRes1Flag As Boolean = True, _
  Optional ByVal Kind1Res2_3_11Flag As Boolean = True, _
  Optional ByVal Kind2Res3_11Flag As Boolean = True, _
  Optional ByVal Kind3Res11Flag As Boolean = True, _
  Optional ByVal Kind11Res12Flag As Boolean = True, _
  Optional ByVal TmpTableName As String = Nothing, _
  Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal parReloadFlag As Boolean = False, Optional ByVal PassMode As String = Nothing) As String
        Dim ReVal As String
        Dim EDate As String, SDate As String
        Dim PCP As IDataParameter
        ' Only the bounds that are actually present become parameters, so the SELECT INTO below
        ' receives exactly @SDate, @EDate and @acmYear where they were set.
        Dim PC As IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
        Dim sqlstr As String
        SDate = Nothing : EDate = Nothing
        If Not SDateStr Is Nothing Then SDate = StrToDate(SDateStr, 1)
        If SDate <> Nothing Then
            PCP = New SqlParameter("@SDate", SqlDbType.DateTime)
            PCP.Value = SDate
            PC.Add(PCP)
        End If
        If Not EDateStr Is Nothing Then EDate = StrToDate(EDateStr, 31)
        If EDate <> Nothing Then
            PCP = New SqlParameter("@EDate", SqlDbType.DateTime)
            PCP.Value = EDate
            PC.Add(PCP)
        End If
        ' An acmYear of -1 asks for the year to be derived from the end date. Zero and other
        ' non-positive years after this step are not passed as a parameter.
        If acmYear = -1 Then acmYear = GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            PCP = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            PCP.Value = acmYear
            PC.Add(PCP)
        End If
        ' Names beginning with "#" are session temp tables, so they are never looked up in or
        ' recorded in the registry.
        If Not parReloadFlag Then '检查缓存表
            If Not TmpTableName.StartsWith("#") Then '缓存表
                Try
                    Dim ReName As String
                    Dim PassPC As IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                    ' PassMode is the only filter sent as a parameter. The other filters are
                    ' inlined with quotes doubled, and they must match the literal forms that the
                    ' INSERT below stores.
                    If PassMode <> Nothing Then PassPC.Add(New SqlParameter("@PassMode", PassMode))
                    ' The newest unexpired entry whose name starts with TmpTableName and whose
                    ' settings all match is chosen. Null dates and a null PassMode are matched
                    ' with IS NULL, because "=" never matches NULL.
                    ReName = GetDbVal("SELECT TOP 1 tmpTableName FROM Cache_PayDetail WHERE " & _
                " tmpTableName Like '" & Replace(TmpTableName, "'", "''") & "%' And ISNULL(ReNewFlag,'0')='0' And " & _
                "SDate" & IIf(SDate = Nothing, " IS NULL", "='" & SDate & "'") & " AND EDate" & IIf(EDate = Nothing, " IS NULL", "='" & EDate & "'") & " AND OtherFieldKind=" & OtherFieldKind & _
                " AND acmYear=" & acmYear & " AND UserRes1Flag='" & IIf(UserRes1Flag, "1", "0") & "' AND Kind1Res2_3_11Flag='" & IIf(Kind1Res2_3_11Flag, "1", "0") & _
                "' AND Kind2Res3_11Flag='" & IIf(Kind2Res3_11Flag, "1", "0") & _
                "' AND Kind3Res11Flag='" & IIf(Kind3Res11Flag, "1", "0") & _
                "' AND Kind11Res12Flag='" & IIf(Kind11Res12Flag, "1", "0") & "' AND PassMode" & IIf(PassMode = Nothing, " IS NULL", "=@PassMode") & " ORDER BY CreateDTime DESC ", PassPC, Conn, Nothing, -1)
                    ' An empty result means nothing matched, so control falls through to building
                    ' a fresh table.
                    If ReName <> "" Then
                        Try
                            ' Touching UseDTime keeps the reused table out of the stale-entry
                            ' cleanup for the next hour. A failure here is ignored, because the
                            ' table is still returned.
                            GetDbVal("UPDATE Cache_PayDetail SET UseDTime=getdate() WHERE tmpTableName='" & Replace(ReName, "'", "''") & "'", Nothing, Conn, Nothing, -1)
                        Catch ex As Exception
                        End Try
                        Return ReName
                    End If
                Catch ex As SqlException
                    ' SQL Server error 208 means the registry table does not exist yet. It is
                    ' created here and the method then goes on to build a new table, which gets
                    ' registered below.
                    If ex.Number = 208 Then '无效对象名
                        Dim strSql As String = " CREATE TABLE [Cache_PayDetail] (" & vbCrLf & _
                        "           [tmpTableName] [varchar] (50) NOT NULL " & vbCrLf & _
                        "           , [EDate] [varchar] (50) " & vbCrLf & _
                        "           , [SDate] [varchar] (50) " & vbCrLf & _
                        "           , [OtherFieldKind] [varchar] (1) " & vbCrLf & _
                        "           , [acmYear] [smallint] " & vbCrLf & _
                        "           , [UserRes1Flag] [varchar] (1) " & vbCrLf & _
                        "           , [Kind1Res2_3_11Flag] [varchar] (1) " & vbCrLf & _
                        "           , [Kind2Res3_11Flag] [varchar] (1) " & vbCrLf & _
                        "           , [Kind3Res11Flag] [varchar] (1) " & vbCrLf & _
                        "           , [Kind11Res12Flag] [varchar] (1) " & vbCrLf & _
                        "           , [PassMode] [varchar] (50) NULL " & vbCrLf & _
                        "           , [UseDTime] [datetime] NULL " & vbCrLf & _
                        "           , [CreateDTime] [datetime] NULL  " & vbCrLf & _
                        "           , [ReNewFlag] [varchar] (1)  NULL  " & vbCrLf & _
                   "   PRIMARY KEY([tmpTableName])" & vbCrLf & _
           ") ; " & vbCrLf & _
      "ALTER TABLE [dbo].[Cache_PayDetail] ADD  " & vbCrLf & _
      "       CONSTRAINT [DF_Cache_PayDetail_CreateDTime] DEFAULT (getdate()) FOR [CreateDTime] "
                        Try
                            GetDbVal(strSql, Nothing, Conn, Nothing, -1)
                        Catch ex1 As Exception
                        End Try
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        ' The SQL text refers to @SDate, @EDate and @acmYear, which PC supplies when the query
        ' runs.
        sqlstr = GetPayDetailSQL(EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The suffix adds 22 characters: an underscore, 7 fraction-of-second digits, then seconds,
        ' minutes, hour, day, month and a 4-digit year. Putting the fast-changing digits first
        ' keeps names unique between calls.
        ReVal = TmpTableName & Format(Date.Now, "_fffffffssmmHHddMMyyyy")
        ' SQL Server limits local temp table names to 116 characters. For example, a 100-character
        ' "#" name gives 122 characters, and cutting to 116 drops the tail of the date, while the
        ' leading time digits that keep the name unique stay.
        If TmpTableName.StartsWith("#") AndAlso ReVal.Length > 116 Then ReVal = Left(ReVal, 116)
        ' SELECT INTO creates the target table from the columns of the wrapped query. That query
        ' must therefore produce uniquely named columns, and the target must not already exist.
        sqlstr = "SELECT * INTO " & QuoteTableName(ReVal) & " FROM (" & sqlstr & ") EV "
        Try
            GetDbVal(sqlstr, PC, Conn, Nothing, -1)
            If Not TmpTableName.StartsWith("#") Then '缓存表
                Try
                    Dim PassPC As IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection
                    If PassMode <> Nothing Then PassPC.Add(New SqlParameter("@PassMode", PassMode))
                    ' CreateDTime is filled by the column default and UseDTime stays NULL, so
                    ' until the table is reused the stale check treats it as unused. A failed
                    ' registration is ignored, and the new table is returned anyway.
                    sqlstr = "INSERT Cache_PayDetail (tmpTableName,EDate, SDate, OtherFieldKind, acmYear, " & _
                   "UserRes1Flag, Kind1Res2_3_11Flag,Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode)  " & _
                    "VALUES ('" & Replace(ReVal, "'", "''") & "'," & _
                    IIf(EDate = Nothing, "NULL", "'" & EDate & "'") & "," & _
                    IIf(SDate = Nothing, "NULL", "'" & SDate & "'") & "," & _
                    OtherFieldKind & "," & _
                    acmYear & ",'" & _
                    IIf(UserRes1Flag, "1", "0") & "','" & _
                    IIf(Kind1Res2_3_11Flag, "1", "0") & "','" & _
                    IIf(Kind2Res3_11Flag, "1", "0") & "','" & _
                    IIf(Kind3Res11Flag, "1", "0") & "','" & _
                    IIf(Kind11Res12Flag, "1", "0") & "'," & _
                    IIf(PassMode = Nothing, "NULL", "@PassMode") & ")"
                    GetDbVal(sqlstr, PassPC, Conn, Nothing, -1)
                Catch ex As Exception
                End Try
                ' An entry counts as stale when no use was recorded after creation, or when its
                ' last use is at least an hour old; the table just made is kept.
                sqlstr = " Select tmpTableName From Cache_PayDetail Where (IsNull(UseDTime, CreateDTime)=CreateDTime" & _
                      " Or IsNull(UseDTime, CreateDTime) <= DATEADD(hh, - 1, GETDATE()) ) And tmpTableName<>'" & Replace(ReVal, "'", "''") & "'"
                ' Each stale table is dropped together with its registry row in one batch. Every
                ' row has its own Try, so a drop that fails, for example because the table is
                ' already gone, does not stop cleanup of the rest.
                With GetDbTable(sqlstr, Nothing, Conn, Nothing, -1)
                    For I As Integer = 0 To .Rows.Count - 1
                        Try
                            sqlstr = " Drop Table " & QuoteTableName(CStr(.Rows(I).Item("tmpTableName"))) & "; " & _
                                          "Delete From Cache_PayDetail Where tmpTableName ='" & Replace(CStr(.Rows(I).Item("tmpTableName")), "'", "''") & "'"
                            GetDbExec(sqlstr, Nothing, Conn, Nothing, -1)
                        Catch ex As Exception
                        End Try
                    Next
                End With
            End If
            Return ReVal
        Catch ex As Exception
            ' Any failure in this block, including in the stale-entry lookup, returns Nothing
            ' instead of a table name.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 删除缓存表
    ''' </summary>
    ''' <param name="PayDetail_TmpTableName">缓存表名</param>
    Public Shared Function DelPayDetailTmpDT(ByRef PayDetail_TmpTableName As String, Optional ByRef Conn As SqlConnection = Nothing)
        Try
            If Not PayDetail_TmpTableName = "" Then
                If Not PayDetail_TmpTableName.StartsWith("#") Then '缓存表
                    Try
                        GetDbVal("DELETE Cache_PayDetail WHERE tmpTableName='" & Replace(PayDetail_TmpTableName, "'", "''") & "'", Nothing, Conn, Nothing, -1)
                    Catch ex As Exception
                    End Try
                End If
                ' QuoteTableName lets names containing brackets or other special characters be
                ' dropped as a single identifier.
                GetDbVal("DROP TABLE " & QuoteTableName(PayDetail_TmpTableName), Nothing, Conn, Nothing, -1)
                ' The caller's variable is cleared only after a successful drop. On False it still
                ' holds the name, so the caller can retry.
                PayDetail_TmpTableName = Nothing
            End If
            ' An empty or Nothing name counts as success and nothing is touched.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function  '清除缓存

    ''' <summary>
    ''' 创建预算比对缓存表
    ''' </summary>
    ''' <param name="EDateStr">截止日期</param>
    ''' <param name="SDateStr">开始日期</param>
    ''' <param name="BMonth">起始月份</param>
    ''' <param name="EMonth">截止月份</param>
    ''' <param name="Kind">预算内外:0-预算外,1-预算内; 实发差:-1-只有差额,0 只有实发金额,1-只有发放金额,2-全部</param>
    ''' <param name="acmYear">计划年份</param>
    ''' <param name="GroupDateFlag">分组显示</param>
    ''' <param name="TmpTableName">缓存表名</param>
    ''' <returns>成功-返回缓存表名,失败-返回空字符串</returns>
    Public Shared Function CreateBudgetTmpDT(ByVal acmYear As Integer, Optional ByVal EDateStr As String = "", Optional ByVal SDateStr As String = "",
                                          Optional ByVal EMonth As Integer = 0, Optional ByVal BMonth As Integer = 0, Optional ByVal Kind As Integer = 1,
    Optional ByVal GroupDateFlag As Boolean = False, _
  Optional ByVal TmpTableName As String = Nothing, _
  Optional ByRef Conn As SqlConnection = Nothing) As String
        Dim EDate As String, SDate As String, sqlstr As String
        Dim ReVal As String
        SDate = Nothing : EDate = Nothing
        If Not SDateStr Is Nothing Then SDate = StrToDate(SDateStr, 1)
        If Not EDateStr Is Nothing Then EDate = StrToDate(EDateStr, 31)
        If acmYear = -1 Then acmYear = GetWorkCYear(EDate, 0)
        sqlstr = GetBudgetTmpSQL(acmYear, EDate, SDate, EMonth, BMonth, Kind, GroupDateFlag)
        ' The suffix uses the same length as in CreatePayDetailTmpDT but puts the day before the
        ' hour. Names from the two methods are never compared with each other, so the order only
        ' matters for uniqueness.
        ReVal = TmpTableName & Format(Date.Now, "_fffffffssmmddHHMMyyyy")
        If TmpTableName.StartsWith("#") AndAlso ReVal.Length > 116 Then ReVal = Left(ReVal, 116)
        sqlstr = "SELECT * INTO " & QuoteTableName(ReVal) & " FROM (" & sqlstr & ") EV "
        Try
            ' No parameter collection is passed, so GetBudgetTmpSQL must put the year, dates and
            ' months into the SQL text itself.
            GetDbVal(sqlstr, Nothing, Conn, Nothing, -1)
            Return ReVal
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any "]" inside it. For example, a]b becomes
    ''' [a]]b], so the whole string is read as one identifier.
    ''' </summary>
    Private Shared Function QuoteTableName(ByVal Name As String) As String
        Return "[" & Replace(Name, "]", "]]") & "]"
    End Function




End Class
