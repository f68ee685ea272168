' Copies the budget-kind setting from carry-over source rows in actPayVisa onto their destination
' rows in actPayVisa1 for one voucher and payment key, and flags each updated row. The shared
' method builds a parameterized UPDATE and fills a parameter collection. It then runs the
' statement through GetDBExec, passing on the optional connection and transaction so a caller can
' include it in a larger unit of work.
Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBSQLTool


Public Class CarryOverFun

#Region "UpdateAcvBgtKindSetByActPayVisa1 依結轉來源資料 更新結轉目的資料"
    ''' <summary>依結轉來源資料 更新結轉目的資料(即更新 acvBgtKindSet)</summary>
    Public Shared Sub UpdateAcvBgtKindSetByActPayVisa1(parAcmYear As Integer, parAcmNo As Integer _
        , parAcpPayYear As Integer, parAcpPayNo As Integer, parAcpPayNo1 As Integer _
        , Optional parSqlCn As SqlConnection = Nothing, Optional parSqlTrans As SqlTransaction = Nothing)
        Dim vSqlCmdText As String
        vSqlCmdText = ""
        ' Setting acvAutoTRFlag to '1' in the same statement that fills acvBgtKindSet works with
        ' the ISNULL filter below, so a second call with the same keys updates no rows.
        vSqlCmdText = vSqlCmdText + "  UPDATE actPayVisa1 SET acvAutoTRFlag='1' " + vbCrLf
        vSqlCmdText = vSqlCmdText + "       ,  acvBgtKindSet = " + vbCrLf
        vSqlCmdText = vSqlCmdText + "       (SELECT acvBgtKindSet FROM actPayVisa PVD " + vbCrLf
        ' The correlated subquery matches a source row on every key column. With no match the
        ' column becomes NULL, and more than one match makes SQL Server reject the statement.
        vSqlCmdText = vSqlCmdText + "         WHERE(PVD.acmYear = actPayvisa1.acmYear And PVD.acmNo = actPayVisa1.acmNo And PVD.acvNo = actPayVisa1.acvNo)" + vbCrLf
        vSqlCmdText = vSqlCmdText + "             AND PVD.acmNo1=actPayVisa1.acmNo1 AND PVD.acvNo1=actPayVisa1.acvNo1" + vbCrLf
        vSqlCmdText = vSqlCmdText + "             AND PVD.acmNo2=actPayVisa1.acmNo2 AND PVD.acvNo2=actPayVisa1.acvNo2" + vbCrLf
        vSqlCmdText = vSqlCmdText + "             And PVD.acpPayYear=actPayvisa1.acpPayYear AND PVD.acpPayNo=actPayVisa1.acpPayNo AND PVD.acvSubNo=actPayVisa1.acvSubNo" + vbCrLf
        vSqlCmdText = vSqlCmdText + "            )" + vbCrLf
        vSqlCmdText = vSqlCmdText + "            WHERE actPayVisa1.acmYear=@parAcmYear" + vbCrLf
        vSqlCmdText = vSqlCmdText + "             AND ISNULL(actPayVisa1.acvAutoTRFlag, '0')='0'" + vbCrLf
        vSqlCmdText = vSqlCmdText + "             AND actPayVisa1.acmNo=@parAcmNo" + vbCrLf
        vSqlCmdText = vSqlCmdText + "            AND actPayVisa1.acpPayYear=@parAcpPayYear" + vbCrLf
        vSqlCmdText = vSqlCmdText + "            AND actPayVisa1.acpPayNo=@parAcpPayNo" + vbCrLf
        vSqlCmdText = vSqlCmdText + "            AND actPayVisa1.acpPayNo1=@parAcpPayNo1" + vbCrLf

        Dim parColl As New DBBaseTool.ParameterCollection
        ' Year and payment numbers are sent as SmallInt, so their values must fit -32768 to 32767;
        ' only acmNo is sent as Int.
        parColl.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        parColl.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        parColl.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        parColl.Add(GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.SmallInt))
        parColl.Add(GetSqlParameter("@parAcpPayNo1", parAcpPayNo1, SqlDbType.SmallInt))

        GetDBExec(vSqlCmdText, parColl, parSqlCn, parSqlTrans)
    End Sub
#End Region

End Class
