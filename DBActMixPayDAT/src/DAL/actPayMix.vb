' Builds and runs SQL over payment rows kept in two tables, actPay and actPay1, and derives the
' next free numbers for them. GetSelectDT is the main entry point. It adds the query parameters,
' gets the text from GetSelectSql, runs it and names the resulting DataTable after TableName.
' GetEmptyDT calls it with a condition that matches no rows, which yields only the column layout.
' Each numbering pair works the same way: a *SQL function writes a single-value query, and its
' partner runs it through GetDBVal and adds one. Throughout, an Integer argument of 0 (its Nothing
' value) means "not given".
Imports System.Text
Imports DB.ActMixPay.DAT.DataModule.actPay.TableDBParameter
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient

Namespace DAL
''' <summary>
''' All members are Shared and the class keeps no state of its own, so calls can be made in any
''' order.
''' </summary>
Public Class actPayMix

    ''' <summary>
    ''' Used as the name of every DataTable that GetSelectDT returns.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "actPay"
        End Get
    End Property
    Public Overloads Shared Function GetSelectSql( _
                                 Optional ByVal parAcmYear As Integer = Nothing _
                               , Optional ByVal parAcmNo As Integer = Nothing _
                               , Optional ByVal parAcmNo1 As Integer = Nothing _
                               , Optional ByVal parAcpPayYear As Integer = Nothing _
                               , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
                               , Optional ByVal parSelectTxt As String = Nothing _
                               , Optional ByVal parWhereTxt As String = Nothing _
                               , Optional ByVal parOrderTxt As String = Nothing _
                                 ) As String
        Dim sql As New StringBuilder()
        ' In Visual Basic a string compared with Nothing equals "", so an empty parSelectTxt also
        ' selects the default column list. A custom list must still fit the fixed Group By below.
        If parSelectTxt <> Nothing Then
            sql.Append(parSelectTxt & vbCrLf)
        Else
            sql.Append(" Select Top 100 Percent " & vbCrLf)
            sql.Append("        P.acmYear, P.acmNo, P.acmNo1" & vbCrLf)
            ' Rows that come from actPay carry acpPayYear1 = 0, which NullIF turns into NULL, so
            ' they group under acpPayYear. For example, acpPayYear 110 with acpPayYear1 0 gives
            ' 110, while an actPay1 row with acpPayYear1 112 gives 112.
            sql.Append("       , IsNull(NullIF(P.acpPayYear1,0), P.acpPayYear) AS acpPayYear1 " & vbCrLf)
            sql.Append("       , P.acpPayNoPrv" & vbCrLf)
            ' Money is summed over every row in the group from both tables. Each Max picks its own
            ' column's largest value, so the fields of one result row can come from different
            ' source rows.
            sql.Append("       , SUM(P.acpMoney) AS acpMoney" & vbCrLf)
            sql.Append("      , Max(acpPayYear) AS acpPayYear" & vbCrLf)
            sql.Append("      , Max(acpPayNo) AS acpPayNo" & vbCrLf)
            sql.Append("      , Max(acpPayNo1) AS acpPayNo1" & vbCrLf)
            sql.Append("      , Max(acpPayMonth		) AS acpPayMonth		" & vbCrLf)
            sql.Append("      , Max(acpPayDay			) AS acpPayDay			" & vbCrLf)
            sql.Append("      , Max(acpPayKind		) AS acpPayKind		    " & vbCrLf)
            sql.Append("      , Max(acpMarkDate		) AS acpMarkDate		" & vbCrLf)
            sql.Append("      , Max(acpTeaCode		) AS acpTeaCode		    " & vbCrLf)
            sql.Append("      , Max(acpMarkUnitNo		) AS acpMarkUnitNo		" & vbCrLf)
            sql.Append("      , Max(acpMarkUnitSubNo	) AS acpMarkUnitSubNo	" & vbCrLf)
            sql.Append("      , Max(acpMarkUserNo		) AS acpMarkUserNo		" & vbCrLf)
            sql.Append("      , Max(acpMemo			) AS acpMemo			" & vbCrLf)
            sql.Append("      , Max(acpPayCnt			) AS acpPayCnt			" & vbCrLf)
            sql.Append("      , Max(acpProdVisaKind	) AS acpProdVisaKind	" & vbCrLf)
            sql.Append("      , Max(acpGroupNo		    ) AS acpGroupNo		    " & vbCrLf)
            sql.Append("      , Max(acpCreateDTime	    ) AS acpCreateDTime	    " & vbCrLf)
            sql.Append("      , Max(acpCreateUser		) AS acpCreateUser		" & vbCrLf)
            sql.Append("      , Max(acpModifyDTime	    ) AS acpModifyDTime	    " & vbCrLf)
            sql.Append("      , Max(acpModifyUser		) AS acpModifyUser		" & vbCrLf)
            sql.Append("      , Max(acpPassFlag		) AS acpPassFlag		" & vbCrLf)
            sql.Append("      , Max(acpPassDate		) AS acpPassDate		" & vbCrLf)
            sql.Append("      , Max(acpPassDTime		) AS acpPassDTime		" & vbCrLf)
            sql.Append("      , Max(acpPassUser		) AS acpPassUser		" & vbCrLf)
            sql.Append("      , Max(acpPassMoney		) AS acpPassMoney		" & vbCrLf)
            sql.Append("      , Max(acpPassMemo		) AS acpPassMemo		" & vbCrLf)
            sql.Append("      , Max(acpPassBat		) AS acpPassBat		    " & vbCrLf)
            sql.Append("      , Max(acpPayName		) AS acpPayName		    " & vbCrLf)
            sql.Append("      , Max(acmDate 			) AS acmDate 			" & vbCrLf)
            sql.Append("      , Max(acpUnitPassFlag	) AS acpUnitPassFlag	" & vbCrLf)
            sql.Append("      , Max(acpUnitPassDate	) AS acpUnitPassDate	" & vbCrLf)
            sql.Append("      , Max(acpUnitPassDTime	) AS acpUnitPassDTime	" & vbCrLf)
            sql.Append("      , Max(acpUnitPassUser	) AS acpUnitPassUser	" & vbCrLf)
            sql.Append("      , Max(acpUnitPassMoney	) AS acpUnitPassMoney	" & vbCrLf)
            sql.Append("      , Max(acpUnitPassMemo	) AS acpUnitPassMemo	" & vbCrLf)
            sql.Append("      , Max(acpSubMemo		) AS acpSubMemo		    " & vbCrLf)
            sql.Append("      , Max(acpReadyFlag		) AS acpReadyFlag		" & vbCrLf)
            sql.Append("      , Max(acpBatchMemo		) AS acpBatchMemo		" & vbCrLf)
            sql.Append("      , Max(acpUserModifyDTime) AS acpUserModifyDTime " & vbCrLf)
        End If
        ' Both halves of the UNION ALL are matched by column position, so a column added to one
        ' half must be added at the same place in the other.
        sql.Append("From ( " & vbCrLf)
        sql.Append("       SELECT " & vbCrLf)
        sql.Append("               acmYear, acmNo, acmNo1" & vbCrLf)
        ' actPay rows supply 0 for acpPayNo1 and acpPayYear1, which sends them to the acpPayYear
        ' fallback in the grouping expression.
        sql.Append("               , acpPayYear, acpPayNo, 0 As acpPayNo1, 0 As acpPayYear1" & vbCrLf)
        sql.Append("               , acpPayMonth, acpPayDay, acpPayKind" & vbCrLf)
        sql.Append("               , acpMarkDate, acpTeaCode, acpMarkUnitNo" & vbCrLf)
        sql.Append("               , acpMarkUnitSubNo, acpMarkUserNo, acpMoney" & vbCrLf)
        sql.Append("               , acpMemo,acpPayCnt,acpProdVisaKind, acpGroupNo" & vbCrLf)
        sql.Append("               , acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser" & vbCrLf)
        sql.Append("               , acpPassFlag, acpPassDate, acpPassDTime" & vbCrLf)
        sql.Append("               , acpPassUser, acpPassMoney, acpPassMemo" & vbCrLf)
        sql.Append("               , acpPassBat, acpPayName, acmDate " & vbCrLf)
        sql.Append("               , acpUnitPassFlag, acpUnitPassDate" & vbCrLf)
        sql.Append("               , acpUnitPassDTime, acpUnitPassUser" & vbCrLf)
        sql.Append("               , acpUnitPassMoney, acpUnitPassMemo" & vbCrLf)
        sql.Append("               , acpSubMemo, acpReadyFlag" & vbCrLf)
        sql.Append("               , acpBatchMemo, acpPayNoPrv" & vbCrLf)
        sql.Append("               , acpUserModifyDTime" & vbCrLf)
        sql.Append("          FROM actPay P " & vbCrLf)
        ' Only rows with a positive acpPayNoPrv are read; a NULL counts as 0 and is dropped. The
        ' year filter sits inside each half, so only rows for that year reach the outer query.
        sql.Append("          WHERE P.acmYear=@parAcmYear AND ISNULL(P.acpPayNoPrv,0)>0" & vbCrLf)
        sql.Append("          UNION ALL" & vbCrLf)
        sql.Append("       SELECT" & vbCrLf)
        sql.Append("               acmYear, acmNo, acmNo1" & vbCrLf)
        sql.Append("               , acpPayYear, acpPayNo, acpPayNo1, acpPayYear1" & vbCrLf)
        sql.Append("               , acpPayMonth, acpPayDay, acpPayKind" & vbCrLf)
        sql.Append("               , acpMarkDate, acpTeaCode, acpMarkUnitNo" & vbCrLf)
        sql.Append("               , acpMarkUnitSubNo, acpMarkUserNo, acpMoney" & vbCrLf)
        ' actPay1 rows supply NULL here, and Max skips NULLs, so acpProdVisaKind in the result
        ' reflects actPay rows only.
        sql.Append("               , acpMemo,acpPayCnt,NULL AS acpProdVisaKind, acpGroupNo" & vbCrLf)
        sql.Append("               , acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser" & vbCrLf)
        sql.Append("               , acpPassFlag, acpPassDate, acpPassDTime" & vbCrLf)
        sql.Append("               , acpPassUser, acpPassMoney, acpPassMemo" & vbCrLf)
        sql.Append("               , acpPassBat, acpPayName, acmDate  " & vbCrLf)
        sql.Append("               , acpUnitPassFlag, acpUnitPassDate" & vbCrLf)
        sql.Append("               , acpUnitPassDTime, acpUnitPassUser" & vbCrLf)
        sql.Append("               , acpUnitPassMoney, acpUnitPassMemo" & vbCrLf)
        sql.Append("               , acpSubMemo, acpReadyFlag" & vbCrLf)
        sql.Append("               , acpBatchMemo, acpPayNoPrv" & vbCrLf)
        sql.Append("               , acpUserModifyDTime" & vbCrLf)
        sql.Append("          FROM actPay1 P1" & vbCrLf)
        sql.Append("          WHERE P1.acmYear=@parAcmYear AND ISNULL(P1.acpPayNoPrv,0)>0" & vbCrLf)
        sql.Append("     ) P " & vbCrLf)
        ' The left join keeps every payment row whether or not a matching MA row exists; the
        ' default column list reads nothing from MA.
        sql.Append("   Left Join actMain1Ass MA On P.acmYear=MA.acmYear And P.acmNo=MA.acmNo And P.acpMarkUserNo=MA.assWorkUserNo " & vbCrLf)
        ' "Where 1=1" lets every later condition start with And, so parWhereTxt must also start
        ' with And or Or.
        sql.Append("   Where 1=1 " & vbCrLf)
        sql.Append("   And P.acmNo =  @parAcmNo" & vbCrLf)
        ' Because 0 means "not given", rows whose acmNo1 is NULL or 0 cannot be singled out
        ' through this filter.
        If parAcmNo1 <> Nothing Then sql.Append("   And IsNull(P.acmNo1,0) =  @parAcmNo1" & vbCrLf)
        If parAcpPayYear <> Nothing Then sql.Append("   And P.acpPayYear =  @paracpPayYear" & vbCrLf)
        If parAcpPayNoPrv <> Nothing Then sql.Append("   And P.acpPayNoPrv =  @paracpPayNoPrv" & vbCrLf)
        ' Inserted verbatim before grouping, so it filters source rows rather than grouped
        ' results.
        If parWhereTxt <> Nothing Then sql.Append("   " & parWhereTxt & vbCrLf)
        ' These expressions must match the non-aggregated columns of the select list. No line
        ' break is appended here; the next fragment starts with spaces, which keeps the SQL valid.
        sql.Append(" Group By P.acmYear, P.acmNo, P.acmNo1, IsNull(NullIF(P.acpPayYear1,0), P.acpPayYear), P.acpPayNoPrv")
        sql.Append("   Order By  " & vbCrLf)
        ' Ordering by 1 sorts on the first selected column, which is acmYear in the default list.
        If parOrderTxt <> Nothing Then sql.Append("   " & parOrderTxt & vbCrLf) _
        Else sql.Append("   1  " & vbCrLf)

        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Runs GetSelectSql with matching parameters on the caller's command, connection and
    ''' transaction when these are given.
    ''' </summary>
    Public Overloads Shared Function GetSelectDT( _
                                 Optional ByVal parAcmYear As Integer = Nothing _
                               , Optional ByVal parAcmNo As Integer = Nothing _
                               , Optional ByVal parAcmNo1 As Integer = Nothing _
                                , Optional ByVal parAcpPayYear As Integer = Nothing _
                               , Optional ByVal parAcpPayNoPrv As Integer = Nothing _
                               , Optional ByVal parSelectTxt As String = Nothing _
                               , Optional ByVal parWhereTxt As String = Nothing _
                               , Optional ByVal parOrderTxt As String = Nothing _
                                 , Optional ByRef parParams As ParameterCollection = Nothing _
                                 , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                 , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                 , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
       ) As DataTable
        ' A caller's collection is added to directly, so it holds these parameters after the call.
        ' Passing the same collection to a second call would add them again.
        Dim params As ParameterCollection = parParams
        If params Is Nothing Then params = New ParameterCollection

        ' acmYear and acmNo are always added because the SQL always references them. The three
        ' conditions below mirror GetSelectSql, so each placeholder has a value and no extra
        ' parameter is sent.
        params.Add(acmYear(parAcmYear))
        params.Add(acmNo(parAcmNo))
        If parAcmNo1 <> Nothing Then params.Add(acmNo1(parAcmNo1))
        If parAcpPayYear <> Nothing Then params.Add(acpPayYear(parAcpPayYear))
        If parAcpPayNoPrv <> Nothing Then params.Add(acpPayNoPrv(parAcpPayNoPrv))

        Try

            ' The same arguments are passed on so that the SQL placeholders match the parameters
            ' added above.
            Dim sql As String = GetSelectSql(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv, parSelectTxt, parWhereTxt, parOrderTxt)

            Dim sqlCmd As SqlCommand = CreateSqlCommand(sql, params, parSqlCm, parSqlCn, parSqlTrans)
            Dim rtnDT As DataTable = GetDBTable(sqlCmd)
            ' Renamed so callers get the same table name whatever the query returned.
            rtnDT.TableName = TableName

            Return rtnDT
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure alike; a connection that holds the caller's
            ' transaction stays open for the caller.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the default columns with no rows, since " And 1=2 " is always false. The values 1
    ''' give the required placeholders something to bind to, and the zeros leave the year and
    ''' previous-number filters out.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Dim sysAcmYear As Integer = 1, sysAcmNo As Integer = 1, sysAcmNo1 As Integer = 1, sysAcpPayYear As Integer = 0, sysAcpPayNoPrv As Integer = 0
        Dim sysWhereTxt As String = " And 1=2 "

        Return GetSelectDT(sysAcmYear, sysAcmNo, sysAcmNo1, sysAcpPayYear, sysAcpPayNoPrv, , sysWhereTxt)
    End Function


    ''' <summary>
    ''' Year and number are written into the text as integers rather than as parameters. Union drops
    ''' duplicate values, and Top 1 with a descending order keeps the largest. With no positive
    ''' acpPayNoPrv in either table, the query returns no row.
    ''' </summary>
    Public Shared Function GetAllActPayNoPrvSQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = Nothing) As String
        Dim Sql As String = " Select " & vbCrLf & _
                            "       acpPayNoPrv" & vbCrLf & _
                            "   From actPay " & vbCrLf & _
                            "   Where acmYear = " & parAcmYear & vbCrLf & _
                            "       And acmNo=" & parAcmNo & vbCrLf & _
                            "       And IsNull(acpPayNoPrv,0)>0 " & vbCrLf & _
                            " Union " & vbCrLf & _
                            " Select " & vbCrLf & _
                            "       acpPayNoPrv" & vbCrLf & _
                            "   From actPay1 " & vbCrLf & _
                            "   Where acmYear = " & parAcmYear & vbCrLf & _
                            "       And acmNo=" & parAcmNo & vbCrLf & _
                            "       And IsNull(acpPayNoPrv,0)>0 " & vbCrLf

        Sql = " Select Distinct Top 1 * " & vbCrLf & _
              "   From  (" & vbCrLf & Sql & vbCrLf & _
              "   ) DS " & vbCrLf & _
              "   Where 1=1 " & vbCrLf & _
              "   Order By 1 Desc "
        Return Sql
    End Function
    Public Shared Function GetNewAcpPayNoPrv(ByVal parAcmYear As Integer _
                                           , ByVal parAcmNo As Integer _
                                           , Optional ByVal parAcmNo1 As Integer = Nothing _
                                           , Optional ByVal parSqlCn As SqlConnection = Nothing _
                                           , Optional ByVal parSqlTrans As SqlTransaction = Nothing _
                                             ) As Integer
        ' Appending "" turns a missing value into an empty string, which Val reads as 0. For
        ' example, existing values 3 and 5 give 5, so 6 is returned; no rows give 1.
        Dim rtnNo As Integer = Val(GetDBVal(GetAllActPayNoPrvSQL(parAcmYear, parAcmNo, parAcmNo1), , parSqlCn, parSqlTrans) & "")
        Return rtnNo + 1
    End Function


    ''' <summary>
    ''' acpPayNo in actPay and acpPayNo1 in actPay1 are read as one number series. Unlike the
    ''' previous-number query, zero and negative values are not excluded.
    ''' </summary>
    Public Shared Function GetNewActPayNoMixSQL(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer) As String
        Dim Sql As String = " Select " & vbCrLf & _
                            "       acpPayNo" & vbCrLf & _
                            "   From actPay " & vbCrLf & _
                            "   Where acmYear = " & parAcmYear & vbCrLf & _
                            "       And acmNo=" & parAcmNo & vbCrLf & _
                            " Union " & vbCrLf & _
                            " Select " & vbCrLf & _
                            "       acpPayNo1" & vbCrLf & _
                            "   From actPay1 " & vbCrLf & _
                            "   Where acmYear = " & parAcmYear & vbCrLf & _
                            "       And acmNo=" & parAcmNo & vbCrLf
        ' Max with IsNull always yields exactly one row, 0 when both tables have nothing for this
        ' year and number, so Distinct and Order By do not change the result.
        Sql = " Select Distinct " & vbCrLf & _
        "       IsNull(Max(acpPayNo),0)  As acpPayNo" & vbCrLf & _
        "   From  (" & vbCrLf & Sql & vbCrLf & _
        "   ) DS " & vbCrLf & _
        "   Where 1=1 " & vbCrLf & _
        "   Order By 1 Desc "
        Return Sql
    End Function

    Public Shared Function GetNewAcpPayNoMix(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                           , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                           , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                             ) As Integer
        ' For example, actPay holding 1 and 2 and actPay1 holding 2 and 4 gives a maximum of 4, so
        ' 5 is returned; with no rows the result is 1.
        Dim rtnNo As Integer = Val(GetDBVal(GetNewActPayNoMixSQL(parAcmYear, parAcmNo), , parSqlCn, parSqlTrans) & "")
        Return rtnNo + 1
    End Function


End Class
End Namespace
