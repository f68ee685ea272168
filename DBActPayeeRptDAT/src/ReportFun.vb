Imports System.Text
Imports System.Data.SqlClient
Imports MyDBTools
Imports DB.ActPayee.DAT

Public Class ReportFun

    Public Shared Function GetActPayeeBaseSql() As String
        Dim sb As New StringBuilder()
        With sb
            .Append(vbCrLf)
            .Append("       SELECT " & vbCrLf)
            ' Every row carries the same value, so in the rollups a grouped AgentName marks only
            ' the grand-total row.
            .Append("        (SELECT Top 1 sysOrgName FROM basBaseData bbd) AS AgentName" & vbCrLf)
            .Append("       , PM.aceYear AS [年度]" & vbCrLf)
            .Append("       , MONTH(PM.aceSDate) AS [月份]" & vbCrLf)
            .Append("       , PM.aceWordNum AS [批號]" & vbCrLf)
            .Append("       , PKM.pekName As [費用種類]")
            .Append("       , PM.aceSDate AS [開始日期], PM.aceEDate As [結束日期]" & vbCrLf)
            .Append("       , PD.acnEmpCode AS [員工代碼]" & vbCrLf)
            .Append("       , PD.acnEmpName AS [員工姓名]" & vbCrLf)
            .Append("       , PD.acnDepositor AS [帳戶名稱]" & vbCrLf)
            .Append("       , PD.acnMoney AS [金額]" & vbCrLf)
            .Append("       , IsNull(PV.acvOutlayYear, PD.acvOutlayYear) As acvOutlayYear" & vbCrLf)
            .Append("       , IsNull(PV.acvPlanCode,   PD.acvPlanCode) As acvPlanCode" & vbCrLf)
            .Append("       , IsNull(PV.acvOutlayCode, PD.acvOutlayCode) As acvOutlayCode" & vbCrLf)
            .Append("       , IsNull(PKD.pekName, '') As [費用子類]" & vbCrLf)
            ' Kind '2' notes read as the month plus '月份' plus the sub-kind name. Other kinds list
            ' the M/D dates from actPayDtlTrl, for example "3/5,3/12", and STUFF drops the leading
            ' comma. The dates come from acmNoPrv when it is set, otherwise from acmNo.
            .Append("       , (Case When IsNull(aceKind,'1') ='2' Then " & vbCrLf)
            .Append("               Convert(varchar, MONTH(PM.aceSDate)) + '月份' + IsNull(PKD.pekName, '')" & vbCrLf)
            .Append("           Else " & vbCrLf)
            .Append("               STUFF((" & vbCrLf)
            .Append("                       SELECT" & vbCrLf)
            .Append("                               ',' + CONVERT (VARCHAR, MONTH(acdTrlDate) ) + '/' + CONVERT (VARCHAR, Day(acdTrlDate) ) " & vbCrLf)
            .Append("                           From actPayDtlTrl PDT" & vbCrLf)
            .Append("                           Where 1=1 " & vbCrLf)
            .Append("                               And PDT.acmYear = PV.acmYear And PDT.acmNo = IsNull(PV.acmNoPrv, PV.acmNo)  " & vbCrLf)
            .Append("                       FOR XML PATH('')" & vbCrLf)
            .Append("                   ),1,1,'')  " & vbCrLf)
            .Append("               End  " & vbCrLf)
            .Append("           )As [備註]" & vbCrLf)
            .Append("       , PD.aceYear, PD.aceNo, PD.acdNo" & vbCrLf)
            .Append("       FROM actPayeeMain PM " & vbCrLf)
            .Append("       Join actPayeeDtl PD ON PM.aceYear=PD.aceYear AND PM.aceNo=PD.aceNo" & vbCrLf)
            ' Each visa row is turned into a 13-part colon-joined key and compared with
            ' acnSourKeys. Parts are in a fixed order, a NULL part becomes 0, and slots 11 and 12
            ' are always '0'. acnSourKeys must be built the same way or no visa row matches. With
            ' no match, the IsNull columns fall back to the detail row.
            .Append("       LEFT JOIN actPayVisa PV ON PD.acnSourKeys=" & vbCrLf)
            .Append("            LTrim(IsNulL(PV.acmYear, 0)   ) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acmNo	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acvNo	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acmNo1	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acvNo1	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acmNo2	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acvNo2	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acpPayYear, 0)) + ':' + " & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acpPayNo	 , 0)) + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acvSubNo	 , 0)) + ':' +" & vbCrLf)
            .Append("                       '0' + ':' +" & vbCrLf)
            .Append("                       '0' + ':' +" & vbCrLf)
            .Append("                         LTrim(IsNulL(PV.acmNoPrv	 , 0))" & vbCrLf)
            .Append("       Left Join codActPayeeKind PKM On PKM.pekCode=PM.aceKind " & vbCrLf)
            .Append("       Left Join codActPayeeKind PKD On PKD.pekCode=PD.acnSubKind " & vbCrLf)
            ' Both report queries embed this text, so callers must supply @parAceYear and
            ' @parAceNo.
            .Append("       WHERE PM.aceYear=@parAceYear AND PM.aceNo=@parAceNo" & vbCrLf)
            ' Rejected details are left out, and a NULL flag counts as not rejected.
            .Append("               And IsNull(PD.acnRejectFlag, '0')='0' " & vbCrLf)
            Return .ToString
        End With
    End Function

    Public Shared Function GetActPayeeSubjectListSql() As String
        Dim sb As New StringBuilder()
        With sb
            .Append("   SELECT  " & vbCrLf)
            .Append("   AgentName, '中華民國' + dbo.WDateToCDate([開始日期]) As DataDate, [批號], [費用種類] " & vbCrLf)
            ' Plan level plus outlay level minus 3. For example, plan 3 with the blank outlay
            ' gives 0, and plan 4 with outlay 2 gives 3.
            .Append("   , IsNull(MAX(plnLevel),0) + IsNull(MAX(oulLevel),0) -3 AS DataLevel " & vbCrLf)
            .Append("   , (CASE WHEN  Grouping(AgentName)=1 THEN '總計' " & vbCrLf)
            .Append("   		Else  " & vbCrLf)
            .Append("   			(CASE WHEN MAX(plnLevel)=3 THEN MAX(plnAliasNo) " & vbCrLf)
            .Append("   				  WHEN IsNull(oulOutlayCode, '') ='' THEN MAX(plnAliasNo2) " & vbCrLf)
            .Append("   				  ELSE O.oulOutlayCode " & vbCrLf)
            .Append("   			 END) + ' '+ " & vbCrLf)
            .Append("   			IsNull(NULLIF(MAX(O.oulOutlayName),''), MAX(PN.plnPlanName)) " & vbCrLf)
            .Append("   		END) AS [摘要] " & vbCrLf)
            ' Only the grand total reaches this branch. It counts an amount only where plan and
            ' outlay equal the joined codes, so prefix matches are not summed twice.
            .Append("   , (Case When Grouping(oulOutlayCode)=1  " & vbCrLf)
            .Append("   		 THEN Sum( " & vbCrLf)
            .Append("   					(Case When PN.plnPlancode = DS.acvPlanCode  " & vbCrLf)
            .Append("   							And DS.acvOutlayCode = O.oulOutlayCode  " & vbCrLf)
            .Append("   						Then [金額] Else 0 END " & vbCrLf)
            .Append("   					) " & vbCrLf)
            .Append("   				 )   " & vbCrLf)
            .Append("            ELSE  sum([金額])   " & vbCrLf)
            .Append("        END ) As [金額]   " & vbCrLf)
            .Append("   From ( " & vbCrLf)
            ' The outer query reads the base by its column aliases, so renaming one there breaks
            ' this query.
            .Append(GetActPayeeBaseSql() & vbCrLf)
            .Append("       ) DS  " & vbCrLf)
            .Append("       Left Join " & vbCrLf)
            .Append("       	(  " & vbCrLf)
            .Append("       		Select codCodeVer, plnPlanCode, plnPlanName , plnLevel, plnAliasNo, isnull(plnAliasNo2,plnAliasNo1) as plnAliasNo2 " & vbCrLf)
            .Append("       		  From codPlanCode WHERE codPlanCode.codCodeVer=@parAceYear AND codPlanCode.plnLevel >=3 " & vbCrLf)
            .Append("       		--	Union   " & vbCrLf)
            .Append("       		--Select Null As codCodeVer, '' As plnPlanCode, '' As plnPlanName , 0 As plnLeve   " & vbCrLf)
            .Append("       	)  " & vbCrLf)
            ' A prefix LIKE matches a detail plan code to every level 3 or deeper plan that starts
            ' it, so one detail can appear under several plans. NullIF makes an empty plan code
            ' match none.
            .Append("       	PN ON  NullIF(DS.acvPlanCode,'') Like PN.plnPlanCode+'%' AND IsNull(PN.codCodeVer, DS.acvOutlayYear) =DS.acvOutlayYear     " & vbCrLf)
            .Append("       Left Join  " & vbCrLf)
            .Append("       	(   " & vbCrLf)
            .Append("       		Select codCodeVer, oulOutlayCode,  oulOutlayName, oulLevel From codOutlayCode    " & vbCrLf)
            ' This blank row, of level 0 with a NULL version, matches any non-empty outlay code.
            ' It gives each plan a row whose outlay code is ''.
            .Append("       			Union   " & vbCrLf)
            .Append("       		Select  Null As codCodeVer, '' As oulOutlayCode, '' As oulOutlayName , 0 As oulLevel     " & vbCrLf)
            .Append("       	) O " & vbCrLf)
            .Append("       ON  NullIF(DS.acvOutlayCode,'') Like O.oulOutlayCode+'%' AND IsNull(O.codCodeVer, DS.acvOutlayYear) =DS.acvOutlayYear And PN.plnPlanCode =DS.acvPlanCode   " & vbCrLf)
            .Append("       GROUP BY  AgentName, [開始日期], [批號], [費用種類] " & vbCrLf)
            .Append("        ,DS.acvOutlayYear, PN.plnPlanCode, O.oulOutlayCode " & vbCrLf)
            .Append("       WITH ROLLUP " & vbCrLf)
            ' Keeps rows with an outlay code plus the grand total and drops the partial subtotals.
            .Append("           Having 1=1 And (Grouping(oulOutlayCode)=0 Or Grouping(AgentName)=1)  " & vbCrLf)
            .Append("       ORDER BY Grouping(AgentName), AgentName, [開始日期], [批號], [費用種類] " & vbCrLf)
            .Append("        ,DS.acvOutlayYear, PN.plnPlanCode, O.oulOutlayCode " & vbCrLf)
        End With
        Return sb.ToString
    End Function

    Public Shared Function GetActPayeeEmpListSql() As String
        Dim sb As New StringBuilder()
        With sb
            .Append("   SELECT  " & vbCrLf)
            .Append("   AgentName " & vbCrLf)
            .Append("   , [年度] " & vbCrLf)
            .Append("   , [月份] " & vbCrLf)
            ' Empty NVARCHAR(15) column that the query leaves blank on every row.
            .Append("   , CONVERT(NVARCHAR(15),'') AS [年度月份] " & vbCrLf)
            .Append("   , [批號] " & vbCrLf)
            .Append("   , [費用種類] " & vbCrLf)
            .Append("   , [員工代碼] " & vbCrLf)
            ' COUNT(*) counts detail lines. For example, 12 lines give '總計：12 名'.
            .Append("   , (CASE WHEN GROUPING(AgentName)=1 THEN '總計：' + Convert(varchar,COUNT(*) ) + ' 名' ELSE [員工姓名] End) As [員工姓名] " & vbCrLf)
            .Append("   , SUM([金額]) AS [金額] " & vbCrLf)
            ' Tax is always 0 in this report.
            .Append("   , 0 AS [所得稅] " & vbCrLf)
            .Append("   , (CASE WHEN GROUPING(AgentName)=1 THEN '' ELSE Max([備註]) End) As [備註] " & vbCrLf)
            .Append("   From ( " & vbCrLf)
            .Append(GetActPayeeBaseSql() & vbCrLf)
            .Append("       ) DS  " & vbCrLf)
            .Append("       GROUP BY " & vbCrLf)
            .Append("       AgentName, 年度, 月份" & vbCrLf)
            .Append("       , 批號" & vbCrLf)
            ' Grouping on acdNo keeps each detail line apart, even when one employee has several.
            .Append("       , acdNo " & vbCrLf)
            .Append("       , 費用種類" & vbCrLf)
            .Append("       , [員工代碼]" & vbCrLf)
            .Append("       , [員工姓名]" & vbCrLf)
            .Append("           With ROLLUP" & vbCrLf)
            ' Keeps full detail rows and the grand total and drops the subtotals.
            .Append("           HAVING(GROUPING([員工姓名]) = 0 Or GROUPING(AgentName) = 1)" & vbCrLf)
            ' The grand total gets '99999' so it sorts after details with lower acdNo.
            .Append("      Order By (Case When GROUPING(AgentName) = 1 Then '99999' else acdNo END )  ")
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns what GetDBTable yields for one batch, with rows per detail line and then the total
    ''' row.
    ''' </summary>
    Public Shared Function GetActPayeeEmpListDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer)
        Dim sql As String = GetActPayeeEmpListSql()
        Dim sqlParams As New DBBaseTool.ParameterCollection()
        ' The year is sent as SmallInt, so it must lie between -32768 and 32767.
        sqlParams.Add(DBSQLTool.GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        sqlParams.Add(DBSQLTool.GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        Return DBSQLTool.GetDBTable(sql, sqlParams)
    End Function

    Public Shared Function GetActPayeeSubjectListDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer)
        Dim sql As String = GetActPayeeSubjectListSql()
        Dim sqlParams As New DBBaseTool.ParameterCollection()
        sqlParams.Add(DBSQLTool.GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
        sqlParams.Add(DBSQLTool.GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
        Return DBSQLTool.GetDBTable(sql, sqlParams)
    End Function

End Class
