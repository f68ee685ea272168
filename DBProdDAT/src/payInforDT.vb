Imports System.Data.SqlClient
''' <summary>
''' 繳款資訊DB
''' </summary>
Public Class payInforDT

    '取得繳款單的繳款資訊datatable by:(acmyear,acmnoprv,acppayyear,acppayno,acmno1)
    Public Shared Function GetActPayInforDT(ByVal parAcmYear As Integer, _
    ByVal parAcmNoPrv As Integer, _
    ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
    Optional ByVal parAcmNo1 As Integer = -1, _
    Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        Dim dt As DataTable
        ' Only a parAcmNo1 above -1 adds the acmNo1 filter to the SQL, so the default -1 returns
        ' rows for every acmNo1.
        Dim sql As String = payInforSql.GetActPayInforSql(parAcmNo1)
        Dim vWPs As New ToolsFun.DbClass.ParameterCollection
        vWPs.Add(New SqlParameter("@parAcmYear", parAcmYear))
        ' parAcmNoPrv is bound to @parAcmNo, the name the query compares with PI.acmNo.
        vWPs.Add(New SqlParameter("@parAcmNo", parAcmNoPrv))
        vWPs.Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
        vWPs.Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
        ' This parameter is added even when the filter is off, and the query then leaves it
        ' unused.
        vWPs.Add(New SqlParameter("@parAcmNo1", parAcmNo1))
        dt = ToolsFun.MsDbFun.GetDbTable(sql, vWPs, parCn)
        Return dt
    End Function
End Class
