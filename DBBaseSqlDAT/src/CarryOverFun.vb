Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Public Class CarryOverFun
    ''' <summary>
    ''' 【付款沖收入】依【收入預算科目】繼承銷帳明細之【預算科目】
    ''' </summary>
    Public Shared Sub UpdateAcvBgtKindSetByActPayVisa(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
                                                      Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        ' The update copies acvBgtKindSet from the matching actVisa row, joined on acmYear, acmNo
        ' and acvNo, into each actPayVisa row of the given payment. It also sets acvAutoTRFlag to
        ' '1' on those rows.
        Dim vSQL As String = ""

        vSQL &= "  UPDATE actPayVisa SET acvAutoTRFlag='1' " & vbCrLf
        vSQL &= "              , acvBgtKindSet = " & vbCrLf
        vSQL &= "          (SELECT acvBgtKindSet FROM actVisa VD " & vbCrLf
        vSQL &= "          WHERE VD.acmYear=actPayvisa.acmYear AND VD.acmNo=actPayVisa.acmNo AND VD.acvNo=actPayVisa.acvNo)" & vbCrLf
        ' Only rows whose acvAutoTRFlag is NULL or '0' change, so a second call for the same
        ' payment leaves already flagged rows alone. When no actVisa row matches, the subquery
        ' yields NULL and acvBgtKindSet becomes NULL.
        vSQL &= "          WHERE actPayVisa.acmYear=@parAcmYear AND ISNULL(actPayVisa.acvAutoTRFlag, '0')='0'" & vbCrLf
        vSQL &= "          AND actPayVisa.acmNo=@parAcmNo" & vbCrLf
        vSQL &= "          AND actPayVisa.acpPayYear=@parAcpPayYear" & vbCrLf
        vSQL &= "          AND actPayVisa.acpPayNo=@parAcpPayNo" & vbCrLf
        Dim whereData As New ParameterCollection

        whereData.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        whereData.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        whereData.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        ' The pay number is sent as SmallInt, unlike the Int acmNo, so callers must keep it within
        ' -32768 to 32767.
        whereData.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.SmallInt))
        ' The connection and transaction are passed through to GetDBExec, so the update can join
        ' work the caller already has open.
        MyDBTools.DBSQLTool.GetDBExec(vSQL, whereData, parSqlCn, parSqlTrans)

    End Sub
End Class
