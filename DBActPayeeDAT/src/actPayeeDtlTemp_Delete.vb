' Deletes rows from one of the two prefix-based work tables. For each table, the XSelect and the
' XUnSelect, there are three overloads: by aceYear, aceNo and acdNo, by aceYear and aceNo, or with
' no key, which clears the table. Unlike SelectData and RemoveData, these deletes ignore
' acnInputSourFlag. Every key they take is always bound, so a zero key matches only rows whose
' column holds zero instead of widening the delete.
Imports MyDBTools.DBBaseTool 
Imports MyDBTools.DBSQLTool


Partial Public Class actPayeeDtlTemp
    ''' <summary>
    ''' Removes the rows of one detail entry from the Select table. All three keys are required and
    ''' are always placed in the Where clause.
    ''' </summary>
    Public Shared Sub DeleteSelectData(ByVal parTableName As String, ByVal parAceYear As Int32, ByVal parAceNo As Int32, ByVal parAcdNo As Int32, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String = "  Delete From " & parTableName & "Select Where 1=1 And aceYear=@parAceYear And aceNo=@parAceNo And acdNo=@parAcdNo "
        Dim myDBParams As New ParameterCollection

        myDBParams.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        myDBParams.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        myDBParams.Add(GetSqlParameter("@parAcdNo", parAcdNo, SqlDbType.SmallInt))
        GetDBExec(strSql, myDBParams, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' Drops the acdNo condition, so every detail row under the given aceYear and aceNo is removed
    ''' from the Select table.
    ''' </summary>
    Public Shared Sub DeleteSelectData(ByVal parTableName As String, ByVal parAceYear As Int32, ByVal parAceNo As Int32, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String = "  Delete From " & parTableName & "Select  Where 1=1  " & vbCrLf
        strSql &= " And aceYear =@parAceYear " & vbCrLf
        strSql &= " And aceNo =@parAceNo " & vbCrLf
        Dim myDBParams As New ParameterCollection

        myDBParams.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        myDBParams.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))

        GetDBExec(strSql, myDBParams, parSqlCn, parSqlTrans)
    End Sub


    ''' <summary>
    ''' With only 1=1 in the Where clause, this overload deletes every row of the Select table for
    ''' the prefix.
    ''' </summary>
    Public Shared Sub DeleteSelectData(ByVal parTableName As String,  _
                                         Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                         Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) 

        Dim strSql As String = "  Delete From " & parTableName & "Select  Where 1=1  " & vbCrLf
        ' The parameter collection argument is left out because the statement contains no
        ' placeholders.
        GetDBExec(strSql, , parSqlCn, parSqlTrans)
    End Sub


    ''' <summary>
    ''' Same three-key delete as the first overload, applied to the UnSelect table.
    ''' </summary>
    Public Shared Sub DeleteUnSelectData(ByVal parTableName As String, ByVal parAceYear As Int32, ByVal parAceNo As Int32, ByVal parAcdNo As Int32, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String = "  Delete From " & parTableName & "UnSelect  Where 1=1  "
        strSql &= " And aceYear =@parAceYear " & vbCrLf
        strSql &= " And aceNo =@parAceNo " & vbCrLf
        strSql &= " And acdNo=@parAcdNo " & vbCrLf
        Dim myDBParams As New ParameterCollection

        myDBParams.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        myDBParams.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        myDBParams.Add(GetSqlParameter("@parAcdNo", parAcdNo, SqlDbType.SmallInt))
        GetDBExec(strSql, myDBParams, parSqlCn, parSqlTrans)
    End Sub
    ''' <summary>
    ''' Removes every UnSelect row under the given aceYear and aceNo, whatever its acdNo.
    ''' </summary>
    Public Shared Sub DeleteUnSelectData(ByVal parTableName As String, _
                                         ByVal parAceYear As Int32, _
                                         ByVal parAceNo As Int32, _
                                         Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                         Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim strSql As String = "  Delete From " & parTableName & "UnSelect  Where 1=1  "
        strSql &= " And aceYear =@parAceYear " & vbCrLf
        strSql &= " And aceNo =@parAceNo " & vbCrLf
        Dim myDBParams As New ParameterCollection

        myDBParams.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        myDBParams.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        GetDBExec(strSql, myDBParams, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' Clears the whole UnSelect table for the prefix; no key or flag condition is applied.
    ''' </summary>
    Public Shared Sub DeleteUnSelectData(ByVal parTableName As String, _
                                         Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, _
                                         Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim strSql As String = "  Delete From " & parTableName & "UnSelect  Where 1=1  "
        GetDBExec(strSql, , parSqlCn, parSqlTrans)
    End Sub
End Class
