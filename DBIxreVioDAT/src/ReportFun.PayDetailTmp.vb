' Builds a SQL Server table that holds the pay detail query for one combination of date range,
' year and flag options, and returns the table's name, or Nothing if it cannot be built. For
' permanent (non-#) names, the combination is first looked up in the Cache_PayDetail registry, and
' a matching earlier table is reused. The registry table is created on demand when it is missing.
' Otherwise the text from GetPayDetailSQL is materialised with SELECT INTO under a timestamped
' name, registered, and stale registered tables are dropped. QuoteTableName bracket-quotes the
' variable table names put into the dynamic SQL.
Imports System.Data.SqlClient
Imports SqlDbHelper
Imports ToolsFun.DbClass
Imports ToolsFun.WebDateFun
Imports DB.BasicData.DAT

Partial Public Class ReportFun


    '保存代发工资费的临时查询表
    ''' <summary> 
    ''' 保存代发工资费的临时查询表。SDateStr和EDateStr组成一个查询条件组合，如果生成失败则返回Nothing。
    ''' </summary>
    ''' <param name="EDateStr">计算终止期</param>
    ''' <param name="SDateStr">起始期，可选参数，可以没有</param>
    ''' <param name="OtherFieldKind">1.分部门</param>
    ''' <param name="acmYear">缺省值，0，所属年份。-1,按计算终止期取工作年份</param>
    ''' <param name="UserRes1Flag">使用客户自定义数据项1或2或3</param>
    ''' <param name="Kind1Res2_3_11Flag">员工类别1结果数的2,3,11</param> 
    ''' <param name="Kind2Res3_11Flag">员工类别2结果数的3,11</param> 
    ''' <param name="Kind3Res11Flag">员工类别3结果数的11</param> 
    ''' <param name="Kind11Res12Flag">员工类别11结果数的12</param> 
    ''' <param name="PassMode">最终返回数据的方式：null或"WebPageParaValue"或排序字段</param>  
    ''' <param name="TmpTableName">自定义临时表名,本程序在TmpTableName末尾补充一个 _fffffff 开头的时间串。</param>  
    ''' <param name="parReloadFlag">自定义是否强制重新装入。</param>  
    Public Shared Function CreatePayDetailTmpDT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal OtherFieldKind As Integer = 0, Optional ByVal acmYear As Integer = 0, Optional ByVal UserRes1Flag As Boolean = True, Optional ByVal Kind1Res2_3_11Flag As Boolean = True, Optional ByVal Kind2Res3_11Flag As Boolean = True, Optional ByVal Kind3Res11Flag As Boolean = True, Optional ByVal Kind11Res12Flag As Boolean = True, Optional ByVal TmpTableName As String = Nothing, Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal parReloadFlag As Boolean = False, Optional ByVal PassMode As String = Nothing) As String

        ' Param serves only the final SELECT INTO; the cache lookup, registration and cleanup each
        ' build their own parameter collections.
        Dim Param As IDataParameterCollection = New ParameterCollection()
        Dim pa As IDataParameter
        Dim EDate As String = Nothing
        Dim SDate As String = Nothing

        If SDateStr IsNot Nothing Then SDate = StrToDate(SDateStr, 1)
        ' VB compares a Nothing string as equal to "", so an empty converted date counts as absent
        ' and no @SDate parameter is added.
        If SDate <> Nothing Then
            pa = New SqlParameter("@SDate", SqlDbType.DateTime)
            pa.Value = SDate
            Param.Add(pa)
        End If

        If EDateStr IsNot Nothing Then EDate = StrToDate(EDateStr, 31)

        If EDate <> Nothing Then
            pa = New SqlParameter("@EDate", SqlDbType.DateTime)
            pa.Value = EDate
            Param.Add(pa)
        End If

        ' -1 is replaced by the working year of the end date. A result of 0 or less, including the
        ' default 0, adds no @acmYear parameter, while the raw number still goes into the cache
        ' key below.
        If acmYear = -1 Then acmYear = GetWorkCYear(EDate, 0)
        If acmYear > 0 Then
            pa = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            pa.Value = acmYear
            Param.Add(pa)
        End If

        If parReloadFlag = False Then
            ' Names starting with # are SQL Server local temporary tables; they skip this lookup
            ' and also the registration and cleanup after the table is built.
            If TmpTableName.StartsWith("#") = False Then
                Try
                    Dim cacheParam As IDataParameterCollection = New ParameterCollection()
                    pa = New SqlParameter("@TmpTableName", SqlDbType.VarChar)
                    pa.Value = TmpTableName
                    cacheParam.Add(pa)
                    ' Dates go in as VarChar because Cache_PayDetail stores SDate and EDate as
                    ' varchar(50), so the lookup compares the same converted strings that the
                    ' INSERT below stores.
                    If SDate <> Nothing Then
                        pa = New SqlParameter("@SDateStr", SqlDbType.VarChar)
                        pa.Value = SDate
                        cacheParam.Add(pa)
                    End If
                    If EDate <> Nothing Then
                        pa = New SqlParameter("@EDateStr", SqlDbType.VarChar)
                        pa.Value = EDate
                        cacheParam.Add(pa)
                    End If
                    If PassMode <> Nothing Then
                        pa = New SqlParameter("@PassMode", SqlDbType.VarChar)
                        pa.Value = PassMode
                        cacheParam.Add(pa)
                    End If
                    ' The WHERE clause is the cache key: the name prefix (LIKE ignores the
                    ' timestamp suffix), ReNewFlag unset (NULL counts as '0'), equal dates and
                    ' PassMode (absent values matched with IS NULL, since = NULL never matches),
                    ' and equal OtherFieldKind, acmYear and five flags as '1'/'0'. The newest
                    ' match wins. These columns and encodings must stay identical to the INSERT
                    ' below, or cached tables are never found.
                    Dim sql As String = "SELECT TOP 1 tmpTableName FROM Cache_PayDetail WHERE  " & _
                                "tmpTableName Like @TmpTableName + '%' And ISNULL(ReNewFlag,'0')='0' And SDate" & IIf(SDate = Nothing, " IS NULL", "=@SDateStr") & " AND EDate" & IIf(EDate = Nothing, " IS NULL", "=@EDateStr") & " AND " & _
                                "OtherFieldKind=" & OtherFieldKind & " AND acmYear=" & acmYear & " AND " & _
                                "UserRes1Flag='" & IIf(UserRes1Flag, "1", "0") & "' AND " & _
                                "Kind1Res2_3_11Flag='" & IIf(Kind1Res2_3_11Flag, "1", "0") & "' AND " & _
                                "Kind2Res3_11Flag='" & IIf(Kind2Res3_11Flag, "1", "0") & "' AND " & _
                                "Kind3Res11Flag='" & IIf(Kind3Res11Flag, "1", "0") & "' AND " & _
                                "Kind11Res12Flag='" & IIf(Kind11Res12Flag, "1", "0") & "' AND " & _
                                "PassMode" & IIf(PassMode = Nothing, " IS NULL", "=@PassMode") & " " & _
                                "ORDER BY CreateDTime DESC "
                    Dim oTmpTableName As String = CStr(GetDbVal(sql, cacheParam, Conn))
                    ' A non-empty name is a cache hit, and that table is returned instead of
                    ' building a new one.
                    If oTmpTableName <> "" Then
                        Try
                            Dim updParam As IDataParameterCollection = New ParameterCollection()
                            pa = New SqlParameter("@tmpTableName", SqlDbType.VarChar)
                            pa.Value = oTmpTableName
                            updParam.Add(pa)
                            ' Setting UseDTime keeps the table out of the cleanup query for one
                            ' hour after this use.
                            sql = "UPDATE Cache_PayDetail SET UseDTime=getdate() WHERE tmpTableName=@tmpTableName"
                            ' A failed timestamp update is ignored; the cached table is still
                            ' returned.
                            GetDbVal(sql, updParam, Conn)
                        Catch ex As Exception
                        End Try
                        Return oTmpTableName
                    End If
                Catch ex As SqlException
                    ' SQL Server error 208 is an invalid object name, taken here to mean
                    ' Cache_PayDetail does not exist yet. The code creates it and goes on to build
                    ' a new table without retrying the lookup; other errors are swallowed and also
                    ' lead to a new build.
                    If ex.Number = 208 Then
                        Dim temSQL As String
                        ' tmpTableName is the primary key, and the default on CreateDTime lets the
                        ' INSERT below omit it; UseDTime and ReNewFlag start as NULL.
                        temSQL = " CREATE TABLE [Cache_PayDetail] (" & vbCrLf & _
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
                            ' A failed creation is ignored, and building continues.
                            GetDbVal(temSQL, Nothing, Conn)
                        Catch ex2 As Exception
                            '可能另外的用户正在创建临时报表，或有些人正在更高版本对表升级，所以什么都不做。
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End If
        End If

        Dim temTmpTableName As String
        Dim SQL_Identify = GetPayDetailSQL(EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, _
            Kind1Res2_3_11Flag, Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode, 5, Nothing)
        ' The suffix is "_" plus seven digits of fractional seconds, then seconds, minutes, hours,
        ' day and month (two digits each) and a four-digit year: 22 characters. So "#Pay" becomes
        ' a 26-character name. Successive calls normally get different names, which SELECT INTO
        ' needs because it fails when the table already exists.
        temTmpTableName = TmpTableName & Format(Date.Now, "_fffffffssmmHHddMMyyyy")
        ' SQL Server caps local temporary table names at 116 characters. Cutting from the end
        ' removes the year first, then more of the timestamp; non-# names are not shortened.
        If TmpTableName.StartsWith("#") AndAlso temTmpTableName.Length > 116 Then temTmpTableName = Left(temTmpTableName, 116)

        ' The generated query is wrapped as derived table EV, so its column list becomes the
        ' schema of the new table.
        SQL_Identify = "SELECT * INTO " & QuoteTableName(temTmpTableName) & " FROM (" & SQL_Identify & ") EV "

        Try

            ' Any failure from here on, outside the inner Try blocks, reaches the outer Catch and
            ' makes the function return Nothing.
            GetDbVal(SQL_Identify, Param, Conn)    '生成最终的临时查询表

            If TmpTableName.StartsWith("#") = False Then
                Try
                    Dim insParam As IDataParameterCollection = New ParameterCollection()
                    pa = New SqlParameter("@tmpTableName", SqlDbType.VarChar)
                    pa.Value = temTmpTableName
                    insParam.Add(pa)
                    If EDate <> Nothing Then
                        pa = New SqlParameter("@EDateStr", SqlDbType.VarChar)
                        pa.Value = EDate
                        insParam.Add(pa)
                    End If
                    If SDate <> Nothing Then
                        pa = New SqlParameter("@SDateStr", SqlDbType.VarChar)
                        pa.Value = SDate
                        insParam.Add(pa)
                    End If
                    If PassMode <> Nothing Then
                        pa = New SqlParameter("@PassMode", SqlDbType.VarChar)
                        pa.Value = PassMode
                        insParam.Add(pa)
                    End If
                    ' CreateDTime comes from the column default and UseDTime stays NULL. If
                    ' registration fails, the table is still returned but will neither be found by
                    ' the lookup nor dropped by cleanup.
                    SQL_Identify = "INSERT Cache_PayDetail " & _
                    "(tmpTableName,EDate, SDate, OtherFieldKind, acmYear, UserRes1Flag, Kind1Res2_3_11Flag," & _
                                "Kind2Res3_11Flag, Kind3Res11Flag, Kind11Res12Flag, PassMode) " & _
                    " VALUES (@tmpTableName," & _
                    IIf(EDate = Nothing, "NULL", "@EDateStr") & "," & _
                    IIf(SDate = Nothing, "NULL", "@SDateStr") & "," & _
                    OtherFieldKind & "," & acmYear & ",'" & _
                    IIf(UserRes1Flag, "1", "0") & "','" & IIf(Kind1Res2_3_11Flag, "1", "0") & _
                    "','" & IIf(Kind2Res3_11Flag, "1", "0") & _
                    "','" & IIf(Kind3Res11Flag, "1", "0") & _
                    "','" & IIf(Kind11Res12Flag, "1", "0") & "'," & _
                    IIf(PassMode = Nothing, "NULL", "@PassMode") & ")"
                    GetDbVal(SQL_Identify, insParam, Conn)
                Catch ex3 As Exception
                End Try

                ' Stale entries are registered tables never reused since creation (UseDTime NULL)
                ' or last used at least an hour ago; the table just built is excluded by name.
                ' Example: created at 10:00 and reused at 10:20, it is kept until 11:20; created
                ' at 10:00 and never reused, it is dropped by the next creation.
                SQL_Identify = " Select tmpTableName From Cache_PayDetail Where (" & _
                 "IsNull(UseDTime, CreateDTime)=CreateDTime Or " & _
                 "IsNull(UseDTime, CreateDTime) <= DATEADD(hh, - 1, GETDATE()) ) And tmpTableName<>@tmpTableName "
                Dim keepParam As IDataParameterCollection = New ParameterCollection()
                pa = New SqlParameter("@tmpTableName", SqlDbType.VarChar)
                pa.Value = temTmpTableName
                keepParam.Add(pa)

                ' Each table other than the one just made is dropped and unregistered in its own
                ' Try, so one failure does not stop the rest of the loop.
                Dim TmpTab As DataTable = GetDbTable(SQL_Identify, keepParam, Conn)
                ' Each stale table is dropped and unregistered in its own Try, so one failure does
                ' not stop the loop.
                For i As Integer = 0 To TmpTab.Rows.Count - 1
                    Try
                        Dim delParam As IDataParameterCollection = New ParameterCollection()
                        pa = New SqlParameter("@tmpTableName", SqlDbType.VarChar)
                        pa.Value = TmpTab.Rows(i)("tmpTableName")
                        delParam.Add(pa)
                        ' The name comes from the registry and is bracket-quoted; the DELETE
                        ' removes its registry row in the same batch.
                        SQL_Identify = " Drop Table " & QuoteTableName(CStr(TmpTab.Rows(i)("tmpTableName"))) & "; " & _
                        "Delete From Cache_PayDetail Where tmpTableName =@tmpTableName"
                        GetDbExec(SQL_Identify, delParam, Conn)
                    Catch ex As Exception
                    End Try
                Next

            End If

            ' The caller receives the full timestamped name, not the TmpTableName prefix it passed
            ' in.
            Return temTmpTableName

        Catch ex As Exception
            ' Nothing tells the caller that the table could not be built.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps the name in brackets and doubles any "]" inside it, so the name cannot end the quoted
    ''' identifier early; for example "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteTableName(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

End Class
