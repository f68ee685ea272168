Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool

Public Class codPaymentMethod

    ''' <summary>
    ''' 获取编辑字段的语句数组
    ''' </summary>
    Public Shared Function GetEditSql() As String
    End Function
    ''' <summary>
    ''' 获取插入字段的语句数组
    ''' </summary>
    Public Shared Function GetInsertSql() As String
    End Function
    ''' <summary>
    ''' 获取删除的语句
    ''' </summary>
    Public Shared Function GetDeleteSql()
    End Function
    ''' <summary>
    ''' 获取查询语句
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parPmmCode As Integer = 0, _
               Optional ByVal parStopDate As String = Nothing, _
                Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                     Optional ByVal parOrderTxt As String = Nothing _
                         ) As String
        Dim tmpStrSql As String
       
        If parSelectTxt <> Nothing Then
            tmpStrSql = parSelectTxt
        Else
            tmpStrSql = " Select *  "
        End If
        tmpStrSql = tmpStrSql & "  From  codPaymentMethod   " & vbCrLf
        tmpStrSql = tmpStrSql & "                                Where 1=1 " & vbCrLf
        If parPmmCode <> 0 Then
            tmpStrSql = tmpStrSql & " And pmmCode =  @parPmmCode"
        End If
        If parStopDate <> Nothing Then
            Dim tmpNowCreateEndDate As String
            tmpNowCreateEndDate = WebDateFun.StrToDate(parStopDate)
            If tmpNowCreateEndDate <> Nothing Then
                tmpStrSql = tmpStrSql & " And (IsNull(pmmCreateDate,'')<=@parPmmStopDate " & _
                " And (IsNull(pmmStopFlag,'')<>'1' OR pmmStopDate >@parPmmStopDate)) "
            End If
        End If
        If parWhereTxt <> Nothing Then
            tmpStrSql = tmpStrSql & parWhereTxt
        End If
        tmpStrSql = tmpStrSql & "  Order By  "
        If parOrderTxt <> Nothing Then
            tmpStrSql = tmpStrSql & parOrderTxt
        Else
            tmpStrSql = tmpStrSql & "  1  "
        End If

        Return tmpStrSql
    End Function
    ''' <summary>
    ''' 执行查询
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parPmmCode As Integer = 0, _
          Optional ByVal parPmmStopDate As String = Nothing, _
          Optional ByVal parSelectTxt As String = Nothing, _
          Optional ByVal parWhereTxt As String = Nothing, _
          Optional ByVal parOrderTxt As String = Nothing, _
          Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
          Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
          Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Try
            Dim tmpPc As New ParameterCollection
            Dim oPm As SqlClient.SqlParameter
            If parPmmCode <> 0 Then
                oPm = New SqlClient.SqlParameter("@parPmmCode", SqlDbType.VarChar, 0)
                oPm.Value = parPmmCode
                tmpPc.Add(oPm)
            End If
            If parPmmStopDate <> Nothing Then
                oPm = New SqlClient.SqlParameter("@parPmmStopDate", SqlDbType.VarChar, 0)
                oPm.Value = parPmmStopDate
                tmpPc.Add(oPm)
            End If
            Dim scm As SqlClient.SqlCommand
            scm = CreateSqlCommand(GetSelectSql(parPmmCode, parPmmStopDate, _
                                    parSelectTxt, parWhereTxt, parOrderTxt), tmpPc, parSqlCm, parSqlCn, parSqlTrans)
            Return MyDBTools.DBSQLTool.GetDBTable(scm)
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' 执行插入
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                         ByVal parAcpPayNo As Integer, ByVal parAcnNameNo As Integer, _
                         Optional ByVal parAcnPayName As String = Nothing, Optional ByVal parAcnBankNo As String = Nothing, _
                         Optional ByVal parAcnBankNmae As String = Nothing, Optional ByVal parAcnDepositor As String = Nothing, _
                         Optional ByVal parAcnDepositorNo As String = Nothing, Optional ByVal parAcnMoney As Double = 0, _
                         Optional ByVal parAcnPayMethod As String = Nothing, _
                         Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcmNo As Integer = Nothing, _
                         Optional ByVal parOldAcpPayYear As Integer = Nothing, _
                         Optional ByVal parOldAcpPayNo As Integer = Nothing, _
                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                         ) As String

    End Function
    ''' <summary>
    ''' 执行修改
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                         ByVal parAcpPayNo As Integer, ByVal parAcnNameNo As Integer, _
                         Optional ByVal parAcnPayName As String = Nothing, Optional ByVal parAcnBankNo As String = Nothing, _
                         Optional ByVal parAcnBankNmae As String = Nothing, Optional ByVal parAcnDepositor As String = Nothing, _
                         Optional ByVal parAcnDepositorNo As String = Nothing, Optional ByVal parAcnMoney As Double = 0, _
                         Optional ByVal parAcnPayMethod As String = Nothing, _
                         Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcmNo As Integer = Nothing, _
                         Optional ByVal parOldAcpPayYear As Integer = Nothing, _
                         Optional ByVal parOldAcpPayNo As Integer = Nothing, _
                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                         ) As String

    End Function
    ''' <summary>
    ''' 执行删除
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                         ByVal parAcpPayNo As Integer, _
                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                         ) As String

    End Function


End Class
