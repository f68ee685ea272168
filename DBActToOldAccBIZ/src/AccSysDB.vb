Imports MyDBTools.DBBaseTool

''' <summary>
''' Reaches the accounting system's yearly Y###_* voucher tables, which sit on the linked server
''' TMBM in the database named by the AccDBName setting, and the voucher numbers kept on the
''' budget side.
''' </summary>
Public Class AccSysDB

    ''' <summary>
    ''' Makes sure the budget database has a link object (synonym) Y###_X for each of the year's
    ''' accounting tables, pointing at TMBM.AccDBName.dbo.Y###_X, so the unqualified Y###_ names
    ''' in the send and delete SQL resolve on the budget connection. Called after SQL error 208;
    ''' names that already exist, as a link or as a local table, are left as they are.
    ''' </summary>
    Public Shared Sub CheckTMAccTable(ByVal parYear As Integer)
        Dim strAccDBName As String = Configuration.ConfigurationManager.AppSettings("AccDBName")
        ' Same prefix as the callers: 113 gives Y113, 99 gives Y099.
        Dim strAccYear As String = "Y" & Right("0" & parYear, 3)
        Dim strSQL As String = ""
        For Each strTable As String In New String() {"_VisaMain", "_VisaDetail", "_AccExch", "_AccMain", "_AbateRelation", "_VisaNewMainNo"}
            strSQL &= " IF OBJECT_ID(N'" & strAccYear & strTable & "') IS NULL " & vbCrLf
            strSQL &= "       CREATE SYNONYM " & strAccYear & strTable & " FOR TMBM." & strAccDBName & ".dbo." & strAccYear & strTable & ";" & vbCrLf
        Next

        ' Runs on its own budget-side connection, outside the caller's transaction.
        Dim cn As SqlClient.SqlConnection = MyDBTools.DBSQLTool.NewCn()
        Try
            MyDBTools.DBSQLTool.GetDBExec(strSQL, Nothing, cn)
        Finally
            MyDBTools.DBSQLTool.CloseCn(cn)
        End Try
    End Sub

    ''' <summary>
    ''' The voucher head (FK_VisaNo) under which the apply's prepayments of the given prepay year
    ''' were sent to accounting; 0 when none was sent.
    ''' </summary>
    Public Shared Function GetPrePay_FK_VisaNo(ByVal parCysalinYear As Integer, ByVal parCysalinApplyNo As Integer, ByVal parCysalinPrePayYear As Integer) As Integer
        Dim parCollect As New ParameterCollection
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCysalinYear", parCysalinYear, SqlDbType.Int))
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCysalinApplyNo", parCysalinApplyNo, SqlDbType.Int))
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCysalinPrePayYear", parCysalinPrePayYear, SqlDbType.Int))
        Dim strSQL As String = " Select Max(FK_VisaNo) From cysalinPrePay " & vbCrLf &
                               "       Where cysalinYear=@parCysalinYear And cysalinApplyNo=@parCysalinApplyNo And cysalinPrePayYear=@parCysalinPrePayYear "
        ' A null maximum (nothing sent) becomes 0 through Val.
        Return CInt(Val(MyDBTools.DBSQLTool.GetDBVal(strSQL, parCollect) & ""))
    End Function

    ''' <summary>
    ''' The voucher head (FK_VisaNo) under which the apply's payments of the given pay year were
    ''' sent to accounting; 0 when none was sent.
    ''' </summary>
    Public Shared Function GetPay_FK_VisaNo(ByVal parCysalinYear As Integer, ByVal parCysalinApplyNo As Integer, ByVal parCysalinPayYear As Integer) As Integer
        Dim parCollect As New ParameterCollection
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCysalinYear", parCysalinYear, SqlDbType.Int))
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCysalinApplyNo", parCysalinApplyNo, SqlDbType.Int))
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCysalinPayYear", parCysalinPayYear, SqlDbType.Int))
        Dim strSQL As String = " Select Max(FK_VisaNo) From cysalinPay " & vbCrLf &
                               "       Where cysalinYear=@parCysalinYear And cysalinApplyNo=@parCysalinApplyNo And cysalinPayYear=@parCysalinPayYear "
        Return CInt(Val(MyDBTools.DBSQLTool.GetDBVal(strSQL, parCollect) & ""))
    End Function

    ''' <summary>
    ''' The voucher head (PK_VisaNo) already booked in parTMAcc_VisaMain for the apply word number
    ''' (F_DepanNo); 0 when there is none yet. parTMAcc is the year's table prefix, e.g.
    ''' "TMBM.AccDBName.dbo.Y113".
    ''' </summary>
    Public Shared Function GetVisaMain_TopFK_VisaNo(ByVal parTMAcc As String, ByVal parApplyWordNum As String) As Integer
        Dim parCollect As New ParameterCollection
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parF_DepanNo", parApplyWordNum & "", SqlDbType.VarChar))
        Dim strSQL As String = " Select Top 1 PK_VisaNo From " & parTMAcc & "_VisaMain " & vbCrLf &
                               "       Where F_DepanNo=@parF_DepanNo "
        ' No row (no head yet) gives Nothing, which Val turns into 0.
        Return CInt(Val(MyDBTools.DBSQLTool.GetDBVal(strSQL, parCollect) & ""))
    End Function
End Class
