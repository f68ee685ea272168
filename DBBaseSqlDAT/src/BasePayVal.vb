' Returns single pay numbers from actPay, actPay1 and actPayVisa through GetDbVal, mostly as the
' next free value, the current maximum plus one. All SQL is built by joining the integer arguments
' into the text. The optional connection and transaction are forwarded to GetDbVal.
Imports Microsoft.VisualBasic 
Imports ToolsFun.MsDbFun

Public Class BasePayVal
#Region "Select"

    ''' <summary>
    ''' Returns the current maximum acpPayNo, not max+1, among rows whose acmAutoPrePayFlag is '1',
    ''' for one request and pay year. A null flag counts as '0', and the result is 0 when nothing
    ''' matches. parAcmNo1 defaults to Nothing, which is 0 for an Integer, and the IsNull lets 0
    ''' also match a null acmNo1.
    ''' </summary>
    Public Shared Function GetAutoTmpPayNoVal(ByVal parAcmYear As Integer, _
                                              ByVal parAcmNo As Integer, _
                                              ByVal parPayYear As Integer, _
                                              Optional ByVal parAcmNo1 As Integer = Nothing, _
                                              Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                              Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                                              Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        Dim tmpSql As String = Nothing

        tmpSql = "Select IsNull(Max(acpPayNo),0) From actPay " & vbCrLf & _
             "                   Where IsNull(acmAutoPrePayFlag,'0') ='1' And acmYear = " & parAcmYear & vbCrLf & _
             "                       And acmNo= " & parAcmNo & " And acpPayYear= " & parPayYear & vbCrLf & _
             "                       And IsNull(acmNo1,0)= " & parAcmNo1

        ' The & "" idiom turns Nothing or DBNull into an empty string, which Val reads as 0.
        Return Val(GetDbVal(tmpSql, parCn, parTrans) & "")

    End Function

    ''' <summary>
    ''' Gives the next pay number within one request and pay year, returned as a String. For
    ''' example, existing numbers 1 to 4 give 5, and none gives 1.
    ''' </summary>
    Public Shared Function GetNewPayNoVal(ByVal parAcmYear As Integer, _
                                          ByVal parAcmNo As Integer, _
                                          ByVal parPayYear As Integer, _
                                        Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                        Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                                        Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        Dim tmpSql As String = Nothing

        tmpSql = "SELECT ISNULL(MAX(acpPayNo),0) FROM actPay  WHERE  acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & " And acpPayYear= " & parPayYear & " "
        Return GetDbVal(tmpSql, parCn, parTrans) + 1

    End Function
    ''' <summary>
    ''' Works like GetNewPayNoVal, but when actPay has no pay for the key it falls back to the
    ''' highest acpPayNo already used in actPayVisa. Example: if actPay is empty and the actPayVisa
    ''' maximum is 3, it returns 4.
    ''' </summary>
    Public Shared Function GetNewPayNoVal2(ByVal parAcmYear As Integer,
                                          ByVal parAcmNo As Integer,
                                          ByVal parPayYear As Integer,
                                        Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing,
                                        Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing,
                                        Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        Dim tmpSql As String = Nothing

        tmpSql = "SELECT ISNULL(MAX(acpPayNo),0) FROM actPay  WHERE  acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & " And acpPayYear= " & parPayYear & " "
        Dim LMaxPayNo As Integer = GetDbVal(tmpSql, parCn, parTrans)
        If LMaxPayNo = 0 Then
            tmpSql = "SELECT ISNULL(MAX(acpPayNo),0) FROM actPayVisa  WHERE  acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & " And acpPayYear= " & parPayYear & " "
            LMaxPayNo = GetDbVal(tmpSql, parCn, parTrans)
        End If
        Return LMaxPayNo + 1
    End Function

    ''' <summary>
    ''' Gives the next acpPayNo1 under one pay in actPay1, as an Integer. It is the same number the
    ''' acpPayNo column of BasePayDT.GetMaxAcpPayNo1DT yields.
    ''' </summary>
    Public Shared Function GetMaxAcpPayNo1Val(ByVal parAcmYear As Integer, _
                                              ByVal parAcmNo As Integer, _
                                              ByVal parAcpPayYear As Integer, _
                                              ByVal parAcpPayNo As Integer, _
                                              Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                              Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                                              Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As Integer


        Dim tmpSql As String = "SELECT ISNULL(MAX(acpPayNo1),0) FROM actPay1 WHERE  acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & " And acpPayYear= " & parAcpPayYear & " And acpPayNo =" & parAcpPayNo

        Return Val(GetDbVal(tmpSql, parCn, parTrans) + 1)

    End Function

#End Region

End Class
