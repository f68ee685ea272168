' Builds parameterised SQL Server queries over the actMain, actVisa, actMain1 and actMain2 tables
' and runs them through the shared GetDBTable helper. GetSelectSql supplies the text that
' GetSelectDT binds and executes, so the parameter names in both must stay in step.
' GetAddDefAcmMemo is standalone and picks each memo field from the most detailed level that has a
' row.
Imports System.Text
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Public Class ActApplyData

    ''' <summary>
    ''' Returns one row per year, number, resolved sub-number, mark date and word number, with money
    ''' summed across the visa rows that feed it.
    ''' </summary>
    Public Shared Function GetSelectSql() As String
        Dim sbr As New StringBuilder()
        With sbr
            .Append(vbCrLf)
            .Append("SELECT " & vbCrLf)
            .Append("   ISNULL(M1.acmYear, M.acmYear) AS acmYear" & vbCrLf)
            .Append("   , ISNULL(M1.acmNo, M.acmNo) AS acmNo" & vbCrLf)
            ' The sub-number resolves in this order: group top number, then group source number,
            ' then M1.acmNo1, then 0. For example, top null, source 3 and M1 5 gives 3. With no
            ' actMain1 match it gives 0, so @parAcmNo1 = 0 selects main-level rows.
            .Append("   , IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), IsNull(M1.acmNo1,0))AS acmNo1" & vbCrLf)

            .Append("   , ISNULL(M1.acmMarkDate, M.acmMarkDate) AS acmMarkDate" & vbCrLf)
            .Append("   , M.acmWordNum" & vbCrLf)

            .Append("       ")
            ' Money comes from M1 whenever a group top number or an M1 sub-number exists.
            ' Otherwise it comes from M, which covers the case where the left join found no
            ' actMain1 row.
            .Append("   , SUM((Case When IsNull(MG.acmTopNo1, M1.acmNo1) Is NULL THEN M.acmMoney Else M1.acmMoney END)) AS acmMoney" & vbCrLf)
            .Append("   FROM" & vbCrLf)
            .Append("   " & vbTab & "actMain M JOIN actVisa V ON M.acmYear=@parAcmYear " & vbCrLf)
            ' A NULL @parAcmKidNum compares each row's value with itself, so the filter is
            ' dropped. An empty string still matches rows whose kid number is NULL.
            .Append("               And IsNull(M.acmKidNum,'') =IsNull(@parAcmKidNum, IsNull(M.acmKidNum,'')) " & vbCrLf)
            ' A visa can point at an earlier main record through acmNoPrv; when that column is
            ' null, the visa's own acmNo is used.
            .Append("               And M.acmYear = V.acmYear AND M.acmNo= ISNULL(V.acmNoPrv, V.acmNo) " & vbCrLf)
            .Append("   LEFT JOIN " & vbCrLf)
            .Append("   " & vbTab & "(actMain1 M1 JOIN actVisa1 V1 ON M1.acmYear=V1.acmYear AND M1.acmNo=ISNULL(V1.acmNoPrv, V1.acmNo) AND M1.acmNo1=V1.acmNo1)" & vbCrLf)
            .Append("   " & vbTab & "ON V1.acmYear=V.acmYear AND V1.acmNo=V.acmNo AND V1.acvNo=V.acvNo" & vbCrLf)
            .Append("   --LEFT JOIN actMain1Ass MA ON MA.acmYear=M1.acmYear AND MA.acmNo=M1.acmNo AND MA.acmNo1=M1.acmNo1" & vbCrLf)
            .Append("   LEFT JOIN actMain1Group MG ON MG.acmYear=M1.acmYear AND MG.acmNo=M1.acmNo AND MG.acmNo1=M1.acmNo1" & vbCrLf)
            .Append("   WHERE ISNULL(M1.acmYear, M.acmYear)=@parAcmYear" & vbCrLf)
            .Append("       And ISNULL(M1.acmNo, M.acmNo)=@parAcmNo" & vbCrLf)
            ' This must stay identical to the resolved expressions in the SELECT and GROUP BY, or
            ' grouping and filtering would disagree.
            .Append("       And IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), IsNull(M1.acmNo1,0))=@parAcmNo1" & vbCrLf)

            .Append("   GROUP BY ISNULL(M1.acmYear, M.acmYear) " & vbCrLf)
            .Append("       ,ISNULL(M1.acmNo, M.acmNo)  " & vbCrLf)
            .Append("       --, M1.acmNo1" & vbCrLf)
            .Append("       , IsNull(IsNull(MG.acmTopNo1, MG.acmSourNo1), IsNull(M1.acmNo1,0)) " & vbCrLf)
            .Append("       , ISNULL(M1.acmMarkDate, M.acmMarkDate)" & vbCrLf)
            .Append("       , M.acmWordNum" & vbCrLf)
        End With
        Return sbr.ToString()
    End Function
    ''' <summary>
    ''' Year and sub-number are sent as SmallInt, so values outside that range cannot be bound.
    ''' </summary>
    Public Shared Function GetSelectDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmKidNum As String) As DataTable
        Dim mySQL As String = GetSelectSql()
        Dim mySqlParameters As New ParameterCollection()
        mySqlParameters.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        mySqlParameters.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        mySqlParameters.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
        mySqlParameters.Add(GetSqlParameter("@parAcmKidNum", parAcmKidNum, SqlDbType.VarChar))
        Return GetDBTable(mySQL, mySqlParameters)
    End Function

    ''' <summary>
    ''' Each of the three fields falls back from actMain2 to actMain1 to actMain, and ends as an
    ''' empty string when all are NULL.
    ''' </summary>
    Public Shared Function GetAddDefAcmMemo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer) As DataTable
        Dim mySQL As String
        mySQL = " Select " & vbCrLf & _
        "       IsNull(IsNull(IsNull(M2.acmMemo, M1.acmMemo), M.acmMemo),'') As acmMemo " & vbCrLf & _
        "       , IsNull(IsNull(IsNull(M2.acmSubMemo, M1.acmSubMemo), M.acmSubMemo),'') As acmSubMemo " & vbCrLf & _
        "       , IsNull(IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName),'') As acmPayName " & vbCrLf & _
        "               From actMain M Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf & _
        "                       Left Join actMain2 M2 On M2.acmYear =IsNull(M1.acmYear, M.acmYear) And M2.acmNo=IsNull(M1.acmNo, M.acmNo) And M2.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf & _
        "       Where IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) =@parAcmYear And IsNull(IsNull(M2.acmNo,M1.acmNo), M.acmNo) =@parAcmNo " & vbCrLf & _
        "           And IsNull(IsNull(M2.acmNo1, M1.acmNo1),0) =@parAcmNo1"

        Dim mySqlParameters As New ParameterCollection()
        mySqlParameters.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        mySqlParameters.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        mySqlParameters.Add(GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt))
        Return GetDBTable(mySQL, mySqlParameters)
    End Function
End Class
