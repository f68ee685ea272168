' Builds the T-SQL that reads voucher rows from actPayVisa and actPayVisa1, groups them into
' export batches keyed by acvWTranBNo, and writes them as detail lines into
' GBA2_tagtmbudgetdetail. A few functions also run those queries. Every builder reads both tables
' through a UNION ALL and pads the branch that lacks a column with NULL, '' or 0, so the two
' column lists line up. The builders return text only and use @-parameters such as @parAcmYear,
' @parAcvTranBNo, @acmYear and @Processdate, so whoever runs the text must bind exactly those
' names, as GetWTranBNoDT, CheckWGBABatchNumExist and GetActDataForGBADT do. A batch key is read
' as a seven-character date part followed by a two-character number. GetNewAcvWTranBatchNum gets
' the largest number in use for a date through GetMaxWGBABatchNumByDate and returns the next one.
Imports System.Data.SqlClient
Imports ToolsFun
Imports System.Text

''' <summary>
''' The class declares no fields, so no state is kept between calls. Every Public member is Shared
''' and can be called without an instance. The Private functions are instance members, so they can
''' only be reached from inside an instance of the class.
''' </summary>
Public Class GBAFun


#Region " 相關傳票取得GBA轉出傳票日期編號 "

    ''' <summary>
    ''' 取得GBA轉出傳票日期編號(個案)
    ''' </summary>
    ''' <param name="parBNo"></param>
    ''' <param name="parENo"></param>
    ''' <param name="parAcvWTranBNo"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetWTranBNoSql( _
        Optional ByVal parBNo As String = Nothing _
        , Optional ByVal parENo As String = Nothing _
        , Optional ByVal parAcvWTranBNo As String = Nothing _
        , Optional ByVal parAcmYear As Integer = Nothing _
        , Optional ByVal parWhereTxt As String = Nothing _
        , Optional ByVal parOrderTxt As String = Nothing _
    ) As String

        ' An Optional Integer defaulting to Nothing arrives as 0, so 0 means "not given" and the
        ' current working year from GetWorkCYear is used instead. The year is then written into
        ' the SQL as a literal, not bound as a parameter.
        If parAcmYear = 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear() '取今年

        Dim sb As New System.Text.StringBuilder
        With sb
            .Append("Select  " & vbCrLf)
            .Append("    acvWTranBNo " & vbCrLf)
            ' The NULLIF calls in both branches turn '0' and '' into NULL, and COUNT(DISTINCT)
            ' skips NULLs, so placeholder IDs are not counted. For example, a batch whose rows
            ' hold acvWTranID 'A', 'A' and '0' and no acvWTranID1 values gives 1 + 0 = 1.
            .Append("    , ISNULL(COUNT(DISTINCT acvWTranID),0)+ISNULL(COUNT(DISTINCT acvWTranID1),0) As acvWTranIDCnt " & vbCrLf)
            .Append("    , ISNULL(COUNT(DISTINCT acvWExchNo),0)+ISNULL(COUNT(DISTINCT acvWExchNo1),0) As acvWExchNoCnt " & vbCrLf)
            ' Gives the Chinese yes word when at least one row of the batch has a non-null
            ' acvWTranUser, and the no word otherwise, because COUNT ignores NULL users.
            .Append("    , (Case When IsNull(Count(DISTINCT acvWTranUser),0) > 0 Then '是' Else '否' End) As OutputCnt " & vbCrLf)
            .Append("   From (  " & vbCrLf)
            .Append("--==取報支或預付==================" & vbCrLf)
            .Append("       Select Distinct " & vbCrLf)
            .Append("           acvWTranBNo " & vbCrLf)
            .Append("           , NULLIF(NULLIF(acvWTranID,'0'),'') As acvWTranID " & vbCrLf)
            .Append("           , NULLIF(NULLIF(acvWExchNo,'0'),'') As acvWExchNo " & vbCrLf)
            ' The actPayVisa branch has no second ID/exchange pair, so NULL columns are supplied;
            ' UNION ALL needs the same column count and order as the actPayVisa1 branch below.
            .Append("           , NULL As acvWTranID1 " & vbCrLf)
            .Append("           , NULL As acvWExchNo1" & vbCrLf)
            .Append("           , acvWTranUser " & vbCrLf)
            .Append("       From actPayVisa PV " & vbCrLf)
            ' Joins to actMain through acmNoPrv when it is set and through acmNo otherwise. Rows
            ' with no actMain match drop out of the counts.
            .Append("           Join actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf)
            ' The 1=1 lets every later clause start with And. The test against '' also removes
            ' NULL keys, since a comparison with NULL is never true.
            .Append("       Where 1=1 And acvWTranBNo <>''" & vbCrLf)
            ' The year window is one year either side of parAcmYear. For example, 98 gives acmYear
            ' between 97 and 99, so batches whose rows belong to neighbouring years are still
            ' found.
            .Append("                 And ( PV.acmYear >=" & parAcmYear - 1 & " And  PV.acmYear <=" & parAcmYear + 1 & " ) " & vbCrLf)
            ' parWhereTxt is inserted verbatim into both branches, so it must begin with a
            ' connector such as And and may only name columns that exist in both actPayVisa and
            ' actPayVisa1 under the PV/PV1 aliases or unqualified.
            If parWhereTxt <> Nothing Then .Append("                 " & parWhereTxt & vbCrLf)

            ' In Visual Basic an empty string compares equal to Nothing, so "" counts as "not
            ' given" here. With neither bound given, the year prefix filter applies: Right("0" &
            ' 98, 3) gives "098" and Right("0" & 105, 3) gives "105".
            If parBNo = Nothing And parENo = Nothing Then
                .Append("                   And Left(acvWTranBNo,3) ='" & Right("0" & parAcmYear, 3) & "'" & vbCrLf)
            Else
                ' The bounds compare the first seven characters of the key as strings, so @parBNo
                ' and @parENo must use the same fixed width to order correctly. Giving only one
                ' bound leaves the range open on the other side.
                If parBNo <> Nothing Then .Append("                  And Left(acvWTranBNo,7) >= @parBNo " & vbCrLf)
                If parENo <> Nothing Then .Append("                  And Left(acvWTranBNo,7) <= @parENo " & vbCrLf)
            End If

            ' An exact batch key can be combined with the range or year filter above; every clause
            ' must hold.
            If parAcvWTranBNo <> Nothing Then .Append("                   And acvWTranBNo = @parAcvWTranBNo  " & vbCrLf)
            ' The second branch repeats the filters of the first against actPayVisa1, which also
            ' carries the second ID/exchange pair, so both branches must be changed together.
            .Append("--==取轉正==================" & vbCrLf)
            .Append("       Union All " & vbCrLf)
            .Append("       Select Distinct " & vbCrLf)
            .Append("           acvWTranBNo " & vbCrLf)
            .Append("           , NULLIF(NULLIF(acvWTranID,'0'),'') As acvWTranID " & vbCrLf)
            .Append("           , NULLIF(NULLIF(acvWExchNo,'0'),'') As acvWExchNo " & vbCrLf)
            .Append("           , NULLIF(NULLIF(acvWTranID1,'0'),'') As acvWTranID1 " & vbCrLf)
            .Append("           , NULLIF(NULLIF(acvWExchNo1,'0'),'') As acvWExchNo1" & vbCrLf)
            .Append("           , acvWTranUser " & vbCrLf)
            .Append("       From actPayVisa1 PV1 " & vbCrLf)
            .Append("           Join actMain M On M.acmYear=PV1.acmYear And M.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf)
            .Append("       Where 1=1 And acvWTranBNo <>''" & vbCrLf)
            .Append("                 And ( PV1.acmYear >=" & parAcmYear - 1 & " And  PV1.acmYear <=" & parAcmYear + 1 & " ) " & vbCrLf)
            If parWhereTxt <> Nothing Then .Append("                 " & parWhereTxt & vbCrLf)

            If parBNo = Nothing And parENo = Nothing Then
                .Append("                   And Left(acvWTranBNo,3) ='" & Right("0" & parAcmYear, 3) & "'" & vbCrLf)
            Else
                If parBNo <> Nothing Then .Append("                  And Left(acvWTranBNo,7) >= @parBNo " & vbCrLf)
                If parENo <> Nothing Then .Append("                  And Left(acvWTranBNo,7) <= @parENo " & vbCrLf)
            End If

            If parAcvWTranBNo <> Nothing Then .Append("                   And acvWTranBNo = @parAcvWTranBNo  " & vbCrLf)
            ' Grouping by acvWTranBNo alone gives one row per batch across both tables, with the
            ' counts above summed over both branches.
            .Append("     ) MyDS GROUP BY acvWTranBNo " & vbCrLf)

            ' Descending string order on the key puts higher year prefixes first, because the key
            ' begins with the three-character year part.
            .Append("      Order By acvWTranBNo Desc  " & vbCrLf)
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' 取得GBA轉出傳票日期編號(DataTable)
    ''' </summary>
    ''' <param name="parBNo"></param>
    ''' <param name="parENo"></param>
    ''' <param name="parAcvWTranBNo"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetWTranBNoDT( _
            Optional ByVal parBNo As String = Nothing _
            , Optional ByVal parENo As String = Nothing _
            , Optional ByVal parAcvWTranBNo As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
        ) As DataTable
        ' DT is only assigned when the query succeeds; if it throws, the method returns Nothing
        ' after showing the message.
        Dim DT As DataTable
        Dim SqlCm As New SqlClient.SqlCommand
        ' Opens its own connection, so this query runs outside any transaction the caller may hold
        ' and does not see that transaction's uncommitted rows.
        Dim Cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn()
        Cn.Open()
        With SqlCm
            .CommandType = CommandType.Text
            ' Nothing is passed for the year, so the builder always falls back to the current
            ' working year and its one-year window.
            .CommandText = GetWTranBNoSql(parBNo, parENo, parAcvWTranBNo, Nothing, parWhereTxt, parOrderTxt)
            .Connection = Cn
            ' Parameters are added under the same conditions the builder uses to emit the matching
            ' clauses, so every @name in the text has a value. An empty string adds neither the
            ' parameter nor the clause.
            If parBNo <> Nothing Then .Parameters.Add(New SqlClient.SqlParameter("@parBNo", parBNo))
            If parENo <> Nothing Then .Parameters.Add(New SqlClient.SqlParameter("@parENo", parENo))
            If parAcvWTranBNo <> Nothing Then .Parameters.Add(New SqlClient.SqlParameter("@parAcvWTranBNo", parAcvWTranBNo))
        End With
        Try
            DT = ToolsFun.MsDbFun.GetDbTable(SqlCm)
        Catch ex As Exception
            ' The error is only displayed through WebMsgFun and not rethrown, so callers must
            ' check the result for Nothing.
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            ' Runs whether or not the query failed, so the command and connection are released on
            ' every path.
            SqlCm.Dispose()
            Cn.Close()
            Cn.Dispose()
        End Try
        Return DT
    End Function

#End Region

#Region " 已經轉GBA資料狀況 "
    ''' <summary>
    ''' 檢查已經轉GBA資料狀況
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcvTranBatchDate"></param>
    ''' <param name="parAcvTranBatchNum"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetWGBADataInAct( _
            Optional ByVal parAcmYear As Integer = Nothing _
            , Optional ByVal parAcvTranBatchDate As String = Nothing _
            , Optional ByVal parAcvTranBatchNum As String = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
        ) As String
        ' Builds text only. The caller binds @parAcmYear and, when the matching filters are
        ' emitted, @parAcvWTranBatchDate and @parAcvWTranBatchNum; the values given to this method
        ' only decide which clauses appear.
        Dim SBSql As New System.Text.StringBuilder()
        With SBSql
            ' parSelectTxt replaces the whole select list, including the word Select. The default
            ' returns every column of the derived table MyDS.
            If parSelectTxt <> Nothing Then .Append(parSelectTxt & vbCrLf) Else .Append(" Select * " & vbCrLf)
            .Append("   From ( " & vbCrLf)
            .Append("           Select " & vbCrLf)
            .Append("               acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            ' actPayVisa has no second pay/sub pair or adjustment, so '' and 0 placeholders take
            ' their places to match the actPayVisa1 branch column by column.
            .Append("               , acpPayYear, acpPayNo, acvSubNo, '' AS acpPayNo1, '' AS acvSubNo1  " & vbCrLf)
            ' Splits the batch key into its first seven characters and its last two. For a
            ' nine-character key this gives the date part and the two-character number that
            ' GetNewAcvWTranBatchNum produces.
            .Append("               , Left(acvWTranBNo, 7) As acvWTranBatchDate, RIGHT(acvWTranBNo,2) As acvWTranBatchNum  " & vbCrLf)
            .Append("               , acvWTranBNo   " & vbCrLf)
            .Append("               , acvWTranID, acvWExchNo, 0 As acvWTranID1, '' As acvWExchNo1" & vbCrLf)
            .Append("               , acvMoney, 0 As acvAdjustMoney " & vbCrLf)
            .Append("           From actPayVisa PV " & vbCrLf)
            .Append("           Where 1=1  " & vbCrLf)
            ' Same one-year window as GetWTranBNoSql, but taken from the bound @parAcmYear rather
            ' than a literal.
            .Append("                 And ( acmYear >=@parAcmYear - 1 And  acmYear <=@parAcmYear + 1 ) " & vbCrLf)
            .Append("           Union All " & vbCrLf)
            .Append("           Select " & vbCrLf)
            .Append("               acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            .Append("               , acpPayYear, acpPayNo, acvSubNo, '' AS acpPayNo1, '' AS acvSubNo1  " & vbCrLf)
            .Append("               , Left(acvWTranBNo, 7) As acvWTranBatchDate, RIGHT(acvWTranBNo,2) As acvWTranBatchNum  " & vbCrLf)
            .Append("               , acvWTranBNo   " & vbCrLf)
            .Append("               , acvWTranID, acvWExchNo, acvWTranID1, acvWExchNo1" & vbCrLf)
            .Append("               , acvMoney, acvAdjustMoney " & vbCrLf)
            .Append("           From actPayVisa1 PV1 " & vbCrLf)
            .Append("           Where 1=1 " & vbCrLf)
            .Append("                 And ( acmYear >=@parAcmYear - 1 And  acmYear <=@parAcmYear + 1 ) " & vbCrLf)
            .Append("       ) MyDS " & vbCrLf)
            ' Filters after this point apply to the derived columns of MyDS, so they can use
            ' acvWTranBatchDate and acvWTranBatchNum by name.
            .Append("       Where 1=1 " & vbCrLf)
            ' IsNull turns a missing key into '', so rows without a batch key never match a
            ' non-empty date or number.
            If parAcvTranBatchDate <> Nothing Then .Append("            And IsNull(acvWTranBatchDate,'')= @parAcvWTranBatchDate" & vbCrLf)
            If parAcvTranBatchNum <> Nothing Then .Append("            And IsNull(acvWTranBatchNum,'') = @parAcvWTranBatchNum" & vbCrLf)
            ' parWhereTxt is appended verbatim after the optional filters and must start with And.
            If parWhereTxt <> Nothing Then .Append(parWhereTxt & vbCrLf)
            .Append("       Order By " & vbCrLf)
            ' Without parOrderTxt the result is ordered by its first column; the Order By keyword
            ' is always written, so the text always ends with a sort key.
            If parOrderTxt <> Nothing Then .Append(parOrderTxt) Else .Append(" 1")
        End With
        Return SBSql.ToString
    End Function


#End Region

#Region " GBA 轉出傳票編號 "

    '取轉GBA資料的編號用
    Public Shared Function GetAcvWTranBNoSql( _
        Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
        ) As String


        Dim SqlTxt As String = ""
        If parSelectTxt <> Nothing Then
            SqlTxt &= parSelectTxt & vbCrLf
        Else
            ' By default the query returns the largest last-two-character suffix as a string.
            ' Letters sort above digits ('A' is 65, '9' is 57), so "A1" beats "99", which matches
            ' the order GetNewAcvWTranBatchNum hands out.
            SqlTxt &= " Select Max(Right(AcvWTranBNo,2)) " & vbCrLf
        End If

        SqlTxt &= "       From ( " & vbCrLf
        SqlTxt &= "               Select acvWTranBNo From actPayVisa " & vbCrLf
        ' A prefix match: @parAcvWTranBNo is the seven-character date part, and every key that
        ' starts with it is considered in both tables.
        SqlTxt &= "                   Where acvWTranBNo Like @parAcvWTranBNo +'%' " & vbCrLf
        SqlTxt &= "               Union All " & vbCrLf
        SqlTxt &= "               Select acvWTranBNo From actPayVisa1 " & vbCrLf
        SqlTxt &= "                   Where acvWTranBNo Like @parAcvWTranBNo +'%' " & vbCrLf
        ' The 1=1 lets parWhereTxt be appended with a leading And.
        SqlTxt &= "            ) DS Where 1=1 "

        If parWhereTxt <> Nothing Then SqlTxt &= parWhereTxt
        SqlTxt &= " Order By " & vbCrLf
        ' With the Max aggregate the result is a single row, so the default Order By 1 only sorts
        ' that one value.
        If parOrderTxt <> Nothing Then
            SqlTxt &= parOrderTxt
        Else
            SqlTxt &= " 1 "
        End If

        Return SqlTxt
    End Function

    Public Shared Function GetMaxAcvWTranBNoSql() As String
        Dim SelectTxt As String = " Select Max(Right(AcvWTranBNo,2)) "
        Return GetAcvWTranBNoSql(SelectTxt)
    End Function

    ''' <summary>
    ''' The next batch number runs "01".."99", then "A1".."A9", "AA".."AZ", "B1" and so on, so that
    ''' each new value sorts above the last under string Max. For example, "05" gives "06", "99"
    ''' gives "A1", "A9" gives "AA", and "ZZ" gives "".
    ''' </summary>
    Public Shared Function GetNewAcvWTranBatchNum(ByVal parWGBABatchDate As String, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        '轉出GBA的傳票編號
        Dim MaxNum As String = ""

        '取該日期最大編號
        MaxNum = GetMaxWGBABatchNumByDate(parWGBABatchDate, parSqlTrans)

        ' An empty maximum means the date has no batch yet, so numbering starts at "01".
        If MaxNum = "" Then
            MaxNum = "01"
        Else
            If IsNumeric(MaxNum) Then
                ' MaxNum is a String, so the comparison and the += convert it to a number. "05" +
                ' 1 becomes 6, stored back as "6", and is padded to "06" on return.
                If MaxNum < 99 Then
                    MaxNum += 1
                Else
                    ' After "99" the numbering moves into letters, because "A1" is the next value
                    ' string Max will see as larger.
                    MaxNum = "A1"
                End If
            Else

                ' The two characters are advanced separately: the right one first, then the left
                ' one when the right one is exhausted.
                Dim ChkNum As String = Right(MaxNum, 1)
                Dim ChkTxt As String = Left(MaxNum, 1)

                If IsNumeric(ChkNum) Then '為數字
                    ' A digit from 1 to 8 is incremented; 9 moves on to "A", so "A9" becomes "AA",
                    ' which sorts above "A9".
                    If ChkNum < 9 Then
                        ChkNum += 1
                    Else
                        ChkNum = "A"
                    End If
                Else
                    ' Only the letters A to Y (codes 65 to 89) are advanced, so "AB" becomes "AC".
                    ' Z, or any character outside that range, falls to the branch below.
                    If Asc(ChkNum) < 90 And Asc(ChkNum) >= 65 Then
                        ChkNum = Chr(Asc(ChkNum) + 1)
                    Else
                        ' When the second character cannot advance, the first letter advances
                        ' and the second starts again at 1 ("AZ" gives "B1"). If the first
                        ' cannot advance either, both are cleared.
                        If Asc(ChkTxt) < 90 And Asc(ChkTxt) >= 65 Then
                            ChkTxt = Chr(Asc(ChkTxt) + 1)
                            ChkNum = "1"
                        Else
                            ChkTxt = ""
                            ChkNum = ""
                        End If
                    End If
                End If
                ' The two characters are rejoined. When both were cleared the result is "", which
                ' the next line returns unpadded as "no number available".
                MaxNum = ChkTxt & ChkNum
            End If
        End If
        If MaxNum = "" Then Return ""
        ' Pads single-digit results to two characters, so 6 becomes "06"; two-character values
        ' come back unchanged.
        Return Right("00" & MaxNum, 2)
    End Function

    ''' <summary>
    ''' Reads through parSqlTrans.Connection, so a transaction must be passed in. The read then also
    ''' sees keys written earlier in that same transaction.
    ''' </summary>
    Public Shared Function GetMaxWGBABatchNumByDate(ByVal parWGBABatchDate As String, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim SqlTxt As String = GetMaxAcvWTranBNoSql()
        Dim Parameters As New ToolsFun.DbClass.ParameterCollection

        'Get Parameters
        Dim objParameter As New System.Data.SqlClient.SqlParameter
        With objParameter
            ' A Size of 0 (Nothing) lets the provider size the VarChar from the value. The value
            ' is the date prefix that the LIKE in GetAcvWTranBNoSql extends with '%'.
            .ParameterName = "@parAcvWTranBNo" : .SqlDbType = SqlDbType.VarChar : .Value = parWGBABatchDate : .Size = Nothing
        End With : Parameters.Add(objParameter)

        ' Appending "" turns an empty result into a String, so a date with no keys reaches
        ' GetNewAcvWTranBatchNum as "" and numbering restarts at "01".
        Return ToolsFun.MsDbFun.GetDbVal(SqlTxt, Parameters, parSqlTrans.Connection, parSqlTrans) & ""
    End Function


    ''' <summary>
    ''' 轉出GBA的傳票編號，是否已被使用 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckWGBABatchNumExist( _
            ByVal parAcmYear As Integer _
            , ByVal parAcvWTranBatchDate As String _
            , ByVal parAcvWTranBatchNum As String _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
        ) As Boolean
        ' The date and number clauses are only emitted when the values are non-empty. Because an
        ' empty string equals Nothing in Visual Basic, an empty date or number drops its filter,
        ' and the check then matches any row in the year window.
        Dim SqlTxt As String = GetWGBADataInAct(parAcmYear, parAcvWTranBatchDate, parAcvWTranBatchNum)
        Dim Parameters As New ToolsFun.DbClass.ParameterCollection

        'Get Parameters
        Dim objParameter As New System.Data.SqlClient.SqlParameter
        With objParameter
            ' All three parameters are bound even when their clauses were left out; SQL Server
            ' accepts declared parameters that the text does not use.
            .ParameterName = "@parAcmYear" : .SqlDbType = SqlDbType.SmallInt : .Value = parAcmYear : .Size = Nothing
        End With : Parameters.Add(objParameter)

        objParameter = New System.Data.SqlClient.SqlParameter
        With objParameter
            .ParameterName = "@parAcvWTranBatchDate" : .SqlDbType = SqlDbType.VarChar : .Value = parAcvWTranBatchDate : .Size = Nothing
        End With : Parameters.Add(objParameter)

        objParameter = New System.Data.SqlClient.SqlParameter
        With objParameter
            .ParameterName = "@parAcvWTranBatchNum" : .SqlDbType = SqlDbType.VarChar : .Value = parAcvWTranBatchNum : .Size = Nothing
        End With : Parameters.Add(objParameter)

        Dim DT As DataTable
        ' Runs on the caller's connection and transaction, so rows inserted earlier in the same
        ' transaction count as existing.
        DT = ToolsFun.MsDbFun.GetDbTable(SqlTxt, Parameters, parSqlCn, parSqlTrans)
        ' Any row in either table with that date and number inside the year window means the batch
        ' number is taken. For example, a row keyed with the given date and "05" makes the result
        ' True.
        If DT.Rows.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' 取尚未轉出GBA傳票編號的筆數
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNoAcvWTranBNoQty( _
            ByVal parSqlCm As SqlCommand _
            , ByVal parAcmYear As Integer _
            , ByVal parAcmNo As Integer _
            , ByVal parAcmNo1 As Integer _
            , ByVal parAcmNo2 As Integer _
            , ByVal parAcvNo As Integer _
            , ByVal parAcvNo1 As Integer _
            , ByVal parAcvNo2 As Integer _
            , ByVal parAcpPayYear As Integer _
            , ByVal parAcpPayNo As Integer _
            , ByVal parAcvSubNo As Integer _
            , Optional ByVal parAcpPayNo1 As Integer = 0 _
            , Optional ByVal parAcvSubNo1 As Integer = 0 _
        ) As Integer
        ' Counts rows whose batch key is still empty for one fully specified voucher line. A
        ' result of 0 means the line already has a key or does not exist.
        Dim SqlTxt As String = "  Select Count(*)  From  "
        ' Only when both second-level numbers are positive is the line looked up in actPayVisa1;
        ' otherwise actPayVisa is searched and those two values are ignored.
        If parAcpPayNo1 > 0 And parAcvSubNo1 > 0 Then
            SqlTxt &= "  actPayVisa1 "
        Else
            SqlTxt &= "  actPayVisa "
        End If
        ' Every key column is compared with =, so a NULL column in the stored row never matches
        ' and that row is not counted.
        SqlTxt &= " Where IsNull(acvWTranBNo,'')  = ''        And acmYear=@parAcmYear       And acmNo=@parAcmNo And acmNo1=@parAcmNo1 And acmNo2=@parAcmNo2       And acvNo=@parAcvNo And acvNo1=@parAcvNo1 And AcvNo2=@parAcvNo2       And acpPayYear =@parAcpPayYear And acpPayNo=@parAcpPayNo And acvSubNo=@parAcvSubNo "
        If parAcpPayNo1 > 0 And parAcvSubNo1 > 0 Then SqlTxt &= "  And acpPayNo1=@parAcpPayNo1 And acvSubNo1=@parAcvSubNo1 "

        ' The caller's command is reused, so its connection and any transaction stay in force. Its
        ' old parameters are cleared first so names from a previous use cannot collide with the
        ' ones added here.
        With parSqlCm
            .CommandType = CommandType.Text
            .CommandText = SqlTxt
            If .Parameters.Count > 0 Then .Parameters.Clear()
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                If parAcpPayNo1 > 0 And parAcvSubNo1 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                End If
            End With
        End With

        ' CInt converts the single Count(*) value; Count never returns NULL, so an empty match
        ' gives 0.
        Return CInt(ToolsFun.MsDbFun.GetDbVal(parSqlCm))
    End Function

    ''' <summary>
    ''' 取未辦GBA的資料 (依該年度傳票作業相同核准號碼分組)
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <returns></returns>
    ''' <remarks>未執行，暫時停置中</remarks>
    Private Function GetNonExchNoDT( _
        ByVal parAcmYear As Integer _
        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
    ) As DataTable
        ' Selects lines that already have a batch key but no exchange number; for actPayVisa1 this
        ' also requires a positive amount on the pair that is missing its number.
        Dim sb As New Text.StringBuilder
        With sb
            .Append(" Select * " & vbCrLf)
            .Append("   From ( " & vbCrLf)
            .Append("           Select " & vbCrLf)
            .Append("               acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            .Append("               , acpPayYear, acpPayNo, acvSubNo, '' AS acpPayNo1, '' AS acvSubNo1  " & vbCrLf)
            .Append("               , Left(acvWTranBNo, 7) As acvTranBatchDate, RIGHT(acvTranBNo,2) As acvTranBatchNum  " & vbCrLf)
            .Append("               , acvWTranID, acvWExchNo, 0 As acvWTranID1, '' As acvWExchNo1" & vbCrLf)
            .Append("           From actPayVisa PV " & vbCrLf)
            .Append("           Where IsNull(acvWTranBNo, '') <> '' AND IsNull(acvWExchNo, '') = ''" & vbCrLf)
            ' The year filter is emitted only for a positive year, while @parAcmYear is still
            ' bound below, so 0 returns every year.
            If parAcmYear > 0 Then
                .Append("           And acmYear = @parAcmYear" & vbCrLf)
            End If
            .Append("           Union All " & vbCrLf)
            .Append("           Select " & vbCrLf)
            .Append("               acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            .Append("               , acpPayYear, acpPayNo, acvSubNo, '' AS acpPayNo1, '' AS acvSubNo1  " & vbCrLf)
            .Append("               , Left(acvWTranBNo, 7) As acvTranBatchDate, RIGHT(acvTranBNo,2) As acvTranBatchNum  " & vbCrLf)
            .Append("               , acvWTranID, acvWExchNo, acvWTranID1, acvWExchNo1" & vbCrLf)
            .Append("           From actPayVisa1 PV1 " & vbCrLf)
            .Append("           Where IsNull(acvWTranBNo, '') <> ''" & vbCrLf)
            .Append("                   And( " & vbCrLf)
            ' A line qualifies when either pair is pending: the first with acvWTranID set, no
            ' acvWExchNo and positive acvMoney, or the second with acvWTranID1 set, no acvWExchNo1
            ' and positive acvAdjustMoney.
            .Append("                       (IsNull(acvWTranID,'') <>''  And IsNull(acvWExchNo, '') = ''  And IsNull(acvMoney,0) > 0 ) " & vbCrLf)
            .Append("                       Or" & vbCrLf)
            .Append("                       (IsNull(acvWTranID1,'') <>'' And IsNull(acvWExchNo1, '') = '' And IsNull(acvAdjustMoney, 0) > 0  ) " & vbCrLf)
            .Append("                      ) " & vbCrLf)
            If parAcmYear > 0 Then
                .Append("           And acmYear = @parAcmYear " & vbCrLf)
            End If
            .Append("       ) MyDS " & vbCrLf)
            ' Ordering by batch date then number lists pending lines in the same order the batch
            ' numbers were handed out.
            .Append("       Order By acvTranBatchDate , acvTranBatchNum " & vbCrLf)
        End With

        Dim Parameters As New ToolsFun.DbClass.ParameterCollection

        'Get Parameters
        Dim objParameter As New System.Data.SqlClient.SqlParameter
        With objParameter
            .ParameterName = "@parAcmYear" : .SqlDbType = SqlDbType.SmallInt : .Value = parAcmYear : .Size = Nothing
        End With : Parameters.Add(objParameter)

        ' Nothing is passed for the connection, so the call relies on GetDbTable to take it from
        ' parSqlTrans.
        Return MsDbFun.GetDbTable(sb.ToString, Parameters, Nothing, parSqlTrans)
    End Function

    '取原系統核准號碼
    Private Sub SaveExchNoFrmGBA(ByVal parAcmYear As Integer)

    End Sub

    ''' <summary>
    ''' 取原系統核准號碼
    ''' </summary>
    ''' <param name="parYear">年度</param>
    ''' <param name="parTranDate">傳票日期</param>
    ''' <param name="parSubNo">傳票編號</param>
    ''' <param name="parCn">SQL連線</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ImportExchNo(ByVal parYear As Integer, ByVal parTranDate As String, ByVal parSubNo As String _
    , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As DataTable
        '取原系統核准號碼
        If parCn Is Nothing Then
            ' When no connection is supplied, one is built from the SqlDbConnStr1 application
            ' setting, so the lookup reads a different database from the one NewConn returns.
            parCn = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.AppSettings("SqlDbConnStr1"))
        End If

        Dim Sql As String
        ' Matches one voucher by fiscal year, process date and process number, restricted to
        ' account type 'E'; several rows may come back for that voucher.
        Sql = " SELECT *  FROM Tagtmvoucherrec  where  gd_fiscalyear =@parYear  and gd_processdate=@parTranDate and  gd_processno=@parSubNo and gd_accounttype='E'"

        Dim Parameters As New ToolsFun.DbClass.ParameterCollection
        Parameters.Add(New SqlClient.SqlParameter("@parYear", parYear))
        ' Appending "" makes a Nothing argument bind as an empty string instead of leaving the
        ' parameter without a value.
        Parameters.Add(New SqlClient.SqlParameter("@parTranDate", parTranDate & ""))
        Parameters.Add(New SqlClient.SqlParameter("@parSubNo", parSubNo & ""))

        Try
            ' A connection the caller has already opened is reused as is; only a closed one is
            ' opened here.
            If parCn.State = ConnectionState.Closed Then parCn.Open()
            Return MsDbFun.GetDbTable(Sql, Parameters, parCn)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Private Sub SaveExchNoFrmTxt(ByVal parAcmYear As Integer)

    End Sub

    ''' <summary>
    ''' Reads a tab-separated text file into a table, one row per line. Each line needs at least
    ''' four fields, since fields 0 to 3 are read by index; a shorter line raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Function ReadFromTextToDT(ByVal parFilePath As String) As DataTable
        '讀入txt檔，弄成datatable

        Dim myFile As System.IO.StreamReader
        Dim myLine As String
        Dim myArray() As String
        Dim myDT As DataTable
        Dim myRow As DataRow
        ' Chr(9) is the tab character, the only field separator recognised.
        Const myDelimeter As Char = Chr(9)

        myFile = System.IO.File.OpenText(parFilePath)

        Dim MyArrayList As New System.Collections.ArrayList

        myDT = New DataTable

        With myDT
            ' All columns are untyped, so every value is stored as the text read from the file.
            .Columns.Add("fiscalyear")
            .Columns.Add("accounttype")
            .Columns.Add("importrecno")
            .Columns.Add("voucherno")
            .Columns.Add("gd_processdate")
            .Columns.Add("gd_processno")
        End With

        ' Peek returns -1 at end of stream, so the loop reads until the last line, including a
        ' final line without a line break.
        Do While myFile.Peek > -1
            myLine = myFile.ReadLine
            myArray = myLine.Split(New Char() {myDelimeter})

            myRow = myDT.NewRow
            ' Only the first four fields are copied; any further fields on the line are ignored.
            myRow.Item("fiscalyear") = myArray(0)
            myRow.Item("accounttype") = myArray(1)
            myRow.Item("importrecno") = myArray(2)
            myRow.Item("voucherno") = myArray(3)
            myDT.Rows.Add(myRow)

        Loop

        myFile.Close()
        Return myDT

    End Function

#End Region

#Region " 取轉GBA Insert Into Sql語法 [getSQL] "

    Public Shared Function getSQL(ByVal ProcessDate As String, ByVal ProcessNo As String, Optional ByVal TranDate As String = "" _
                                  , Optional ByVal UpdUserNo As String = "", Optional ByVal AgenNo As String = "5705" _
                                  , Optional ByVal AgenType As String = "C", Optional ByVal parLastYearVoucher As Boolean = False _
                                  , Optional ByVal parGBAEndLevelFlag As Boolean = False _
                                  ) As Object
        '20091209  去年度傳票  年度傳年度別+傳票號碼 ex:Y98-12345      parLastYearVoucher
        '20091209  科目細節只控制到第四級時改為True先增加變數 parGBAEndLevelFlag
        Dim DataSQL As String
        Dim SubSelSql As String
        Dim prvAccountNo As String
        Dim c As New System.Text.StringBuilder

        ' Lines whose master account equals this literal take their budget year, source, plan,
        ' kind and deduction values from the Prv_ columns rather than the current ones.
        prvAccountNo = "110901"

        ' The group key is acpGroupNo when present. Otherwise it is '_' plus the first non-blank
        ' word number (top, source, then plain) plus the pay number plus '-0'; a word number W1
        ' with pay number 7 gives '_W17-0'. This key groups the totals and joins the detail lines
        ' back to them.
        c.Append(" SELECT P.acpSubMemo,PV.acmYear,ISNULL(Convert(varChar(20),P.acpGroupNo),'_'+ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') +LTRIM(P.acpPayNo)+'-0') AS acpGroupNo " & vbCrLf)
        ' Throughout this branch ISNULL(PVB.x, PV.x) lets a matching ActPayVisaGBA row override
        ' the visa row field by field.
        c.Append(",ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag, P.acpMemo,P.acpPayCnt" & vbCrLf)
        c.Append(",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf)
        c.Append(",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode " & vbCrLf)
        ' Only the first six characters of the outlay code are kept.
        c.Append(",SUBSTRING(ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode),1,6) AS acvOutlayCode" & vbCrLf)
        c.Append(",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo " & vbCrLf)
        ' Amounts are made positive; the sign is used instead to choose the rule through
        ' trnNegative in the join below.
        c.Append(",(CASE WHEN PV.acvMoney<0 THEN PV.acvMoney*-1 ELSE PV.acvMoney END) AS acvMoney,NULL AS Prv_acvWExchNo,NULL AS expanlno" & vbCrLf)
        ' The payee name is taken from actMain2 when acmNo2 is set, then actMain1 when acmNo is
        ' set, and finally actMain.
        c.Append(",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf)
        c.Append("       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf)
        c.Append(",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo")
        ' In this branch the rule kind follows the prepay flag (default '0'); the two actPayVisa1
        ' branches below fix it to '2' and '3'.
        c.Append(",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0')  As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf)
        ' Among plan-code rows whose code is a prefix of the line's plan code, DESC order picks
        ' the longest prefix. For plan code '1234' with entries '12' and '123', '123' is used.
        c.Append(",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo2 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo2" & vbCrLf)
        ' GBAFlag is 1 when an override row was joined. The NULL pay/sub pair keeps the column
        ' list in step with the actPayVisa1 branches.
        c.Append(",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvWTranBNo,'') As acvWTranBNo" & vbCrLf)
        ' In this branch the Prv_ columns use the same expressions as the current ones, so lines
        ' on prvAccountNo see the same values; the actPayVisa1 branches fill them from the
        ' originating actPayVisa row.
        c.Append(",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS Prv_acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS Prv_acvBgtSourceCode" & vbCrLf)
        c.Append(",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS Prv_acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS Prv_acvPlanCode " & vbCrLf)
        c.Append(",SUBSTRING(ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode),1,6) AS Prv_acvOutlayCode" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo1" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo2 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo2" & vbCrLf)
        c.Append(" , trnBgtKind ")
        ' Only lines of @acmYear with no exchange number yet are taken, and only when the visa
        ' year equals its pay year.
        c.Append(" FROM ActPayVisa PV Join ActPay P ON PV.acmYear=@acmYear And NULLIF(PV.acvWExchNo,'') IS  NULL And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf)
        c.Append(" LEFT OUTER JOIN" & vbCrLf)
        c.Append(" ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And PVB.acmNoPrv=PV.acmNoPrv And PVB.acvNo=PV.acvNo" & vbCrLf)
        c.Append(" And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf)
        c.Append(" And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf)
        c.Append(" And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf)
        c.Append(" JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf)
        ' Blank rule fields act as wildcards, and the plan code must start with trnPlanCode. Every
        ' rule that matches yields its own row, so overlapping rules multiply a line.
        c.Append(" JOIN GBA2_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=IsNull(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag), '0'))" & vbCrLf)
        ' For budget kind '1' lines that are not prepaid, the rule's trnBgtKindSet must equal the
        ' line's acvBgtKindSet, with a blank taken as '2'. In every other case the condition
        ' compares the rule's value with itself, and it holds whenever that value is non-null.
        c.Append(" And IsNull(T.trnBgtKindSet,'')=(Case When IsNull(M.acmBgtKind,'0')='1' And IsNull(PV.acvPrePayFlag,'0')='0' Then IsNull(NullIF(PV.acvBgtKindSet,''),'2') Else IsNull(T.trnBgtKindSet,'') End) " & vbCrLf)
        c.Append("  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV.acvMoney<0 THEN '1' ELSE '0' END)) " & vbCrLf)
        ' Restricts the output to the batch bound to @AcvTranBNo; ISNULL makes lines without a key
        ' compare as ''.
        c.Append(" WHERE ISNULL(PV.acvWTranBNo,'')=@AcvTranBNo" & vbCrLf)
        c.Append(" UNION ALL " & vbCrLf)
        ' The second branch takes actPayVisa1 lines; its group key ends with '-' and acpPayNo1,
        ' for example '_W17-2'.
        c.Append(" SELECT P1.acpSubMemo,PV1.acmYear,ISNULL(Convert(varchar(20),P1.acpGroupNo),'_'+ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') +LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo " & vbCrLf)
        ' Values fall back from the actPayVisa1 override row to the actPayVisa1 line, and then to
        ' the originating actPayVisa line.
        c.Append(",ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag, ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf)
        c.Append(",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf)
        c.Append(",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode " & vbCrLf)
        c.Append(",SUBSTRING(ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode),1,6) AS acvOutlayCode" & vbCrLf)
        c.Append(",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo " & vbCrLf)
        ' The originating line's exchange number is carried as Prv_acvWExchNo and becomes
        ' deducvoucherno on prvAccountNo lines.
        c.Append(",(CASE WHEN PV1.acvMoney<0 THEN PV1.acvMoney*-1 ELSE PV1.acvMoney END) AS acvMoney,PV.acvWExchNo AS Prv_acvWExchNo,NULL AS expanlno" & vbCrLf)
        c.Append(",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf)
        c.Append("       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf)
        c.Append(",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo")
        c.Append(",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo2 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo2" & vbCrLf)
        c.Append(",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvWTranBNo,'') As acvWTranBNo" & vbCrLf)
        c.Append(",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS Prv_acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS Prv_acvBgtSourceCode" & vbCrLf)
        c.Append(",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS Prv_acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS Prv_acvPlanCode " & vbCrLf)
        c.Append(",ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS Prv_acvOutlayCode" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo1" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo2 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo2" & vbCrLf)
        c.Append(" , trnBgtKind ")
        ' Pay records are matched only when their year equals acpPayYear1, or acpPayYear when
        ' acpPayYear1 is NULL.
        c.Append(" FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=@acmYear And NULLIF(PV1.acvWExchNo,'') IS  NULL And  P1.acmYear=IsNull(P1.acpPayYear1, P1.acpPayYear)  AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf)
        c.Append(" And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf)
        c.Append(" LEFT OUTER JOIN" & vbCrLf)
        c.Append(" ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And PV1B.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf)
        c.Append(" And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf)
        c.Append(" And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf)
        c.Append(" And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf)
        c.Append(" And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf)
        c.Append(" JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo ) ")
        ' An inner join, so an actPayVisa1 line without its originating actPayVisa and ActPay rows
        ' is dropped from the export.
        c.Append(" JOIN (ActPayVisa PV Join ActPay P ON PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf)
        c.Append("   ON PV1.acmYear=PV.acmYear And  PV1.acmNo= PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf)
        c.Append(" LEFT OUTER JOIN" & vbCrLf)
        c.Append(" ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And PVB.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf)
        c.Append(" And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf)
        c.Append(" And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf)
        c.Append(" And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf)
        ' Only rules with exchange kind '2' or blank apply to this branch.
        c.Append(" JOIN GBA2_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf)
        c.Append("  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV1.acvMoney<0 THEN '1' ELSE '0' END)) " & vbCrLf)
        c.Append(" WHERE ISNULL(PV1.acvWTranBNo,'')=@AcvTranBNo" & vbCrLf)
        c.Append(" UNION ALL " & vbCrLf)
        ' The third branch reads the same actPayVisa1 lines again, now for the adjustment amount,
        ' which is taken as stored rather than made positive.
        c.Append(" SELECT P1.acpSubMemo,PV1.acmYear,ISNULL(Convert(varChar(20),P1.acpGroupNo),'_'+ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') +LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf)
        c.Append(",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf)
        c.Append(",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf)
        c.Append(",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode " & vbCrLf)
        c.Append(",SUBSTRING(ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode),1,6) AS acvOutlayCode" & vbCrLf)
        c.Append(",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvAdjustMoney As acvMoney,PV.acvWExchNo AS Prv_acvWExchNo,NULL AS expanlno" & vbCrLf)
        c.Append(",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf)
        c.Append("       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf)
        c.Append(",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo")
        c.Append(",'3' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo2 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS plnAliasNo1" & vbCrLf)
        c.Append(",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvWTranBNo,'') As acvWTranBNo" & vbCrLf)
        c.Append(",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS Prv_acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS Prv_acvBgtSourceCode" & vbCrLf)
        c.Append(",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS Prv_acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS Prv_acvPlanCode " & vbCrLf)
        c.Append(",SUBSTRING(ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode),1,6) AS Prv_acvOutlayCode" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo1 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo1" & vbCrLf)
        c.Append(",(SELECT TOP 1 C.plnAliasNo2 FROM codPlanCode C WHERE ISNULL(C.plnAliasNo,'')<>'' And C.codCodeVer=ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE C.plnPlanCode+'%' ORDER BY C.plnPlanCode DESC) AS Prv_plnAliasNo2" & vbCrLf)
        c.Append(" , trnBgtKind ")
        c.Append(" FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=@acmYear And NULLIF(PV1.acvWExchNo,'') IS  NULL And P1.acmYear=IsNull(P1.acpPayYear1,P1.acpPayYear) AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf)
        c.Append(" And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf)
        ' Lines with a zero adjustment produce no third-branch rows.
        c.Append(" And PV1.acvAdjustMoney <>0 " & vbCrLf)
        c.Append(" LEFT OUTER JOIN" & vbCrLf)
        c.Append(" ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And PV1B.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf)
        c.Append(" And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf)
        c.Append(" And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf)
        c.Append(" And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf)
        c.Append(" And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf)
        c.Append(" JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) ")
        c.Append(" JOIN (ActPayVisa PV Join ActPay P ON  PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf)
        c.Append("   ON PV1.acmYear=PV.acmYear And  PV1.acmNo = PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf)
        c.Append(" LEFT OUTER JOIN" & vbCrLf)
        c.Append(" ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And IsNull(PVB.acmNoPRv,PVB.acmNo)=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf)
        c.Append(" And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf)
        c.Append(" And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf)
        c.Append(" And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf)
        c.Append(" JOIN GBA2_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='3') " & vbCrLf)
        ' The rule's sign test here looks at PV1.acvMoney, not at the adjustment amount this
        ' branch exports.
        c.Append("  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV1.acvMoney<0 THEN '1' ELSE '0' END)) " & vbCrLf)
        c.Append(" WHERE ISNULL(PV1.acvWTranBNo,'')=@AcvTranBNo" & vbCrLf)

        SubSelSql = c.ToString

        ' Each rule row E is expanded into the master account lines that share its account type
        ' and entry number, giving one candidate detail line per account side.
        SubSelSql = " FROM GBA2_agtcglmasteracc gb JOIN (" & vbCrLf & SubSelSql & " ) E " & vbCrLf
        SubSelSql += " ON gb.gb_accounttype=E.trnAccountType AND gb.gb_entryno=E.trnEntryNo " & vbCrLf

        'Insert SQL
        DataSQL = "SELECT IDENTITY(int, 1,1) AS importrecno,acmYear AS fiscalyear" & vbCrLf
        ' SELECT INTO with IDENTITY numbers each group row from 1 as importrecno. The temp table
        ' exists only for this session, so running the script twice on one connection fails when
        ' the table is created a second time.
        DataSQL += ",GETDATE() AS upddatetime,gb_accounttype AS accounttype" & vbCrLf
        ' ge_amount adds up the money on the side that matches the rule's dcid, where a dcid of 0
        ' counts as side 1. receptcnt adds acpPayCnt over every joined row of the group.
        DataSQL += ",gb_entryno AS entryno,SUM((CASE WHEN (gb.gb_dcid=trnDcId or (trnDcId=0 And gb.gb_dcid=1)) THEN acvMoney END)) AS ge_amount,MAX(acpMemo) AS ge_summarization,SUM(acpPayCnt) AS receptcnt" & vbCrLf
        DataSQL += ",acpGroupNo As actGroupNo" & vbCrLf
        DataSQL += " INTO #TmpGBA_Main " & vbCrLf
        DataSQL += SubSelSql & " AND (gb.gb_dcid=trnDcId or (trnDcId=0 And gb.gb_dcid=1)) " & vbCrLf
        DataSQL += " WHERE 1=1 " & vbCrLf
        ' One totals row is kept per year, entry, account type and group key; the detail statement
        ' joins back on these same four values.
        DataSQL += " GROUP BY acmYear,gb_entryno,gb_accounttype,acpGroupNo; " & vbCrLf & vbCrLf


        ' AgenNo, AgenType and UpdUserNo are written as literals, with single quotes doubled so
        ' each value stays inside its string literal.
        DataSQL += "SELECT fiscalyear,'" & Replace(AgenNo, "'", "''") & "' AS agenno,'" & Replace(AgenType, "'", "''") & "' AS agentype,accounttype,@Processdate AS processdate" & vbCrLf
        ' gf_seqno is a second IDENTITY, numbered across every detail line of this run rather than
        ' restarting for each importrecno.
        DataSQL += ",@ProcessNo AS processno,importrecno, IDENTITY(int, 1,1) As gf_seqno" & vbCrLf
        ' Accounts starting with '5' are replaced by the mapped outlay code for the line's outlay
        ' year and outlay-code prefix. A blank acvAccKindCode in the mapping matches any kind, and
        ' no mapping gives NULL.
        DataSQL += "    ,(Case When gb_accountno LIKE '5%' " & vbCrLf
        DataSQL += "            Then " & vbCrLf
        DataSQL += "                (SELECT TOP 1 gbaOutlayCode FROM GBA2_OutlayCodeMapping G" & vbCrLf
        DataSQL += "                    Where E.acvOutlayYear = G.acvOutlayYear" & vbCrLf
        DataSQL += vbTab & vbTab & "                    AND E.acvOutlayCode LIKE G.acvOutlayCode +'%' " & vbCrLf
        DataSQL += "                            AND E.acvAccKind=IsNull(NullIF(G.acvAccKindCode,''), E.acvAccKind)" & vbCrLf
        DataSQL += "                )" & vbCrLf
        DataSQL += "            ELSE" & vbCrLf
        DataSQL += "                gb_accountno" & vbCrLf
        DataSQL += "    End ) AS accountno" & vbCrLf
        DataSQL += ",gb_dcid AS dcid" & vbCrLf
        DataSQL += ",(CASE WHEN gb_accountno='" & prvAccountNo & "' THEN Prv_acvOutlayYear ELSE acvOutlayYear END) AS budgetyear" & vbCrLf
        If parLastYearVoucher Then
            '去年度傳票不考慮預算別的設定【直接輸出傳票】
            DataSQL += " ,(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 THEN (CASE WHEN gb_accountno='" & prvAccountNo & "' THEN Prv_acvBgtSourceCode ELSE acvBgtSourceCode END)  END) AS budgetsource" & vbCrLf
        Else
            ' A rule with budget kind '1' forces the source to the literal '90'; otherwise the
            ' Prv_ or current source applies according to the account.
            DataSQL += " ,( Case When IsNull(trnBgtKind,'0')='1' Then '90' Else (CASE WHEN gb_accountno='" & prvAccountNo & "' THEN Prv_acvBgtSourceCode ELSE acvBgtSourceCode END) End ) AS budgetsource" & vbCrLf
        End If
        ' Plan values are filled only on the rule's side, on dcid 0 rules, or on accounts
        ' beginning with 8, and are left NULL on other lines. The alias wins over the raw plan
        ' code.
        DataSQL += ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 OR LEFT(gb_accountno,1)=8 THEN (CASE WHEN gb_accountno='" & prvAccountNo & "' THEN ISNULL(Prv_plnAliasNo,Prv_acvPlanCode) ELSE ISNULL(plnAliasNo,acvPlanCode) END)   END) AS budgetno " & vbCrLf
        DataSQL += ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 OR LEFT(gb_accountno,1)=8 THEN (CASE WHEN gb_accountno='" & prvAccountNo & "' THEN Prv_acvAccKind ELSE acvAccKind END) END) AS ordinaryid" & vbCrLf
        If parGBAEndLevelFlag Then
            '如果級別細到第四級，複預算控制編碼(第四級)的數字可能會長到 9位 (000000000 to 999999999)，造成交後續作業控制科目時只比對到第四級的問題。
            '所以從第四級再細下去，必須連第3級合併在一起，即子計畫編號=第四級編號+第三級編號 (第四級在前)，才可以完整對應到預算書的第四級。
            '建議合併后可以作為複預算控制編碼使用。
            DataSQL += ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 OR LEFT(gb_accountno,1)=8 THEN (CASE WHEN gb_accountno='" & prvAccountNo & "' THEN IsNull(Prv_plnAliasNo1,'')+IsNull(Prv_plnAliasNo2,'') ELSE IsNull(plnAliasNo1,'')+ IsNull(plnAliasNo2,'') END) END) AS subprojectno " & vbCrLf
        Else
            DataSQL += ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 OR LEFT(gb_accountno,1)=8 THEN (CASE WHEN gb_accountno='" & prvAccountNo & "' THEN Prv_plnAliasNo1 ELSE plnAliasNo1 END) END) AS subprojectno " & vbCrLf
        End If
        ' On the listed accounts the object number becomes the first two characters of
        ' Prv_acvOutlayCode plus '00', so '123456' gives '1200'. Account '410101' gets this only
        ' when the opposite-side line of the same group and entry in #TmpGBA_Main is '110901';
        ' side '1' looks at side '2' and the reverse.
        DataSQL += ",(CASE WHEN gb.gb_dcid=trnDcId or trnDcId=0 OR LEFT(gb_accountno,1)=8 THEN (Case When gb_accountno='" & prvAccountNo & "' Or gb_accountno='221400' or gb_accountno ='110901' or (gb_accountno = '410101' and ( select top 1 gb_accountno from GBA2_agtcglmasteracc as Acc inner JOIN #TmpGBA_Main as Main  ON Main.entryno=Acc.gb_entryno AND Main.accounttype=Acc.gb_accounttype where Main.fiscalyear = T.fiscalyear and Main.importrecno = T.importrecno and Main.entryno=gb_entryno and Acc.gb_dcid=(case when gb.gb_dcid = '1' then '2' else '1' end) and Acc.gb_accountno <>  '410101' )='110901') Then Left( Prv_acvOutlayCode,2) +'00' Else acvOutlayCode End ) END) AS objectno" & vbCrLf
        ' A NULL amount is written as 0, while the customer number is always an empty string.
        DataSQL += ",'' AS customeruniversalno,acmPayName AS customername,expanlno,acvMemo AS summarization, IsNull(acvMoney,0) AS amount" & vbCrLf
        DataSQL += ",'" & Replace(UpdUserNo, "'", "''") & "' AS upduserno,upddatetime" & vbCrLf
        If parLastYearVoucher = True Then
            ' For last-year vouchers the deduction year is acpPayYear, and all three deduction
            ' values appear only on the prvAccountNo line on the rule's side.
            DataSQL += ",(CASE WHEN gb_accountno='" & prvAccountNo & "' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN acpPayYear END) AS gh_deducyear,(CASE WHEN gb_accountno='" & prvAccountNo & "' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN Prv_acvWExchNo END) AS deducvoucherno,(CASE WHEN gb_accountno='" & prvAccountNo & "' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN acvMoney END ) AS deducamt" & vbCrLf
        Else
            ' The deduction year, voucher number and amount are set only on the prvAccountNo
            ' account line on the rule's side. Last-year vouchers take the year from
            ' acpPayYear, all others from fiscalyear. When the rule's budget kind is "1" and
            ' the row comes from actPayVisa1 with acpPayNo1 set, the deduction voucher number
            ' is fixed to "300001" on every line of that row.
            DataSQL += ", (CASE WHEN gb_accountno='" & prvAccountNo & "' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN fiscalyear END) AS gh_deducyear, ( Case When IsNull(trnBgtKind,'0')='1' And Not E.acpPayNo1 Is Null Then  '300001' Else  (CASE WHEN gb_accountno='" & prvAccountNo & "' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN Prv_acvWExchNo END) End ) AS deducvoucherno,(CASE WHEN gb_accountno='" & prvAccountNo & "' and (gb.gb_dcid=E.trnDcId or trnDcId=0) THEN acvMoney END ) AS deducamt" & vbCrLf
        End If
        ' Only one of @TranDate and @Processdate is referenced, so the caller binds @TranDate
        ' exactly when TranDate is non-empty.
        DataSQL += "," & IIf(TranDate = "", "@Processdate", "@TranDate") & " AS entrydate"
        DataSQL += ",entryno,ge_amount,ge_summarization,receptcnt" & vbCrLf
        DataSQL += ",trnTranKind,trnExchKind,actGroupNo,GBAFlag" & vbCrLf
        DataSQL += ",acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1" & vbCrLf
        DataSQL += ", acmWordNum, acmWorkUnitNo, acmWorkUserNo,acpSubMemo " & vbCrLf
        DataSQL += " Into #MyTempTable " & vbCrLf
        DataSQL += SubSelSql
        ' T here is the #TmpGBA_Main alias; the objectno subquery's T.fiscalyear and T.importrecno
        ' refer to it, and this join gives each line its group's importrecno, ge_amount and
        ' receptcnt.
        DataSQL += " JOIN #TmpGBA_Main T ON T.fiscalyear=acmYear AND T.entryno=gb_entryno AND T.accounttype=gb_accounttype AND T.actGroupNo=acpGroupNo" & vbCrLf
        DataSQL += " WHERE 1=1 "
        ' Lines are ordered so side 1 comes before side 2 within the run.
        DataSQL += " order by dcid ASC,fiscalyear,entryno,accounttype,acpGroupno,budgetno,subprojectno,objectno;" & vbCrLf

        ' Select * maps #MyTempTable columns by position, so the select list above must follow
        ' this column list exactly; a column added to one must be added at the same place in the
        ' other.
        DataSQL += "INSERT INTO GBA2_tagtmbudgetdetail(gf_fiscalyear, gf_agenno, gf_agentype, gf_accounttype, gf_processdate, "
        DataSQL += "gf_processno, gf_importrecno, gf_seqno, gf_accountno, gf_dcid, "
        DataSQL += " gf_budgetyear,gf_budgetsource, gf_budgetno, gf_ordinaryid, gf_subprojectno, gf_objectno, "
        DataSQL += "gf_customeruniversalno, gf_customername,"
        DataSQL += "gf_expanlno, gf_summarization,gf_amount,"
        DataSQL += "gf_upduserno, gf_upddatetime"
        '20100309 add  gh_deducyear,gh_deducvoucherno,gh_deducamt gf_actremitamt(原住所)【回存金額(負值)】--->改為全額暫付還款的金額
        DataSQL += ",gh_deducyear,gh_deducvoucherno,gh_deducamt,ge_entrydate,ge_entryno,ge_amount,ge_summarization,ge_receptcnt"
        DataSQL += ",trnTranKind,trnExchKind,actGroupNo,GBAFlag"
        DataSQL += ",acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1"
        DataSQL += ", acmWordNum, acmWorkUnitNo, acmWorkUserNo,gk_Memo "
        DataSQL += ") " & vbCrLf
        DataSQL += " Select * From #MyTempTable "

        ' The script is returned unexecuted; the deduction comment above does not change any
        ' binding the caller must do.
        getSQL = DataSQL

    End Function

    ''' <summary>
    ''' 取得轉GBA資料
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetActDataForGBADT( _
    Optional ByVal parAcmYear As Integer = Nothing _
    , Optional ByVal parAcvWTranBNo As String = Nothing _
    , Optional ByVal parWorkStatus As enumWorkStatus = enumWorkStatus.View _
    , Optional ByVal parAcvAccKind As String = Nothing _
    , Optional ByVal parWorkDepCode As String = Nothing _
    , Optional ByVal parBgtDepCode As String = Nothing _
    , Optional ByVal parAcmWordNum As String = Nothing _
    , Optional ByVal parAcpGroupNo As String = Nothing _
    , Optional ByVal parOulYear As Integer = Nothing _
    , Optional ByVal parPlanCode As String = Nothing _
    , Optional ByVal parOulCode As String = Nothing _
    , Optional ByVal parWhereTxt As String = Nothing _
    , Optional ByVal parOrderTxt As String = Nothing _
) As DataTable
        Dim DT As DataTable
        Dim SqlCm As New SqlClient.SqlCommand
        ' Like GetWTranBNoDT, this opens its own connection outside any caller transaction.
        Dim Cn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn
        Cn.Open()
        With SqlCm
            .CommandType = CommandType.Text
            .Connection = Cn
            ' The text is built before the year default is applied here, but the builder applies
            ' the same default itself, so the text and the bound @parAcmYear agree.
            .CommandText = GetActDataForGBASql(parAcmYear, parAcvWTranBNo, parWorkStatus, parAcvAccKind, parWorkDepCode, parBgtDepCode, parAcmWordNum, parAcpGroupNo, parOulYear, parPlanCode, parOulCode, parWhereTxt, parOrderTxt)
            If parAcmYear = 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear() '取今年

            .Parameters.Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
            ' The batch key is bound as @parAcvTranBNo. Edit status always references it, so Edit
            ' needs a non-empty key for the text to run.
            If parAcvWTranBNo <> Nothing Then .Parameters.Add(New SqlClient.SqlParameter("@parAcvTranBNo", parAcvWTranBNo))
            If parWorkDepCode <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parWorkDepCode", parWorkDepCode, SqlDbType.VarChar))
            If parBgtDepCode <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parBgtDepCode", parBgtDepCode, SqlDbType.VarChar))
            If parAcvAccKind <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvAccKind", parAcvAccKind, SqlDbType.VarChar))
            If parAcmWordNum <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmWordNum", parAcmWordNum, SqlDbType.VarChar))
            If parAcpGroupNo <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcpGroupNo", parAcpGroupNo, SqlDbType.VarChar))
            ' The outlay year is bound as VarChar and is compared with the stored year by SQL
            ' Server's implicit conversion.
            If parOulYear > 0 Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parOulYear", parOulYear, SqlDbType.VarChar))
            ' A trailing % is added, so plan and outlay codes are matched as prefixes: '12' finds
            ' '12', '123' and '1299'.
            If parPlanCode <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parPlanCode", parPlanCode & "%", SqlDbType.VarChar))
            If parOulCode <> Nothing Then .Parameters.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parOulCode", parOulCode & "%", SqlDbType.VarChar))
        End With
        Try
            DT = ToolsFun.MsDbFun.GetDbTable(SqlCm)
        Catch ex As Exception
            ' Errors are shown through WebMsgFun and not rethrown, so the method returns Nothing
            ' on failure.
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            Cn.Close()
            Cn.Dispose()
        End Try
        Return DT
    End Function

    Public Shared Function GetActDataForGBASql( _
      Optional ByVal parAcmYear As Integer = Nothing _
    , Optional ByVal parAcvWTranBNo As String = Nothing _
    , Optional ByVal parWorkStatus As enumWorkStatus = enumWorkStatus.View _
    , Optional ByVal parAcvAccKind As String = Nothing _
    , Optional ByVal parWorkDepCode As String = Nothing _
    , Optional ByVal parBgtDepCode As String = Nothing _
    , Optional ByVal parAcmWordNum As String = Nothing _
    , Optional ByVal parAcpGroupNo As String = Nothing _
    , Optional ByVal parOulYear As Integer = Nothing _
    , Optional ByVal parPlanCode As String = Nothing _
    , Optional ByVal parOulCode As String = Nothing _
    , Optional ByVal parWhereTxt As String = Nothing _
    , Optional ByVal parOrderTxt As String = Nothing _
    ) As String
        If parAcmYear = 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear() '取今年

        ' The string starts as Nothing; Visual Basic treats Nothing as "" in &=, so the first
        ' append yields plain text.
        Dim vGetActDataForGBASql As String
        ' The display names join code and name with '-' only when both are non-empty, so code '12'
        ' with name 'X' gives '12-X', and with no name just '12'.
        vGetActDataForGBASql &= " Select MyDS.*  , IsNull(MyDS.acvPlanCode,'') + (Case When IsNull(MyDS.acvPlanCode,'') <>'' And IsNull(PN.plnPlanName,'')  <>'' Then  '-' Else '' End) + IsNull(PN.plnPlanName,'') as plnPlanName  , IsNull(MyDS.acvOutlayCode,'') + (Case When IsNull(MyDS.acvOutlayCode,'') <>'' And IsNull(O.oulOutlayName,'')  <>'' Then  '-' Else '' End) + IsNull(O.oulOutlayName,'') as oulOutlayName  , BO.orgName, AK.accKindName , SelectFlag, acvExchNo, acvExchNo1  "
        vGetActDataForGBASql &= " From ( "
        vGetActDataForGBASql &= " SELECT PV.acmYear,ISNULL(P.acpGroupNo,'') AS acpGroupNo,ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        vGetActDataForGBASql &= ",P.acpMemo,P.acpPayCnt" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=PV.acmNo And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        vGetActDataForGBASql &= "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=PV.acmNo And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        vGetActDataForGBASql &= ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0') As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        ' The level-3 and level-4 lookups take the longest matching plan code whose level range
        ' covers 3 or 4 respectively, and prefix its alias to the name.
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo,'') + '-' + plnPlanName FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(PVB.acvOutlayYear, PV.acvOutlayYear)   AND IsNull(PVB.acvPlanCode,PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 3 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS WorkPlanName "
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo1,'') + '-' + plnPlanName FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(PVB.acvOutlayYear, PV.acvOutlayYear)   AND IsNull(PVB.acvPlanCode,PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 4 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS SubPlanName "
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo,'') FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(PVB.acvOutlayYear, PV.acvOutlayYear)   AND IsNull(PVB.acvPlanCode,PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 3 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS WorkPlanCode "
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo1,'') FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(PVB.acvOutlayYear, PV.acvOutlayYear)   AND IsNull(PVB.acvPlanCode,PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 4 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS SubPlanCode "
        vGetActDataForGBASql &= ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,NULL AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag" & vbCrLf
        vGetActDataForGBASql &= " ,ISNULL(PV.acvTranBNo,'') As acvTranBNo, PV.acvTranID "
        vGetActDataForGBASql &= " , PV.acvExchNo, Null As acvExchNo1 "
        vGetActDataForGBASql &= " , PV.acvWTranBNo, PV.acvWTranID, PV.acvWTranDTime, PV.acvWTranUser, PV.acvWExchNo, Null As acvWTranID1, Null As acvWExchNo1 " & vbCrLf
        ' actPayVisa lines are always selectable; actPayVisa1 lines compute this flag below.
        vGetActDataForGBASql &= " , '1' As SelectFlag "
        ' actKeys joins all key parts with ':' and ends in ':0:0' for the missing second pair, for
        ' example '98:1:2:0:0:0:0:98:5:1:0:0'.
        vGetActDataForGBASql &= ", LTrim(PV.acmYear) +':'+ LTrim(PV.acmNo) +':'+ LTrim(PV.acvNo) +':'+ LTrim(PV.acmNo1) +':'+ LTrim(PV.acvNo1) +':'+ LTrim(PV.acmNo2) +':'+ LTrim(PV.acvNo2) +':'+ LTrim(PV.acpPayYear) +':'+ LTrim(PV.acpPayNo) +':'+ LTrim(PV.acvSubNo) +':0:0' AS actKeys" & vbCrLf
        vGetActDataForGBASql &= " FROM ActPayVisa PV Join ActPay P ON PV.acmYear=@parAcmYear "
        vGetActDataForGBASql &= " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        vGetActDataForGBASql &= " LEFT OUTER JOIN" & vbCrLf
        vGetActDataForGBASql &= " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And PVB.acmNo=PV.acmNo And PVB.acvNo=PV.acvNo" & vbCrLf
        vGetActDataForGBASql &= " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        vGetActDataForGBASql &= " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        vGetActDataForGBASql &= " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        vGetActDataForGBASql &= " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        vGetActDataForGBASql &= " JOIN GBA2_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0'))" & vbCrLf
        vGetActDataForGBASql &= " AND IsNull(T.trnBgtKindSet,'') = (Case When ISNULL(M.acmBgtKind,'0')='1' And ISNULL(PV.acvPrePayFlag,'0')='0' Then IsNull(NullIF(PV.acvBgtKindSet,''),'2') Else IsNull(T.trnBgtKindSet,'') End )" & vbCrLf
        vGetActDataForGBASql &= "  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV.acvMoney<0 THEN '1' ELSE '0' END)) " & vbCrLf
        vGetActDataForGBASql &= " WHERE 1=1 " & vbCrLf
        ' Only non-zero lines on passed pay records are offered, and records with extra payment or
        ' product-visa kinds need a group number.
        vGetActDataForGBASql &= " And PV.acvMoney <>0  " & vbCrLf
        vGetActDataForGBASql &= " And IsNull(P.acpPassFlag,'0')='1' " & vbCrLf
        vGetActDataForGBASql &= " And ( " & vbCrLf & _
                                 "       ((IsNull(P.acpEtcPayment,'0')<>'0' Or IsNull(P.acpProdVisaKind,'0')<>'0') And IsNull(P.acpGroupNo,'')<>'') " & vbCrLf & _
                                 "       Or (IsNull(P.acpEtcPayment,'0')='0' And IsNull(P.acpProdVisaKind,'0')='0') " & vbCrLf & _
                                 "       ) " & vbCrLf
        ' Add shows only lines that have no batch key and no exchange number. Edit also shows
        ' lines already in the given batch. View shows everything, or only the given batch when a
        ' key is passed.
        If parWorkStatus = enumWorkStatus.Add Then
            vGetActDataForGBASql &= " AND   (IsNull(PV.acvWTranBNo,'') = ''  And IsNull(PV.acvWExchNo,'')=''  )  "
        ElseIf parWorkStatus = enumWorkStatus.Edit Then
            vGetActDataForGBASql &= " AND ( (PV.acvWTranBNo =@parAcvTranBNo) Or (IsNull(PV.acvWTranBNo,'') = ''  And IsNull(PV.acvWExchNo,'')='' ))  "
        Else
            If parAcvWTranBNo <> Nothing Then vGetActDataForGBASql &= " AND  (PV.acvWTranBNo =@parAcvTranBNo)   "
        End If
        If parAcvAccKind <> Nothing Then vGetActDataForGBASql &= " And ISNULL(PVB.acvAccKind,PV.acvAccKind)=@parAcvAccKind " & vbCrLf
        If parWorkDepCode <> Nothing Then vGetActDataForGBASql &= " And M.acmWorkUnitNo = @parWorkDepCode " & vbCrLf
        If parBgtDepCode <> Nothing Then vGetActDataForGBASql &= " And PV.acvBgtDepCode = @parBgtDepCode " & vbCrLf
        If parAcmWordNum <> Nothing Then vGetActDataForGBASql &= " And ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum)=@parAcmWordNum " & vbCrLf
        If parAcpGroupNo <> Nothing Then vGetActDataForGBASql &= " And P.acpGroupNo =@parAcpGroupNo " & vbCrLf
        If parOulYear > 0 Then vGetActDataForGBASql &= " And ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear)=@parOulYear " & vbCrLf
        If parPlanCode <> Nothing Then vGetActDataForGBASql &= " And ISNULL(PVB.acvPlanCode,PV.acvPlanCode) Like @parPlanCode " & vbCrLf
        If parOulCode <> Nothing Then vGetActDataForGBASql &= " And ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) Like @parOulCode " & vbCrLf
        vGetActDataForGBASql &= " UNION ALL " & vbCrLf
        vGetActDataForGBASql &= " SELECT PV1.acmYear,ISNULL(P1.acpGroupNo,'')  AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo " & vbCrLf
        ' A zero acvMoney is replaced by the negated adjustment, so acvMoney 0 with acvAdjustMoney
        ' 150 shows -150.
        vGetActDataForGBASql &= " , IsNull(NullIF(PV1.acvMoney, 0), PV1.acvAdjustMoney * -1) As acvMoney "
        vGetActDataForGBASql &= "  ,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=PV1.acmNo And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        vGetActDataForGBASql &= "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=PV1.acmNo And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        vGetActDataForGBASql &= ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo,'') + '-' + plnPlanName FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(IsNull(PV1B.acvOutlayYear ,PV1.acvOutlayYear), PV.acvOutlayYear )  AND IsNull( IsNull(PV1B.acvPlanCode,PV1.acvPlanCode), PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 3 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS WorkPlanName "
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo1,'') + '-' + plnPlanName FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(IsNull(PV1B.acvOutlayYear ,PV1.acvOutlayYear), PV.acvOutlayYear )   AND  IsNull( IsNull(PV1B.acvPlanCode,PV1.acvPlanCode), PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 4 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS SubPlanName "
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo,'') FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(IsNull(PV1B.acvOutlayYear ,PV1.acvOutlayYear), PV.acvOutlayYear )   AND  IsNull( IsNull(PV1B.acvPlanCode,PV1.acvPlanCode), PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 3 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS WorkPlanCode "
        vGetActDataForGBASql &= ", (SELECT TOP 1 IsNull(PN.plnAliasNo1,'') FROM codPlanCode PN  WHERE PN.codCodeVer = IsNull(IsNull(PV1B.acvOutlayYear ,PV1.acvOutlayYear), PV.acvOutlayYear )   AND  IsNull( IsNull(PV1B.acvPlanCode,PV1.acvPlanCode), PV.acvPlanCode) Like PN.plnPlanCode + '%'   And 4 Between PN.plnLevel And IsNull(PN.plnLevelEnd, PN.plnLevel)  ORDER BY   PN.plnPlanCode DESC)  AS SubPlanCode "
        vGetActDataForGBASql &= ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag" & vbCrLf
        vGetActDataForGBASql &= ",ISNULL(PV1.acvTranBNo,'') As acvTranBNo , PV1.acvTranID"
        vGetActDataForGBASql &= " , PV1.acvExchNo, PV1.acvExchNo1  "
        vGetActDataForGBASql &= " , PV1.acvWTranBNo, PV1.acvWTranID, PV1.acvWTranDTime, PV1.acvWTranUser, PV1.acvWExchNo,PV1.acvWTranID1, PV1.acvWExchNo1 " & vbCrLf
        ' An adjustment line is unselectable ('0') while its originating actPayVisa line still has
        ' no exchange number; lines without acpPayNo1 stay selectable.
        vGetActDataForGBASql &= " , (Case When PV1.acpPayNo1 is Null Then '1' When IsNull(PV1.acpPayNo1 ,'')<>'' And IsNull(PV.acvWExchNo ,'')='' Then '0' Else '1' End ) As SelectFlag "
        ' Missing second-level numbers are written as 0, so actKeys always has twelve parts in
        ' both branches.
        vGetActDataForGBASql &= ", LTrim(PV1.acmYear) +':'+ LTrim(PV1.acmNo) +':'+ LTrim(PV1.acvNo) +':'+ LTrim(PV1.acmNo1) +':'+ LTrim(PV1.acvNo1) +':'+ LTrim(PV1.acmNo2) +':'+ LTrim(PV1.acvNo2) +':'+ LTrim(PV1.acpPayYear) +':'+ LTrim(PV1.acpPayNo) +':'+ LTrim(PV1.acvSubNo) +':'+ LTrim(IsNull(PV1.acpPayNo1,0)) +':'+ LTrim(IsNull(PV1.acvSubNo1,0)) AS actKeys" & vbCrLf
        vGetActDataForGBASql &= " FROM ActPayVisa1 PV1 Join ActPay1 P1 ON PV1.acmYear=@parAcmYear "
        vGetActDataForGBASql &= " And  P1.acmYear=IsNull(P1.acpPayYear1, P1.acpPayYear) AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv, PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf
        vGetActDataForGBASql &= " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf

        vGetActDataForGBASql &= " LEFT OUTER JOIN" & vbCrLf
        vGetActDataForGBASql &= " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And PV1B.acmNo=PV1.acmNo And PV1B.acvNo=PV1.acvNo" & vbCrLf
        vGetActDataForGBASql &= " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        vGetActDataForGBASql &= " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        vGetActDataForGBASql &= " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        vGetActDataForGBASql &= " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        vGetActDataForGBASql &= " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) "
        vGetActDataForGBASql &= " JOIN (ActPayVisa PV Join ActPay P ON   PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo) =P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        vGetActDataForGBASql &= "   ON PV1.acmYear=PV.acmYear And  PV1.acmNo= PV.acmNo   And PV1.acvNo=PV.acvNo   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf

        vGetActDataForGBASql &= " JOIN GBA2_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        vGetActDataForGBASql &= "  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV1.acvMoney<0 THEN '1' ELSE '0' END)) " & vbCrLf

        vGetActDataForGBASql &= " WHERE 1=1 " & vbCrLf
        ' A line is dropped only when both its amount and its adjustment are zero or NULL.
        vGetActDataForGBASql &= " And Not ( IsNull(PV1.acvMoney,0) = 0 And Isnull(PV1.acvAdjustMoney,0) = 0) "
        vGetActDataForGBASql &= " And IsNull(P1.acpPassFlag,'0')='1' " & vbCrLf
        If parWorkStatus = enumWorkStatus.Add Then
            vGetActDataForGBASql &= " AND   (IsNull(PV1.acvWTranBNo,'') = ''  And IsNull(PV1.acvWExchNo,'')=''  )  "
        ElseIf parWorkStatus = enumWorkStatus.Edit Then
            vGetActDataForGBASql &= " AND ( (PV1.acvWTranBNo =@parAcvTranBNo) Or (IsNull(PV1.acvWTranBNo,'') = ''  And IsNull(PV1.acvWExchNo,'')='' ))  "
        Else
            If parAcvWTranBNo <> Nothing Then vGetActDataForGBASql &= " AND  (PV1.acvWTranBNo =@parAcvTranBNo)   "
        End If
        If parAcvAccKind <> Nothing Then vGetActDataForGBASql &= " And ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind)  =@parAcvAccKind " & vbCrLf
        If parWorkDepCode <> Nothing Then vGetActDataForGBASql &= " And M.acmWorkUnitNo=@parWorkDepCode " & vbCrLf
        If parBgtDepCode <> Nothing Then vGetActDataForGBASql &= " And IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode)  =@parBgtDepCode " & vbCrLf
        If parAcmWordNum <> Nothing Then vGetActDataForGBASql &= " And ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum)=@parAcmWordNum " & vbCrLf
        If parAcpGroupNo <> Nothing Then vGetActDataForGBASql &= " And P1.acpGroupNo =@parAcpGroupNo " & vbCrLf
        If parOulYear > 0 Then vGetActDataForGBASql &= " And ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) =@parOulYear " & vbCrLf
        If parPlanCode <> Nothing Then vGetActDataForGBASql &= " And ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) Like @parPlanCode " & vbCrLf
        If parOulCode <> Nothing Then vGetActDataForGBASql &= " And ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) Like @parOulCode " & vbCrLf
        vGetActDataForGBASql &= " ) MyDS "
        ' Names come from exact code matches, so a plan or outlay code with no entry leaves the
        ' name empty and the display column shows only the code.
        vGetActDataForGBASql &= " Left Join codPlanCode PN On PN.codCodeVer=MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode  "
        vGetActDataForGBASql &= " Left Join codOutlayCode O On O.codCodeVer=MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode  "
        vGetActDataForGBASql &= " Left Join codAccKindName AK On AK.accKind=MyDS.acvAccKind    "
        vGetActDataForGBASql &= " Left Join codBgtOrigin BO On BO.orgCode=MyDS.acvBgtSourceCode "
        vGetActDataForGBASql &= " Where 1=1 " & vbCrLf
        ' parWhereTxt is appended verbatim to the outer query, must start with And, and may use
        ' any MyDS column.
        If parWhereTxt <> Nothing Then vGetActDataForGBASql &= parWhereTxt

        ' The batch key always sorts first, so parOrderTxt can only add later sort keys. A value
        ' such as ", acmWordNum" is appended as is, and "acmWordNum" gets a comma put in front.
        vGetActDataForGBASql &= " Order By  acvWTranBNo Desc "
        If parOrderTxt <> Nothing Then
            If Left(Trim(parOrderTxt), 1) = "," Then '如果第一個字是逗點則 Order by之後不加逗點,因為在UserControl的Order by \r\n 拼出來後 還會在多一個逗點
                vGetActDataForGBASql &= parOrderTxt
            Else
                vGetActDataForGBASql &= " ," & parOrderTxt
            End If
        Else
            ' Blank group numbers are replaced by 'zzzzzzzzzz' for sorting, so lines without a
            ' group come after the grouped ones.
            vGetActDataForGBASql &= " , (Case When Left(acpGroupNo,1)<>'' Then acpGroupNo Else 'zzzzzzzzzz' End)  Asc, acmWordNum Asc "
        End If

        Return vGetActDataForGBASql
    End Function

    ''' <summary>
    ''' Chooses the work-status filter in GetActDataForGBASql; View, the default, applies no status
    ''' filter of its own.
    ''' </summary>
    Public Enum enumWorkStatus
        Add = 1
        Edit = 2
        View = 3
    End Enum
#End Region

End Class
