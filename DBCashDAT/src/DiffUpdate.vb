Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports ToolsFun
''' <summary>
''' Shared helpers that keep the cashDtl tables (suffix cnPhase) in step with voucher lines and
''' refresh cashMain counts and totals. Each ...Sql function builds a statement and the matching
''' ...Data or ...DT method binds its parameters and runs it, so parameter names must stay the same
''' in both.
''' </summary>
Public Class DiffUpdate
    ' 新增
    Public Shared Function InsertCashAddSql(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "") As String
        ' Rows go in with acpPayNo1 and acvSubNo1 set to 0. DeleteCashReduceSql removes only rows
        ' with acpPayNo1 = 0, so both work on the same part of cashDtl.
        Dim strSQL As String = "INSERT cashDtl" & cnPhase & " (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, " & vbCrLf & _
                  "                          acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, csmOrderFlag) " & vbCrLf
        ' The select is wrapped in derived table DL so the batch filter below can test csmYear and
        ' csmNo, which only exist once the subqueries have run.
        strSQL &= "SELECT * " & vbCrLf & _
                  "FROM( " & vbCrLf
        ' Picks voucher lines that have no detail row yet; the LEFT JOIN with CD.csmNo IS NULL
        ' does that. The EXISTS limits it to payments that already have at least one detail row,
        ' and the batch year, number and order flag are copied from such a row, so a new line
        ' joins its payment's batch. Payments with no detail row at all are not added here.
        ' Running it again inserts nothing more, since the new rows then match the join.
        strSQL &= "	SELECT " & vbCrLf & _
                  "	(SELECT TOP 1 csmYear FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				 where CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo  " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo) as csmYear " & vbCrLf & _
                  "	,(SELECT TOP 1 csmNo FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				 where CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo) as csmNo " & vbCrLf & _
                  "	,PV.acmYear,PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2 " & vbCrLf & _
                  "	,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo " & vbCrLf & _
                  "	,0 as acpPayNo1,0 AS acvSubNo1,PV.acmNoPrv " & vbCrLf & _
                  "	,(SELECT TOP 1 csmOrderFlag FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				 where CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo  " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo) as csmOrderFlag " & vbCrLf & _
                  "	FROM actPayVisa PV " & vbCrLf & _
                  "  INNER JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                  "	--     JOIN Inserted D ON D.acmYear=PV.acmYear AND D.acmNo=PV.acmNo " & vbCrLf & _
                  "	--                        AND D.acpPayYear=PV.acpPayYear AND D.acpPayNo=PV.acpPayNo " & vbCrLf & _
                  "	LEFT OUTER JOIN cashDtl" & cnPhase & " CD " & vbCrLf & _
                  "	ON CD.acmYear=PV.acmYear " & vbCrLf & _
                  "	  AND CD.acmNo=PV.acmNo  AND CD.acvNo=PV.acvNo " & vbCrLf & _
                  "	  AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 " & vbCrLf & _
                  "	  AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                  "	  AND CD.acpPayYear=PV.acpPayYear " & vbCrLf & _
                  "	  AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                  "	  AND CD.acpPayNo1=0 AND CD.acvSubNo1=0 " & vbCrLf & _
                  "	WHERE CD.csmNo IS NULL AND EXISTS (SELECT * FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				  WHERE CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo  " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo) " & vbCrLf
        ' WHERE 1=1 is always true and gives the optional filters a clause to attach to, so each
        ' one can start with AND whether or not the other is added. With neither filter, every row
        ' that DL produces is inserted.
        strSQL &= ") DL " & vbCrLf & _
                  "WHERE 1=1 " & vbCrLf
        ' A zero csmYear or csmNo leaves that filter out, so with both zero every batch is brought
        ' in step. The data method still binds the parameter, as DBNull, and the statement then
        ' does not use it.
        If csmYear <> 0 Then
            ' csmYear here is the column of DL, the year copied from an existing detail row of the
            ' same payment. The filter therefore picks new lines whose payment already sits in a
            ' batch of that year. Example: csmYear 2 and csmNo 0 adds the missing lines of every
            ' batch in year 2.
            strSQL &= " AND csmYear=@parcsmYear " & vbCrLf
        End If
        If csmNo <> 0 Then
            ' This last clause ends without a line break, so any text appended after it must begin
            ' with a space. Example: csmYear 2 and csmNo 5 keep both filters, and only lines
            ' joining batch 2/5 are inserted.
            strSQL &= " AND csmNo=@parcsmNo "
        End If
        Return strSQL
    End Function
    ''' <summary>
    ''' Runs InsertCashAddSql. Returns "Y" on success and rethrows any failure. csmYear and csmNo
    ''' are bound as SmallInt, so they must fit in -32768 to 32767.
    ''' </summary>
    Public Shared Function InsertCashAddData(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, _
                                 Optional cnPhase As String = "", _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' PCol collects the bound parameters before the SQL text exists. Both are handed to
        ' CheckConnection in one call, and the text is built from the same csmYear and csmNo
        ' values used here.
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        ' The type is fixed-length, so the size argument of 0 has no effect. Only the type limits
        ' the values that can be sent.
        SParm = New SqlParameter("@parcsmYear", SqlDbType.SmallInt, 0)
        ' IIf evaluates both branches and returns Object, so the Integer is boxed. Example:
        ' csmYear 7 binds 7, while csmYear 0 binds DBNull.Value.
        SParm.Value = IIf(csmYear <> 0, csmYear, DBNull.Value)
        PCol.Add(SParm)
        SParm = New SqlParameter("@parcsmNo", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmNo <> 0, csmNo, DBNull.Value)
        PCol.Add(SParm)

        ' Commit, rollback and disposal of the command and connection happen in this method only
        ' when IsTrans is True. Otherwise the caller's transaction stays open, and the caller
        ' commits or rolls back.
        Dim IsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, PCol, InsertCashAddSql(csmYear, csmNo, cnPhase))
        Try
            ' The result of GetDBVal does not decide the return value. Any run that raises no
            ' exception gives "Y", even when no row was inserted.
            Dim RecCnt As String = GetDBVal(parSqlCm)
            If IsTrans Then
                ' The commit happens only when this call set up its own transaction. If the
                ' statement throws, control skips this line and goes to the Catch block.
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' When this call owns the transaction, the insert is rolled back before the exception
            ' is rethrown. When the caller owns it, nothing is undone here, and rolling back is
            ' left to the caller.
            If IsTrans Then
                parSqlTrans.Rollback()
                Throw ex
            End If
            ' This line is reached only when the caller owns the transaction. The exception goes
            ' back to the caller with that transaction still open.
            Throw ex
        Finally
            ' Finally runs after both the Return and a rethrow. Only a command and connection that
            ' this call owns are released. A caller that passes its own can reuse them for the
            ' next step in the same transaction, such as DeleteCashReduceData after this insert.
            If IsTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function

    ' 被刪除
    Public Shared Function DeleteCashReduceSql(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "") As String
        ' The lines below that start with -- are SQL comments. Each one ends with vbCrLf, which
        ' closes the comment, so removing one of those line breaks would turn the rest of the
        ' statement into comment text.
        Dim strSQL As String
        ' Deletes detail rows with acpPayNo1 = 0 that no longer have a matching actPayVisa line.
        ' The RIGHT JOIN keeps every detail row, and PV.acmNo IS NULL picks those without a
        ' partner. Rows with acpPayNo1 > 0 are left for DeleteCash1ReduceSql.
        strSQL = "DELETE cashDtl" & cnPhase & " " & vbCrLf & _
                 "FROM actPayVisa PV " & vbCrLf & _
                 "--     JOIN deleted D ON D.acmYear=PV.acmYear AND D.acmNo=PV.acmNo " & vbCrLf & _
                 "--                        AND D.acpPayYear=PV.acpPayYear AND D.acpPayNo=PV.acpPayNo " & vbCrLf & _
                 "RIGHT OUTER JOIN cashDtl" & cnPhase & " CD " & vbCrLf & _
                 "ON CD.acmYear=PV.acmYear " & vbCrLf & _
                 "  AND " & vbCrLf & _
                 "      CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo " & vbCrLf & _
                 "  AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 " & vbCrLf & _
                 "  AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                 "  AND CD.acpPayYear=PV.acpPayYear " & vbCrLf & _
                 "  AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                 "  AND CD.acpPayNo1=0 AND CD.acvSubNo1=0 " & vbCrLf & _
                 "WHERE PV.acmNo IS NULL AND CD.acpPayNo1=0 " & vbCrLf
        ' Zero drops the filter here too, so with both zero, unmatched rows are removed from every
        ' batch.
        If csmYear <> 0 Then
            ' The filter is ANDed onto the unmatched-row test, so it narrows the delete to the
            ' chosen batch rather than widening it. Example: csmYear 2 with csmNo 0 deletes
            ' unmatched rows from every batch of year 2.
            strSQL &= " AND csmYear=@parcsmYear " & vbCrLf
        End If
        If csmNo <> 0 Then
            ' No line break follows this last clause, so any later addition needs a leading space.
            strSQL &= " AND csmNo=@parcsmNo "
        End If
        ' When the delete runs before UpdateCashMainDT in the same transaction, the later count no
        ' longer includes the removed rows.
        Return strSQL
    End Function
    ''' <summary>
    ''' Runs DeleteCashReduceSql, with the same return, parameter and transaction rules as
    ''' InsertCashAddData.
    ''' </summary>
    Public Shared Function DeleteCashReduceData(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "", _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' The binding is the same as in InsertCashAddData: a zero binds DBNull, and
        ' DeleteCashReduceSql leaves the matching filter out.
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        SParm = New SqlParameter("@parcsmYear", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmYear <> 0, csmYear, DBNull.Value)
        PCol.Add(SParm)
        SParm = New SqlParameter("@parcsmNo", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmNo <> 0, csmNo, DBNull.Value)
        PCol.Add(SParm)

        ' The SQL is generated from the same csmYear and csmNo as the parameters above, so a
        ' placeholder appears in the text only when its value is non-zero.
        Dim IsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, PCol, DeleteCashReduceSql(csmYear, csmNo, cnPhase))
        Try

            ' "Y" is returned once the DELETE runs without an exception, even if no detail row was
            ' unmatched and nothing was removed.
            Dim RecCnt As String = GetDBVal(parSqlCm)
            If IsTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If IsTrans Then
                ' The rollback happens only when this call began the transaction. Otherwise the
                ' caller keeps control of it.
                parSqlTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            ' Only the command and connection this call created are released here.
            If IsTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function

    ' 新增
    Public Shared Function InsertCash1AddSql(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "1") As String

        ' The prepaid counterpart of InsertCashAddSql. It reads actPayVisa1 and actPay1 and adds
        ' acpPayNo1 and acvSubNo1 to the keys used to match detail rows. cnPhase defaults to "1".
        Dim strSQL As String = "INSERT cashDtl" & cnPhase & " (csmYear, csmNo, acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, " & vbCrLf & _
                  "                          acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, csmOrderFlag) " & vbCrLf
        strSQL &= "SELECT * " & vbCrLf & _
                  "FROM( " & vbCrLf
        ' New rows copy acpPayNo1 and acvSubNo1 from the prepaid line instead of the zero
        ' constants used in InsertCashAddSql. The LEFT JOIN also keys on both, so detail rows are
        ' matched per prepaid sub-key. The csmNo subquery and the EXISTS also require the same
        ' acvSubNo1, while the csmYear and csmOrderFlag subqueries match on acpPayNo1 only.
        strSQL &= "	SELECT " & vbCrLf & _
                  "	(SELECT TOP 1 csmYear FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				 where CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo " & vbCrLf & _
                  "                AND CDZ.acpPayNo1=P.acpPayNo1 ) as csmYear " & vbCrLf & _
                  "	,(SELECT TOP 1 csmNo FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				 where CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo " & vbCrLf & _
                  "                AND CDZ.acpPayNo1=P.acpPayNo1 AND CDZ.acvSubNo1=PV.acvSubNo1) as csmNo " & vbCrLf & _
                  "	,PV.acmYear,PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2 " & vbCrLf & _
                  "	,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo " & vbCrLf & _
                  "	,PV.acpPayNo1,PV.acvSubNo1,PV.acmNoPrv " & vbCrLf & _
                  "	,(SELECT TOP 1 csmOrderFlag FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				 where CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo " & vbCrLf & _
                  "                AND CDZ.acpPayNo1=P.acpPayNo1) as csmOrderFlag " & vbCrLf & _
                  "	FROM actPayVisa1 PV " & vbCrLf & _
                  "  INNER JOIN actPay1 P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                  "	--     JOIN Inserted D ON D.acmYear=PV.acmYear AND D.acmNo=PV.acmNo " & vbCrLf & _
                  "	--                        AND D.acpPayYear=PV.acpPayYear AND D.acpPayNo=PV.acpPayNo AND D.acpPayNo1=PV.acpPayNo1 AND D.acvSubNo1=PV.acvSubNo1 " & vbCrLf & _
                  "	LEFT OUTER JOIN cashDtl" & cnPhase & " CD " & vbCrLf & _
                  "	ON CD.acmYear=PV.acmYear " & vbCrLf & _
                  "	  AND CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo " & vbCrLf & _
                  "	  AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 " & vbCrLf & _
                  "	  AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                  "	  AND CD.acpPayYear=PV.acpPayYear " & vbCrLf & _
                  "	  AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                  "	  AND CD.acpPayNo1=PV.acpPayNo1 AND CD.acvSubNo1=PV.acvSubNo1 " & vbCrLf & _
                  "	WHERE CD.csmNo IS NULL AND EXISTS (SELECT * FROM cashDtl" & cnPhase & " CDZ " & vbCrLf & _
                  "				  WHERE CDZ.acmYear=P.acmYear AND CDZ.acmNo=P.acmNo " & vbCrLf & _
                  "				  AND CDZ.acpPayYear=P.acpPayYear AND CDZ.acpPayNo=P.acpPayNo " & vbCrLf & _
                  "                AND CDZ.acpPayNo1=P.acpPayNo1 AND CDZ.acvSubNo1=PV.acvSubNo1) " & vbCrLf
        ' This is the same always-true anchor as in InsertCashAddSql, so the optional filters
        ' below can each begin with AND.
        strSQL &= ") DL " & vbCrLf & _
                  "WHERE 1=1 " & vbCrLf
        If csmYear <> 0 Then
            ' Example: csmYear 2 and csmNo 0 inserts the missing prepaid lines of every year-2
            ' batch that already holds the payment and sub-key.
            strSQL &= " AND csmYear=@parcsmYear " & vbCrLf
        End If
        If csmNo <> 0 Then
            ' No trailing line break follows this last clause.
            strSQL &= " AND csmNo=@parcsmNo "
        End If
        Return strSQL
    End Function
    ''' <summary>
    ''' csmYear and csmNo are required here and are bound as given, even when zero. A zero still
    ''' drops that filter from the SQL.
    ''' </summary>
    Public Shared Function InsertCash1AddData(ByVal csmYear As Integer, ByVal csmNo As Integer, _
                                 Optional cnPhase As String = "1", _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        SParm = New SqlParameter("@parcsmYear", SqlDbType.SmallInt, 0)
        SParm.Value = csmYear
        PCol.Add(SParm)
        SParm = New SqlParameter("@parcsmNo", SqlDbType.SmallInt, 0)
        SParm.Value = csmNo
        PCol.Add(SParm)

        ' cnPhase defaults to "1", as in InsertCash1AddSql, so a default call reads and writes
        ' cashDtl1. Another suffix changes only the detail table. The source tables stay
        ' actPayVisa1 and actPay1.
        Dim IsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, PCol, InsertCash1AddSql(csmYear, csmNo, cnPhase))
        Try

            ' This runs the insert through the command CheckConnection was given. The returned "Y"
            ' does not reflect how many lines were added.
            Dim RecCnt As String = GetDBVal(parSqlCm)
            If IsTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' The rollback happens only when this call began the transaction. A caller's
            ' transaction is left open for the caller to resolve.
            If IsTrans Then
                parSqlTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            ' Only resources created for this call are released. The caller's command and
            ' connection stay usable.
            If IsTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ' 被刪除
    Public Shared Function DeleteCash1ReduceSql(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "1") As String
        ' Deletes detail rows with acpPayNo1 > 0 that have no matching actPayVisa1 line. The match
        ' uses the full key, including acpPayNo1 and acvSubNo1.
        Dim strSQL As String
        ' The ON clause compares acpPayNo1 and acvSubNo1 with plain =. So a detail row whose
        ' acvSubNo1 is NULL never finds a partner, and if its acpPayNo1 is above zero it is
        ' deleted. Rows whose acpPayNo1 is 0 or NULL fail the > 0 test and are kept.
        strSQL = "DELETE cashDtl" & cnPhase & " " & vbCrLf & _
                 "FROM actPayVisa1 PV " & vbCrLf & _
                 "--     JOIN deleted D ON D.acmYear=PV.acmYear AND D.acmNo=PV.acmNo " & vbCrLf & _
                 "--                        AND D.acpPayYear=PV.acpPayYear AND D.acpPayNo=PV.acpPayNo AND D.acpPayNo1=PV.acpPayNo1 AND D.acvSubNo1=PV.acvSubNo1 " & vbCrLf & _
                 "RIGHT OUTER JOIN cashDtl" & cnPhase & " CD " & vbCrLf & _
                 "ON CD.acmYear=PV.acmYear " & vbCrLf & _
                 "  AND " & vbCrLf & _
                 "      CD.acmNo=PV.acmNo AND CD.acvNo=PV.acvNo " & vbCrLf & _
                 "  AND CD.acmNo1=PV.acmNo1 AND CD.acvNo1=PV.acvNo1 " & vbCrLf & _
                 "  AND CD.acmNo2=PV.acmNo2 AND CD.acvNo2=PV.acvNo2 " & vbCrLf & _
                 "  AND CD.acpPayYear=PV.acpPayYear " & vbCrLf & _
                 "  AND CD.acpPayNo=PV.acpPayNo AND CD.acvSubNo=PV.acvSubNo " & vbCrLf & _
                 "  AND CD.acpPayNo1=PV.acpPayNo1 AND CD.acvSubNo1=PV.acvSubNo1 " & vbCrLf & _
                 "WHERE PV.acmNo IS NULL AND CD.acpPayNo1>0 " & vbCrLf
        ' Example: csmYear 0 and csmNo 5 deletes unmatched prepaid rows of batch number 5 in any
        ' year.
        If csmYear <> 0 Then
            strSQL &= " AND csmYear=@parcsmYear " & vbCrLf
        End If
        If csmNo <> 0 Then
            ' This is the last clause, with no line break after it.
            strSQL &= " AND csmNo=@parcsmNo "
        End If
        Return strSQL
    End Function
    ''' <summary>
    ''' Runs DeleteCash1ReduceSql. csmYear and csmNo are required and bound as given, and a zero
    ''' drops that filter. It returns "Y" and rethrows on failure, and it commits, rolls back and
    ''' disposes only when CheckConnection reports that this call owns the transaction.
    ''' </summary>
    Public Shared Function DeleteCash1ReduceData(ByVal csmYear As Integer, ByVal csmNo As Integer, _
                                 Optional cnPhase As String = "1", _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' Each value is sent as it is, with no DBNull for zero. A zero is not referenced by the
        ' SQL, because the filter is left out.
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        SParm = New SqlParameter("@parcsmYear", SqlDbType.SmallInt, 0)
        SParm.Value = csmYear
        PCol.Add(SParm)
        SParm = New SqlParameter("@parcsmNo", SqlDbType.SmallInt, 0)
        SParm.Value = csmNo
        PCol.Add(SParm)

        ' The text comes from DeleteCash1ReduceSql with cnPhase defaulting to "1", so a default
        ' call deletes from cashDtl1.
        Dim IsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, PCol, DeleteCash1ReduceSql(csmYear, csmNo, cnPhase))
        Try

            ' Success does not depend on a row count. A DELETE that removes nothing still returns
            ' "Y".
            Dim RecCnt As String = GetDBVal(parSqlCm)
            If IsTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If IsTrans Then
                parSqlTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If IsTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function

    ' cashMain 笔数
    Public Shared Function UpdateCashMainSql(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "", Optional csmMoney As Double = 0) As String
        ' csmCnt counts distinct payments, not detail rows, because rows are grouped by acmYear,
        ' acmNo, acmNo1, acpPayYear, acpPayNo and acpPayNo1. Example: three rows, two of them
        ' lines acvNo 1 and 2 of one payment, give csmCnt = 2.
        Dim strSQL As String = "UPDATE cashMain" & cnPhase & " SET csmCnt = " & vbCrLf
        ' The inner WHERE uses the parameters, not the outer row's own keys, so every cashMain row
        ' the statement updates gets the count of batch @parcsmYear/@parcsmNo. With both values
        ' zero, the parameters are DBNull, the inner WHERE matches nothing and COUNT gives 0,
        ' while the outer WHERE has no filter. Every cashMain row would then get csmCnt = 0, so a
        ' real count needs both numbers.
        strSQL &= "(SELECT COUNT(*) AS csmCnt " & vbCrLf & _
                  "FROM " & vbCrLf & _
                  "( " & vbCrLf & _
                  "	SELECT acmYear,acmNo,acmNo1,acpPayYear,acpPayNo,acpPayNo1 " & vbCrLf & _
                  "	FROM cashDtl" & cnPhase & " " & vbCrLf & _
                  "  WHERE csmYear=@parcsmYear AND csmNo=@parcsmNo " & vbCrLf & _
                  "	GROUP BY acmYear,acmNo,acmNo1,acpPayYear,acpPayNo,acpPayNo1 " & vbCrLf & _
                  ") DD) " & vbCrLf
        ' csmMoney is set only when the amount is above zero; zero or a negative amount leaves the
        ' stored value as it is. UpdateCashMainDT adds @parcsmMoney under the same test, so the
        ' two must change together.
        If csmMoney > 0 Then
            strSQL &= ",csmMoney=@parcsmMoney " & vbCrLf
        End If
        ' The outer WHERE chooses which cashMain rows are written. The inner WHERE above chooses
        ' which detail rows are counted. Both rely on the same two parameters.
        strSQL &= "WHERE 1=1 " & vbCrLf
        If csmYear <> 0 Then
            ' Example: csmYear 2 and csmNo 5 writes only batch 2/5, with the count of that batch's
            ' detail rows.
            strSQL &= " AND csmYear=@parcsmYear " & vbCrLf
        End If
        If csmNo <> 0 Then
            ' This is the last clause, with no line break after it.
            strSQL &= " AND csmNo=@parcsmNo "
        End If
        Return strSQL
    End Function
    ''' <summary>
    ''' Runs UpdateCashMainSql. A parcsmMoney above zero also overwrites csmMoney.
    ''' </summary>
    Public Shared Function UpdateCashMainDT(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, _
                                 Optional cnPhase As String = "", _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing, Optional ByVal parcsmMoney As Double = 0) As String
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        ' A zero csmYear or csmNo binds DBNull. The inner count then matches no detail rows, even
        ' though the outer filter for it is left out.
        SParm = New SqlParameter("@parcsmYear", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmYear <> 0, csmYear, DBNull.Value)
        PCol.Add(SParm)
        SParm = New SqlParameter("@parcsmNo", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmNo <> 0, csmNo, DBNull.Value)
        PCol.Add(SParm)
        If parcsmMoney > 0 Then
            SParm = New SqlParameter("@parcsmMoney", SqlDbType.Money, 0)
            ' Inside this branch the amount is above zero, so the value bound is always the amount
            ' itself and never DBNull.
            SParm.Value = IIf(parcsmMoney <> 0, parcsmMoney, DBNull.Value)
            PCol.Add(SParm)
        End If

        ' parcsmMoney is passed on as UpdateCashMainSql's csmMoney argument, which decides whether
        ' the SET list includes csmMoney.
        Dim IsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, PCol, UpdateCashMainSql(csmYear, csmNo, cnPhase, parcsmMoney))
        Try
            ' Returns "Y" after the UPDATE without checking how many cashMain rows it changed.
            Dim RecCnt As String = GetDBVal(parSqlCm)
            If IsTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If IsTrans Then
                parSqlTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If IsTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row query of totalMoney and CNT for one batch. The first half covers ordinary
    ''' lines from actPayVisa, and the second covers prepaid lines from actPayVisa1. Each half sums
    ''' acvMoney per payment and counts those payments, and UNION ALL plus the outer SUM add the two
    ''' halves. Lines whose acvPrePayFlag is '1' are excluded, and a NULL flag counts as '0'.
    ''' </summary>
    Private Shared Function UpdateCashCntMoneySql(cnPhase As String)
        Dim strSql As String = "SELECT SUM(D3.totalMoney) AS totalMoney " & vbCrLf & _
                               "       ,SUM(D3.CNT) AS CNT " & vbCrLf & _
                               "FROM  " & vbCrLf & _
                               "( " & vbCrLf & _
                               "	SELECT SUM(totalMoney) AS totalMoney " & vbCrLf & _
                               "		   ,COUNT(*) AS CNT " & vbCrLf & _
                               "	FROM  " & vbCrLf & _
                               "	( " & vbCrLf & _
                               "		SELECT SUM(D1.acvMoney) AS totalMoney " & vbCrLf & _
                               "		FROM  " & vbCrLf & _
                               "		( " & vbCrLf & _
                               "			SELECT CD.*,PV.acvMoney  " & vbCrLf & _
                               "			FROM actPay P INNER JOIN actPayVisa PV " & vbCrLf & _
                               "			  ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf & _
                               "			LEFT JOIN (cashMain" & cnPhase & " CM INNER JOIN cashDtl" & cnPhase & " CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo) " & vbCrLf & _
                               "			  ON PV.acmYear=CD.acmYear AND PV.acmNo=CD.acmNo AND PV.acvNo=CD.acvNo " & vbCrLf & _
                               "			 AND PV.acmNo1=CD.acmNo1 AND PV.acvNo1=CD.acvNo1  " & vbCrLf & _
                               "			 AND PV.acmNo2=CD.acmNo2 AND PV.acvNo2=CD.acvNo2 " & vbCrLf & _
                               "			 AND PV.acpPayYear=CD.acpPayYear AND PV.acpPayNo=CD.acpPayNo AND PV.acvSubNo=CD.acvSubNo " & vbCrLf & _
                               "			WHERE 1=1 " & vbCrLf & _
                               "			  AND ISNULL(PV.acvPrePayFlag,'0')<>'1' " & vbCrLf & _
                               "			  AND CM.csmYear=@csmYear AND CM.csmNo=@csmNo " & vbCrLf & _
                               "		) D1 " & vbCrLf & _
                               "		WHERE D1.acvMoney>0 " & vbCrLf & _
                               "		GROUP BY acmYear,acmNo,acmNo1,acpPayYear,acpPayNo,acpPayNo1  " & vbCrLf & _
                               "	) D2 " & vbCrLf & _
                               "	UNION ALL " & vbCrLf & _
                               "	SELECT ISNULL(SUM(totalMoney),0) AS totalMoney " & vbCrLf & _
                               "		   ,COUNT(*) AS CNT " & vbCrLf & _
                               "	FROM  " & vbCrLf & _
                               "	( " & vbCrLf & _
                               "		SELECT SUM(D1.acvMoney) AS totalMoney " & vbCrLf & _
                               "		FROM  " & vbCrLf & _
                               "		( " & vbCrLf & _
                               "			SELECT CD.*,PV1.acvMoney " & vbCrLf & _
                               "			FROM actPay1 P1 INNER JOIN actPayVisa1 PV1 " & vbCrLf & _
                               "			  ON P1.acmYear=PV1.acmYear AND P1.acmNo=ISNULL(PV1.acmNoPrv,PV1.acmNo) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                               "			 AND P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf & _
                               "			LEFT JOIN actPayVisa PV ON PV1.acmYear=PV.acmYear AND PV1.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo) AND PV1.acvNo=PV.acvNo  " & vbCrLf & _
                               "			  AND PV1.acmNo1=PV.acmNo1 AND PV1.acvNo1=PV.acvNo1  " & vbCrLf & _
                               "			  AND PV1.acmNo2=PV.acmNo2 AND PV1.acvNo2=PV.acvNo2  " & vbCrLf & _
                               "			  AND PV1.acpPayYear=PV.acpPayYear AND PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf & _
                               "			LEFT JOIN (cashMain" & cnPhase & " CM INNER JOIN cashDtl" & cnPhase & " CD ON CM.csmYear=CD.csmYear AND CM.csmNo=CD.csmNo) " & vbCrLf & _
                               "			  ON PV1.acmYear=CD.acmYear AND PV1.acmNo=CD.acmNo AND PV1.acvNo=CD.acvNo " & vbCrLf & _
                               "			 AND PV1.acmNo1=CD.acmNo1 AND PV1.acvNo1=CD.acvNo1  " & vbCrLf & _
                               "			 AND PV1.acmNo2=CD.acmNo2 AND PV1.acvNo2=CD.acvNo2 " & vbCrLf & _
                               "			 AND PV1.acpPayYear=CD.acpPayYear AND PV1.acpPayNo=CD.acpPayNo AND PV1.acvSubNo=CD.acvSubNo " & vbCrLf & _
                               "			 AND ISNULL(PV1.acpPayNo1,0)=ISNULL(CD.acpPayNo1,0) AND ISNULL(PV1.acvSubNo1,0)=ISNULL(CD.acvSubNo1,0) " & vbCrLf & _
                               "			WHERE 1=1  " & vbCrLf & _
                               "			  AND ISNULL(PV1.acvPrePayFlag,'0')<>'1' " & vbCrLf & _
                               "			  AND CM.csmYear=@csmYear AND CM.csmNo=@csmNo " & vbCrLf & _
                               "		) D1 " & vbCrLf & _
                               "		WHERE D1.acvMoney>0 " & vbCrLf & _
                               "		GROUP BY acmYear,acmNo,acmNo1,acpPayYear,acpPayNo,acpPayNo1 " & vbCrLf & _
                               "	) D2 " & vbCrLf & _
                               ") D3 " & vbCrLf
        ' The text uses @csmYear and @csmNo, so its caller must bind those exact names.
        Return strSql
    End Function
    ''' <summary>
    ''' Recomputes csmCnt and csmMoney for the batch with UpdateCashCntMoneySql, writes them to
    ''' cashMain, and returns the DataTable holding totalMoney and CNT. It has no As clause, so the
    ''' declared return type is Object.
    ''' </summary>
    Public Shared Function UpdateCashCntMoneyDT(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal cnPhase As String, _
                                         Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                         Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' These names match UpdateCashCntMoneySql, not the @par names of the other statements. A
        ' zero binds DBNull, which CM.csmYear = @csmYear never matches, so both halves find
        ' nothing and the totals come back as 0 and 0.
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        SParm = New SqlParameter("@csmYear", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmYear <> 0, csmYear, DBNull.Value)
        PCol.Add(SParm)
        SParm = New SqlParameter("@csmNo", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmNo <> 0, csmNo, DBNull.Value)
        PCol.Add(SParm)
        ' GetDBTable receives the caller's connection and transaction, so the read can run inside
        ' that transaction and see its earlier inserts and deletes. This method never commits,
        ' rolls back or disposes them.
        Dim dt As DataTable = GetDBTable(UpdateCashCntMoneySql(cnPhase), PCol, parSqlCn, parSqlTrans)
        ' The outer aggregate has no GROUP BY, so the query yields one row even for an empty
        ' batch, and the update then writes 0 and 0.
        If dt.Rows.Count > 0 Then
            ' The write uses its own SqlCommand and parameter set, separate from PCol.
            Dim xcm As New SqlCommand
            xcm.CommandText = "UPDATE cashMain" & cnPhase & vbCrLf & _
                              "SET csmCnt=@csmCnt,csmMoney=@csmMoney " & vbCrLf & _
                              "WHERE csmYear=@csmYear AND csmNo=@csmNo "
            ' The raw integers are bound here, so a zero is sent as 0 rather than NULL. If either
            ' value is zero, the read above gave 0 and 0, and this UPDATE writes them to any
            ' cashMain row keyed by that 0.
            xcm.Parameters.AddWithValue("@csmYear", csmYear)
            xcm.Parameters.AddWithValue("@csmNo", csmNo)
            ' CNT and totalMoney come from the single result row. AddWithValue takes each
            ' parameter's type from the value read.
            xcm.Parameters.AddWithValue("@csmCnt", dt.Rows(0)("CNT"))
            xcm.Parameters.AddWithValue("@csmMoney", dt.Rows(0)("totalMoney"))
            ' This runs on the caller's connection and transaction, the same as the read above.
            ToolsFun.MsDbFun.GetDbExec(xcm, parSqlCn, parSqlTrans, -1)
        End If
        ' The same table that fed the update is returned, so the caller can read the new totals
        ' without another query.
        Return dt
    End Function

    ' cashMain 笔数(过账笔数与笔数不同)
    Public Shared Function UpdateCashMainPassSql(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, Optional cnPhase As String = "") As String
        ' Here csmCnt counts distinct voucher lines of passed detail rows, grouped by acmYear
        ' through acvNo2, acpPayYear, acpPayNo and acpPayNo1. acvSubNo is not part of the key, so
        ' sub-lines of one line count once. A NULL csmPassFlag counts as passed. Example: one
        ' payment with lines acvNo 1 and 2 gives 2 here but 1 in UpdateCashMainSql.
        Dim strSQL As String = "UPDATE cashMain" & cnPhase & " SET csmCnt = " & vbCrLf
        ' COUNT(csmCnt) counts the rows of DD2, one per group. Every group has a non-NULL
        ' COUNT(*), so the result equals the number of distinct passed lines.
        strSQL &= "(SELECT COUNT(csmCnt)--,SUM(acvPassMoney) " & vbCrLf & _
                  "FROM	( " & vbCrLf
        strSQL &= "	SELECT COUNT(*) AS csmCnt ,SUM(acvPassMoney) AS acvPassMoney " & vbCrLf & _
                  "	 FROM " & vbCrLf & _
                  "	 ( " & vbCrLf
        ' The detail rows always come from cashDtl1, whatever cnPhase is. Only the updated
        ' cashMain table follows cnPhase. acvPassMoney takes the first non-NULL of
        ' PV1.acvPassMoney, PV1.acvMoney, PV.acvPassMoney and PV.acvMoney, so prepaid values win
        ' over ordinary ones.
        strSQL &= " 		SELECT C.acmYear,C.acmNo,C.acvNo,C.acmNo1,C.acvNo1 " & vbCrLf & _
                  "			  ,C.acmNo2,C.acvNo2,C.acpPayYear,C.acpPayNo,C.acpPayNo1 " & vbCrLf & _
                  "			  ,ISNULL(ISNULL(ISNULL(PV1.acvPassMoney, PV1.acvMoney),PV.acvPassMoney),PV.acvMoney) AS acvPassMoney " & vbCrLf & _
                  " 		FROM cashDtl1 C LEFT JOIN ( actPay P  Join  actPayVisa PV  ON P.acmYear = PV.acmYear AND  P.acmNo = ISNULL(PV.acmNoPrv,PV.acmNo) " & vbCrLf & _
                  "										 AND P.acpPayYear = PV.acpPayYear AND  P.acpPayNo = PV.acpPayNo " & vbCrLf & _
                  "								   ) On PV.acmYear=C.acmYear And PV.acmNo=C.acmNo  And PV.acvNo= C.acvNo " & vbCrLf & _
                  "							 And PV.acmNo1=C.acmNo1   And PV.acvNo1= C.acvNo1 " & vbCrLf & _
                  "							 And PV.acmNo2=C.acmNo2 And PV.acvNo2= C.acvNo2 " & vbCrLf & _
                  "							 And PV.acpPayYear=C.acpPayYear " & vbCrLf & _
                  "                             And PV.acpPayNo=C.acpPayNo " & vbCrLf & _
                  "                             And PV.acvSubNo=C.acvSubNo " & vbCrLf & _
                  "                        LEFT JOIN ( actPay1 P1  Join  actPayVisa1 PV1  ON P1.acmYear = PV1.acmYear AND  P1.acmNo = ISNULL(PV1.acmNoPrv,PV1.acmNo) " & vbCrLf & _
                  "                                     AND P1.acpPayYear = PV1.acpPayYear AND  P1.acpPayNo = PV1.acpPayNo " & vbCrLf & _
                  "                                     AND  P1.acpPayNo1 = PV1.acpPayNo1 " & vbCrLf & _
                  "								  ) ON PV1.acmYear=C.acmYear And PV1.acmNo=C.acmNo And PV1.acvNo= C.acvNo " & vbCrLf & _
                  "                         And PV1.acmNo1=C.acmNo1 And PV1.acvNo1= C.acvNo1 " & vbCrLf & _
                  "                         And PV1.acmNo2=C.acmNo2 And PV1.acvNo2= C.acvNo2 " & vbCrLf & _
                  "                         And PV1.acpPayYear=C.acpPayYear " & vbCrLf & _
                  "                         And PV1.acpPayNo=C.acpPayNo " & vbCrLf & _
                  "                         And PV1.acvSubNo=C.acvSubNo " & vbCrLf & _
                  "                         AND ISNULL(PV1.acpPayNo1,0)=ISNULL(C.acpPayNo1,0) " & vbCrLf & _
                  "                         AND ISNULL(PV1.acvSubNo1,0)=ISNULL(C.acvSubNo1,0) " & vbCrLf & _
                  "		WHERE csmYear=@parcsmYear AND csmNo=@parcsmNo AND ISNULL(csmPassFlag,'1')='1' " & vbCrLf
        ' acvSubNo and acvSubNo1 are left out of the group key. Two sub-lines of one voucher line
        ' therefore fold into a single group and count once.
        strSQL &= "	 ) DD " & vbCrLf & _
                  "	GROUP BY acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2 " & vbCrLf & _
                  "				,acpPayYear,acpPayNo,acpPayNo1 " & vbCrLf
        ' The outer WHERE uses the same parameters as the inner one, so the batch that is counted
        ' is the batch that is written.
        strSQL &= "	) DD2) " & vbCrLf & _
                  "WHERE csmYear=@parcsmYear and csmNo=@parcsmNo "
        Return strSQL
    End Function
    ''' <summary>
    ''' csmYear and csmNo are always used in the WHERE, whatever their values. A zero binds DBNull,
    ''' which matches no row, so nothing is updated.
    ''' </summary>
    Public Shared Function UpdateCashMainPassDT(Optional ByVal csmYear As Integer = 0, Optional ByVal csmNo As Integer = 0, _
                                 Optional cnPhase As String = "", _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        ' A zero binds DBNull. Unlike UpdateCashMainSql, this statement always keeps its filters,
        ' so it then updates nothing.
        Dim PCol As New ParameterCollection
        Dim SParm As SqlParameter
        SParm = New SqlParameter("@parcsmYear", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmYear <> 0, csmYear, DBNull.Value)
        PCol.Add(SParm)
        SParm = New SqlParameter("@parcsmNo", SqlDbType.SmallInt, 0)
        SParm.Value = IIf(csmNo <> 0, csmNo, DBNull.Value)
        PCol.Add(SParm)

        ' cnPhase only chooses which cashMain table receives the count, as set out in
        ' UpdateCashMainPassSql.
        Dim IsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, PCol, UpdateCashMainPassSql(csmYear, csmNo, cnPhase))
        Try

            ' Success is reported as "Y" even when no cashMain row matched the batch.
            Dim RecCnt As String = GetDBVal(parSqlCm)
            If IsTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If IsTrans Then
                parSqlTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If IsTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

End Class
