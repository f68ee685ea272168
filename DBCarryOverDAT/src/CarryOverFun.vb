' Deletes the previous year's temporary payment rows (acpPayKind '2') for a unit's budget account,
' and their visa rows, in one SQL batch. The caller's connection and transaction are passed along.
Imports System.Text
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Public Class CarryOverFun

#Region "刪除單位臨時付款資料"
    Public Shared Sub DeleteCarryOverAcpPayKindData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)

        Dim strSql As New StringBuilder
        With strSql
            .Append(" Declare @intAcmBgtNo As Int " & vbCrLf)
            ' Maps the unit to its budget account number; if no row matches, the variable stays
            ' NULL and every delete matches nothing.
            .Append(" Select @intAcmBgtNo= acmBgtAcmNo From actMain Where acmYear=@parAcmYear And acmNo=@parAcmNo " & vbCrLf)

            ' Visa rows are deleted before their parent payment rows because the subquery reads
            ' the parent's kind to select them.
            .Append(" Delete FROM actPayVisa1 WHERE acmYear=@parAcmYear -1 AND acmNo=@intAcmBgtNo " & vbCrLf)
            .Append(" AND acpPayNo1 IN (SELECT acpPayNo1 FROM actPay1 P1 WHERE P1.acmYear=@parAcmYear-1 AND P1.acmNo=actPayVisa1.acmNo AND P1.acpPayYear=actPayVisa1.acpPayYear AND P1.acpPayNo=actPayVisa1.acpPayNo AND P1.acpPayNo1=actPayVisa1.acpPayNo1 And acpPayKind='2') " & vbCrLf)
            .Append(" Delete FROM actPay1 WHERE  acmYear=@parAcmYear-1 AND acmNo=@intAcmBgtNo  And acpPayKind='2'" & vbCrLf) '暫收
            .Append(" DELETE  FROM actPayVisa WHERE acmYear=@parAcmYear-1 AND acmNo=@intAcmBgtNo " & vbCrLf)
            .Append(" AND acpPayNo IN (SELECT acpPayNo FROM actPay WHERE acmYear=@parAcmYear-1 AND acmNo=@intAcmBgtNo And acpPayYear=actPayVisa.acpPayYear And acpPayNo=actPayVisa.acpPayNo And acpPayKind='2')" & vbCrLf)
            .Append(" DELETE FROM actPay WHERE acmYear=@parAcmYear -1 AND acmNo=@intAcmBgtNo And acpPayKind='2'" & vbCrLf) '暫收
            ' Carry-over visa rows that point to the account through acmNoPrv are also removed.
            .Append(" DELETE FROM actPayVisa WHERE acmYear=@parAcmYear -1 AND acmNoPrv=@intAcmBgtNo And acvDesc IN  ('歲出應付款結轉','保留數準備結轉','結轉釋放預算') " & vbCrLf)
        End With

        Dim colSqlPy As ParameterCollection
        colSqlPy = New ParameterCollection
        colSqlPy.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        colSqlPy.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))


        ' Only the two caller values are parameters, and @intAcmBgtNo is resolved within the
        ' batch.
        Call GetDBExec(strSql.ToString, colSqlPy, parSqlCn, parSqlTrans)

    End Sub
#End Region
End Class
