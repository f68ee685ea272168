' Reads and deletes accounting records for a main ledger (ActMain) and its payments (actPay) on
' SQL Server. The read methods build SQL text, pass it to GetDbTable with the optional connection
' and transaction, and return a DataTable. DeleteActPayData runs through a command checked by
' BaseFun.ChecMSDbCon. When that check returns True, the method commits or rolls back, then
' releases the command and connection. Otherwise the caller keeps that work.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebMsgFun
Imports Microsoft.VisualBasic
Partial Public Class BasePayMDL

#Region "actMain 相关"

    ''' <summary>
    ''' 获取主帐
    ''' </summary>
    ''' <param name="parAcmYear">年</param>
    ''' <param name="parAcmNo">编号</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ActMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, _
                               Optional ByVal parCn As SqlConnection = Nothing _
                               ) As DataTable
        ' The integer year and number are concatenated straight into the SQL, so year 7 and number
        ' 15 give "where acmYear = 7 and acmNo=15". parSqlCm is accepted but not used here.
        Dim mySql As String = "SELECT   * " & vbCrLf & _
            "            FROM ActMain   " & vbCrLf & _
            "            where acmYear = " & parAcmYear & vbCrLf & _
            "            and acmNo=" & parAcmNo & ""

        Return GetDbTable(mySql, Nothing, parCn, parTrans, -1)
    End Function

    ''' <summary>
    ''' 获取主帐
    ''' </summary>
    ''' <param name="parAcmYear">年</param>
    ''' <param name="pacmWordNum">编号</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ActMainData(ByVal parAcmYear As Integer, ByVal pacmWordNum As String, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, _
                               Optional ByVal parCn As SqlConnection = Nothing _
                               ) As DataTable
        ' Single quotes in the word number are doubled so it stays inside the SQL string literal:
        ' O'K becomes 'O''K'.
        Dim mySql As String = "SELECT   * " & vbCrLf & _
            "            FROM ActMain   " & vbCrLf & _
            "            where acmYear = " & parAcmYear & vbCrLf & _
            "            and acmWordNum='" & Replace(pacmWordNum, "'", "''") & "'"

        Return GetDbTable(mySql, Nothing, parCn, parTrans, -1)
    End Function
#End Region

#Region "actPay  相关"
    ''' <summary>
    ''' 获取付款记录
    ''' </summary>
    ''' <param name="parAcmYear">年</param>
    ''' <param name="pacmWordNum">编号</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckHaveActPayData(ByVal parAcmYear As Integer, ByVal pacmWordNum As String, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, _
                               Optional ByVal parCn As SqlConnection = Nothing _
                               ) As DataTable
        ' The subquery takes the top 1 acmNo for the year and word number; if none exists it
        ' yields NULL, nothing matches and an empty table is returned. ISNULL maps a missing
        ' acpPayKind to '0', so only rows with kind '2' are returned.
        Dim mySql As String = "SELECT   * " & vbCrLf & _
            "   FROM actPay   " & vbCrLf & _
            "   where acmYear = " & parAcmYear & vbCrLf & _
            " and acmNo =( " & vbCrLf & _
            "  SELECT  top 1 acmNo from actMain " & vbCrLf & _
            "  WHERE acmYear = " & parAcmYear & vbCrLf & _
            "  AND acmWordNum ='" & Replace(pacmWordNum, "'", "''") & "') " & vbCrLf & _
            "  and ISNULL(acpPayKind, '0')='2' "
        Return GetDbTable(mySql, Nothing, parCn, parTrans, -1)
    End Function


    ''' <summary>
    ''' 删除appPay中一条记录
    ''' </summary>
    ''' <param name="parAcmYear">年</param>
    ''' <param name="parAcmNo">编号</param>
    ''' <param name="parAcpPayYear">年</param>
    ''' <param name="parAcpPayNo">编号</param>
    ''' <param name="parModifyUserNo">修改人</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCn"></param>
    ''' <returns>成功YES或NO</returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteActPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parModifyUserNo As String, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, _
                               Optional ByVal parCn As SqlConnection = Nothing _
                               ) As String
        ' A True result means this method handles the transaction: it commits or rolls back, and
        ' disposes the command and connection in Finally.
        Dim myTrans As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            ' The row is stamped with modify time and user just before it is deleted, using the
            ' same key parameters in one batch.
            .CommandText = "Update actPay Set acpModifyDTime=@paracpModifyDTime, acpModifyUser=@paracpModifyUser " & _
                " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo "
            ' The semicolon joins the update and delete into one batch, sent by a single
            ' ExecuteNonQuery.
            .CommandText += " ; "
            .CommandText += "Delete From actPay " & _
                " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo "
            ' Parameters left on a reused command are cleared first so the names below are not
            ' added twice.
            .Parameters.Clear()
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                ' A pay year of 0 falls back to the main year: main year 7 with pay year 0 sends
                ' 7.
                .Add(New SqlParameter("@paracpPayYear", IIf(Val(parAcpPayYear) = 0, parAcmYear, parAcpPayYear)))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracpModifyDTime", Date.Now))
                .Add(New SqlParameter("@paracpModifyUser", parModifyUserNo))
            End With

            Try
                .ExecuteNonQuery()

                ' Parameters are cleared after success so a caller reusing the command starts
                ' empty.
                parSqlCm.Parameters.Clear()

                If myTrans Then
                    parTrans.Commit()
                End If
                Return "Y"
            Catch ex As Exception
                ' With its own transaction the method rolls back, shows the message and returns
                ' "N". Otherwise it rethrows, so the caller's transaction decides the outcome.
                If myTrans Then
                    parTrans.Rollback()
                    Show(ex.Message)
                Else
                    Throw ex
                End If
                Return "N"
            Finally
                ' Command and connection are released only when this method handled the
                ' transaction; a caller's objects stay open.
                If myTrans Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function
#End Region
End Class
