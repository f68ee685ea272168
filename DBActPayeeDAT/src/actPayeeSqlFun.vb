' Reads payee batch data for one year and system number from the table-valued function
' fn_GetActPayeeDataDT, mainly to supply payment notification e-mails. GetActPayeeSql wraps
' caller-supplied select, filter and order fragments around a fixed FROM clause and key filter.
' GetActPayeeDT then binds the year and system number and runs the statement. Both e-mail readers
' build their own fragments and go through GetActPayeeDT: one totals the remitted amount per
' employee, the other returns each detail line with a travel-date memo. Both leave out rejected
' rows.
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

Public Class actPayeeSqlFun

    ''' <summary>
    ''' 取出差旅.轉開支差旅費發亡電郵資料
    ''' </summary>
    ''' <param name="parAceYear"></param>
    ''' <param name="parAceNo"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetActPayeeForEMailGroupDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                        , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim strSelectTxt As String
        ' Rows are grouped by employee, period, remittance date, fee kind and batch, so each
        ' employee gets one row per batch with the remitted amounts summed. The detail number is
        ' fixed at 0 because the lines are merged.
        strSelectTxt = " Select DISTINCT
        [部門名稱], [員工代碼], [員工姓名], [電子郵件]
       , [年度], [月份]
       , [匯款日期], [費用種類名稱]
       , [批號], [系統號], 0 As [明細號] 
       , Sum([匯款金額]) As [匯款金額] 
"
        Dim strWhereTxt As String
        ' The filter text is appended after the key filter, so it starts with And. It also carries
        ' the Group By, which must list every non-aggregated column selected above.
        strWhereTxt = " And IsNull([退件旗標], '0')='0'  
 Group By  [部門名稱], [員工代碼], [員工姓名], [電子郵件]  
         , [年度], [月份], [匯款日期], [費用種類名稱], [批號], [系統號]
"
        Dim strOrderTxt As String
        ' With SELECT DISTINCT, SQL Server requires every order column to appear in the select
        ' list, as these do.
        strOrderTxt = "  [年度], [月份], [部門名稱], [員工代碼], [員工姓名]
"
        Dim resultDT As DataTable = GetActPayeeDT(parAceYear, parAceNo, strSelectTxt, strWhereTxt, strOrderTxt, parSqlCn, parSqlTrans)
        Dim parCollection As New ParameterCollection
        Return resultDT
    End Function

    ''' <summary>
    ''' 差旅費發亡SQL
    ''' </summary>
    ''' <param name="parAceYear"></param>
    ''' <param name="parAceNo"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetActPayeeSql(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                        , Optional ByVal parSelectTxt As String = Nothing _
                        , Optional ByVal parWhereTxt As String = Nothing _
                        , Optional ByVal parOrderTxt As String = Nothing) As String
        Dim resultVal As String
        ' VB compares an empty string as equal to Nothing, so empty fragments count as not given.
        ' The select then falls back to all columns, and the order falls back to ordinal 1, the
        ' first selected column.
        If parSelectTxt <> Nothing Then
            resultVal = parSelectTxt
        Else
            resultVal = " Select DISTINCT
       * 
"
        End If
        ' The year parameter both feeds the function and filters its rows. Fragments are
        ' concatenated unchanged, so each must be valid SQL at its position.
        resultVal = resultVal & "   FROM dbo.fn_GetActPayeeDataDT(@parAceYear) 
   Where 1=1 And [年度]=@parAceYear And [系統號]=@parAceNo   
"
        If parWhereTxt <> Nothing Then
            resultVal = resultVal & parWhereTxt
        End If
        resultVal = resultVal & " Order By "
        If parOrderTxt <> Nothing Then
            resultVal = resultVal & parOrderTxt
        Else
            resultVal = resultVal & " 1 "
        End If

        Return resultVal
    End Function

    ''' <summary>
    ''' 取得差旅.轉開支費用單據資料
    ''' </summary>
    ''' <param name="parAceYear"></param>
    ''' <param name="parAceNo"></param>
    ''' <param name="parSelectTxt"></param>
    ''' <param name="parWhereTxt"></param>
    ''' <param name="parOrderTxt"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetActPayeeDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                                              , Optional ByVal parSelectTxt As String = Nothing _
                                              , Optional ByVal parWhereTxt As String = Nothing _
                                              , Optional ByVal parOrderTxt As String = Nothing _
                                              , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim strSQL As String = GetActPayeeSql(parAceYear, parAceNo, parSelectTxt, parWhereTxt, parOrderTxt)
        Dim parCollection As New ParameterCollection
        ' The statement always references @parAceYear and @parAceNo, so both are bound whatever
        ' fragments were passed.
        parCollection.Add(GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        parCollection.Add(GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        Return GetDBTable(strSQL, parCollection, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' 取出差旅.轉開支差旅費發亡電郵資料
    ''' </summary>
    ''' <param name="parAceYear"></param>
    ''' <param name="parAceNo"></param>
    ''' <param name="parGroupingFlag">出差日期備註之附註是否顯示匯出明細檔之壹天明細資料</param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetActPayeeForEMailDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer _
                                                 , Optional ByVal parGroupingFlag As Boolean = False _
                        , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .AppendLine(" Select DISTINCT")
            .AppendLine("       (SELECT TOP 1 sysOrgName FROM basBaseData ) As AgentName")
            .AppendLine("       , [部門名稱], [員工代碼], [員工姓名], [電子郵件]")
            .AppendLine("       , [年度], [月份], [費用子類名稱]")
            .AppendLine("       , [匯款日期], [應付金額], [費用種類名稱]")
            .AppendLine("       , [批號], [系統號], [明細號] ")
            .AppendLine("       , ")
            ' Fee kinds whose code starts with 1 take their memo from
            ' fn_GetTrlDateMemoByAceWordNum; a NULL code becomes '0' and falls through to the
            ' other branch.
            .AppendLine("       (CASE WHEN ISNULL([費用種類代碼], '0') Like '1%'")
            .AppendLine("       	    Then  ")
            ' With parGroupingFlag the detail-number argument is NULL instead of the row's own
            ' detail number.
            If parGroupingFlag Then
                .AppendLine("       	        dbo.fn_GetTrlDateMemoByAceWordNum( [年度], [系統號], Null, [員工代碼]) ")
            Else
                .AppendLine("       	        dbo.fn_GetTrlDateMemoByAceWordNum( [年度], [系統號], [明細號], [員工代碼]) ")
            End If
            .AppendLine("       	ELSE")
            ' Other fee kinds use the remittance memo when present. Otherwise a text is built from
            ' year, month and fee name: year 113, month 5 and fee name X give 113年5月份X.
            .AppendLine("       		(Case When ISNULL([匯款備註],'') <>'' Then ISNULL([匯款備註],'')")
            .AppendLine("       				ELSE ")
            .AppendLine("       				LTRIM([年度]) +'年'+ LTrim([月份])+'月份' + IsNull([費用種類名稱],'')")
            .AppendLine("       		END)")
            .AppendLine("            End")
            .AppendLine("       )  As [出差日期備註]")
            Dim strWhereTxt As String
            ' Only the reject filter is added, with no grouping, so each detail line comes back as
            ' its own row.
            strWhereTxt = " And IsNull([退件旗標], '0')='0'  
"
            Dim strOrderTxt As String
            strOrderTxt = "  [年度], [月份], [部門名稱], [員工代碼], [員工姓名]
"
            Dim resultDT As DataTable = GetActPayeeDT(parAceYear, parAceNo, .ToString, strWhereTxt, strOrderTxt, parSqlCn, parSqlTrans)
            Dim parCollection As New ParameterCollection
            Return resultDT
        End With
    End Function

End Class
