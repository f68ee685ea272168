Imports System.Data.SqlClient
Imports System.Transactions
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyDBTools

Imports ToolsFun
''' <summary>
''' Reads rows from the codPlanCategory table, optionally filtered by exact category code and by a
''' LIKE pattern on category name. GetSelectData builds the SQL parameters and takes the matching
''' SQL text from GetSelectSql, called with the same arguments. This keeps each @ placeholder paired
''' with its parameter. The command may run on a connection and transaction supplied by the caller.
''' </summary>
Public Class codPlanCategory

    Public Shared Function GetSelectData(Optional parPlnCateCode As String = Nothing,
                                         Optional parPlnCateName As String = Nothing,
                                         Optional parSelectTxt As String = Nothing,
                                         Optional parWhereTxt As String = Nothing,
                                         Optional parOrderTxt As String = Nothing,
                                         Optional ByRef parSqlCm As SqlCommand = Nothing,
                                         Optional ByRef parSqlCn As SqlConnection = Nothing,
                                         Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                         ) As DataTable
        Try
            Dim parLst As ParameterCollection = New ParameterCollection
            Dim SelectCommand As SqlParameter
            ' VB string comparison treats Nothing and "" as equal, so an empty code or name adds
            ' neither a parameter nor a filter.
            If parPlnCateCode <> Nothing Then
                SelectCommand = New SqlParameter("@parPlnCateCode", SqlDbType.VarChar)
                SelectCommand.Value = parPlnCateCode
                parLst.Add(SelectCommand)
            End If
            If parPlnCateName <> Nothing Then
                SelectCommand = New SqlParameter("@parPlnCateName", SqlDbType.VarChar)
                SelectCommand.Value = parPlnCateName
                parLst.Add(SelectCommand)
            End If
            ' GetSelectSql adds a placeholder only in the same non-empty cases, so the parameter
            ' list and the SQL stay in step.
            Dim cm As SqlCommand = CreateSqlCommand(GetSelectSql(parPlnCateCode, parPlnCateName, parSelectTxt, parWhereTxt, parOrderTxt), parLst, parSqlCm, parSqlCn, parSqlTrans)
            Dim Cn As SqlConnection = Nothing
            Dim Trans As SqlTransaction = Nothing
            Return MsDbFun.GetDbTable(cm, Cn, Trans)
        Catch ex As Exception
            Throw (ex)
        Finally
        End Try
    End Function

    Public Shared Function GetSelectSql(Optional parPlnCateCode As String = Nothing,
                                         Optional parPlnCateName As String = Nothing,
                                         Optional parSelectTxt As String = Nothing,
                                         Optional parWhereTxt As String = Nothing,
                                         Optional parOrderTxt As String = Nothing
                                        )
        Dim rtnSql As String
        ' A supplied select text replaces the whole default clause, so it must begin with Select
        ' itself.
        If parSelectTxt <> Nothing Then
            rtnSql = parSelectTxt
        Else
            rtnSql = " Select *  "
        End If
        rtnSql += "  From  codPlanCategory  " & vbCrLf
        ' "Where 1=1" lets every optional condition start with " And". With code A01 only, the
        ' text is: Select * From codPlanCategory Where 1=1 And plnCateCode = @parPlnCateCode Order
        ' By 1.
        rtnSql += "                                Where 1=1 " & vbCrLf
        If parPlnCateCode <> Nothing Then
            rtnSql += " And plnCateCode =  @parPlnCateCode "
        End If
        If parPlnCateName <> Nothing Then
            ' No wildcards are added here, so the caller puts % in the name value for a partial
            ' match.
            rtnSql += " And plnCateName Like @parPlnCateName "
        End If
        If parWhereTxt <> Nothing Then
            ' Added verbatim after the fixed conditions, so it must start with its own " And".
            rtnSql += parWhereTxt
        End If
        rtnSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            rtnSql += parOrderTxt
        Else
            ' Without an order text, results are sorted by the first selected column.
            rtnSql += "  1  "
        End If
        Return rtnSql
    End Function

End Class
