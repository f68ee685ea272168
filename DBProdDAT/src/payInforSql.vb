Imports System.Data.SqlClient

''' <summary>
''' 繳款資訊(actPayInfor)SQL
''' </summary>
Public Class payInforSql

    '取得繳款單的繳款資訊(1.足數 2.一次 3.定期 4.按月 5.按年)SQL,值以參數@parAcmYear,@parAcmNo,@parAcpPayYear,@parAcpPayNo,@parAcmNo1傳入
    Public Shared Function GetActPayInforSql(Optional ByVal parAcmNo1 As Integer = -1) As String

        Dim strSQL As String = " Select 
               PI.acpInforNo, PI.acpInforFlag, PI.acpInforData 
       From  actPayInfor PI 
       Where PI.acmYear = @parAcmYear And PI.acmNo = @parAcmNo 
             And PI.acpPayYear = @parAcpPayYear And PI.acpPayNo = @parAcpPayNo " & vbCrLf

        ' Negative values, including the default -1, leave acmNo1 unfiltered.
        If parAcmNo1 > -1 Then
            ' IsNull maps a null acmNo1 to 0, so passing 0 also matches rows whose acmNo1 is null.
            strSQL &= " And IsNull(PI.acmNo1,0) = @parAcmNo1 " & vbCrLf
        End If

        ' Rows come back in acpInforNo order, and the optional filter must be appended before this
        ' clause.
        strSQL &= " Order By PI.acpInforNo "
        Return strSQL
    End Function

End Class
