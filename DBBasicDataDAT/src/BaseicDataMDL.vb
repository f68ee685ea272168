Imports ToolsFun
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

''' <summary>
''' Copies year-versioned code tables from a source year into a target year that has no rows yet,
''' and adds a missing DepCode column to basPhrase. Each import function first selects the target
''' year's rows. If any exist, it returns a message and copies nothing. Otherwise it builds a column
''' list from that result's schema and runs one INSERT ... SELECT that rewrites the version column
''' to the target year and skips stopped codes. Callers receive "OK" or the exception text, and the
''' connection is closed in Finally on every path inside Try.
''' </summary>
Public Class BaseicDataMDL

    ''' <summary>
    ''' 轉入目前年度之會計代號，
    ''' 給空資料之年度 使用，作為建置資料用
    ''' </summary>
    ''' <remarks>現所有表頭檔案都改為英文縮寫， actAccCode </remarks>
    Public Shared Function ImportAccCodeData(ByVal parSourYear As Integer, _
                                              ByVal parTarYear As Integer, _
                                       Optional ByVal parTableName As String = "actAccCode") As String
        Dim objCmd As New SqlClient.SqlCommand
        Dim Conn As SqlConnection
        ' The connection is opened before Try, so a failure to open reaches the caller as an
        ' exception rather than as a returned message.
        Conn = MsDbFun.NewConn()
        Conn.Open()
        Dim DT As DataTable
        Try
            Dim SqlTxt As String
            ' This query does two jobs: any returned row blocks the import, and DT's columns (read
            ' even when no rows come back) supply the field list for the copy.
            SqlTxt = " Select * From " & parTableName & _
            "  Where accCodeVer=" & parTarYear
            With objCmd
                .Connection = Conn
                .CommandText = SqlTxt
                .CommandType = CommandType.Text
                DT = MsDbFun.GetDbTable(objCmd)
                If DT.Rows.Count > 0 Then
                    ' Returning here still runs Finally, so the command is disposed and the
                    ' connection closed.
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If
                ' CrtANo adds a line break to the field list, which only affects how the SQL text
                ' is laid out. For columns A to F it yields "A, B", then ", C, D, E", then ", F",
                ' because the break is written before the separating comma.
                Dim CrtANo As Int32 = 1
                Dim FldStr As String = ""
                Dim ColCnt As Integer = DT.Columns.Count - 1
                For FillIdx As Integer = 0 To ColCnt
                    If CrtANo = 3 Then
                        FldStr &= ControlChars.NewLine
                        CrtANo = 0
                    End If
                    CrtANo += 1
                    If FldStr <> "" Then
                        FldStr &= ", "
                    End If
                    FldStr &= DT.Columns(FillIdx).ColumnName
                Next
                ' The INSERT column list and the SELECT list come from the same FldStr, so each
                ' selected value lands in the column at the same position.
                .CommandText = "Insert Into " & parTableName & " ( " & ControlChars.NewLine & _
                                "                             " & FldStr & ControlChars.NewLine & _
                                "                       )"
                With objCmd
                    ' Replace turns the version column in the select list into a literal, so every
                    ' copied row gets the target year. For example, source 112 and target 113
                    ' select "113 As accCodeVer" from rows where accCodeVer=112. A null stop flag
                    ' counts as '0', so rows with null or '0' are copied and any other value is
                    ' skipped.
                    .CommandText &= " Select   " & ControlChars.NewLine & _
                                   "           " & Replace(FldStr, "accCodeVer", parTarYear & " As accCodeVer") & ControlChars.NewLine & _
                                   "       From " & parTableName & ControlChars.NewLine & _
                                   "       Where accCodeVer=" & parSourYear & _
                                   " And IsNull(accStopFlag,'0')= '0'   "
                    .ExecuteNonQuery()
                End With
                ' The result is a string rather than a Boolean, so callers must compare it with
                ' "OK"; any other value is the exception message from the catch below.
                ImportAccCodeData = "OK"
            End With
        Catch ex As Exception
            ImportAccCodeData = ex.Message
        Finally
            objCmd.Dispose()
            ' This runs after success, after the early return and after a caught exception alike.
            MsDbFun.CloseConn(Conn)
        End Try
        Return ImportAccCodeData
    End Function

    ''' <summary>
    ''' 轉入目前年度之計畫代號，
    ''' 給空資料之年度 使用，作為建置資料用
    ''' </summary>
    ''' <remarks>現所有表頭檔案都改為英文縮寫， actAccCode </remarks>
    Public Shared Function ImportPlanCodeData(ByVal parSourYear As Integer, _
                                              ByVal parTarYear As Integer, _
                                       Optional ByVal parTableName As String = "codPlanCode") As String
        Dim objCmd As New SqlClient.SqlCommand
        Dim Conn As SqlConnection
        Conn = MsDbFun.NewConn()
        Conn.Open()
        Dim DT As DataTable
        Try
            Dim SqlTxt As String
            ' This works like ImportAccCodeData, but the version column is codCodeVer and the
            ' field list is built on one line without breaks.
            SqlTxt = " Select * From " & parTableName & " Where codCodeVer=" & parTarYear
            With objCmd
                .Connection = Conn
                .CommandText = SqlTxt
                .CommandType = CommandType.Text
                DT = MsDbFun.GetDbTable(objCmd)
                If DT.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If
                Dim FldStr As String = ""
                Dim ColCnt As Integer = DT.Columns.Count - 1
                For FillIdx As Integer = 0 To ColCnt
                    If FldStr <> "" Then
                        FldStr &= ", "
                    End If
                    FldStr &= DT.Columns(FillIdx).ColumnName
                Next
                .CommandText = "Insert Into " & parTableName & " ( " & ControlChars.NewLine & _
                               "                       " & FldStr & ControlChars.NewLine & _
                               "                       )"
                With objCmd
                    .CommandText &= " Select" & ControlChars.NewLine & _
                                   "                       " & Replace(FldStr, "codCodeVer", parTarYear & " As codCodeVer") & ControlChars.NewLine & _
                                   "       From " & parTableName & ControlChars.NewLine & _
                                   "       Where codCodeVer=" & parSourYear & _
                                   " And IsNull(plnStopFlag,'0')= '0'   "
                    .ExecuteNonQuery()
                End With
                ImportPlanCodeData = "OK"
            End With
        Catch ex As Exception
            ImportPlanCodeData = ex.Message
        Finally
            objCmd.Dispose()
            MsDbFun.CloseConn(Conn)
        End Try
        Return ImportPlanCodeData
    End Function

    ''' <summary>
    ''' 轉入目前年度之科目別，
    ''' 給空資料之年度 使用，作為建置資料用
    ''' </summary>
    Public Shared Function ImportOutlayCodeData(ByVal parSourYear As Integer, _
                                              ByVal parTarYear As Integer) As String
        Dim objCmd As New SqlClient.SqlCommand
        Dim Conn As SqlConnection
        Conn = MsDbFun.NewConn()
        Conn.Open()
        Dim DT As DataTable
        Try
            Dim SqlTxt As String
            ' The table is fixed to codOutlayCode here, with codCodeVer as the version column.
            SqlTxt = " Select * From codOutlayCode " & _
            " Where codCodeVer=" & parTarYear
            With objCmd
                .Connection = Conn
                .CommandText = SqlTxt
                .CommandType = CommandType.Text
                DT = MsDbFun.GetDbTable(objCmd)
                If DT.Rows.Count > 0 Then
                    Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                End If
                Dim FldStr As String = ""
                Dim ColCnt As Integer = DT.Columns.Count - 1
                For FillIdx As Integer = 0 To ColCnt
                    If FldStr <> "" Then
                        FldStr &= ", "
                    End If
                    FldStr &= DT.Columns(FillIdx).ColumnName
                Next
                .CommandText = "Insert Into codOutlayCode ( " & ControlChars.NewLine & _
                               "                       " & FldStr & ControlChars.NewLine & _
                               "                       )"
                With objCmd
                    .CommandText &= " Select" & ControlChars.NewLine & _
                                   "                       " & Replace(FldStr, "codCodeVer", parTarYear & " As codCodeVer") & ControlChars.NewLine & _
                                   "       From codOutlayCode " & ControlChars.NewLine & _
                                   "       Where codCodeVer=" & parSourYear & _
                                   " And IsNull(oulStopFlag,'0')= '0'   "
                    .ExecuteNonQuery()
                End With
                ImportOutlayCodeData = "OK"
            End With
        Catch ex As Exception
            ImportOutlayCodeData = ex.Message
        Finally
            objCmd.Dispose()
            MsDbFun.CloseConn(Conn)
        End Try
        Return ImportOutlayCodeData
    End Function

    ''' <summary>
    ''' 檢查 業務員表 資料表 是否有 部門欄位，沒有就自動加入
    ''' </summary>
    ''' <remarks> 避免系統更新後欄位不一致情況 </remarks>
    Public Shared Sub ChkPhraseCol()
        ' The probe only tests whether DepCode exists. An empty table still runs without error, so
        ' no column is added in that case.
        Dim SqlTxt As String = " Select Top 1 DepCode From basPhrase "
        Dim StrAns As String = ""
        Try
            StrAns = GetDbVal(SqlTxt)
        Catch ex As Data.SqlClient.SqlException
            ' Any SqlException from the probe, such as an unknown column, leads to adding DepCode
            ' as varchar(6). Other exceptions are swallowed, and the Sub returns without reporting
            ' anything.
            SqlTxt = "alter table basPhrase add DepCode varchar(6);"
            GetDbExec(SqlTxt)
        Catch ex As Exception

        End Try
    End Sub

End Class
