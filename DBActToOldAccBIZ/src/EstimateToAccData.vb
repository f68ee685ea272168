' Sends one budget estimate (a cysalinEstimate row named by year, apply number, apply sequence,
' decide number, decide sequence and estimate number) into a per-year set of accounting tables
' reached through a four-part name, and removes it again. ChkAccExchNo reads the mapped values
' through GetEstimateDT and reuses or allocates a visa number from a counter table. It writes a
' VisaMain header when none exists for the apply word number, then for each row links the estimate
' to that number and inserts matching VisaDetail, AccExch and AbateRelation rows.
' DeleteAccVisaData refuses to act once an AccExch row abates the estimate's detail. Otherwise it
' deletes those three rows by the same visa and detail numbers and, in "Delete" mode, the header
' and the link. Both methods share a command, connection and transaction with the caller, and
' commit, roll back and close them only when ChecMSDbCon returns True.
Imports System.Data.SqlClient
Imports DB.BaseSql.DAT
Imports MyDBTools

''' <summary>
''' Holds only Shared members, so callers never create an instance; the one piece of state is the
''' database name field below, shared by every call.
''' </summary>
Public Class EstimateToAccData
    ''' <summary>
    ''' Read from the AccDBName setting when the class is first used and kept for the life of the
    ''' process. It is the database part of every four-part accounting table name built in this
    ''' class, and as a public field it can be reassigned at run time.
    ''' </summary>
    Public Shared strAccDBName As String = Configuration.ConfigurationManager.AppSettings("AccDBName")
    ''' <summary>
    ''' 刪除會計系統建支表Delete
    ''' </summary>
    Public Shared Function DeleteAccVisaData(ByVal parCysalinYear As Integer, _
                                             Optional ByVal parCysalinEstimateNo As Integer = 0, _
                                             Optional ByVal parCysalinApplyNo As Integer = 0, _
                                             Optional ByVal parCysalinApplySeq As Integer = 0, _
                                             Optional ByVal parCysalinDecideNo As Integer = 0, _
                                             Optional ByVal parCysalinDecideSeq As Integer = 0, _
                                             Optional ByVal parCysalinMode As String = "", _
                                             Optional ByVal parspplyWordNum As String = "", _
                                             Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                             Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                             Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim strMyXact As String = ""
        ' The setting is appended to "" so a missing key (Nothing) compares as "" and leaves
        ' strMyXact empty. Only the exact text "1" turns it on, after which every batch this
        ' method sends starts with SET XACT_ABORT ON, and a run-time error inside a batch aborts
        ' it and rolls back the server transaction.
        Dim strSentToAccBYXACT As String = _
       Configuration.ConfigurationManager.AppSettings("SentToAccByXACT") & ""
        If strSentToAccBYXACT = "1" Then
            strMyXact = "SET XACT_ABORT ON ;"
        End If

        Dim strSql As String
        Dim strDeleteSql As String
        Dim VisaMainDt As DataTable

        ''建表到會計Delete
        Dim intPK_VisaNo As Integer = 0
        Dim aTMAcc As String
        ' Worked example: year 112 gives "0112", and Right keeps "112", so tables are named like
        ' TMBM.<AccDBName>.dbo.Y112_AccExch; year 99 gives "099". Each suffix below (_AccExch,
        ' _AccMain, _VisaDetail, _AbateRelation, _VisaMain) is appended to this prefix, giving one
        ' table set per year.
        aTMAcc = "TMBM." & strAccDBName & ".dbo.Y" & Right("0" & parCysalinYear, 3)

        Dim blnNewTrans As Boolean

        ' ChecMSDbCon receives the three ByRef objects, and its result decides ownership: only
        ' when it is True does this method commit, roll back and dispose them below; otherwise the
        ' caller keeps its transaction open. Every query after this line sets parSqlCm.CommandText
        ' directly, so the command must exist once this call returns.
        blnNewTrans = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        Dim DecideDt As DataTable
        Dim sql2 As String
        ' First read of the one estimate addressed by the full six-part key. Optional key parts
        ' default to 0, so an omitted part matches only rows stored with 0, not any value. This
        ' read serves only the voucher check that follows.
        sql2 = " SELECT  Est.* " & vbCrLf
        sql2 &= "       FROM cysalinEstimate Est   " & vbCrLf
        sql2 &= "       Where 1=1 And Est.cysalinYear = " & parCysalinYear & vbCrLf
        sql2 &= "       And  Est.cysalinApplyNo = " & parCysalinApplyNo & vbCrLf
        sql2 &= "       And  Est.cysalinApplySeq = " & parCysalinApplySeq & vbCrLf
        sql2 &= "       And  Est.cysalinDecideNo = " & parCysalinDecideNo & vbCrLf
        sql2 &= "       And  Est.cysalinDecideSeq = " & parCysalinDecideSeq & vbCrLf
        sql2 &= "       And Est.cysalinEstimateNo = " & parCysalinEstimateNo

        parSqlCm.CommandText = strMyXact & vbCrLf & sql2
        DecideDt = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)

        ' With no estimate row the check is skipped; the key is complete, so the check looks only
        ' at row 0.
        If DecideDt.Rows.Count > 0 Then
            Dim strCase As String
            Dim aDt As DataTable

            ' Looks for an AccExch row with abated voucher kind 1 whose abated main number is the
            ' estimate's FK_VisaNo, joined to its AccMain header on main number and voucher kind
            ' so the header's make code can be reported. A NULL FK_VisaNo becomes "" and then 0
            ' through Val.
            strCase = "select M.F_MakeCode from " & aTMAcc & "_AccExch D " & vbCrLf
            strCase &= "       inner join " & aTMAcc & "_AccMain M ON D.PFK_MainNo=M.PK_MainNo AND D.F_VouKind=M.F_VouKind  " & vbCrLf
            strCase &= "       where D.F_AbatedVouKind=1 and D.F_AbatedMainNo = " & Val(DecideDt.Rows(0)("FK_VisaNo") & "") & vbCrLf
            ' DBNull & "" yields "", so a NULL FK_DetailNo takes the Else branch, while a stored
            ' value, even 0, is used as it stands.
            If DecideDt.Rows(0)("FK_DetailNo") & "" <> "" Then
                strCase &= "       and D.F_AbatedDetailNo=" & DecideDt.Rows(0)("FK_DetailNo")
            Else
                ' Without a stored FK_DetailNo the detail number is rebuilt as
                ' cysalinDecideSeq*100+cysalinEstimateNo, the same rule the send path uses. Example: 3 and
                ' 7 give 307.
                strCase &= "       and D.F_AbatedDetailNo=" & Val(DecideDt.Rows(0)("cysalinDecideSeq") & "") * 100 + Val(DecideDt.Rows(0)("cysalinEstimateNo") & "")
            End If
            parSqlCm.CommandText = strMyXact & vbCrLf & strCase
            Try
                aDt = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)
            Catch ex As SqlClient.SqlException
                ' Error 208 is SQL Server's invalid object name error, raised here when a table in
                ' this year's accounting set is not found. CheckTMAccTable is then called for the
                ' year and the same command text is run once more; a second failure leaves the
                ' method as an exception. Any other SqlException is rethrown at once.
                If ex.Number = 208 Then
                    '傳票連接表不存在
                    AccSysDB.CheckTMAccTable(parCysalinYear)
                    aDt = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)
                Else
                    Throw ex
                End If
            End Try

            ' Any matching row blocks the change. The method throws before a single delete has
            ' been sent, with a message that carries the estimate number, decide sequence, make
            ' code, visa number and the full key joined by dashes, e.g. (112-3-1-2-1).
            If aDt.Rows.Count > 0 Then
                Throw New Exception _
                ("[傳送至會計系統訊息]本估列號(" & DecideDt.Rows(0)("cysalinEstimateNo") & "" _
                & ")明細(" & DecideDt.Rows(0)("cysalinDecideSeq") & "" & ")科目已開立傳票(" & aDt.Rows(0)("F_MakeCode") & "" _
                & ")(" & DecideDt.Rows(0)("FK_VisaNo") & "" & ")作業,無法變更" _
                & "(" & DecideDt.Rows(0)("cysalinYear") & "" & "-" & DecideDt.Rows(0)("cysalinApplyNo") & "" _
                & "-" & DecideDt.Rows(0)("cysalinApplySeq") & "" _
                & "-" & DecideDt.Rows(0)("cysalinDecideNo") & "" _
                & "-" & DecideDt.Rows(0)("cysalinDecideSeq") & "" & ")!!")
            End If
        End If
        ' Max over every estimate of the decide line, without the estimate number, gives the
        ' header number the line's estimates point to. An aggregate without GROUP BY returns one
        ' row even when nothing matches; its NULL then becomes 0 through Val, and a header number
        ' of 0 deletes no VisaMain row later.
        strSql = " SELECT Max(FK_VisaNo) As FK_VisaNo  " & vbCrLf
        strSql &= "       FROM cysalinEstimate Est    " & vbCrLf
        strSql &= "       Where 1=1 And Est.cysalinYear = " & parCysalinYear & vbCrLf
        strSql &= "       And  Est.cysalinApplyNo = " & parCysalinApplyNo & vbCrLf
        strSql &= "       And  Est.cysalinApplySeq = " & parCysalinApplySeq & vbCrLf
        strSql &= "       And  Est.cysalinDecideNo = " & parCysalinDecideNo & vbCrLf
        strSql &= "       And  Est.cysalinDecideSeq = " & parCysalinDecideSeq
        parSqlCm.CommandText = strMyXact & vbCrLf & strSql
        VisaMainDt = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)
        If VisaMainDt.Rows.Count > 0 Then
            intPK_VisaNo = Val(VisaMainDt.Rows(0)("FK_VisaNo") & "")
        End If

        strSql = ""
        strDeleteSql = ""


        ' The estimate is read again by the full key. Its rows drive one batch of deletes that is
        ' built in the loop and sent in a single call afterwards, so every statement runs under
        ' the same transaction.
        strSql = " SELECT Est.* " & vbCrLf
        strSql &= "       FROM cysalinEstimate Est   " & vbCrLf
        strSql &= "       Where 1=1 And Est.cysalinYear = " & parCysalinYear & vbCrLf
        strSql &= "       And  Est.cysalinApplyNo = " & parCysalinApplyNo & vbCrLf
        strSql &= "       And  Est.cysalinApplySeq = " & parCysalinApplySeq & vbCrLf
        strSql &= "       And  Est.cysalinDecideNo = " & parCysalinDecideNo & vbCrLf
        strSql &= "       And  Est.cysalinDecideSeq = " & parCysalinDecideSeq & vbCrLf
        strSql &= "       And Est.cysalinEstimateNo = " & parCysalinEstimateNo

        parSqlCm.CommandText = strMyXact & vbCrLf & strSql
        DecideDt = ToolsFun.MsDbFun.GetDbTable(parSqlCm, parSqlCn, parSqlTrans, -1)
        If DecideDt.Rows.Count > 0 Then
            Dim intXX As Integer
            ' Both visa numbers are fetched once before the loop. Only when both are 0 and the
            ' mode is the exact text "Delete" does the loop also remove the header and clear the
            ' estimate's link; in any other case FK_VisaNo and FK_DetailNo stay on the estimate.
            Dim intPrePayVisaNo As Integer = AccSysDB.GetPrePay_FK_VisaNo(parCysalinYear, parCysalinApplyNo, parCysalinYear)
            Dim intPayVisaNo As Integer = AccSysDB.GetPay_FK_VisaNo(parCysalinYear, parCysalinApplyNo, parCysalinYear)

            For intXX = 0 To DecideDt.Rows.Count - 1

                ' Detail numbers follow the send path: the stored FK_DetailNo or, when it is NULL,
                ' cysalinDecideSeq*100+cysalinEstimateNo, e.g. 4 and 2 give 402. The same number
                ' selects the VisaDetail row here and the AccExch and AbateRelation rows below;
                ' only voucher kinds up to 2 are removed from the first two tables.
                strDeleteSql &= " Delete From " & aTMAcc & "_VisaDetail " & vbCrLf
                strDeleteSql &= "       Where 1=1  and PFK_VisaNo=" & Val(DecideDt.Rows(intXX)("FK_VisaNo") & "") & vbCrLf
                strDeleteSql &= "       and F_VouKind <=2 " & vbCrLf

                If DecideDt.Rows(intXX)("FK_DetailNo") & "" <> "" Then
                    strDeleteSql &= "       and PK_DetailNo=" & Val(DecideDt.Rows(intXX)("FK_DetailNo") & "")
                Else
                    strDeleteSql &= "       and PK_DetailNo=" & Val(DecideDt.Rows(intXX)("cysalinDecideSeq") & "") * 100 + Val(DecideDt.Rows(intXX)("cysalinEstimateNo") & "")
                End If
                strDeleteSql &= ";" & vbCrLf

                ' AccExch rows are keyed by PFK_MainNo rather than PFK_VisaNo but hold the same
                ' visa number, since ChkAccExchNo writes intNewNo to both columns.
                strDeleteSql &= " Delete From " & aTMAcc & "_AccExch " & vbCrLf
                strDeleteSql &= "       Where 1=1  and PFK_MainNo=" & Val(DecideDt.Rows(intXX)("FK_VisaNo") & "") & vbCrLf
                strDeleteSql &= "       and F_VouKind <=2 " & vbCrLf

                If DecideDt.Rows(intXX)("FK_DetailNo") & "" <> "" Then
                    strDeleteSql &= "       and PK_DetailNo=" & Val(DecideDt.Rows(intXX)("FK_DetailNo") & "")
                Else
                    strDeleteSql &= "       and PK_DetailNo=" & Val(DecideDt.Rows(intXX)("cysalinDecideSeq") & "") * 100 + Val(DecideDt.Rows(intXX)("cysalinEstimateNo") & "")
                End If
                strDeleteSql &= ";" & vbCrLf

                ' ChkAccExchNo inserts each AbateRelation row with its group side equal to its own
                ' side (same visa, kind 1, same detail), so both halves of the key are matched
                ' here; a relation whose group side names another detail is left in place.
                strDeleteSql &= " Delete From " & aTMAcc & "_AbateRelation " & vbCrLf
                strDeleteSql &= "       Where 1=1  and PFK_MainNo=" & Val(DecideDt.Rows(intXX)("FK_VisaNo") & "") & vbCrLf
                strDeleteSql &= "       and PFK_VouKind =1 " & vbCrLf

                If DecideDt.Rows(intXX)("FK_DetailNo") & "" <> "" Then
                    strDeleteSql &= "       and PFK_DetailNo=" & Val(DecideDt.Rows(intXX)("FK_DetailNo") & "")
                Else
                    strDeleteSql &= "       and PFK_DetailNo=" & Val(DecideDt.Rows(intXX)("cysalinDecideSeq") & "") * 100 + Val(DecideDt.Rows(intXX)("cysalinEstimateNo") & "")
                End If
                strDeleteSql &= "       and PFK_GroupMainNo=" & Val(DecideDt.Rows(intXX)("FK_VisaNo") & "") & vbCrLf
                strDeleteSql &= "       and PFK_GroupVouKind=1 " & vbCrLf
                If DecideDt.Rows(intXX)("FK_DetailNo") & "" <> "" Then
                    strDeleteSql &= "       and PFK_GroupDetailNo=" & Val(DecideDt.Rows(intXX)("FK_DetailNo") & "")
                Else
                    strDeleteSql &= "       and PFK_GroupDetailNo=" & Val(DecideDt.Rows(intXX)("cysalinDecideSeq") & "") * 100 + Val(DecideDt.Rows(intXX)("cysalinEstimateNo") & "")
                End If
                strDeleteSql &= ";" & vbCrLf
                If intPrePayVisaNo = 0 And intPayVisaNo = 0 And parCysalinMode = "Delete" Then
                    ' The header goes only if no VisaDetail row still names it, so a header shared
                    ' with other estimates of the same decide line survives until its last detail
                    ' is removed. The detail delete runs earlier in the same batch, so the row
                    ' just removed no longer counts.
                    strDeleteSql &= " Delete From " & aTMAcc & "_VisaMain " & vbCrLf
                    strDeleteSql &= "       Where 1=1  and PK_VisaNo=" & intPK_VisaNo & vbCrLf
                    strDeleteSql &= "       and PK_VisaNo NOT IN (SELECT PFK_VisaNo From " & aTMAcc & "_VisaDetail) "
                    strDeleteSql &= ";" & vbCrLf

                    ' Clearing both links makes a later send see FK_DetailNo as NULL and rebuild
                    ' it from the decide sequence and estimate number.
                    strDeleteSql &= " Update cysalinEstimate  Set FK_VisaNo=Null, FK_DetailNo=Null    " & vbCrLf
                    strDeleteSql &= "       From cysalinEstimate Est " & vbCrLf
                    strDeleteSql &= "       Where 1=1 And Est.cysalinYear = " & parCysalinYear & vbCrLf
                    strDeleteSql &= "       And  Est.cysalinApplyNo = " & parCysalinApplyNo & vbCrLf
                    strDeleteSql &= "       And  Est.cysalinApplySeq = " & parCysalinApplySeq & vbCrLf
                    strDeleteSql &= "       And  Est.cysalinDecideNo = " & parCysalinDecideNo & vbCrLf
                    strDeleteSql &= "       And  Est.cysalinDecideSeq = " & parCysalinDecideSeq & vbCrLf
                    strDeleteSql &= "       And Est.cysalinEstimateNo = " & parCysalinEstimateNo
                End If
            Next
            ' The whole batch goes to the server in one call. On success an owned transaction is
            ' committed and "" is returned; this method reports failure only by exception, never
            ' by a nonempty string.
            Try
                parSqlCm.CommandText = strMyXact & vbCrLf & strDeleteSql
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)

                If blnNewTrans Then
                    parSqlTrans.Commit()
                End If

                Return ""
            Catch ex As Exception

                ' On failure an owned transaction is rolled back before the exception is passed
                ' on, so none of the batch's deletes remain; a caller's transaction is left for
                ' the caller to handle.
                If blnNewTrans Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally
                ' Finally runs after the Return as well, so an owned transaction, command and
                ' connection are released on success and failure alike, while a caller's objects
                ' stay open.
                If blnNewTrans Then
                    parSqlTrans.Dispose()
                    parSqlCm.Dispose()
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End Try
        End If

        ' No estimate row, so nothing was deleted. A transaction opened here is still finished
        ' and closed.
        If blnNewTrans Then
            parSqlTrans.Commit()
            MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' 傳送會計/Insert
    ''' </summary>
    Public Shared Sub ChkAccExchNo(ByVal parCysalinYear As Integer, _
                                Optional ByVal parCysalinEstimateNo As Integer = 0, _
                                Optional ByVal parCysalinApplyNo As Integer = 0, _
                                Optional ByVal parCysalinApplySeq As Integer = 0, _
                                Optional ByVal parCysalinDecideNo As Integer = 0, _
                                Optional ByVal parCysalinDecideSeq As Integer = 0, _
                                Optional ByVal parSendBgtDepFlag As String = "1", _
                                Optional ByVal parCysalinMode As String = "", _
                                Optional ByVal parspplyWordNum As String = "", _
                                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim strMyXact As String = ""

        Dim strSentToAccBYXACT As String = _
       Configuration.ConfigurationManager.AppSettings("SentToAccByXACT") & ""
        If strSentToAccBYXACT = "1" Then
            strMyXact = "SET XACT_ABORT ON ;"
        End If

        ''明細
        Dim dt2 As DataTable

        ''建傳票TABLE
        Dim SqlVisaMain As String = ""
        Dim SqlVisaDetail As String = ""


        Dim aTMAcc As String
        aTMAcc = "TMBM." & strAccDBName & ".dbo.Y" & Right("0" & parCysalinYear, 3)
        Dim blnNewTrans As Boolean
        ' Ownership works as in DeleteAccVisaData: a True result makes this method commit or roll
        ' back and then close the objects at the end.
        blnNewTrans = BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)
        ' GetEstimateDT takes the three objects ByVal but receives the same instances, so its
        ' query runs on this method's command and its text replaces whatever CommandText held.
        Dim ResultDT As DataTable = GetEstimateDT(parCysalinYear, parCysalinEstimateNo, parCysalinApplyNo, parCysalinApplySeq, _
                                    parCysalinDecideNo, parCysalinDecideSeq, parSqlCm, parSqlCn, parSqlTrans)

        ' ToTable copies the view's rows into a new DataTable, so the FK_DetailNo values patched
        ' in the loop below change only this copy, not ResultDT.
        dt2 = ResultDT.DefaultView.ToTable()
        ' No row means the inner joins in GetEstimateDT found nothing to send. An owned
        ' transaction is committed and closed, and nothing is written to the accounting tables.
        If dt2.Rows.Count = 0 Then
            If blnNewTrans Then
                parSqlTrans.Commit()
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)

            End If
            '請平判時決算不會有資料(決算金額為零)
            Exit Sub
        End If

        '找系統目前新的估列序號 (by Code By Visa No.)

        Try
            Dim intPK_VisaNo As Integer

            Dim intNewNo As Integer = 0
            ' A nonzero result for the apply word number is reused for every detail row (see the
            ' Else branch); 0 leads to a newly allocated number and, when needed, a new header.
            intPK_VisaNo = AccSysDB.GetVisaMain_TopFK_VisaNo(aTMAcc, parspplyWordNum)
            If intPK_VisaNo = 0 Then
                Try
                    ' The counter table holds the next number to hand out. An empty table makes
                    ' Max return NULL, which the appended "" and Val turn into 0, sending the code
                    ' into the seeding branch below.
                    intNewNo = Val(MyDBTools.DBSQLTool.GetDBVal _
              (" Select Max(ISNULL(F_CurNewNo,0))  " & _
              " From " & aTMAcc & "_VisaNewMainNo ", , parSqlCn, parSqlTrans) & "")
                Catch ex As SqlException
                    ' Error 208 means the yearly counter table does not exist yet. After it is
                    ' created intNewNo is still 0, so the seeding branch below fills the new
                    ' table. The create is sent without parSqlTrans, on its own connection to the
                    ' accounting database, where the four-part name above points.
                    If ex.Number = 208 Then
                        Dim ssql As String
                        ssql = "  CREATE TABLE [dbo].[Y" & Right("0" & parCysalinYear, 3) & "_VisaNewMainNo]( " & vbCrLf
                        ssql &= " 	[F_CurNewNo] [int] NOT NULL  " & vbCrLf
                        ssql &= " ) ON [PRIMARY]  " & vbCrLf
                        MyDBTools.DBSQLTool.GetDBExec(strMyXact & vbCrLf & ssql, MyDBTools.DBSQLTool.NewCn("AccSysDbCn"), Nothing)
                    End If
                End Try

                ' Seeding when no usable counter exists: the new number is the largest PFK_VisaNo
                ' in VisaDetail plus 1, and a counter row one higher is inserted. Example: a
                ' largest value of 40 gives intNewNo 41 and a stored counter of 42.
                If intNewNo < 1 Then
                    intNewNo = ToolsFun.MsDbFun.GetDbVal(" Select IsNull(MAX(IsNull(PFK_VisaNo,0)),0)+1 From " & aTMAcc & "_VisaDetail", , parSqlCn, parSqlTrans, -1)
                    ToolsFun.MsDbFun.GetDbVal(strMyXact & vbCrLf & "Insert " & aTMAcc & "_VisaNewMainNo (F_CurNewNo) VALUES (" & intNewNo + 1 & ") ", , parSqlCn, parSqlTrans, -1)
                End If
                ' The Update has no WHERE, so every row of the counter table is set to intNewNo+1.
                ' Example: a counter of 57 gives intNewNo 57, the counter becomes 58, and 57
                ' becomes the header number. Like the header insert, it is given parSqlCn and
                ' parSqlTrans, unlike the table creation above.
                ToolsFun.MsDbFun.GetDbExec(strMyXact & vbCrLf & " Update " & aTMAcc & "_VisaNewMainNo Set F_CurNewNo =" & intNewNo + 1, , parSqlCn, parSqlTrans, -1)
                intPK_VisaNo = intNewNo
                Dim visamainsql As String
                ' The header values come from one row of a join chain that can return several rows
                ' per estimate (decide details times apply details), hence Top 1, with the new
                ' number placed in the select list as a literal. The RIGHT JOIN keeps the estimate
                ' even when the decide side has no match, in which case those fields come back
                ' NULL.
                visamainsql = " Select Top 1 " & intPK_VisaNo & " As PK_VisaNo  " & vbCrLf
                visamainsql &= "              , convert(varchar(10),AP.cysalinMarkDate,111) as F_MakeDate  " & vbCrLf
                ' Example: an empty department alias with mark unit A1 gives U-A1; when the alias
                ' and the mark unit are both NULL, the apply's work unit is used.
                visamainsql &= "              , 'U-'+ IsNull(NullIF(BD.dptAliasNo,''), IsNull(AP.cysalinMarkUnitNo, AP.cysalinWorkUnitNo)) as F_ApplyUnit  " & vbCrLf
                ' The memo is cut to 60 characters, dates become yyyy/mm/dd text through style
                ' 111, and F_BudgetMoney and F_VisaKind are fixed at 0 and '0'.
                visamainsql &= "              , Left(DC.cysalinMemo,60) as F_MainMemo  " & vbCrLf
                visamainsql &= "              , Est.cysalinCreateUser as F_CreateUser  " & vbCrLf
                visamainsql &= "              , convert(varchar(10),Est.cysalinCreateDTime,111) as F_CreateDate  " & vbCrLf
                visamainsql &= "              , Est.cysalinModifyUser as F_ModifyUser  " & vbCrLf
                visamainsql &= "              , convert(varchar(10),Est.cysalinModifyDTime,111)  as F_ModifyDate  " & vbCrLf
                ' An estimate carried over through cysalinTransfer is filed under its old apply word
                ' number. Otherwise the current one is used.
                visamainsql &= "              , isnull((SELECT  cysalinOldApplyWordNum " & vbCrLf
                visamainsql &= "                           FROM cysalinTransfer " & vbCrLf
                visamainsql &= "                           where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
                visamainsql &= "                           And cysalinNewApplySeq = Est.cysalinApplySeq " & vbCrLf
                visamainsql &= "                           and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
                visamainsql &= "                           and cysalinNewDecideSeq=Est.cysalinDecideSeq),AP.cysalinApplyWordNum) as F_DepanNo " & vbCrLf
                visamainsql &= "              , DC.cysalinWorkUserNo as F_Worker,0 as F_BudgetMoney  " & vbCrLf
                visamainsql &= "              , '0' as F_VisaKind   " & vbCrLf
                visamainsql &= "FROM   cysalinDecide AS DC INNER JOIN " & vbCrLf
                visamainsql &= "		cysalinDecideDtl AS DCD ON DC.cysalinYear = DCD.cysalinYear AND DC.cysalinApplyNo = DCD.cysalinApplyNo AND " & vbCrLf
                visamainsql &= "		DC.cysalinDecideNo = DCD.cysalinDecideNo INNER JOIN " & vbCrLf
                visamainsql &= "		cysalinApply AS AP ON DC.cysalinYear = AP.cysalinYear AND DC.cysalinApplyNo = AP.cysalinApplyNo INNER JOIN " & vbCrLf
                visamainsql &= "		cysalinApplyDtl AS APD ON AP.cysalinYear = APD.cysalinYear AND AP.cysalinApplyNo = APD.cysalinApplyNo INNER JOIN " & vbCrLf
                visamainsql &= "		codOutlayCode AS COC ON DCD.cysalinOutlayYear = COC.codCodeVer AND " & vbCrLf
                visamainsql &= "		DCD.cysalinOutlayCode = COC.oulOutlayCode LEFT JOIN " & vbCrLf
                visamainsql &= "		codDepartName AS BD ON AP.cysalinMarkUnitNo = BD.dptCode RIGHT JOIN " & vbCrLf
                visamainsql &= "		cysalinEstimate Est ON DCD.cysalinYear = Est.cysalinYear AND DCD.cysalinApplyNo = Est.cysalinApplyNo AND " & vbCrLf
                visamainsql &= "		DCD.cysalinApplySeq = Est.cysalinApplySeq AND DCD.cysalinDecideNo = Est.cysalinDecideNo AND " & vbCrLf
                visamainsql &= "		DCD.cysalinDecideSeq = Est.cysalinDecideSeq LEFT JOIN " & vbCrLf
                visamainsql &= "		briraVia as PE ON DCD.briraViaNo = PE.briraViaNo " & vbCrLf
                visamainsql &= "Where 1 = 1 " & vbCrLf
                visamainsql &= "And Est.cysalinYear = " & parCysalinYear & vbCrLf
                visamainsql &= "And Est.cysalinEstimateNo =  " & parCysalinEstimateNo & vbCrLf
                visamainsql &= "And Est.cysalinApplyNo =  " & parCysalinApplyNo & vbCrLf
                visamainsql &= "And Est.cysalinApplySeq =  " & parCysalinApplySeq & vbCrLf
                visamainsql &= "And Est.cysalinDecideNo = " & parCysalinDecideNo & vbCrLf
                visamainsql &= "And Est.cysalinDecideSeq= " & parCysalinDecideSeq

                Dim visaMainDt As DataTable
                visaMainDt = MyDBTools.DBSQLTool.GetDBTable(strMyXact & vbCrLf & visamainsql, , parSqlCn, parSqlTrans)
                If visaMainDt.Rows.Count > 0 Then
                    Dim visaMainChksql As String = ""
                    Dim visaMainChkDepanNo As String = ""
                    ' A header is written only when VisaMain has no row with this F_DepanNo. When
                    ' one already exists the insert is skipped, but the number just allocated is
                    ' still used for the detail rows below.
                    visaMainChksql = " select F_DepanNo from " & aTMAcc & "_VisaMain where F_DepanNo= '" & SqlStr(visaMainDt.Rows(0)("F_DepanNo")) & "'"
                    parSqlCm.CommandText = strMyXact & vbCrLf & visaMainChksql
                    ' The result is tested after appending "", so a Nothing or DBNull result
                    ' counts as no existing header.
                    visaMainChkDepanNo = ToolsFun.MsDbFun.GetDbVal(parSqlCm, parSqlCn, parSqlTrans, -1)
                    If visaMainChkDepanNo & "" = "" Then
                        SqlVisaMain = " Insert into " & aTMAcc & "_VisaMain  " & vbCrLf _
                                             & "              (PK_VisaNo, F_MakeDate, F_ApplyUnit  " & vbCrLf _
                                             & "                 , F_MainMemo, F_CreateUser, F_CreateDate  " & vbCrLf _
                                             & "              , F_ModifyUser, F_ModifyDate, F_DepanNo  " & vbCrLf _
                                             & "              , F_Worker, F_BudgetMoney, F_VisaKind)  " & vbCrLf

                        ' Text values go through SqlStr so embedded quotes are doubled, PK_VisaNo
                        ' passes through Val, and F_BudgetMoney is written unquoted as a number.
                        SqlVisaMain = SqlVisaMain _
                     & " Values (" & Val(visaMainDt.Rows(0)("PK_VisaNo") & "") & ", '" & SqlStr(visaMainDt.Rows(0)("F_MakeDate")) & "', '" & SqlStr(visaMainDt.Rows(0)("F_ApplyUnit")) & "'" & vbCrLf _
                     & ", '" & SqlStr(visaMainDt.Rows(0)("F_MainMemo")) & "', '" & SqlStr(visaMainDt.Rows(0)("F_CreateUser")) & "', '" & SqlStr(visaMainDt.Rows(0)("F_CreateDate")) & "'" & vbCrLf _
                     & ", '" & SqlStr(visaMainDt.Rows(0)("F_ModifyUser")) & "', '" & SqlStr(visaMainDt.Rows(0)("F_ModifyDate")) & "', '" & SqlStr(visaMainDt.Rows(0)("F_DepanNo")) & "'" & vbCrLf _
                     & ", '" & SqlStr(visaMainDt.Rows(0)("F_Worker")) & "', " & visaMainDt.Rows(0)("F_BudgetMoney") & ", '" & SqlStr(visaMainDt.Rows(0)("F_VisaKind")) & "'"
                        SqlVisaMain += ") ;"
                        MyDBTools.DBSQLTool.GetDBExec(strMyXact & vbCrLf & SqlVisaMain, parSqlCn, parSqlTrans)
                    End If
                End If
            Else
                ' On the reuse branch the counter is not changed and no header is inserted; every
                ' detail row below is attached to the existing number.
                intNewNo = intPK_VisaNo
            End If

            Dim I As Integer

            ' For each row the order is: point the estimate at intNewNo and fix its FK_DetailNo,
            ' patch the in-memory copy, then insert detail, exchange and relation rows that all
            ' use the same detail number.
            For I = 0 To dt2.Rows.Count - 1

                '傳票主檔已建立----------------------------------------------------------

                SqlVisaDetail = " Update cysalinEstimate  " & _
                "        SET FK_VisaNo= " & intNewNo & vbCrLf & _
                "        , FK_DetailNo=IsNull(NullIF(cysalinEstimate.FK_DetailNo,0),cysalinEstimate.cysalinDecideSeq*100+cysalinEstimate.cysalinEstimateNo) " & vbCrLf & _
                " WHERE cysalinYear=" & dt2.Rows(I)("cysalinYear") & vbCrLf & _
                " AND cysalinEstimateNo=" & dt2.Rows(I)("cysalinEstimateNo") & vbCrLf & _
                " AND cysalinApplyNo=" & dt2.Rows(I)("cysalinApplyNo") & vbCrLf & _
                " AND cysalinApplySeq  =" & dt2.Rows(I)("cysalinApplySeq") & vbCrLf & _
                " AND cysalinDecideNo=" & dt2.Rows(I)("cysalinDecideNo") & vbCrLf & _
                " AND cysalinDecideSeq=" & dt2.Rows(I)("cysalinDecideSeq") & ";"

                ' In the UPDATE, NullIF turns a stored 0 into NULL, so both NULL and 0 are
                ' replaced by cysalinDecideSeq*100+cysalinEstimateNo, while any other stored value
                ' is kept. Example: decide sequence 2, estimate 5 and FK_DetailNo 0 give 205.
                MyDBTools.DBSQLTool.GetDBExec(strMyXact & vbCrLf & SqlVisaDetail, parSqlCn, parSqlTrans)
                ' GetEstimateDT already replaced NULL with the computed number, so this branch
                ' catches a stored 0. The copy is set to the same value the UPDATE just wrote,
                ' which keeps the inserts below matched to the estimate row.
                If Val(dt2.Rows(I)("FK_DetailNo").ToString & "") = 0 Then
                    dt2.Rows(I)("FK_DetailNo") = Val(dt2.Rows(I)("cysalinDecideSeq") & "") * 100 + Val(dt2.Rows(I)("cysalinEstimateNo") & "")
                End If

                ' F_TopSubject is 'U-' plus the apply's mark unit (acmBgtUnitNo), or its work unit
                ' when that is empty, but only when parSendBgtDepFlag is "1"; otherwise it is ''.
                ' F_MarkMemo receives F_Memo (the decide memo) and F_Memo receives F_RealMemo,
                ' while F_ApplyMoney and F_PassMoney go in unquoted.
                SqlVisaDetail = " Insert Into " & aTMAcc & "_VisaDetail  " & vbCrLf & _
                        "                   ( PFK_VisaNo, PK_DetailNo, F_VouKind  " & vbCrLf & _
                        "                       , F_TopSubject  " & vbCrLf & _
                        "                       , F_DetailSubject, F_OtherSubject, F_ApplyMoney   " & vbCrLf & _
                        "                       , F_MakeDate, F_IsPass, F_PassMoney, F_PassDate " & vbCrLf & _
                        "                       , F_MarkMemo, F_Payee, F_PaySource  " & vbCrLf & _
                        "                       , F_AdjustMoney, F_Worker, F_OrderNo " & vbCrLf & _
                        "                       , F_PayStyle, F_APaySubject,F_Memo " & vbCrLf & _
                        "                   )  " & vbCrLf & _
                        "           Values  " & vbCrLf & _
                        "               ( " & intNewNo & ", " & dt2.Rows(I)("FK_DetailNo") & ", 1 " & vbCrLf & _
                        "                  ," & IIf(parSendBgtDepFlag = "1", IIf(dt2.Rows(I)("acmBgtUnitNo") & "" = "", "'U-" & SqlStr(dt2.Rows(I)("cysalinWorkUnitNo")) & "'", "'U-" & SqlStr(dt2.Rows(I)("acmBgtUnitNo")) & "'"), "''") & vbCrLf & _
             "                  , '" & SqlStr(dt2.Rows(I)("F_DetailSubject")) & "', '" & SqlStr(dt2.Rows(I)("F_OtherSubject")) & "', " & dt2.Rows(I)("F_ApplyMoney") & vbCrLf & _
             "                  , '" & SqlStr(dt2.Rows(I)("F_MakeDate")) & "', '" & SqlStr(dt2.Rows(I)("F_IsPass")) & "', " & dt2.Rows(I)("F_PassMoney") & ", '" & SqlStr(dt2.Rows(I)("F_PassDate")) & "'" & vbCrLf & _
             "                  , '" & SqlStr(dt2.Rows(I)("F_Memo")) & "', '" & SqlStr(dt2.Rows(I)("F_Payee")) & "', '" & SqlStr(dt2.Rows(I)("F_PaySource")) & "'" & vbCrLf & _
             "                  , '" & SqlStr(dt2.Rows(I)("F_AdjustMoney")) & "', '" & SqlStr(dt2.Rows(I)("F_Worker")) & "', '" & SqlStr(dt2.Rows(I)("F_OrderNo")) & "'" & vbCrLf & _
             "                  , '" & SqlStr(dt2.Rows(I)("F_PayStyle")) & "', '" & SqlStr(dt2.Rows(I)("F_APaySubject")) & "', '" & SqlStr(dt2.Rows(I)("F_RealMemo")) & "'" & vbCrLf


                SqlVisaDetail += ") ;"

                ' The exchange row uses the same visa and detail numbers with kind 1 and F_DC '0'.
                ' The apply word number fills both F_MakeNo and F_PassNo, F_DetailSubject takes
                ' F_APaySubject, and F_Money is F_PassMoney, so an estimate whose pass flag is '0'
                ' or NULL is sent with 0.
                SqlVisaDetail &= " Insert Into " & aTMAcc & "_AccExch  " & vbCrLf & _
                       "                   (  " & vbCrLf & _
                       "                      PFK_MainNo, PK_DetailNo, F_VouKind  " & vbCrLf & _
                       "                      , F_DC, F_MakeDate, F_MakeNo  " & vbCrLf & _
                       "                      , F_IsPass, F_PassDate, F_PassNo   " & vbCrLf & _
                       "                      , F_TopSubject   " & vbCrLf & _
                       "                      , F_DetailSubject, F_OtherSubject   " & vbCrLf & _
                       "                      , F_Money, F_Memo   " & vbCrLf & _
                       "                   )  " & vbCrLf & _
                       "           Values  " & vbCrLf & _
                       "               (  " & vbCrLf & _
                       "                  " & intNewNo & ", " & dt2.Rows(I)("FK_DetailNo") & ", 1  " & vbCrLf & _
                       "                   , '0' , '" & SqlStr(dt2.Rows(I)("F_MakeDate")) & "', '" & SqlStr(dt2.Rows(I)("cysalinApplyWordNum")) & "'" & vbCrLf & _
                       "                   , '" & SqlStr(dt2.Rows(I)("F_IsPass")) & "', '" & SqlStr(dt2.Rows(I)("F_PassDate")) & "', '" & SqlStr(dt2.Rows(I)("cysalinApplyWordNum")) & "'" & vbCrLf & _
                       "                   , " & IIf(parSendBgtDepFlag = "1", IIf(dt2.Rows(I)("acmBgtUnitNo") & "" = "", "'U-" & SqlStr(dt2.Rows(I)("cysalinWorkUnitNo")) & "'", "'U-" & SqlStr(dt2.Rows(I)("acmBgtUnitNo")) & "'"), "''") & vbCrLf & _
                       "                   , '" & SqlStr(dt2.Rows(I)("F_APaySubject")) & "', '" & SqlStr(dt2.Rows(I)("F_OtherSubject")) & "'" & vbCrLf & _
                       "                   ,  " & dt2.Rows(I)("F_PassMoney") & ", '" & SqlStr(dt2.Rows(I)("F_RealMemo")) & "'" & vbCrLf & _
                       "               ) ; " & vbCrLf

                ' The relation row points at itself: the group side and its own side carry the
                ' same visa number, kind 1 and detail number. F_Money and F_IncurDate follow the
                ' pass values, and F_PlanOverDate gets the same fixed text GetEstimateDT uses for
                ' an unpassed F_PassDate.
                SqlVisaDetail &= " Insert Into " & aTMAcc & "_AbateRelation  " & vbCrLf & _
                        "                   (  " & vbCrLf & _
                        "                      PFK_GroupMainNo, PFK_GroupVouKind, PFK_GroupDetailNo  " & vbCrLf & _
                        "                      , PFK_MainNo, PFK_VouKind, PFK_DetailNo  " & vbCrLf & _
                        "                      , F_Money, F_IncurDate, F_PlanOverDate  " & vbCrLf & _
                        "                   )  " & vbCrLf & _
                        "           Values  " & vbCrLf & _
                        "               (  " & vbCrLf & _
                        "                  " & intNewNo & ", 1 ,  " & dt2.Rows(I)("FK_DetailNo") & vbCrLf & _
                        "                   , " & intNewNo & ", 1 , " & dt2.Rows(I)("FK_DetailNo") & vbCrLf & _
                        "                   , " & dt2.Rows(I)("F_PassMoney") & ", '" & SqlStr(dt2.Rows(I)("F_PassDate")) & "', '    /  /  '" & vbCrLf & _
                        "               ) ; " & vbCrLf

                ' The three inserts for one estimate row go to the server as one batch, after the
                ' cysalinEstimate link was already updated.
                parSqlCm.CommandText = strMyXact & vbCrLf & SqlVisaDetail
                ' Writes from earlier rows, the counter and the header were all given parSqlTrans,
                ' so if this batch fails an owned transaction is rolled back as a whole in the
                ' Catch below.
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)
            Next

            '給傳入參數 Translate 
            If blnNewTrans Then
                ' Committed only when this method owns the transaction; a caller's transaction
                ' stays open for further work.
                parSqlTrans.Commit()
            End If

        Catch ex As Exception
            If blnNewTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Finally runs on both outcomes, so CloseCn releases owned objects after a commit as
            ' well as after a rollback and rethrow.
            If blnNewTrans Then

                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the values ChkAccExchNo sends for one estimate, already shaped as accounting columns,
    ''' through SELECT DISTINCT over decide, decide detail, outlay code, estimate, apply detail and
    ''' apply, plus an optional payee. The parameters are ByVal, but parSqlCm is used directly, so
    ''' it must not be Nothing. An estimate that fails any inner join yields an empty table, which
    ''' the caller treats as nothing to send.
    ''' </summary>
    Shared Function GetEstimateDT(ByVal parCysalinYear As Integer, _
                                  Optional ByVal parCysalinEstimateNo As Integer = 0, _
                                  Optional ByVal parCysalinApplyNo As Integer = 0, _
                                  Optional ByVal parCysalinApplySeq As Integer = 0, _
                                  Optional ByVal parCysalinDecideNo As Integer = 0, _
                                  Optional ByVal parCysalinDecideSeq As Integer = 0, _
                                    Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                    Optional ByVal parSqlCn As SqlConnection = Nothing, _
                                    Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable

        Dim sql2 As String
        sql2 = "SELECT  distinct  " & vbCrLf

        ' PFK_VisaNo is a constant 0 and F_VouKind a constant 1; ChkAccExchNo writes its own visa
        ' number and kind instead. FK_DetailNo is the stored value, or
        ' cysalinDecideSeq*100+cysalinEstimateNo when it is NULL, e.g. 3 and 12 give 312.
        sql2 &= "		0 As  PFK_VisaNo,  " & vbCrLf
        sql2 &= "				IsNull(Est.FK_DetailNo, Est.cysalinDecideSeq* 100+Est.cysalinEstimateNo) As FK_DetailNo " & vbCrLf
        sql2 &= "				, 1 As  F_VouKind  " & vbCrLf
        ' F_TopSubject here is built from the decide's work unit; ChkAccExchNo computes the top
        ' subject it writes from acmBgtUnitNo and the work unit instead.
        sql2 &= "				, 'U-'+DC.cysalinWorkUnitNo as F_TopSubject , " & vbCrLf
        ' A subject is used only when a plan code that prefixes the apply's plan code sits at
        ' level max-1 and also appears in cysalinFeePlanCode. A max level of 3 looks at level 2; a max
        ' of 1 gives 0, and NULLIF/ISNULL turn that into 1. Without a match the subject is ''.
        sql2 &= "				case when (SELECT count(plnPlanCode) FROM codPlanCode " & vbCrLf
        sql2 &= "							WHERE  (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')  " & vbCrLf
        sql2 &= "							AND (plnLevel = ISNULL(NULLIF(( " & vbCrLf
        sql2 &= "						 	     Select max(plnLevel) - 1 " & vbCrLf
        sql2 &= "						 	     FROM codPlanCode " & vbCrLf
        sql2 &= "							     WHERE (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')), 0),1)	  " & vbCrLf
        sql2 &= "							) and plnPlanCode in (SELECT   plnPlanCode " & vbCrLf
        sql2 &= "							       FROM  cysalinFeePlanCode where codCodeVer=DCD.cysalinOutlayYear)) >0 " & vbCrLf
        ' The subject returned is PK_AllSubject from cysalinFeePlanCode for the plan code found at
        ' that level in the same code version.
        sql2 &= "				then (SELECT top 1 PK_AllSubject " & vbCrLf
        sql2 &= "				      FROM   cysalinFeePlanCode " & vbCrLf
        sql2 &= "				      where codCodeVer=DCD.cysalinOutlayYear " & vbCrLf
        sql2 &= "				      and plnPlanCode= " & vbCrLf
        sql2 &= "				           (SELECT top 1 plnPlanCode FROM codPlanCode " & vbCrLf
        sql2 &= "				           WHERE  (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')  " & vbCrLf
        sql2 &= "				           AND (plnLevel = ISNULL(NULLIF(( " & vbCrLf
        sql2 &= "				           SELECT max(plnLevel)-1 " & vbCrLf
        sql2 &= "				           FROM codPlanCode " & vbCrLf
        sql2 &= "				           WHERE (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')), 0),1) " & vbCrLf
        sql2 &= "				      ))) " & vbCrLf
        sql2 &= "				else " & vbCrLf
        sql2 &= "				    ''  " & vbCrLf
        sql2 &= "				end as F_DetailSubject, " & vbCrLf
        ' F_OtherSubject is the apply's plan code, and F_ApplyMoney is the full estimate amount
        ' whether or not the estimate has passed.
        sql2 &= "				AP.cysalinPlanCode as F_OtherSubject, Est.cysalinEstimateMoney as F_ApplyMoney, " & vbCrLf
        sql2 &= "				convert(varchar(10),Est.cysalinEstimateDate,111) as F_MakeDate, " & vbCrLf
        sql2 &= "				Est.cysalinPassFlag As F_IsPass," & vbCrLf
        ' A NULL pass flag counts as '0'. Example: flag '1' and an amount of 5000 give F_PassMoney
        ' 5000 and the estimate date as F_PassDate; flag '0' or NULL gives 0 and a fixed text for
        ' the date.
        sql2 &= "				(CASE WHEN ISNULL(Est.cysalinPassFlag,'0')='0' THEN 0 ELSE Est.cysalinEstimateMoney END) as F_PassMoney," & vbCrLf
        sql2 &= "				(CASE WHEN ISNULL(Est.cysalinPassFlag,'0')='0' THEN '    /  /  '  " & vbCrLf
        sql2 &= "				            ELSE convert(varchar(10),Est.cysalinEstimateDate,111) END) as F_PassDate," & vbCrLf
        sql2 &= "				ISNULL(DC.cysalinMemo,'') as F_Memo ,ISNULL(PE.briraViaName,'') as F_Payee," & vbCrLf
        ' F_RealMemo takes the decide memo, else the decide detail memo, else the apply memo, cut
        ' to 120 characters; when all three are NULL it is ''.
        sql2 &= "				ISNULL(Left(ISNULL(DC.cysalinMemo,ISNULL(DCD.cysalinMemo,AP.cysalinMemo)),120),'') as F_RealMemo," & vbCrLf
        sql2 &= "				'0'  as F_PaySource,0 as F_AdjustMoney,DC.cysalinWorkUserNo as F_Worker," & vbCrLf
        ' F_OrderNo repeats the FK_DetailNo formula, so both columns always hold the same number.
        sql2 &= "				IsNull(Est.FK_DetailNo,Est.cysalinDecideSeq* 100+Est.cysalinEstimateNo) as F_OrderNo," & vbCrLf
        sql2 &= "				'1' as F_PayStyle ," & vbCrLf
        ' F_APaySubject uses the same expression as F_DetailSubject, so the two always carry the
        ' same subject; ChkAccExchNo writes F_APaySubject to both VisaDetail and AccExch.
        sql2 &= "				case when (SELECT count(plnPlanCode) FROM codPlanCode " & vbCrLf
        sql2 &= "							WHERE  (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')  " & vbCrLf
        sql2 &= "							AND (plnLevel = ISNULL(NULLIF(( " & vbCrLf
        sql2 &= "						 	     Select max(plnLevel) - 1 " & vbCrLf
        sql2 &= "						 	     FROM codPlanCode " & vbCrLf
        sql2 &= "							     WHERE (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')), 0),1)	  " & vbCrLf
        sql2 &= "							) and plnPlanCode in (SELECT   plnPlanCode " & vbCrLf
        sql2 &= "							       FROM  cysalinFeePlanCode where codCodeVer=DCD.cysalinOutlayYear)) >0 " & vbCrLf
        sql2 &= "				then (SELECT top 1 PK_AllSubject " & vbCrLf
        sql2 &= "				      FROM   cysalinFeePlanCode " & vbCrLf
        sql2 &= "				      where codCodeVer=DCD.cysalinOutlayYear " & vbCrLf
        sql2 &= "				      and plnPlanCode= " & vbCrLf
        sql2 &= "				           (SELECT top 1 plnPlanCode FROM codPlanCode " & vbCrLf
        sql2 &= "				           WHERE  (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')  " & vbCrLf
        sql2 &= "				           AND (plnLevel = ISNULL(NULLIF(( " & vbCrLf
        sql2 &= "				           SELECT max(plnLevel)-1 " & vbCrLf
        sql2 &= "				           FROM codPlanCode " & vbCrLf
        sql2 &= "				           WHERE (codCodeVer = DCD.cysalinOutlayYear) AND (AP.cysalinPlanCode LIKE plnPlanCode + '%')), 0),1) " & vbCrLf
        sql2 &= "				      ))) " & vbCrLf
        sql2 &= "				else " & vbCrLf
        sql2 &= "				    ''  " & vbCrLf
        sql2 &= "				end as F_APaySubject, " & vbCrLf
        sql2 &= "				AP.cysalinApplyWordNum, Est.cysalinYear, Est.cysalinApplyNo, Est.cysalinApplySeq, Est.cysalinDecideNo, Est.cysalinDecideSeq," & vbCrLf
        ' The cysalinOld* columns fall back to the current key when the estimate has no cysalinTransfer
        ' row.
        sql2 &= "				isnull((SELECT  cysalinOldApplyWordNum " & vbCrLf
        sql2 &= "				FROM cysalinTransfer " & vbCrLf
        sql2 &= "		            		where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
        sql2 &= "			            	and cysalinNewApplySeq=Est.cysalinApplySeq " & vbCrLf
        sql2 &= "		            		and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
        sql2 &= "			            	and cysalinNewDecideSeq=Est.cysalinDecideSeq),AP.cysalinApplyWordNum) as cysalinOldApplyWordNum," & vbCrLf
        ' Each of these scalar subqueries must find at most one cysalinTransfer row per key; more
        ' than one would make SQL Server fail the whole query.
        sql2 &= "				isnull((SELECT  cysalinOldYear " & vbCrLf
        sql2 &= "		            		FROM cysalinTransfer " & vbCrLf
        sql2 &= "			            	where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
        sql2 &= "			            	and cysalinNewApplySeq=Est.cysalinApplySeq " & vbCrLf
        sql2 &= "			            	and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
        sql2 &= "                           and cysalinNewDecideSeq=Est.cysalinDecideSeq),Est.cysalinYear) as cysalinOldYear, " & vbCrLf
        sql2 &= "				isnull((SELECT  cysalinOldApplyNo " & vbCrLf
        sql2 &= "			            	FROM cysalinTransfer " & vbCrLf
        sql2 &= "				            where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
        sql2 &= "			            	and cysalinNewApplySeq=Est.cysalinApplySeq " & vbCrLf
        sql2 &= "		            		and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
        sql2 &= "                          and cysalinNewDecideSeq=Est.cysalinDecideSeq),Est.cysalinApplyNo) as cysalinOldApplyNo," & vbCrLf
        sql2 &= "				isnull((SELECT  cysalinOldApplySeq " & vbCrLf
        sql2 &= "			            	FROM cysalinTransfer " & vbCrLf
        sql2 &= "			            	where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
        sql2 &= "			            	and cysalinNewApplySeq=Est.cysalinApplySeq " & vbCrLf
        sql2 &= "			            	and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
        sql2 &= "                          and cysalinNewDecideSeq=Est.cysalinDecideSeq),Est.cysalinApplySeq) as cysalinOldApplySeq," & vbCrLf
        sql2 &= "				isnull((SELECT  cysalinOldDecideNo " & vbCrLf
        sql2 &= "			            	FROM cysalinTransfer " & vbCrLf
        sql2 &= "			            	where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
        sql2 &= "			            	and cysalinNewApplySeq=Est.cysalinApplySeq " & vbCrLf
        sql2 &= "			            	and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
        sql2 &= "                          and cysalinNewDecideSeq=Est.cysalinDecideSeq),Est.cysalinDecideNo) as cysalinOldDecideNo," & vbCrLf
        sql2 &= "				isnull((SELECT  cysalinOldDecideSeq " & vbCrLf
        sql2 &= "				            FROM cysalinTransfer " & vbCrLf
        sql2 &= "				            where cysalinNewYear = Est.cysalinYear And cysalinNewApplyNo = Est.cysalinApplyNo " & vbCrLf
        sql2 &= "				            and cysalinNewApplySeq=Est.cysalinApplySeq " & vbCrLf
        sql2 &= "				            and cysalinNewDecideNo=Est.cysalinDecideNo " & vbCrLf
        sql2 &= "                          and cysalinNewDecideSeq=Est.cysalinDecideSeq),Est.cysalinDecideSeq) as cysalinOldDecideSeq," & vbCrLf
        sql2 &= "				Est.cysalinYear, Est.cysalinEstimateNo, DCD.cysalinOutlayYear, COC.oulOutlayCode, " & vbCrLf
        ' The apply's mark unit is returned as acmBgtUnitNo, next to the work unit that
        ' ChkAccExchNo falls back to when the mark unit is empty.
        sql2 &= "				AP.cysalinMarkUnitNo As acmBgtUnitNo, AP.cysalinWorkUnitNo " & vbCrLf
        ' Every join except the payee is an inner join with nested ON clauses. An estimate needs a
        ' decide detail with the same five key parts, that detail's decide header and outlay code
        ' for its year, and an apply detail and apply header; missing any of them drops the row.
        sql2 &= "			    FROM    codOutlayCode AS COC INNER JOIN " & vbCrLf
        sql2 &= "				        cysalinDecide AS DC INNER JOIN " & vbCrLf
        sql2 &= "				        cysalinDecideDtl AS DCD ON DC.cysalinYear = DCD.cysalinYear AND DC.cysalinApplyNo = DCD.cysalinApplyNo AND  " & vbCrLf
        sql2 &= "				        DC.cysalinDecideNo = DCD.cysalinDecideNo ON COC.codCodeVer = DCD.cysalinOutlayYear AND  " & vbCrLf
        sql2 &= "				        COC.oulOutlayCode = DCD.cysalinOutlayCode INNER JOIN " & vbCrLf
        sql2 &= "				        cysalinEstimate AS Est ON DCD.cysalinYear = Est.cysalinYear AND DCD.cysalinApplyNo = Est.cysalinApplyNo AND  " & vbCrLf
        sql2 &= "				        DCD.cysalinApplySeq = Est.cysalinApplySeq AND DCD.cysalinDecideNo = Est.cysalinDecideNo AND " & vbCrLf
        sql2 &= "				        DCD.cysalinDecideSeq = Est.cysalinDecideSeq INNER JOIN " & vbCrLf
        sql2 &= "				        cysalinApplyDtl AS APD INNER JOIN " & vbCrLf
        sql2 &= "				        cysalinApply AS AP ON APD.cysalinYear = AP.cysalinYear AND APD.cysalinApplyNo = AP.cysalinApplyNo ON  " & vbCrLf
        sql2 &= "				        DCD.cysalinYear = APD.cysalinYear AND DCD.cysalinApplyNo = APD.cysalinApplyNo AND  " & vbCrLf
        sql2 &= "				        DCD.cysalinApplySeq = APD.cysalinApplySeq LEFT OUTER JOIN " & vbCrLf
        sql2 &= "				        briraVia AS PE ON DCD.briraViaNo = PE.briraViaNo " & vbCrLf

        ' Every key part must match exactly; the optional parameters default to 0.
        sql2 &= "Where Est.cysalinYear = " & parCysalinYear & vbCrLf
        sql2 &= "And Est.cysalinEstimateNo =  " & parCysalinEstimateNo & vbCrLf
        sql2 &= "And Est.cysalinApplyNo =  " & parCysalinApplyNo & vbCrLf
        sql2 &= "And Est.cysalinApplySeq =  " & parCysalinApplySeq & vbCrLf
        sql2 &= "And Est.cysalinDecideNo = " & parCysalinDecideNo & vbCrLf
        sql2 &= "And Est.cysalinDecideSeq= " & parCysalinDecideSeq

        ' SET XACT_ABORT ON is always added here, whatever SentToAccByXACT says, and the new text
        ' replaces the caller's CommandText.
        parSqlCm.CommandText = "SET XACT_ABORT ON ;" & vbCrLf & sql2
        ' Connection and transaction are passed as Nothing here, while the other reads in this
        ' class pass parSqlCn and parSqlTrans along.
        Return ToolsFun.MsDbFun.GetDbTable(parSqlCm, Nothing, Nothing, -1)
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' T-SQL literal, e.g. it's
    ''' becomes it''s; Nothing and DBNull become "" through the &amp; "" concatenation.
    ''' </summary>
    Private Shared Function SqlStr(ByVal parValue As Object) As String
        Return Replace(parValue & "", "'", "''")
    End Function
End Class
