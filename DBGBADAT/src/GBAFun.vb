Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports System.Data
Imports MyDBTools

Public Class GBAFun
    ''' <summary>
    ''' Reads expense ('E') voucher records for one fiscal year whose trimmed process date plus
    ''' process number matches one of the comma-separated keys in parAcvTranBNo, with the voucher
    ''' dates from agtmvoucher turned into calendar dates.
    ''' </summary>
    Public Shared Function GetGBADataDT(parAcmYear As Integer, parAcvTranBNo As String, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
        Dim sql = ""
        Dim bNoValues As New List(Of String)
        Dim bNoNames As New List(Of String)
        ' An empty parAcvTranBNo still splits into one empty key, so the IN list is never empty.
        For Each bNoPart As String In parAcvTranBNo.Split(","c)
            Dim bNo As String = bNoPart.Trim()
            ' A key written as a quoted SQL literal, such as 'AB''C', becomes AB'C, because each
            ' key is sent as a parameter value and not as SQL text.
            If bNo.Length >= 2 AndAlso bNo.StartsWith("'") AndAlso bNo.EndsWith("'") Then bNo = bNo.Substring(1, bNo.Length - 2).Replace("''", "'")
            ' Names are numbered from the count taken before the Add, so the first key is
            ' @parAcvTranBNo0 and names stay index-aligned with values.
            bNoNames.Add("@parAcvTranBNo" & bNoValues.Count.ToString())
            bNoValues.Add(bNo)
        Next
        ' Stored dates are seven digits with years counted from 1911: 1090315 gives 109+1911=2020,
        ' then 03 and 15, so 2020/03/15. An empty or null date stays Null.
        sql = "   Select 
       G.* 
       , (Case When IsNull(A.ge_entrydate, '') = '' Then Null Else Convert(varchar, convert(smallint, Left(A.ge_entrydate, 3)) + 1911 )   +'/' +   Right(LEFT(A.ge_entrydate, 5),2)  + '/'+  Right(A.ge_entrydate, 2) End) As ge_entrydate 
       , A.ge_postflag
       , (Case When IsNull(A.ge_cashdate, '')  = '' Then Null Else Convert(varchar, convert(smallint, Left(A.ge_cashdate, 3))  + 1911 )   +'/' +   Right(LEFT(A.ge_cashdate, 5),2)   + '/'+  Right(A.ge_cashdate, 2) End)  As ge_cashdate 
       , (Case When IsNull(A.ge_autodate, '')  = '' Then Null Else Convert(varchar, convert(smallint, Left(A.ge_autodate, 3))  + 1911 )   +'/' +   Right(LEFT(A.ge_autodate, 5),2)   + '/'+  Right(A.ge_autodate, 2) End)  As ge_autodate 
   From Tagtmvoucherrec G 
       Left Join agtmvoucher A  
       ON A.ge_fiscalyear=G.gd_fiscalyear 
           AND A.ge_agenno=G.gd_agenno 
           AND A.ge_agentype=G.gd_agentype 
           AND A.ge_accounttype=G.gd_accounttype 
           AND A.ge_voucherno= G.gd_voucherno 
   Where  gd_accounttype='E' 
       And gd_fiscalyear =@parAcmYear 
       And LTrim(gd_processdate) + LTrim(gd_processno) In (" + String.Join(",", bNoNames) + ") 
"
        ' A caller may supply extra parameters, and a new collection is made only when none is
        ' given.
        If parParams Is Nothing Then parParams = New DBBaseTool.ParameterCollection
        parParams.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        parParams.Add(GetSqlParameter("@parAcvTranBNo", parAcvTranBNo, SqlDbType.VarChar))
        ' Binds each key under the same name it was given in the IN list.
        For i As Integer = 0 To bNoValues.Count - 1
            parParams.Add(GetSqlParameter(bNoNames(i), bNoValues(i), SqlDbType.VarChar))
        Next
        Return GetDBTable(sql, parParams, parSqlCn)
    End Function
End Class
