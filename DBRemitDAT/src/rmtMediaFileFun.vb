' Reads one rmtMediaFileMain row joined to its rmtMediaFileDtl detail rows for a given rmfNo and
' returns them as a DataTable. GetSelectSql supplies fixed SQL with a single @parRmfNo
' placeholder. GetSelectDT binds that placeholder and runs the query through DBSQLTool.GetDBTable,
' using the caller's connection and transaction when given. GetSelectDTForDDL passes its work to
' DAL.RmtMediaFileMain.
Imports MyDBTools
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient

Public Class rmtMediaFileFun

    ''' <summary>
    ''' The connection and transaction are passed to DBSQLTool.GetDBTable unchanged. When they are
    ''' left as Nothing, that call decides which connection is used.
    ''' </summary>
    Public Shared Function GetSelectDT(ByVal parRmfNo As Int32, Optional ByVal parSelectTxt As String = Nothing _
                                       , Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing _
                                       , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                       , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Dim strSql As String = GetSelectSql()
        Dim iParameterCollection As New DBBaseTool.ParameterCollection

        With iParameterCollection
            ' This parameter name must match the @parRmfNo placeholder in GetSelectSql exactly.
            ' Renaming one without the other leaves the placeholder unbound.
            .Add(DBSQLTool.GetSqlParameter("@parRmfNo", parRmfNo, SqlDbType.Int))
        End With

        Return DBSQLTool.GetDBTable(strSql, iParameterCollection, parSqlCn, parSqlTrans)
    End Function

    Public Shared Function GetSelectSql() As String


        Dim strSql As New System.Text.StringBuilder

        With strSql
            .Append(" SELECT " & vbCrLf)
            .Append("       M.rmfNo" & vbTab & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmfBankCode" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfBankName" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfBranchCode" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfBankAccount" & vbTab & vbCrLf)
            .Append("       , rmfOrgTaxID" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfYearFormat" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfRecordLength" & vbTab & vbCrLf)
            .Append("       , rmfBytesFlag" & vbTab & vbTab & vbCrLf)
            .Append("       , rmkCode" & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmfCateCode" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfFileName       " & vbCrLf)
            .Append("       , rmfFileExtension" & vbTab & vbCrLf)
            .Append("       , rmfMemo" & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmfDesc" & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmfStopFlag" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfStopDate" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfCreateUser" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfCreateDTime" & vbTab & vbCrLf)
            .Append("       , rmfModifyUser" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfModifyDTime" & vbTab & vbCrLf)
            .Append("       , rmfOrderNo" & vbTab & vbTab & vbCrLf)
            .Append("       , rmfSourNo" & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmfTopNo" & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , mfnNo" & vbTab & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmdNo" & vbTab & vbTab & vbTab & vbTab & vbCrLf)
            .Append("       , rmdFieldName" & vbTab & vbTab & vbCrLf)
            .Append("       , rmdDBFieldName" & vbTab & vbCrLf)
            .Append("       , rmdStartPosition" & vbTab & vbCrLf)
            .Append("       , rmdFieldLength" & vbTab & vbCrLf)
            .Append("       , rmdDecimalDigits" & vbTab & vbCrLf)
            .Append("       , rmdAlignment" & vbTab & vbTab & vbCrLf)
            .Append("       , rmdFillContent" & vbTab & vbCrLf)
            .Append("       , rmdDefValue" & vbTab & vbTab & vbCrLf)
            .Append("       , rmdMemo" & vbTab & vbTab & vbTab & vbCrLf)
            ' Falls back to rmdNo when a detail row has no order number. For example, rmdOrderNo
            ' NULL with rmdNo 7 yields 7, while a set rmdOrderNo of 3 stays 3.
            .Append("       , IsNull(rmdOrderNo, rmdNo) As" & vbTab & "rmdOrderNo" & vbTab & vbCrLf)
            .Append("       , rmdRowPosition" & vbTab & vbCrLf)
            .Append("       , rmdMainTableFlag" & vbTab & vbCrLf)
            .Append("       , rmdFullWidthFlag" & vbTab & vbCrLf)
            .Append("       , rmdDataType" & vbTab & vbCrLf)
            ' This is an inner join, so a main row with no detail rows returns an empty table.
            ' When detail rows exist, each result row repeats the main columns once per detail
            ' row. M.rmfNo is qualified because both tables have an rmfNo column.
            .Append("   FROM rmtMediaFileMain M JOIN rmtMediaFileDtl MD ON M.rmfNo=MD.rmfNo" & vbCrLf)
            ' 1=1 lets every real condition, including the next one, start with And.
            .Append("   Where 1=1 " & vbCrLf)
            .Append("       And M.rmfNo=@parRmfNo" & vbCrLf)
            ' Rows are ordered by start position, not by rmdOrderNo. Rows with equal start
            ' positions come back in no defined order.
            .Append("  Order By rmdStartPosition " & vbCrLf)
        End With


        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Returns whatever DAL.RmtMediaFileMain.GetSelectDataForDDL returns, without changing it.
    ''' </summary>
    Public Shared Function GetSelectDTForDDL() As DataTable
        Return DAL.RmtMediaFileMain.GetSelectDataForDDL()
    End Function

End Class
