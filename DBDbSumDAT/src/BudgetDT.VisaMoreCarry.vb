' Carries rows of one account period forward into a new year and number for three table pairs:
' actVisa, actVisa1 and actVisa2, each with a matching "More" table. For each pair, the column
' list is read from the More table's schema and two SELECT lists are built from it. Those lists
' feed two INSERT…SELECT statements, which are appended to one SQL batch. Rows whose budget year
' is later than the new year are copied back into the More table under the new period, and rows
' whose budget year equals the new year go into the main table. All six statements run together in
' one call at the end, on the connection and transaction passed in.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class BudgetDT

    ''' <summary>
    ''' The old period (parAcmYear, parAcmNo) selects the source rows, and the new period
    ''' (parNewAcmYear, parNewAcmNo) is written into the copies. parSqlCn and parSqlTrans are handed
    ''' to every database call, so the schema reads and the final batch share one connection and
    ''' transaction.
    ''' </summary>
    Public Shared Function ActVisaMoreToNexYear(ByVal parAcmYear As Int32, ByVal parAcmNo As Int32, ByVal parNewAcmYear As Int32, ByVal parNewAcmNo As Int32, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        Dim CmdStr As String
        Dim rsDt As DataTable

        Dim iCol As Int32
        Dim Items As String
        ' SqlColName is the shared column list. SqlColValNewAcmNo is the SELECT list for rows kept
        ' in the More table, and SqlColVal is the one for rows sent to the main table. All three
        ' keep the same column order, so each value lines up with its name.
        Dim SqlColName As String, SqlColVal As String, SqlColValNewAcmNo As String
        Dim SqlCreateTmp1 As String
        Dim TempTblName As String

        SqlCreateTmp1 = ""
        TempTblName = ""
        Items = ""

        ' The condition 1=2 returns no rows, so the call yields only the column layout of
        ' actVisaMore, which drives the lists built below.
        CmdStr = " Select * From actVisaMore Where 1=2 "
        rsDt = ToolsFun.MsDbFun.GetDbTable(CmdStr, Nothing, parSqlCn, parSqlTrans, -1)
        iCol = 0

        With rsDt
            For iCol = 0 To rsDt.Columns.Count - 1
                ' On this first pass SqlColName and the two value lists start unset. VB compares
                ' an unset String equal to "", so no comma is written before the first item.
                If SqlColName <> "" Then SqlColName = SqlColName & ", "
                SqlColName = SqlColName & rsDt.Columns.Item(iCol).ColumnName

                ' Column names are compared in lower case, so acmYear matches in any casing. The
                ' year column gets the new year as a numeric literal in both lists.
                If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmYear") Then
                    If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                    SqlColValNewAcmNo = SqlColValNewAcmNo & parNewAcmYear
                    If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                    SqlColVal = SqlColVal & parNewAcmYear
                Else
                    ' Both acmNo and acmNoPrv receive parNewAcmNo, so in every copied row the two
                    ' columns hold the same new number.
                    If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmNo") _
                   OrElse LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmNoPrv") Then
                        If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                        SqlColValNewAcmNo = SqlColValNewAcmNo & parNewAcmNo
                        If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                        SqlColVal = SqlColVal & parNewAcmNo
                    Else
                        ' This flag is the only column whose value differs between the two lists:
                        ' '1' for rows kept in the More table and '0' for rows placed in the main
                        ' table.
                        If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acvNextYearFlag") Then
                            If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                            SqlColValNewAcmNo = SqlColValNewAcmNo & "'" & "1" & "'"
                            If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                            SqlColVal = SqlColVal & "'" & "0" & "'"
                        Else
                            ' Any other column is selected by its own name, so its stored value is
                            ' copied unchanged.
                            If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                            SqlColValNewAcmNo = SqlColValNewAcmNo & rsDt.Columns.Item(iCol).ColumnName
                            If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                            SqlColVal = SqlColVal & rsDt.Columns.Item(iCol).ColumnName
                        End If
                    End If
                End If
            Next
        End With

        Items = "actVisa"
        TempTblName = Items & "More"

        ' Copies rows of the old period whose budget year is later than the new year; acmYear
        ' stands in for the budget year when acvBgtYear is NULL. Example with old 2023/5 and new
        ' 2024/1: a row with acvBgtYear 2026 is copied as 2024/1 with flag '1'. A row with
        ' acvBgtYear NULL and acmYear 2023 yields 2023, so neither statement copies it.
        SqlCreateTmp1 = SqlCreateTmp1 & " Insert Into " & Items & "More (" & vbNewLine & _
               "               " & SqlColName & vbNewLine & _
               "               ) " & vbNewLine & _
               "       Select " & vbNewLine & _
               "               " & SqlColValNewAcmNo & vbNewLine & _
               "           From " & TempTblName & vbNewLine & _
               "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And IsNull(acvBgtYear, acmYear) > " & parNewAcmYear

        ' Uses the same source filter with equality instead. In the example, a row with acvBgtYear
        ' 2024 lands in actVisa as 2024/1 with flag '0'. The column list comes from actVisaMore,
        ' so each of its columns must also exist in actVisa under the same name. Statements are
        ' joined with "; " into one batch string.
        SqlCreateTmp1 = SqlCreateTmp1 & "; Insert Into " & Items & " (" & vbNewLine & _
               "               " & SqlColName & vbNewLine & _
               "               ) " & vbNewLine & _
               "       Select " & vbNewLine & _
               "               " & SqlColVal & vbNewLine & _
               "           From  " & TempTblName & vbNewLine & _
               "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And IsNull(acvBgtYear, acmYear) = " & parNewAcmYear

        ' The same schema read and list building repeat for actVisa1More, whose columns may differ
        ' from those of actVisaMore.
        CmdStr = " Select * From actVisa1More Where 1=2 "
        rsDt = ToolsFun.MsDbFun.GetDbTable(CmdStr, Nothing, parSqlCn, parSqlTrans, -1)

        Items = "actVisa1"
        TempTblName = Items & "More"
        ' The lists must be cleared because the loop only appends. Otherwise the actVisaMore
        ' columns left over would be mixed into the actVisa1 statements.
        SqlColVal = ""
        SqlColValNewAcmNo = ""
        SqlColName = ""
        With rsDt
            For iCol = 0 To rsDt.Columns.Count - 1
                If SqlColName <> "" Then SqlColName = SqlColName & ", "
                SqlColName = SqlColName & rsDt.Columns.Item(iCol).ColumnName

                If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmYear") Then
                    If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                    SqlColValNewAcmNo = SqlColValNewAcmNo & parNewAcmYear
                    If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                    SqlColVal = SqlColVal & parNewAcmYear
                Else
                    If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmNo") _
                   OrElse LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmNoPrv") Then
                        If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                        SqlColValNewAcmNo = SqlColValNewAcmNo & parNewAcmNo
                        If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                        SqlColVal = SqlColVal & parNewAcmNo
                    Else
                        If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acvNextYearFlag") Then
                            If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                            SqlColValNewAcmNo = SqlColValNewAcmNo & "'" & "1" & "'"
                            If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                            SqlColVal = SqlColVal & "'" & "0" & "'"
                        Else
                            If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                            SqlColValNewAcmNo = SqlColValNewAcmNo & rsDt.Columns.Item(iCol).ColumnName
                            If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                            SqlColVal = SqlColVal & rsDt.Columns.Item(iCol).ColumnName
                        End If
                    End If
                End If
            Next
        End With

        ' Same pair of statements as for actVisa, with actVisa1More as both source and first
        ' target, and actVisa1 as the second target.
        SqlCreateTmp1 = SqlCreateTmp1 & "; Insert Into " & Items & "More (" & vbNewLine & _
               "               " & SqlColName & vbNewLine & _
               "               ) " & vbNewLine & _
               "       Select " & vbNewLine & _
               "               " & SqlColValNewAcmNo & vbNewLine & _
               "           From " & TempTblName & vbNewLine & _
               "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And IsNull(acvBgtYear, acmYear) > " & parNewAcmYear

        SqlCreateTmp1 = SqlCreateTmp1 & "; Insert Into " & Items & " (" & vbNewLine & _
               "               " & SqlColName & vbNewLine & _
               "               ) " & vbNewLine & _
               "       Select " & vbNewLine & _
               "               " & SqlColVal & vbNewLine & _
               "           From " & TempTblName & vbNewLine & _
               "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And IsNull(acvBgtYear, acmYear) = " & parNewAcmYear

        ' Third and last table pair, actVisa2More and actVisa2, handled the same way with freshly
        ' read columns.
        CmdStr = " Select * From actVisa2More Where 1=2 "
        rsDt = ToolsFun.MsDbFun.GetDbTable(CmdStr, Nothing, parSqlCn, parSqlTrans, -1)

        SqlColVal = ""
        SqlColName = ""
        SqlColValNewAcmNo = ""
        Items = "actVisa2"
        TempTblName = Items & "More"
        With rsDt
            For iCol = 0 To rsDt.Columns.Count - 1
                If SqlColName <> "" Then SqlColName = SqlColName & ", "
                SqlColName = SqlColName & rsDt.Columns.Item(iCol).ColumnName

                If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmYear") Then
                    If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                    SqlColValNewAcmNo = SqlColValNewAcmNo & parNewAcmYear
                    If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                    SqlColVal = SqlColVal & parNewAcmYear
                Else
                    If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmNo") _
                   OrElse LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acmNoPrv") Then
                        If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                        SqlColValNewAcmNo = SqlColValNewAcmNo & parNewAcmNo
                        If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                        SqlColVal = SqlColVal & parNewAcmNo
                    Else
                        If LCase(rsDt.Columns.Item(iCol).ColumnName) = LCase("acvNextYearFlag") Then
                            If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                            SqlColValNewAcmNo = SqlColValNewAcmNo & "'" & "1" & "'"
                            If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                            SqlColVal = SqlColVal & "'" & "0" & "'"
                        Else
                            If SqlColValNewAcmNo <> "" Then SqlColValNewAcmNo = SqlColValNewAcmNo & ", "
                            SqlColValNewAcmNo = SqlColValNewAcmNo & rsDt.Columns.Item(iCol).ColumnName
                            If SqlColVal <> "" Then SqlColVal = SqlColVal & ", "
                            SqlColVal = SqlColVal & rsDt.Columns.Item(iCol).ColumnName
                        End If
                    End If
                End If
            Next
        End With

        SqlCreateTmp1 = SqlCreateTmp1 & "; Insert Into " & Items & "More (" & vbNewLine & _
               "               " & SqlColName & vbNewLine & _
               "               ) " & vbNewLine & _
               "       Select " & vbNewLine & _
               "               " & SqlColValNewAcmNo & vbNewLine & _
               "           From " & TempTblName & vbNewLine & _
               "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And IsNull(acvBgtYear, acmYear) > " & parNewAcmYear

        ' The extra vbNewLine before the separator only changes the layout of the batch text, not
        ' its meaning.
        SqlCreateTmp1 = SqlCreateTmp1 & vbNewLine & "; Insert Into " & Items & " (" & vbNewLine & _
               "               " & SqlColName & vbNewLine & _
               "               ) " & vbNewLine & _
               "       Select " & vbNewLine & _
               "               " & SqlColVal & vbNewLine & _
               "           From " & TempTblName & vbNewLine & _
               "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And IsNull(acvBgtYear, acmYear) = " & parNewAcmYear

        ' Nothing is written before this call. All six INSERT statements run as one batch in the
        ' order they were appended, so each More-table copy runs before the matching main-table
        ' insert. Any exception is thrown on to the caller.
        Try
            ToolsFun.MsDbFun.GetDbExec(SqlCreateTmp1, Nothing, parSqlCn, parSqlTrans, -1)
        Catch ex As Exception
            Throw ex
        End Try

    End Function


End Class
