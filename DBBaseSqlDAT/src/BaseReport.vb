Imports Microsoft
''' <summary>
''' Replaces the inspection mark for one key in RptDtl08: a single batch deletes the rows matching
''' the year and case number, narrowed by each optional key that is set (acvNo above 0, the others
''' above -1), and, when parInspect is true, inserts one row with every key and inspect '1'. The
''' insert writes unset keys as their defaults, 0 or -1. With neither command nor transaction given,
''' the method opens its own connection and transaction, commits or rolls back and shows the
''' message, then closes. With only a transaction, it builds a command on that transaction's
''' connection. Whenever the caller supplies either one, errors are rethrown.
''' </summary>
Public Class BaseReport
    Public Shared Sub UpdateInspect(ByVal parInspect As Boolean, _
                                       ByVal parAcmYear As Integer, _
                                       ByVal parAcmNo As Integer, _
                                       Optional ByVal parAcvNo As Integer = 0, _
                                       Optional ByVal parAcmNo1 As Integer = -1, _
                  Optional ByVal parAcvNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = -1, _
                  Optional ByVal parAcvNo2 As Integer = -1, _
                                       Optional ByVal parAcpPayYear As Integer = -1, _
                                       Optional ByVal parAcpPayNo As Integer = -1, _
                                       Optional ByVal parAcvSubNo As Integer = -1, _
                                       Optional ByVal parAcpPayNo1 As Integer = -1, _
                                        Optional ByVal parAcvSubNo1 As Integer = -1, _
                  Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim vInSql As String
        vInSql = " Delete From  RptDtl08 Where        acmYear   =" & parAcmYear & _
        "     And  acmNo      = " & parAcmNo
        If parAcvNo > 0 Then
            vInSql &= " And acvNo =  " & parAcvNo
        End If
        If parAcmNo1 > -1 Then
            vInSql &= " And acmNo1 =  " & parAcmNo1
        End If
        If parAcvNo1 > -1 Then
            vInSql &= " And acvNo1 =  " & parAcvNo1
        End If
        If parAcmNo2 > -1 Then
            vInSql &= " And acmNo2 =  " & parAcmNo2
        End If
        If parAcvNo2 > -1 Then
            vInSql &= " And acvNo2 =  " & parAcvNo2
        End If
        If parAcpPayYear > -1 Then
            vInSql &= " And acpPayYear =  " & parAcpPayYear
        End If
        If parAcpPayNo > -1 Then
            vInSql &= " And acpPayNo =  " & parAcpPayNo
        End If
        If parAcvSubNo > -1 Then
            vInSql &= " And AcvSubNo =  " & parAcvSubNo
        End If
        If parAcpPayNo1 > -1 Then
            vInSql &= " And acpPayNo1 =  " & parAcpPayNo1
        End If
        If parAcvSubNo1 > -1 Then
            vInSql &= " And AcvSubNo1 =  " & parAcvSubNo1
        End If


        If parInspect Then
            vInSql &= "  ; Insert Into RptDtl08 (    acmYear, acmNo, " & _
            " acvNo  , acmNo1, acvNo1  , acmNo2, acvNo2  , " & _
            " acpPayYear, acpPayNo, acvSubNo  , acpPayNo1, acvSubNo1, " & _
            " inspect  " & _
            ") Values (    " & _
            "" & parAcmYear & ", " & parAcmNo & ", " & parAcvNo & " , " & _
            "" & parAcmNo1 & ", " & parAcvNo1 & " , " & parAcmNo2 & ", " & parAcvNo2 & " , " & _
             "" & parAcpPayYear & ", " & parAcpPayNo & ", " & parAcvSubNo & " , " & _
             "" & parAcpPayNo1 & ", " & parAcvSubNo1 & " , '1'  ) "

        End If
        Dim oSqlCn As SqlClient.SqlConnection
        Dim vSqlCm As SqlClient.SqlCommand
        Dim oTrans As SqlClient.SqlTransaction
        If parSqlCm Is Nothing Then
            If parTrans Is Nothing Then
                oSqlCn = ToolsFun.MsDbFun.NewConn()
                oSqlCn.Open()
                vSqlCm = oSqlCn.CreateCommand()
                vSqlCm.CommandType = CommandType.Text
                oTrans = oSqlCn.BeginTransaction
                vSqlCm.Connection = oSqlCn
                vSqlCm.Transaction = oTrans
            Else
                oTrans = parTrans
                If parSqlCm Is Nothing Then
                    vSqlCm = New SqlClient.SqlCommand
                    vSqlCm.Connection = parTrans.Connection
                    vSqlCm.Dispose()
                    vSqlCm = parTrans.Connection.CreateCommand()
                    vSqlCm.Transaction = parTrans
                Else
                    vSqlCm = parSqlCm
                End If
            End If
        Else
            vSqlCm = parSqlCm
        End If
        With vSqlCm
            .Parameters.Clear()
            .CommandText = vInSql
            Try
                ToolsFun.MsDbFun.GetDbVal(vSqlCm)
                If parTrans Is Nothing AndAlso parSqlCm Is Nothing Then
                    oTrans.Commit()
                End If
            Catch ex As Exception
                If parTrans Is Nothing AndAlso parSqlCm Is Nothing Then
                    oTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw ex
                End If
            Finally
                If parSqlCm Is Nothing Then
                    vSqlCm.Dispose()
                End If
                If parTrans Is Nothing AndAlso parSqlCm Is Nothing Then
                    oSqlCn.Close()
                    oSqlCn.Dispose()
                End If
            End Try
        End With
    End Sub
End Class
