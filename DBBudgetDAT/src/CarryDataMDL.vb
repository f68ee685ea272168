' Builds carry-over records for the visa tables and keeps the carry-over reason rows in
' actExtraDtl, all on SQL Server. GetCarryReserveSql reads the actVisa rows of one year and word
' number, merged with their actVisa1 and actVisa2 layers. It turns each row into an INSERT
' statement for actVisa and returns them all as one script rather than running them.
' DeleteCarryOverReason and UpdateCarryOverReason each open their own connection, run one
' parameterised command keyed by year, acmNo, acmNo1 and word number, and close the connection in
' a Finally block. The class has no fields, so the methods share only the database tables they
' touch.
Imports MyDBTools
Imports ToolsFun
Imports System.Data.SqlClient
Imports System.Convert

''' <summary>
''' Instances hold no state; the shared builder is called without an object, while the two reason
''' methods need an instance only so they can be called.
''' </summary>
Public Class CarryDataMDL

    ''' <summary>
    ''' 年度结转或单位结转生成报销记录
    ''' </summary>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parResMoney1">延续性项目结转金额</param>
    ''' <param name="parResMoney2">上年度应收未收，跨年度项目资金</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlTran"></param>
    ''' <param name="parSqlCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCarryReserveSql(ByVal parAcmYear As Integer _
                                              , ByVal parAcmWordNum As String _
                                              , Optional ByVal parResMoney1 As Double = 0 _
                                              , Optional ByVal parResMoney2 As Double = 0 _
                                              , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                              , Optional ByVal parSqlTran As SqlClient.SqlTransaction = Nothing _
                                              , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing) As String
        ' 查询年度结转或单位结转数据表
        Dim strSql As String = " Select    " & vbCrLf & _
       "           IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) As acmYear  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) As acmNo  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) As acvNo  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0) As acmNo1  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) As acvNo1  " & vbCrLf & _
       "       , IsNull(V2.acmNo2, 0) As acmNo2  " & vbCrLf & _
       "       , IsNull(V2.acvNo2, 0) As acvNo2  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvBgtYear, V1.acvBgtYear), V.acvBgtYear) As acvBgtYear  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvBgtMonth, V1.acvBgtMonth), V.acvBgtMonth) As acvBgtMonth   " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) As acvPlanCode  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvBgtSourceCode, V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind) As acvAccKind " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvBizCode, V1.acvBizCode), V.acvBizCode) As acvBizCode  " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag) As acvPrePayFlag " & vbCrLf & _
       "       , IsNull(V2.acvVisaMoney, V1.acvVisaMoney) As acvVisaMoney " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As acvMoney " & vbCrLf & _
       "       , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) As acvMemo " & vbCrLf & _
       "       , IsNull(IsNull(V2.inspect, V1.inspect), V.inspect) As inspect " & vbCrLf & _
       "       , '1'  As acvBgtKind " & vbCrLf & _
       "       , '0'  As  acvBgtKindSet" & vbTab & "  " & vbCrLf & _
       "       , ( Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actPayVisa PVD  " & vbCrLf & _
       "               Where(PVD.acmYear = V.acmYear And PVD.acmNo = V.acmNo And PVD.acvNo = V.acvNo)  " & vbCrLf & _
       "                       And PVD.acmNo1=IsNull( IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo2, V1.acvNo1),0)  " & vbCrLf & _
       "                       And PVD.acmNo2=IsNull(V2.acmNo2, 0) And PVD.acvNo1=IsNull(V2.acvNo2 , 0)   " & vbCrLf & _
       "                       And IsNull(PVD.acvPrePayFlag ,'0')='0'  " & vbCrLf & _
       "           ) As TotalRealPay  " & vbCrLf & _
       "       ,  ( Select Sum(IsNull(acvMoney,0) ) From actPayVisa PVD Where PVD.acmYear=V.acmYear And PVD.acmNo=V.acmNo And PVD.acvNo=V.acvNo  " & vbCrLf & _
       "                       And PVD.acmNo1=IsNull( IsNull(V2.acmNo1, V1.acmNo1),0) And PVD.acvNo1=IsNull(IsNull(V2.acvNo2, V1.acvNo1),0)   " & vbCrLf & _
       "                       And PVD.acmNo2=IsNull(V2.acmNo2, 0) And PVD.acvNo1=IsNull(V2.acvNo2 , 0)  " & vbCrLf & _
       "                       And IsNull(PVD.acvPrePayFlag ,'0')='1' " & vbCrLf & _
       "           ) As TotalTempPay  " & vbCrLf & _
       "       , (Select Sum(IsNull(acvMoney,0)  + IsNull(acvAdjustMoney,0) ) From actPayVisa1 PV1D Where PV1D.acmYear=V.acmYear And PV1D.acmNo=V.acmNo And PV1D.acvNo=V.acvNo  " & vbCrLf & _
       "                       And PV1D.acmNo1=IsNull( IsNull(V2.acmNo1, V1.acmNo1),0) And PV1D.acvNo1=IsNull(IsNull(V2.acvNo2, V1.acvNo1),0)   " & vbCrLf & _
       "                       And PV1D.acmNo2=IsNull(V2.acmNo2, 0) And PV1D.acvNo1=IsNull(V2.acvNo2 , 0)   " & vbCrLf & _
       "         ) As TotalOffSetPay  " & vbCrLf & _
       "       From actVisa V   " & vbCrLf & _
       "               Left Join  actVisa1 V1 ON V.acmYear = V1.acmYear AND V.acmNo = V1.acmNo AND V.acvNo = V1.acvNo  " & vbCrLf & _
       "               Left Join  actVisa2 V2 ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) AND V2.acvNo = ISNULL(V1.acvNo,  V.acvNo)  " & vbCrLf & _
       "                                   AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) AND  V2.acvNo1 = ISNULL(V1.acvNo1, 0)  " & vbCrLf & _
       "                                   Where V.acmYear=" & parAcmYear & "  and V.acmNo In (Select  MD.acmNo  From actMain MD Where MD.acmYear=V.acmYear And IsNull( IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)='" & Replace(parAcmWordNum, "'", "''") & "')  " & vbCrLf


        Dim resNewNum As Integer = MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", parAcmYear, "bgtNo", 1, False, parSqlCn, Nothing)
        Dim newAcmNo As Integer = MsDbFun.GetDbTableYearInc("actMain", "acmYear", parAcmYear, "acmNo", 1, False, parSqlCn, Nothing)

        ' Runs the query built above on the caller's connection and transaction. Each actVisa row
        ' is left-joined to actVisa1, then to actVisa2 on the same year, acmNo and acvNo, with
        ' actVisa2 also matched on acmNo1 and acvNo1 (0 when there is no actVisa1 row). Each
        ' merged column takes the actVisa2 value first, then actVisa1, then actVisa. Rows are kept
        ' for parAcmYear when their actMain word number, the first non-null of acmTopWordNum,
        ' acmSourWordNum and acmWordNum, equals parAcmWordNum. acvBgtKindSet comes back as the
        ' literal '0' on every row.
        Dim dt As DataTable = MsDbFun.GetDbTable(strSql, Nothing, parSqlCn, parSqlTran)
        Dim i As Integer = 0
        Dim rsStr As String = ""
        ' ResStrP1 collects the INSERT statements of all rows in query order.
        Dim ResStrP1 As String = ""
        Dim ResStrP2 As String = ""
        Dim rowIdx As Integer

        '-- InSERT MODULE 
        rsStr = " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode," & _
            "acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvBgtKindSet) "

        ' When the query returns no rows the loop does not run and the function returns an empty
        ' string.
        For rowIdx = 0 To dt.Rows.Count - 1
            ' i numbers the new acvNo values from 1 in row order, without using the source acvNo.
            ' Three rows get acvNo 1, 2 and 3 under whatever acmYear and acmNo each row carries,
            ' so rows from different acmNo values still share one running count.
            i = i + 1

            '-------------进行结转-------------
            If (parResMoney1 + parResMoney2) <= 0 Then
                ' 按原额结转(收入支出兼有)
            End If

            ' rsStr restarts with the column list on every row before the Values part is
            ' appended; each row's statement is then added to ResStrP1.
            rsStr = " INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode," & _
                "acvOutlayYear, acvOutlayCode, acvMoney, acvMemo, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvBgtKindSet) "

            ' Values are written as SQL literals. A DBNull or empty field joined with "" gives "",
            ' which is written as the word Null. Text columns are wrapped in quotes with each '
            ' doubled, so a plan code A'B becomes 'A''B'; numeric columns go in unquoted.
            ' acvOutlayYear passes through Val, so both empty and 0 become Null. acvMoney is
            ' always a number, because Val("") gives 0. acvMemo is always a quoted N'' string, so
            ' an empty memo is stored as an empty string rather than Null.
            rsStr &= " Values ( " & vbCrLf & "          " & dt.Rows(rowIdx)("acmYear") & vbCrLf & _
                "       , " & dt.Rows(rowIdx)("acmNo") & vbCrLf & _
                "       , " & i & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvBgtYear") & "" = "", "Null", dt.Rows(rowIdx)("acvBgtYear")) & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvBgtMonth") & "" = "", "Null", dt.Rows(rowIdx)("acvBgtMonth")) & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvPlanCode") & "" = "", "Null", "'" & Replace(dt.Rows(rowIdx)("acvPlanCode") & "", "'", "''") & "'") & vbCrLf & _
                "       , " & IIf(Val(dt.Rows(rowIdx)("acvOutlayYear") & "") = 0, "Null", dt.Rows(rowIdx)("acvOutlayYear")) & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvOutlayCode") & "" = "", "Null", "'" & Replace(dt.Rows(rowIdx)("acvOutlayCode") & "", "'", "''") & "'") & vbCrLf & _
                "       , " & Val(dt.Rows(rowIdx)("acvMoney") & "") & vbCrLf & _
                "       , N'" & Replace(dt.Rows(rowIdx)("acvMemo") & "", "'", "''") & "'" & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvBgtSourceCode") & "" = "", "Null", "'" & Replace(dt.Rows(rowIdx)("acvBgtSourceCode") & "", "'", "''") & "'") & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvAccKind") & "" = "", "Null", "'" & Replace(dt.Rows(rowIdx)("acvAccKind") & "", "'", "''") & "'") & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvBizCode") & "" = "", "Null", "'" & Replace(dt.Rows(rowIdx)("acvBizCode") & "", "'", "''") & "'") & vbCrLf & _
                "       , " & IIf(dt.Rows(rowIdx)("acvPrePayFlag") & "" = "", "Null", "'" & Replace(dt.Rows(rowIdx)("acvPrePayFlag") & "", "'", "''") & "'") & vbCrLf & _
                "       , '" & Replace(dt.Rows(rowIdx)("acvBgtKindSet") & "", "'", "''") & "'" & vbCrLf & _
                "  ) ; " & vbCrLf
            ' Each statement ends with a semicolon and a line break, so the result is a batch that
            ' can be run as one command text.
            ResStrP1 &= rsStr
        Next
        ' Nothing is executed here; the caller decides where the script runs and in which
        ' transaction.
        Return ResStrP1

    End Function

    '数据库方法
    ''' <summary>
    ''' 删除年度结转原因
    ''' </summary>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parReason"></param>
    ''' <remarks></remarks>
    Public Sub DeleteCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                      ByVal parAcmNo1 As Integer, ByVal parReason As String,
                                      Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' Always opens a fresh connection from MsDbFun.NewConn, whatever is passed in parSqlCm,
        ' parSqlCn or parSqlTrans. The delete therefore commits on its own and is not part of a
        ' caller's transaction.
        Dim sqlCn As SqlClient.SqlConnection
        Dim sqlCm As New SqlClient.SqlCommand
        sqlCn = MsDbFun.NewConn(Nothing, Nothing)
        sqlCn.Open()

        ' Removes every row that matches all four keys; when none match, the command affects zero
        ' rows and raises no error.
        Dim strSql As String = " Delete  From actExtraDtl Where acmYear =@parAcmYear  And acmNo=@parAcmNo  And AcmNo1=@parAcmNo1 And acmWordNum=@parAcmWordNum   "

        With sqlCm
            .CommandText = strSql
            .Connection = sqlCn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                .Add(New SqlClient.SqlParameter("@parReason", parReason))
            End With
            ' The Finally block closes the connection and disposes the command whether the delete
            ' succeeds or throws.
            Try
                .ExecuteNonQuery()
            Catch ex As Exception

                ' The exception goes on to the caller once the Finally block has run.
                Throw ex
            Finally
                MsDbFun.CloseConn(sqlCn)
                sqlCm.Dispose()
            End Try
        End With

    End Sub

    ''' <summary>
    ''' 更新年度结转原因
    ''' </summary>
    ''' <param name="parAcmWordNum"></param>
    ''' <param name="parAcmYear"></param>
    ''' <param name="parAcmNo"></param>
    ''' <param name="parAcmNo1"></param>
    ''' <param name="parReason"></param>
    ''' <remarks></remarks>
    Public Sub UpdateCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parReason As String, _
                                      Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' Like the delete, this works on its own connection and not on any connection the caller
        ' passes in.
        Dim sqlCn As SqlClient.SqlConnection
        Dim sqlCm As New SqlClient.SqlCommand
        sqlCn = MsDbFun.NewConn(Nothing, Nothing)
        sqlCn.Open()
        ' The delete followed by the insert replaces the reason. Calling this twice for the same
        ' keys with reasons A and then B leaves one row holding B, and on keys that have no row
        ' yet the delete affects nothing and the insert adds the row. Both statements are in one
        ' command text and run through the single ExecuteNonQuery below.
        Dim strSql As String = " Delete  From actExtraDtl Where acmYear =@parAcmYear  And acmNo=@parAcmNo  And AcmNo1=@parAcmNo1 And acmWordNum=@parAcmWordNum   "
        strSql &= " ; Insert Into actExtraDtl (acmYear, acmNo, acmNo1 ,acmWordNum, acmReason ) " & _
                "Values ( @parAcmYear  , @parAcmNo, @parAcmNo1 , @parAcmWordNum   , @parReason  ) "

        With sqlCm
            .CommandText = strSql
            .Connection = sqlCn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                ' @parReason is read only by the Insert statement.
                .Add(New SqlClient.SqlParameter("@parReason", parReason))
            End With
            ' An error from either statement reaches the caller after the Finally block has closed
            ' the connection and disposed the command.
            Try
                .ExecuteNonQuery()
            Catch ex As Exception

                Throw ex
            Finally
                MsDbFun.CloseConn(sqlCn)
                sqlCm.Dispose()
            End Try
        End With
    End Sub

    Public Shared Function Add()

    End Function
End Class
