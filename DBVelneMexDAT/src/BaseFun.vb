' Builds the SQL behind payment-detail statistics and stores its result in a table whose name
' carries a time suffix. The V1 and V2 entry points turn optional filter arguments into
' SqlParameters, get the row source from NewBaseSQL or ReportFun.GetPayDetailSQL, wrap it in
' SELECT * INTO, run it through MsDbFun.GetDbVal, and return the table name, or Nothing on any
' error. NewBaseSQL joins the ActVisa, ActVisa1, ActVisa2, ActPayVisa and ActPayVisa1 levels and
' unions in per-level remainder rows; NewBaseSQLV1 adds ReportN columns. Every @name a builder
' emits must be added by the caller under the same condition. CollectPageUrlParams separately
' parses the current request's query string.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Collections.Specialized
Imports ToolsFun
Imports ToolsFun.BaseFun
Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.MsDbFun
Imports MyToolFun
Imports MyDBTools.DBSQLTool

''' <summary>
''' Holds only Shared functions and no state, so each call builds its SQL and parameters from its
''' own arguments.
''' </summary>
Public Class BaseFun
    ''' <summary>
    ''' Passes EDateStr, acmYear (converted through StrFun.atoi), TmpTableName and Conn to
    ''' ReportFun.CreatePayDetailTmpDT together with fixed literal flags. It returns whatever that
    ''' function returns, presumably a created table name in the same style as the other entry
    ''' points here.
    ''' </summary>
    Public Shared Function CreatePayDetailTmpDT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableNo As String = Nothing, Optional ByVal TmpTableName As String = Nothing, Optional ByRef Conn As SqlConnection = Nothing) As String
        Return DB.IxreVio.DAT.ReportFun.CreatePayDetailTmpDT(EDateStr, Nothing, 5, ToolsFun.StrFun.atoi(acmYear), True, True, True, True, True, TmpTableName, Conn, False, Nothing)
    End Function

    Public Shared Function CreatePayDetailTmpDTV1(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableNo As String = Nothing, Optional ByVal TmpTableName As String = Nothing, Optional ByRef Conn As SqlConnection = Nothing) As String

        ' Params is filled step by step below and handed to GetDbVal with the finished SQL. SDate
        ' and EDate are declared without an initial value, so they start as Nothing and stay
        ' Nothing when the matching string argument is missing.
        Dim Params As IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection, EDate As String, SDate As String, Param As IDataParameter
        ' In Visual Basic, comparing a String with Nothing through <> treats Nothing and "" as
        ' equal. An empty conversion result therefore counts as "no start date", just like a
        ' missing argument, and neither @SDate nor the start-date SQL is produced.
        If SDateStr IsNot Nothing Then SDate = ToolsFun.WebDateFun.StrToDate(SDateStr, 1)
        If SDate <> Nothing Then
            Param = New SqlParameter("@SDate", SqlDbType.DateTime)
            Param.Value = SDate
            Params.Add(Param)
        End If

        ' Same pattern for the end date. The second argument to StrToDate differs between the
        ' start conversion and the end conversion; the result is bound as a DateTime parameter and
        ' compared in SQL with the yyyy/MM/dd strings built from the main and pay tables.
        If EDateStr IsNot Nothing Then EDate = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
        If EDate <> Nothing Then
            Param = New SqlParameter("@EDate", SqlDbType.DateTime)
            Param.Value = EDate
            Params.Add(Param)
        End If


        ' A caller passes -1 to ask for the year to be derived from the converted end date through
        ' GetWorkCYear. The derived value then goes through the same positive test below as an
        ' explicit year.
        If acmYear = -1 Then acmYear = ToolsFun.WebDateFun.GetWorkCYear(EDate, 0)

        ' Only a positive year creates @acmYear, and NewBaseSQL writes its year conditions only
        ' under the same acmYear > 0 test. Zero, the default, means no year restriction and no
        ' parameter. The value is bound as SmallInt.
        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            Param.Value = acmYear
            Params.Add(Param)
        End If

        ' The word number is matched exactly in SQL, with no wildcard, against the first non-null
        ' of acmTopWordNum, acmSourWordNum and acmWordNum of actMain.
        If parAcmWordNum <> Nothing Then
            Param = New SqlParameter("@parAcmWordNum", SqlDbType.VarChar)
            Param.Value = parAcmWordNum
            Params.Add(Param)
        End If
        ' An outlay code may arrive as "prefix:code". Only the part after the first colon is kept,
        ' and "%" is appended for a prefix LIKE. Example: "105:03" becomes "03" and binds as
        ' "03%". The test is > 0, so a value starting with a colon, such as ":03", is left as it
        ' is. The trimmed parOulCode is also what NewBaseSQL receives, but NewBaseSQL only checks
        ' it for presence.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulCode = parOulCode.Split(":")(1)
            End If
            Param = New SqlParameter("@parOulCode", SqlDbType.VarChar)
            Param.Value = parOulCode & "%"
            Params.Add(Param)
        End If


        ' Plan codes follow the same rule as outlay codes: the text after the colon is used, "%"
        ' is appended, and the result is compared with LIKE against the plan code coalesced across
        ' all visa and pay levels.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                parPlanCode = parPlanCode.Split(":")(1)
            End If
            Param = New SqlParameter("@parPlanCode", SqlDbType.VarChar)
            Param.Value = parPlanCode & "%"
            Params.Add(Param)
        End If


        ' Budget and work department codes bind as VarChar without wildcards. The SQL compares
        ' them with =, so only an exact code matches.
        If parAcmBgtDepCode <> Nothing Then
            Param = New SqlParameter("@parAcmBgtDepCode", SqlDbType.VarChar)
            Param.Value = parAcmBgtDepCode
            Params.Add(Param)
        End If
        If parAcmWorkDepCode <> Nothing Then
            Param = New SqlParameter("@parAcmWorkDepCode", SqlDbType.VarChar)
            Param.Value = parAcmWorkDepCode
            Params.Add(Param)
        End If


        ' Receives the converted date strings and the possibly derived year, so the SQL conditions
        ' line up with the parameters added above. parPassFlag goes only to the builder; no
        ' parameter is created for it here.
        Dim SQLstr As String = DB.VelneMex.DAT.BaseFun.NewBaseSQL(EDate, SDate, acmYear, parOulCode, parPlanCode, parAcmWordNum, parPassFlag, parAcmBgtDepCode, parAcmWorkDepCode, parReportTableNo)
        ' The suffix pattern is an underscore, seven fraction-of-second digits, seconds, minutes,
        ' hour, month and four-digit year: 20 characters in total. Two calls within the same
        ' ten-millionth of a second would therefore produce the same name.
        Dim GetCurTableName = TmpTableName + Format(Date.Now, "_fffffffssmmHHMMyyyy")

        ' Only names beginning with "#", SQL Server local temporary tables, are cut to 116
        ' characters. A 100-character "#" name plus the 20-character suffix, 120 in all, loses the
        ' last 4 characters of its suffix. Names without "#" keep their full length.
        If TmpTableName.StartsWith("#") AndAlso GetCurTableName.Length > 116 Then GetCurTableName = Left(GetCurTableName, 116)

        ' The builder's UNION ALL is wrapped as a derived table. SQL Server requires an alias for
        ' a derived table, hence EV. SELECT INTO creates the table, so the name must not already
        ' exist.
        SQLstr = "SELECT * INTO " & GetCurTableName & " FROM (" & SQLstr & ") EV "
        ' GetDbVal runs the statement with the collected parameters on Conn. A table whose name
        ' starts with "#" exists only for the session that created it, so reading it afterwards
        ' depends on using that same connection session.
        Try
            MsDbFun.GetDbVal(SQLstr, Params, Conn, Nothing, -1)
            Return GetCurTableName
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 用于统计表查询的基础SQl语句
    ''' </summary>
    Public Shared Function NewBaseSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableNo As String = Nothing) As String
        ' The first SELECT joins every level and takes each descriptive field from the deepest
        ' level present, in the order PV1, PV, V2, V1, V. acvMoney and acvAdjustMoney come from
        ' the same deepest level, and acvMoney_Kind records which level that was: 12, 11, 3, 2 or
        ' 1. The same column list, in the same order, must be produced by every UNION ALL branch
        ' below, so a column added here has to be added at the same position in all five branches.
        Dim SQLstr As String = "                       SELECT     " & vbCrLf & _
                               "                                   ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo " & vbCrLf & _
                               "                               , ISNULL(V.acvNo,PV.acvNo) as acvNo" & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf & _
                               "                               , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf & _
                               "                               , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf & _
                               "                               , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                               "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1  " & vbCrLf & _
                               "                                                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear   " & vbCrLf & _
                               "                                                                                           And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                               "                                                                                           And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                               "                                       End ) As acpPayYear1 " & vbCrLf & _
                               "                               , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode  " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind  " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag  " & vbCrLf & _
                               "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney " & vbCrLf & _
                               "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney  " & vbCrLf & _
                               "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney " & vbCrLf & _
                               "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney " & vbCrLf & _
                               "                                               ELSE V.acvMoney END),0) AS acvMoney  " & vbCrLf & _
                               "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 " & vbCrLf & _
                               "                                       WHEN PV.acvSubNo IS NOT NULL THEN 11 " & vbCrLf & _
                               "                                       WHEN V2.acvNo2 IS NOT NULL THEN 3 " & vbCrLf & _
                               "                                       WHEN V1.acvNo1 IS NOT NULL THEN 2 " & vbCrLf & _
                               "                                       ELSE 1 END) AS acvMoney_Kind " & vbCrLf & _
                               "                               , 1 AS acvMoney_ResFlag   " & vbCrLf & _
                               "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney  " & vbCrLf & _
                               "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney   " & vbCrLf & _
                               "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney  " & vbCrLf & _
                               "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney  " & vbCrLf & _
                               "                                               ELSE 0 END),0) AS acvAdjustMoney   " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo   " & vbCrLf & _
                               "                               , V.acvMoney As VMoney,V1.acvMoney As V1Money, V2.acvMoney As V2Money  " & vbCrLf & _
                               "                               , PV.acvMoney As PVMoney,PV1.acvMoney As PV1Money  " & vbCrLf & _
                               "                               "
        ' The columns appended after the main literal continue the first branch's select list; the
        ' later branches supply acpMarkDateP1, acmMemo, acmPayName and acvExchNo at matching
        ' positions, partly as Null.
        SQLstr &= " , P1.acpMarkDate As acpMarkDateP1  " & vbCrLf
        ' The memo is taken from the deepest pay or main record present, P1 first and M last. The
        ' pay name skips P1 and starts its chain at P.
        SQLstr &= " , IsNull(IsNull(IsNull(IsNull(P1.acpMemo, P.acpMemo), M2.acmMemo), M1.acmMemo), M.acmMemo) As acmMemo " & vbCrLf & _
                  "   , IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) As acmPayName"
        ' The exchange number exists only on the pay levels, so it is PV1's value, then PV's, and
        ' Null for rows with no pay side.
        SQLstr &= " , IsNull(PV1.acvExchNo, PV.acvExchNo)  As acvExchNo " & vbCrLf
        ' ActVisa V is the left-most table; every other visa and pay level hangs off it through
        ' left or full outer joins.
        SQLstr &= "                           FROM   " & vbCrLf & _
                  "                               ActVisa V  " & vbCrLf

        ' An inner join to ActMain with the date range inside its ON clause removes V rows whose
        ' main record lies outside the range. When no date is given, the join still requires a
        ' matching ActMain row.
        SQLstr &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
        ' The date text is built as year plus 1911, then two-digit month and day, with a missing
        ' day counted as 1. For example month 3 and day 5 become "03" and "05" through
        ' RIGHT('0'+...,2), while month 12 stays "12". Because datetime ranks above varchar in SQL
        ' Server type precedence, the text is converted to a datetime before it is compared with
        ' the parameter.
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf

        ' "LEFT JOIN ActVisa1 V1 JOIN ActMain1 M1 ON ... ON ..." is T-SQL nested-join syntax. V1
        ' is first inner-joined to M1 with its date filter, and that pair is then left-joined to V
        ' by the later ON. V1 rows removed by the date filter make V1 Null rather than removing V.
        SQLstr &= "                                  Left Join ActVisa1 V1 "

        ' The main record of a V1 row is looked up by its acmNoPrv when that is set, and by its
        ' own acmNo otherwise, together with acmNo1.
        SQLstr &= "JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf

        ' Closes the nested V1/M1 pair. Putting the year test in this ON, not in a WHERE, only
        ' nulls out V1 columns for other years; it keeps the V row.
        SQLstr &= " ON  "
        If acmYear > 0 Then
            SQLstr &= " V1.acmYear=@acmYear AND "
        End If
        ' V1 rows attach to their parent V row by acmYear, acmNo and acvNo.
        SQLstr &= " V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"


        ' V2 with its ActMain2 row is attached the same nested way, with the date filter on M2.
        SQLstr &= "                                  Left Join  ActVisa2 V2 "

        SQLstr &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf

        SQLstr &= " ON  "
        If acmYear > 0 Then
            SQLstr &= " V2.acmYear=@acmYear AND "
        End If


        ' V2 attaches to V by the same three keys and also to V1's acmNo1 and acvNo1. The
        ' ISNULL(...,0) lets a V2 row whose acmNo1 and acvNo1 are 0 match when no V1 row joined.
        SQLstr &= "     V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        SQLstr &= "                     And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)"


        ' A FULL OUTER JOIN keeps pay rows that match no visa row, and visa rows without pay rows.
        ' This is why the first selected columns take ISNULL(V.x, PV.x).
        SQLstr &= " FULL OUTER JOIN"
        SQLstr &= " (ActPayVisa PV "

        ' PV rows survive only with an ActPay row inside the date range. The pay date uses
        ' acpPayYear, acpPayMonth and acpPayDay, with no default for a missing day.
        SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf

        ' PV1 and its ActPay1 row are left-joined inside the parenthesised pay group, so a PV row
        ' without PV1 detail still appears.
        SQLstr &= " LEFT OUTER JOIN"
        SQLstr &= "  ActPayVisa1 PV1 " & vbCrLf

        ' The PV1 date uses acpPayYear1 when present and acpPayYear otherwise, together with the
        ' ActPay1 month and day.
        SQLstr &= " JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf

        SQLstr &= " ON  "
        If acmYear > 0 Then
            SQLstr &= " PV1.acmYear=@acmYear AND "
        End If
        ' PV1 belongs to PV only when all ten key columns agree: the three visa keys, the three
        ' pay keys, and acmNo1, acvNo1, acmNo2 and acvNo2.
        SQLstr &= "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo"
        SQLstr &= " And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        SQLstr &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        SQLstr &= "   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"

        SQLstr &= " )"


        ' The pay group attaches to the visa tree by the V keys. Its level-1 and level-2 keys are
        ' compared with the joined V1 and V2 keys, or with 0 when that level is absent. A PV row
        ' with acmNo1 = 0 therefore pairs directly with V.
        SQLstr &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        SQLstr &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)"
        SQLstr &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)"

        ' Each later filter in this branch starts with "And" and so continues this WHERE. The
        ' WHERE itself is written only when acmYear is positive. The year is taken from V, or from
        ' PV for pay rows without a visa.
        If acmYear > 0 Then
            SQLstr &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        End If
        ' Keeps rows whose main number belongs to an actMain row whose first non-null word number
        ' equals @parAcmWordNum. The subquery compares acmNo only, not the year.
        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' The outlay and plan filters apply LIKE to the same deepest-level coalescing used in the
        ' select list, so a row is judged by the code it reports.
        If parOulCode <> Nothing Then
            SQLstr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode  "
        End If
        If parPlanCode <> Nothing Then
            SQLstr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) Like @parPlanCode  "
        End If


        ' The budget department is the first non-null of P1.acpMarkUnitNo, P.acpBgtUnitNo,
        ' M2.acmMarkUnitNo, M1's budget or work unit, and M's budget or work unit.
        If parAcmBgtDepCode <> Nothing Then
            SQLstr &= "  And IsNull(IsNull(IsNull(IsNull(P1.acpMarkUnitNo, P.acpBgtUnitNo), M2.acmMarkUnitNo), IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo )) =@parAcmBgtDepCode  "
        End If
        ' The work department looks only at M1 and then M; the V2 and pay levels do not take part
        ' in this test.
        If parAcmWorkDepCode <> Nothing Then
            SQLstr &= "  And IsNull( M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parAcmWorkDepCode "
        End If

        ' Report numbers "6" and "7" add fixed outlay-code prefixes of "0251" and "04". Any other
        ' value adds no prefix filter. The same pair is repeated in each remainder branch.
        If parReportTableNo = "6" Then
            SQLstr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like '0251%'  "
        ElseIf parReportTableNo = "7" Then
            SQLstr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like '04%'  "
        End If


        ' The branches below add "remainder" rows, which hold the part of a level's money that was
        ' not passed down to its child levels.
        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf


        SQLstr &= " Select  "
        SQLstr &= "      E.acmYear, E.acmNo, E.acvNo"
        ' acmNoPrv is looked up as the acmNo in the same year whose acmWordNum equals this
        ' record's first non-null top, source or own word number. As a scalar subquery, it raises
        ' an SQL error if more than one distinct acmNo qualifies.
        SQLstr &= " , ( Select Distinct acmNo From  actMain MD where MD.acmYear=E.acmYear And acmWordNum = (Select IsNull(IsNull(acmtopwordnum, acmsourwordnum), acmwordnum) as acmwordnum   From  actmain where acmyear=E.acmYear and acmno =E.acmNo)) As acmNoPrv"
        ' Child and pay keys are Null here, which tells apart remainder rows of the V level from
        ' the joined rows of the first branch.
        SQLstr &= "       , Null As acmNo1, Null As acvNo1 "
        SQLstr &= "        , Null As acmNo2, NULL AS acvNo2  "
        SQLstr &= "         , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  "
        SQLstr &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        SQLstr &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        ' The remainder is V's money minus the sums passed to V1, to V2 directly, and to PV
        ' directly. Example: 1000 − (280 + 20 adjust in V1) − 200 in PV = 500.
        SQLstr &= "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        SQLstr &= "       , 1 AS acvMoney_Kind "
        ' ResFlag names the first level that took money: 2 if V1 has rows, otherwise 3 if a direct
        ' V2 exists, otherwise 11 for pay only.
        SQLstr &= "      , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag"
        SQLstr &= "      , 0 AS acvAdjustMoney , acvMemo "
        SQLstr &= "       ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1 , acmMemo, acmPayName " & vbCrLf & _
                  " , Null As acvExchNo " & vbCrLf
        ' The derived table E computes each outflow sum per V row so the outer WHERE can compare
        ' them with V's money.
        SQLstr &= " FROM ("
        SQLstr &= " SELECT V.acmYear, V.acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney , acvMemo "
        ' Each outflow is SUM(acvMoney) plus the summed adjustments. With no matching rows, SUM
        ' returns NULL, so the whole outflow is NULL, which the outer filter reads as "no outflow
        ' at this level".
        SQLstr &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 "
        SQLstr &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf

        SQLstr &= "       WHERE(V1.acmYear = V.acmYear And V1.acmNo = V.acmNo And V1.acvNo = V.acvNo)"
        SQLstr &= "  ) AS acvMoney_Out_V1"


        SQLstr &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "
        SQLstr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf

        SQLstr &= "        WHERE(V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo)"
        ' Only V2 rows with acmNo1 and acvNo1 equal to 0, which hang directly under V, count here.
        ' V2 rows under a V1 are subtracted in the V1 branch's own acvMoney_Out_v2 instead.
        SQLstr &= "  And V2.acmNo1=0 And V2.acvNo1=0"
        SQLstr &= "  ) AS acvMoney_Out_V2"

        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf

        SQLstr &= "        WHERE(PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo)"
        ' Only pay rows with all four level-1 and level-2 keys equal to 0 are V's direct payments.
        ' The others are charged to the V1 or V2 they name.
        SQLstr &= "   AND PV.acmNo1=0 And PV.acvNo1=0"
        SQLstr &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        SQLstr &= "   ) AS acvMoney_Out_P"

        SQLstr &= " ,   M.acmMemo, M.acmPayName  "
        SQLstr &= " FROM actVisa V "
        ' The root main record is joined on every call; the date range is added to the join
        ' only when a date is given.
        SQLstr &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
        ' The V-level year filter opens this inner WHERE. The two department filters below start
        ' with "And" and continue it.
        If acmYear > 0 Then
            SQLstr &= " WHERE V.acmYear=@acmYear "
        End If

        If parAcmBgtDepCode <> Nothing Then
            SQLstr &= "  And  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) =@parAcmBgtDepCode  "
        End If
        If parAcmWorkDepCode <> Nothing Then
            ' The work unit is wrapped in IsNull(...,''), so a main record without a work unit
            ' compares as an empty string.
            SQLstr &= "  And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "
        End If

        SQLstr &= "  ) E "

        ' A remainder row is emitted only when at least one outflow exists and the outflows do not
        ' exactly use up the money. With 1000 in and 300 + 200 out, 500 remains; with 1000 out, no
        ' row appears. A V row with no children at all gets no remainder row; it already shows up
        ' in the first branch with Kind 1.
        SQLstr &= "    WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V1, 0) + ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V1 Is Not NULL Or E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        ' The prefix filters compare E's own codes, which in this branch are V's values, not a
        ' coalesced value.
        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        If parPlanCode <> Nothing Then
            SQLstr &= " And acvPlanCode Like @parPlanCode  "
        End If

        If parReportTableNo = "6" Then
            SQLstr &= " And acvOutlayCode Like '0251%'  "
        ElseIf parReportTableNo = "7" Then
            SQLstr &= " And acvOutlayCode Like '04%'  "
        End If


        ' The second remainder branch does the same for each V1 row: its money minus what went to
        ' V2 rows and PV rows beneath it.
        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf

        SQLstr &= " Select "
        SQLstr &= " E.acmYear, E.acmNo, E.acvNo"
        SQLstr &= " ,  E.acmNoPrv "
        SQLstr &= " ,  E.acmNo1,  E.acvNo1  "
        SQLstr &= " , Null As acmNo2, Null AS acvNo2  "
        SQLstr &= " , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo "
        SQLstr &= " , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        SQLstr &= " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        ' Example: V1 holds 400; a V2 under it took 150 and a PV under it took 100, which leaves
        ' 150, reported with Kind 2.
        SQLstr &= "  , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        SQLstr &= "  , 2 AS acvMoney_Kind"
        ' ResFlag is 3 when V2 rows took money from this V1, otherwise 11.
        SQLstr &= "    , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag "
        SQLstr &= "     , 0 AS acvAdjustMoney , acvMemo "
        SQLstr &= "   ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf & _
                  " ,  Null As acvExchNo " & vbCrLf
        SQLstr &= " FROM ("
        ' Descriptive codes prefer V1's value and fall back to the parent V, so filters and
        ' grouping see the effective code.
        SQLstr &= " SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear"
        SQLstr &= "   ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode"
        SQLstr &= "  ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode"
        SQLstr &= "  ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag "
        SQLstr &= "  ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv "
        SQLstr &= "  ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney "
        SQLstr &= "  , v1.acmNo1, v1.acvNo1 "
        ' The V2 rows for this V1 are matched on the V keys plus this V1's acmNo1 and acvNo1,
        ' within the V2 date range.
        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "
        SQLstr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf

        SQLstr &= "         WHERE(V2.acmYear = V1.acmYear And V2.acmNo = V1.acmNo And V2.acvNo = V1.acvNo)"
        SQLstr &= "    And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        SQLstr &= "  ) AS acvMoney_Out_v2"

        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf

        ' The PV rows charged to this V1 are matched on its level-1 keys with acmNo2 and acvNo2
        ' equal to 0, so payments made through a V2 are left to the V2 branch.
        SQLstr &= "         WHERE(PV.acmYear = V1.acmYear And PV.acmNo = V1.acmNo And PV.acvNo = V1.acvNo)"
        SQLstr &= "   AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        SQLstr &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        SQLstr &= "  ) AS acvMoney_Out_P "
        SQLstr &= "    , IsNull(V1.acvMemo, V.acvMemo) as acvMemo "
        SQLstr &= "       ,V.acvMoney as VMoney  "
        SQLstr &= " ,   M1.acmMemo, M1.acmPayName  "
        SQLstr &= "  FROM actVisa1 V1 "

        SQLstr &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo) AND M1.acmNo1=V1.acmNo1" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf

        ' The left join keeps V1 rows without a matching V row; VMoney and the V fallbacks are
        ' then Null. The year filter here applies to V1's own year.
        SQLstr &= "       LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"
        If acmYear > 0 Then
            SQLstr &= " WHERE V1.acmYear=@acmYear "
        End If

        SQLstr &= "    ) E "

        ' Same emission rule as the V branch: at least one of the two outflows exists and the
        ' remainder is not zero.
        SQLstr &= "        WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        If parPlanCode <> Nothing Then
            SQLstr &= " And acvPlanCode Like @parPlanCode  "
        End If

        If parReportTableNo = "6" Then
            SQLstr &= " And acvOutlayCode Like '0251%'  "
        ElseIf parReportTableNo = "7" Then
            SQLstr &= " And acvOutlayCode Like '04%'  "
        End If

        ' The third remainder branch covers V2 rows: V2's money minus what PV rows charged to
        ' exactly this V2 took.
        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf

        SQLstr &= "  Select "
        SQLstr &= "  E.acmYear, E.acmNo, E.acvNo"
        SQLstr &= "         , E.acmNoPrv  "
        SQLstr &= "  , E.acmNo1, E.acvNo1,E.acmNo2, E.acvNo2 "
        SQLstr &= "         , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo "
        SQLstr &= "         , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        SQLstr &= "         , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag"
        ' Kind is fixed at 3 and ResFlag at 11, since only pay rows can take money from V2.
        ' acvAdjustMoney is 0 in every remainder row.
        SQLstr &= "         , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag"
        SQLstr &= "          , 0 AS acvAdjustMoney ,acvMemo "
        SQLstr &= "        ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf & _
                  "  , Null As acvExchNo " & vbCrLf
        SQLstr &= "  FROM ("
        SQLstr &= "   SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        SQLstr &= "  ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        SQLstr &= "  ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        SQLstr &= "        ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  "
        SQLstr &= "  ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney"
        SQLstr &= "  ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 " & vbCrLf
        ' acvPrePayFlag in this branch is V2's own value, with no fallback to V1 or V; the other
        ' codes coalesce through V2, V1 and V.
        SQLstr &= "   , V2.acvPrePayFlag  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf

        SQLstr &= "         WHERE(PV.acmYear = V2.acmYear And PV.acmNo = V2.acmNo And PV.acvNo = V2.acvNo)"
        SQLstr &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1"
        SQLstr &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        SQLstr &= "   ) AS acvMoney_Out"
        SQLstr &= "  , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) as acvMemo "
        SQLstr &= "       ,V.acvMoney as VMoney,V1.acvMoney as V1Money "
        SQLstr &= " ,   M2.acmMemo, M2.acmPayName  "
        SQLstr &= "  FROM actVisa2 V2 "

        SQLstr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf

        ' V1 and V are left-joined so a V2 row still appears when its parents cannot be matched.
        ' V2 is required to share V1's acmNo1 and acvNo1.
        SQLstr &= "       LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        SQLstr &= "       LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        If acmYear > 0 Then
            SQLstr &= " WHERE V2.acmYear=@acmYear "
        End If
        SQLstr &= ") E    "

        ' The remainder must be non-zero and the pay outflow must exist. This branch filters on
        ' word number, outlay prefix and report number only.
        SQLstr &= "  WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf

        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        If parReportTableNo = "6" Then
            SQLstr &= " And acvOutlayCode Like '0251%'  "
        ElseIf parReportTableNo = "7" Then
            SQLstr &= " And acvOutlayCode Like '04%'  "
        End If
        ' The last remainder branch covers PV rows: the pay visa's money minus the PV1 detail
        ' written under it.
        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf

        SQLstr &= "   Select "
        SQLstr &= "  acmYear, acmNo, acvNo"
        SQLstr &= "        , acmNoPrv "
        SQLstr &= "        , acmNo1, acvNo1  "
        SQLstr &= "        , acmNo2, acvNo2  "
        SQLstr &= "       , acpPayYear, acpPayNo, acvSubNo "
        SQLstr &= "      , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        SQLstr &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        SQLstr &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  "
        ' Kind is 11 and ResFlag 12, marking that PV1 detail took part of this pay amount.
        SQLstr &= "        , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag "
        SQLstr &= "        , 0 AS acvAdjustMoney,acvMemo "
        SQLstr &= "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf & _
                  "   , acvExchNo " & vbCrLf
        SQLstr &= "  FROM ("
        SQLstr &= "  SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode"
        SQLstr &= "   ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv "
        ' The keys come from PV itself. acmNoPrv falls back through V2, V1 and finally V's acmNo.
        SQLstr &= "  ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney "
        SQLstr &= "  ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  "
        SQLstr &= "  ,PV.acpPayNo, PV.acvSubNo "
        ' The PV1 sum needs all ten key columns to match PV. It has no ActPay1 join, so the date
        ' range does not apply to this sum.
        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa1 PV1 "
        SQLstr &= "  WHERE(PV1.acmYear = PV.acmYear And PV1.acmNo = PV.acmNo And PV1.acvNo = PV.acvNo)"
        SQLstr &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        SQLstr &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        SQLstr &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        SQLstr &= "  ) AS acvMoney_Out"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo "
        SQLstr &= "  ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money  "
        ' Memo and pay name come from the ActPay header, under the aliases the other branches use
        ' for main-record memo and pay name.
        SQLstr &= " ,   P.acpMemo  As acmMemo, P.acpPayName As acmPayName "
        SQLstr &= "    , PV.acvExchNo "
        SQLstr &= "      FROM "
        SQLstr &= "  ActPayVisa PV " & vbCrLf
        ' The ActPay inner join with optional date bounds limits which PV rows produce remainder
        ' rows.
        SQLstr &= "  JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf

        ' V2, V1 and V are left-joined to PV by its own level keys, each with the optional year
        ' test in its ON clause. Missing parents therefore give Null fallbacks and do not drop the
        ' PV row.
        SQLstr &= "  LEFT OUTER JOIN"
        SQLstr &= "  ActVisa2 V2 "
        SQLstr &= "  ON " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   V2.acmYear=@acmYear And "
        End If
        SQLstr &= " PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        SQLstr &= "   LEFT OUTER JOIN "
        SQLstr &= "   ActVisa1 V1 "
        SQLstr &= "  ON " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   V1.acmYear=@acmYear And "
        End If
        SQLstr &= "    PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        SQLstr &= "  LEFT OUTER JOIN "
        SQLstr &= "  ActVisa V "
        SQLstr &= "  ON  " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   V.acmYear=@acmYear And "
        End If
        SQLstr &= " PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        ' The PV year, when given, is the only WHERE in this inner query.
        If acmYear > 0 Then
            SQLstr &= " WHERE PV.acmYear=@acmYear   "
        End If
        SQLstr &= "  ) E"

        ' Same rule: emit only when PV1 detail exists and does not exactly use up the PV amount.
        SQLstr &= "     WHERE(E.acvMoney <> ISNULL(E.acvMoney_Out, 0) And (E.acvMoney_Out Is Not NULL))"

        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        If parPlanCode <> Nothing Then
            SQLstr &= " And acvPlanCode Like @parPlanCode  "
        End If

        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        If parReportTableNo = "6" Then
            SQLstr &= " And acvOutlayCode Like '0251%'  "
        ElseIf parReportTableNo = "7" Then
            SQLstr &= " And acvOutlayCode Like '04%'  "
        End If

        ' Returns SQL text with @SDate, @EDate, @acmYear and the filter placeholders. The caller
        ' must bind every one that appears in the text.
        Return SQLstr
    End Function


    ''' <summary>
    ''' 用于统计表2013修改版本的基础SQl语句
    ''' </summary>
    Private Shared Function NewBaseSQLV1(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableNo As String = Nothing) As String
        ' Same five-branch union as NewBaseSQL, with each level additionally joined to a table
        ' named "Report" followed by parReportTableNo. The date joins to the main and pay tables
        ' are added only when at least one date is given. When the report number is "7", each
        ' branch also selects the report columns. Each branch's column list must still line up
        ' position by position.
        Dim SQLstr As String = "                       SELECT     " & vbCrLf & _
                               "                                   ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo " & vbCrLf & _
                               "                               , ISNULL(V.acvNo,PV.acvNo) as acvNo" & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf & _
                               "                               , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf & _
                               "                               , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf & _
                               "                               , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                               "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1  " & vbCrLf & _
                               "                                                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear   " & vbCrLf & _
                               "                                                                                           And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                               "                                                                                           And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                               "                                       End ) As acpPayYear1 " & vbCrLf & _
                               "                               , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V.acvOutlayYear),V.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode  " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind  " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag  " & vbCrLf & _
                               "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney " & vbCrLf & _
                               "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney  " & vbCrLf & _
                               "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney " & vbCrLf & _
                               "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney " & vbCrLf & _
                               "                                               ELSE V.acvMoney END),0) AS acvMoney  " & vbCrLf & _
                               "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 " & vbCrLf & _
                               "                                       WHEN PV.acvSubNo IS NOT NULL THEN 11 " & vbCrLf & _
                               "                                       WHEN V2.acvNo2 IS NOT NULL THEN 3 " & vbCrLf & _
                               "                                       WHEN V1.acvNo1 IS NOT NULL THEN 2 " & vbCrLf & _
                               "                                       ELSE 1 END) AS acvMoney_Kind " & vbCrLf & _
                               "                               , 1 AS acvMoney_ResFlag   " & vbCrLf & _
                               "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney  " & vbCrLf & _
                               "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney   " & vbCrLf & _
                               "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney  " & vbCrLf & _
                               "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney  " & vbCrLf & _
                               "                                               ELSE 0 END),0) AS acvAdjustMoney   " & vbCrLf & _
                               "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo   " & vbCrLf & _
                               "                               , V.acvMoney As VMoney,V1.acvMoney As V1Money, V2.acvMoney As V2Money  " & vbCrLf & _
                               "                               , PV.acvMoney As PVMoney,PV1.acvMoney As PV1Money  " & vbCrLf & _
                               "                               , P1.acpMarkDate As acpMarkDateP1  " & vbCrLf

        ' For report "7", the eighteen report columns take the value from R4, the PV1-level report
        ' row, first, then R3, R2 and R1.
        If parReportTableNo = "7" Then
            SQLstr &= "                               , IsNull(IsNull(IsNull(R4.OulName, R3.OulName),  R2. OulName) ,R1.OulName) As OulName  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.acmMemo, R3.acmMemo),  R2. acmMemo) ,R1.acmMemo) As acmMemo   " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.PlanName, R3.PlanName),  R2. PlanName) ,R1.PlanName) As PlanName  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.subsidy_y, R3.subsidy_y),  R2. subsidy_y) ,R1.subsidy_y) As subsidy_y  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.subsidy_n, R3.subsidy_n),  R2. subsidy_n) ,R1.subsidy_n) As subsidy_n  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.PayMoney, R3.PayMoney),  R2. PayMoney) ,R1.PayMoney) As PayMoney   " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.KeepMoney, R3.KeepMoney),  R2. KeepMoney) ,R1.KeepMoney) As KeepMoney  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.TotalMoney, R3.TotalMoney),  R2. TotalMoney) ,R1.TotalMoney) As TotalMoney  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.finish_y, R3.finish_y),  R2. finish_y) ,R1.finish_y) As finish_y  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.finish_n, R3.finish_n),  R2. finish_n) ,R1.finish_n) As finish_n  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.bgt_y, R3.bgt_y),  R2. bgt_y) ,R1.bgt_y) As bgt_y  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.bgt_n, R3.bgt_n),  R2. bgt_n) ,R1.bgt_n) As bgt_n  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.unfinishmemo, R3.unfinishmemo),  R2. unfinishmemo) ,R1.unfinishmemo) As unfinishmemo  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.ReturnMoney, R3.ReturnMoney),  R2. ReturnMoney) ,R1.ReturnMoney) As ReturnMoney  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.markdate, R3.markdate),  R2. markdate) ,R1.markdate) As markdate  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.check_y, R3.check_y),  R2. check_y) ,R1.check_y) As check_y  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.check_n, R3.check_n),  R2. check_n) ,R1.check_n) As check_n  " & vbCrLf & _
                      "                               , IsNull(IsNull(IsNull(R4.Memo1, R3.Memo1),  R2. Memo1) ,R1.Memo1) As Memo1   " & vbCrLf
        End If

        ' V is opened in parentheses so its Report join is grouped with it before V1 is attached.
        SQLstr &= "                           FROM   " & vbCrLf & _
                  "                               (ActVisa V  " & vbCrLf

        ' Unlike NewBaseSQL, ActMain is joined only when SDate or EDate is present. With no dates,
        ' V rows need no ActMain row.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
        End If


        ' The table name is put together from parReportTableNo, so "7" reads Report7 and Nothing
        ' reads Report. The value must name an existing table.
        SQLstr &= "                                       Left join Report" & parReportTableNo & "  R on  " & vbCrLf

        If acmYear > 0 Then
            SQLstr &= "                                                             R.acmYear=@acmYear AND "
        End If

        ' The root report row for V is the one whose sub-keys, from acmno1 through acvsubno1, are
        ' all 0. The bracket closes the V group.
        SQLstr &= "                                                       V.acmyear=r.acmyear and V.acmNo =r.acmno and V.acvno=r.acvno And  r.acmno1=0 and r.acvno1=0 and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0)  " & vbCrLf & _
                             "                                  Left Join (ActVisa1 V1 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= "JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        ' R1 matches V1 on its visa and level-1 keys, with all deeper and pay keys equal to 0.
        SQLstr &= "                                                          Left Join Report" & parReportTableNo & "  R1 On  " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "                                                             R1.acmYear=@acmYear AND "
        End If

        SQLstr &= "                                                                              V1.acmyear=r1.acmyear and V1.acmNo =r1.acmNo and V1.acvno=R1.acvNo  " & vbCrLf & _
                             "                                                                           And V1.acmno1=r1.acmno1 and V1.acvNo1= R1.acvNo1 and r1.acmno2=0 and R1.acvno2=0 and r1.acppayyear=0 and R1.acpPayNo=0 and R1.acvSubNo=0 and R1.acpPayNo1=0 and R1.acvSubNo1=0) "

        SQLstr &= " ON  "
        If acmYear > 0 Then
            SQLstr &= " V1.acmYear=@acmYear AND "
        End If
        SQLstr &= " V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"


        SQLstr &= "                                  Left Join ( ActVisa2 V2 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        ' R2 matches V2 on the visa, level-1 and level-2 keys, with the pay keys equal to 0.
        SQLstr &= "                                                          Left Join report" & parReportTableNo & "  R2 On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "                                                          R2.acmYear=@acmYear AND "
        End If

        SQLstr &= "                                                                              V2.acmyear=r2.acmyear and V2.acmNo =r2.acmno and V2.acvno=r2.acvno And  V2.acmno1=r2.acmno1 and v2.acvNo1= r2.acvno1 and v2.acmNo2= r2.acmno2  and v2.acvno2=r2.acvNo2 and r2.acppayyear=0 and r2.acppayno=0 and r2.acvsubno=0 and r2.acppayno1=0 and r2.acvsubno1=0)"

        SQLstr &= " ON  "
        If acmYear > 0 Then
            SQLstr &= " V2.acmYear=@acmYear AND "
        End If


        SQLstr &= "     V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        SQLstr &= "                     And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)"


        ' The pay side is opened in nested parentheses so PV, P, R3, PV1, P1 and R4 form one group
        ' before the FULL OUTER JOIN condition.
        SQLstr &= " FULL OUTER JOIN"

        SQLstr &= "  ("
        SQLstr &= " (ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= " Left Join Report" & parReportTableNo & "  R3 On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= " R3.acmYear=@acmYear AND "
        End If

        ' R3 matches PV on every key up to acvsubno, with acppayno1 and acvsubno1 equal to 0.
        SQLstr &= "                                   PV.acmyear=r3.acmyear and pV.acmNo =r3.acmno and pV.acvno=r3.acvno And  pV.acmno1=r3.acmno1 and pv.acvNo1= r3.acvno1 and pv.acmNo2= r3.acmno2  and pv.acvno2=r3.acvNo2 and pv.acppayyear=r3.acppayyear  and pv.acppayno=  r3.acppayno  and pv.acvsubno= r3.acvsubno and r3.acppayno1=0 and r3.acvsubno1=0)"

        SQLstr &= " LEFT OUTER JOIN"

        SQLstr &= " (ActPayVisa1 PV1 " & vbCrLf

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= " Left join report" & parReportTableNo & "  R4 On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= " R4.acmYear=@acmYear AND "
        End If

        ' R4 matches PV1 on all eleven keys, including acppayno1 and acvsubno1.
        SQLstr &= " PV1.acmyear=r4.acmyear and pV1.acmNo =r4.acmno and pV1.acvno=r4.acvno And  pV1.acmno1=r4.acmno1 and pv1.acvNo1= r4.acvno1 and pv1.acmNo2= r4.acmno2  and pv1.acvno2=r4.acvNo2 and pv1.acppayyear=r4.acppayyear  and pv1.acppayno=  r4.acppayno  and pv1.acvsubno= r4.acvsubno and  pv1.acppayno1=r4.acppayno1 and pv1.acvsubno1= r4.acvsubno1 )"

        SQLstr &= " ON  "
        If acmYear > 0 Then
            SQLstr &= " PV1.acmYear=@acmYear AND "
        End If
        SQLstr &= "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo"
        SQLstr &= " And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        SQLstr &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        SQLstr &= "   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"

        SQLstr &= " )"


        ' The pay group attaches to the visa tree exactly as in NewBaseSQL, with 0 standing in for
        ' absent V1 or V2 keys.
        SQLstr &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        SQLstr &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)"
        SQLstr &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)"

        If acmYear > 0 Then
            SQLstr &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        End If
        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        If parOulCode <> Nothing Then
            SQLstr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode  "
        End If
        If parPlanCode <> Nothing Then
            SQLstr &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) Like @parPlanCode  "
        End If

        If parAcmBgtDepCode <> Nothing Then
            SQLstr &= "  And IsNull(IsNull(IsNull(IsNull(P1.acpMarkUnitNo, P.acpBgtUnitNo), M2.acmMarkUnitNo), IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo )) =@parAcmBgtDepCode  "
        End If
        If parAcmWorkDepCode <> Nothing Then
            SQLstr &= "  And IsNull( M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parAcmWorkDepCode "
        End If

        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf


        SQLstr &= " Select  "
        SQLstr &= "      E.acmYear, E.acmNo, E.acvNo"
        ' Here acmNoPrv is simply the row's own acmNo, with no word-number lookup.
        SQLstr &= "      , E.acmNo AS acmNoPrv  "
        SQLstr &= "       , Null As acmNo1, Null As acvNo1 "
        SQLstr &= "        , Null As acmNo2, NULL AS acvNo2  "
        SQLstr &= "         , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  "
        SQLstr &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        SQLstr &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        SQLstr &= "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        SQLstr &= "       , 1 AS acvMoney_Kind "
        SQLstr &= "      , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag"
        SQLstr &= "      , 0 AS acvAdjustMoney , acvMemo "
        SQLstr &= "       ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1  " & vbCrLf

        ' For report "7", the V remainder row carries R's columns. R is joined to E after E's sums
        ' are computed.
        If parReportTableNo = "7" Then
            SQLstr &= " , OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
            SQLstr &= "                    KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
            SQLstr &= " ReturnMoney, markdate, check_y, check_n, Memo1"
        End If

        SQLstr &= " FROM ("
        SQLstr &= " SELECT acmYear, acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney , acvMemo "
        SQLstr &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "       WHERE(V1.acmYear = V.acmYear And V1.acmNo = V.acmNo And V1.acvNo = V.acvNo)"
        SQLstr &= "  ) AS acvMoney_Out_V1"


        SQLstr &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "        WHERE(V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo)"
        SQLstr &= "  And V2.acmNo1=0 And V2.acvNo1=0"
        SQLstr &= "  ) AS acvMoney_Out_V2"


        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "        WHERE(PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo)"
        SQLstr &= "   AND PV.acmNo1=0 And PV.acvNo1=0"
        SQLstr &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        SQLstr &= "   ) AS acvMoney_Out_P"


        ' Inside E, V is read with only the optional year filter; no ActMain join appears at this
        ' level.
        SQLstr &= " FROM actVisa V "

        If acmYear > 0 Then
            SQLstr &= " WHERE V.acmYear=@acmYear "
        End If

        SQLstr &= "  ) E "

        ' R is matched to the V remainder by the root keys with every sub-key equal to 0, as in
        ' the first branch.
        SQLstr &= " Left join Report" & parReportTableNo & "  R On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= " R.acmYear=@acmYear And "
        End If
        SQLstr &= " E.acmyear=r.acmyear and E.acmNo =r.acmno and E.acvno=r.acvno And  r.acmno1=0 and r.acvno1=0 and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0"


        SQLstr &= "    WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V1, 0) + ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V1 Is Not NULL Or E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        If parPlanCode <> Nothing Then
            SQLstr &= " And acvPlanCode Like @parPlanCode  "
        End If

        If parAcmBgtDepCode <> Nothing Then
            SQLstr &= "  And  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) =@parAcmBgtDepCode  "
        End If

        If parAcmWorkDepCode <> Nothing Then
            SQLstr &= "  And IsNull( M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parAcmWorkDepCode "
        End If

        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf

        SQLstr &= " Select "
        SQLstr &= " E.acmYear, E.acmNo, E.acvNo"
        SQLstr &= " ,  E.acmNoPrv "
        SQLstr &= " ,  E.acmNo1,  E.acvNo1  "
        SQLstr &= " , Null As acmNo2, Null AS acvNo2  "
        SQLstr &= " , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo "
        SQLstr &= " , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        SQLstr &= " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        SQLstr &= "  , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        SQLstr &= "  , 2 AS acvMoney_Kind"
        SQLstr &= "    , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag "
        SQLstr &= "     , 0 AS acvAdjustMoney , acvMemo "
        SQLstr &= "   ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1  " & vbCrLf

        If parReportTableNo = "7" Then
            SQLstr &= " , OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
            SQLstr &= "                 KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
            SQLstr &= "  ReturnMoney, markdate, check_y, check_n, Memo1"
        End If

        SQLstr &= " FROM ("
        SQLstr &= " SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear"
        SQLstr &= "   ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode"
        SQLstr &= "  ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode"
        SQLstr &= "  ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag "
        SQLstr &= "  ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv "
        SQLstr &= "  ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney "
        SQLstr &= "  , v1.acmNo1, v1.acvNo1 "
        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "         WHERE(V2.acmYear = V1.acmYear And V2.acmNo = V1.acmNo And V2.acvNo = V1.acvNo)"
        SQLstr &= "    And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        SQLstr &= "  ) AS acvMoney_Out_v2"


        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "         WHERE(PV.acmYear = V1.acmYear And PV.acmNo = V1.acmNo And PV.acvNo = V1.acvNo)"
        SQLstr &= "   AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        SQLstr &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        SQLstr &= "  ) AS acvMoney_Out_P "
        SQLstr &= "    , IsNull(V1.acvMemo, V.acvMemo) as acvMemo "
        SQLstr &= "       ,V.acvMoney as VMoney  "
        SQLstr &= "  FROM actVisa1 V1 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo) AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "       LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"
        If acmYear > 0 Then
            SQLstr &= " WHERE V1.acmYear=@acmYear "
        End If

        SQLstr &= "    ) E "

        SQLstr &= "  Left join Report" & parReportTableNo & "  R On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= " R.acmYear=@acmYear And "
        End If
        ' The report row for a V1 remainder uses E's acmno1 and acvno1, with deeper and pay keys
        ' equal to 0.
        SQLstr &= " E.acmyear=r.acmyear and E.acmNo =r.acmno and E.acvno=r.acvno And  r.acmno1=e.acmno1  and r.acvno1=e.acvno1  and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0"

        SQLstr &= "        WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf

        SQLstr &= "  Select "
        SQLstr &= "  E.acmYear, E.acmNo, E.acvNo"
        SQLstr &= "         , E.acmNoPrv  "
        SQLstr &= "  , E.acmNo1, E.acvNo1,E.acmNo2, E.acvNo2 "
        SQLstr &= "         , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo "
        SQLstr &= "         , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        SQLstr &= "         , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag"
        SQLstr &= "         , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag"
        SQLstr &= "          , 0 AS acvAdjustMoney ,acvMemo "
        SQLstr &= "        ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1  " & vbCrLf

        If parReportTableNo = "7" Then
            SQLstr &= "  ,        OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
            SQLstr &= "                           KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
            SQLstr &= "        ReturnMoney, markdate, check_y, check_n, Memo1"
        End If

        SQLstr &= "  FROM ("
        SQLstr &= "   SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        SQLstr &= "  ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        SQLstr &= "  ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        SQLstr &= "        ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  "
        SQLstr &= "  ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney"
        SQLstr &= "  ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 "
        SQLstr &= "   , V2.acvPrePayFlag  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "         WHERE(PV.acmYear = V2.acmYear And PV.acmNo = V2.acmNo And PV.acvNo = V2.acvNo)"
        SQLstr &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1"
        SQLstr &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        SQLstr &= "   ) AS acvMoney_Out"
        SQLstr &= "  , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) as acvMemo "
        SQLstr &= "       ,V.acvMoney as VMoney,V1.acvMoney as V1Money "
        SQLstr &= "  FROM actVisa2 V2 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= "       LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        SQLstr &= "       LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        If acmYear > 0 Then
            SQLstr &= " WHERE V2.acmYear=@acmYear "
        End If

        SQLstr &= ") E    "



        SQLstr &= "   Left join Report" & parReportTableNo & " R On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   R.acmYear=@acmYear And "
        End If
        ' The report row for a V2 remainder also uses E's acmno2 and acvno2, with the pay keys
        ' equal to 0.
        SQLstr &= " E.acmyear=r.acmyear and E.acmNo =r.acmno and E.acvno=r.acvno And  r.acmno1=e.acmno1  and r.acvno1=e.acvno1  and r.acmno2=E.acmno2 and r.acvno2=e.acvno2 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0"
        SQLstr &= "  WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf

        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        SQLstr &= vbCrLf & "         UNION ALL  " & vbCrLf

        SQLstr &= "   Select "
        SQLstr &= "  acmYear, acmNo, acvNo"
        SQLstr &= "        , acmNoPrv "
        SQLstr &= "        , acmNo1, acvNo1  "
        SQLstr &= "        , acmNo2, acvNo2  "
        SQLstr &= "       , acpPayYear, acpPayNo, acvSubNo "
        SQLstr &= "      , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        SQLstr &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        SQLstr &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  "
        SQLstr &= "        , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag "
        SQLstr &= "        , 0 AS acvAdjustMoney,acvMemo "
        SQLstr &= "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf & _
                  "                               , Null As acpMarkDateP1  " & vbCrLf

        If parReportTableNo = "7" Then
            SQLstr &= "   , OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
            SQLstr &= "                         KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
            SQLstr &= "      ReturnMoney, markdate, check_y, check_n, Memo1"
        End If

        SQLstr &= "  FROM ("
        SQLstr &= "  SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode"
        SQLstr &= "   ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv "
        SQLstr &= "  ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney "
        SQLstr &= "  ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  "
        SQLstr &= "  ,PV.acpPayNo, PV.acvSubNo "
        SQLstr &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa1 PV1 "
        SQLstr &= "  WHERE(PV1.acmYear = PV.acmYear And PV1.acmNo = PV.acmNo And PV1.acvNo = PV.acvNo)"
        SQLstr &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        SQLstr &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        SQLstr &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        SQLstr &= "  ) AS acvMoney_Out"
        SQLstr &= "  ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo "
        SQLstr &= "  ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money  "

        If parReportTableNo = "7" Then
            ' In the PV remainder, the report columns fall back from R3 to R2 to R1; R4 is not
            ' involved because PV1 rows are not listed here.
            SQLstr &= "  , IsNull(IsNull( R3.OulName,  R2.OulName) ,R1.OulName) As OulName " & vbCrLf & _
            "  , IsNull(IsNull( R3.acmMemo,  R2.acmMemo) ,R1.acmMemo) As acmMemo " & vbCrLf & _
            "  , IsNull(IsNull( R3.PlanName,  R2.PlanName) ,R1.PlanName) As PlanName " & vbCrLf & _
            "  , IsNull(IsNull( R3.subsidy_y,  R2.subsidy_y) ,R1.subsidy_y) As subsidy_y " & vbCrLf & _
            "  , IsNull(IsNull( R3.subsidy_n,  R2.subsidy_n) ,R1.subsidy_n) As subsidy_n " & vbCrLf & _
            "  , IsNull(IsNull( R3.PayMoney,  R2.PayMoney) ,R1.PayMoney) As PayMoney " & vbCrLf & _
             "   , IsNull(IsNull( R3.KeepMoney,  R2.KeepMoney) ,R1.KeepMoney) As KeepMoney " & vbCrLf & _
                        "   , IsNull(IsNull( R3.TotalMoney,  R2.TotalMoney) ,R1.TotalMoney) As TotalMoney " & vbCrLf & _
            "   , IsNull(IsNull( R3.finish_y,  R2.finish_y) ,R1.finish_y) As finish_y " & vbCrLf & _
            "  , IsNull(IsNull( R3.finish_n,  R2.finish_n) ,R1.finish_n) As finish_n " & vbCrLf & _
                           "   , IsNull(IsNull( R3.bgt_y,  R2.bgt_y) ,R1.bgt_y) As bgt_y " & vbCrLf & _
             "   , IsNull(IsNull( R3.bgt_n,  R2.bgt_n) ,R1.bgt_n) As bgt_n " & vbCrLf & _
            "  , IsNull(IsNull( R3.unfinishmemo, R2.unfinishmemo) ,R1.unfinishmemo) As unfinishmemo " & vbCrLf & _
            "  , IsNull(IsNull( R3.ReturnMoney,  R2.ReturnMoney) ,R1.ReturnMoney) As ReturnMoney " & vbCrLf & _
            "  , IsNull(IsNull(R3.markdate, R2.markdate) ,R1.markdate) As markdate " & vbCrLf & _
            "  , IsNull(IsNull(R3.check_y,  R2.check_y) ,R1.check_y) As check_y " & vbCrLf & _
            "  , IsNull(IsNull( R3.check_n,  R2.check_n) ,R1.check_n) As check_n " & vbCrLf & _
            "  , IsNull(IsNull(  R3.Memo1 ,  R2.Memo1) ,R1.Memo1) As Memo1 " & vbCrLf
        End If


        SQLstr &= "      FROM "
        ' PV is grouped with its optional ActPay date join and R3 before V2, V1 and V, each
        ' grouped with its own report row, are left-joined.
        SQLstr &= "  (ActPayVisa PV " & vbCrLf

        If SDate <> Nothing OrElse EDate <> Nothing Then
            SQLstr &= "  JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            If EDate <> Nothing Then SQLstr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
        End If

        SQLstr &= " Left Join Report" & parReportTableNo & " R3 On " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   R3.acmYear=@acmYear And "
        End If
        SQLstr &= " PV.acmyear=r3.acmyear and pV.acmNo =r3.acmno and pV.acvno=r3.acvno And  pV.acmno1=r3.acmno1 and pv.acvNo1= r3.acvno1 and pv.acmNo2= r3.acmno2  and pv.acvno2=r3.acvNo2 and pv.acppayyear=r3.acppayyear  and pv.acppayno=  r3.acppayno  and pv.acvsubno= r3.acvsubno and r3.acppayno1=0 and r3.acvsubno1=0)"

        SQLstr &= "  LEFT OUTER JOIN"
        SQLstr &= "  ( ActVisa2 V2 "
        SQLstr &= "  Left join report" & parReportTableNo & " R2 on " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   R2.acmYear=@acmYear And "
        End If
        SQLstr &= " V2.acmyear=r2.acmyear and V2.acmNo =r2.acmno and V2.acvno=r2.acvno And  V2.acmno1=r2.acmno1 and v2.acvNo1= r2.acvno1 and v2.acmNo2= r2.acmno2  and v2.acvno2=r2.acvNo2 and r2.acppayyear=0 and r2.acppayno=0 and r2.acvsubno=0 and r2.acppayno1=0 and r2.acvsubno1=0)"
        SQLstr &= "  ON " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   V2.acmYear=@acmYear And "
        End If
        SQLstr &= " PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        SQLstr &= "   LEFT OUTER JOIN "
        SQLstr &= "  ( ActVisa1 V1 "
        SQLstr &= "  Left join Report" & parReportTableNo & " R1 on " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   R1.acmYear=@acmYear And "
        End If
        SQLstr &= " V1.acmyear=r1.acmyear and V1.acmNo =r1.acmno and V1.acvno=r1.acvno And  V1.acmno1=r1.acmno1 and V1.acvNo1= r1.acvno1 and r1.acmno2=0 and r1.acvno2=0 and r1.acppayyear=0 and r1.acppayno=0 and r1.acvsubno=0 and r1.acppayno1=0 and r1.acvsubno1=0)"
        SQLstr &= "  ON " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   V1.acmYear=@acmYear And "
        End If
        SQLstr &= "    PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        SQLstr &= "  LEFT OUTER JOIN "
        SQLstr &= "  (ActVisa V "
        SQLstr &= "  Left Join Report" & parReportTableNo & " R on " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   R.acmYear=@acmYear And "
        End If
        SQLstr &= "  V.acmyear=r.acmyear and V.acmNo =r.acmno and V.acvno=r.acvno And  r.acmno1=0 and r.acvno1=0 and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0)"
        SQLstr &= "  ON  " & vbCrLf
        If acmYear > 0 Then
            SQLstr &= "   V.acmYear=@acmYear And "
        End If
        SQLstr &= " PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        If acmYear > 0 Then
            SQLstr &= " WHERE PV.acmYear=@acmYear   "
        End If
        SQLstr &= "  ) E"

        SQLstr &= "     WHERE(E.acvMoney <> ISNULL(E.acvMoney_Out, 0) And (E.acvMoney_Out Is Not NULL))"

        If parAcmWordNum <> Nothing Then
            SQLstr &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        If parPlanCode <> Nothing Then
            SQLstr &= " And acvPlanCode Like @parPlanCode  "
        End If

        If parOulCode <> Nothing Then
            SQLstr &= " And acvOutlayCode Like @parOulCode  "
        End If

        ' Returns SQL that depends on the same @names as NewBaseSQL; for report "7" it also
        ' returns the report columns.
        Return SQLstr
    End Function

    ''' <summary>
    ''' 获取只含当前Request部分的URL参数
    ''' </summary>
    Public Shared Function CollectPageUrlParams() As NameValueCollection
        ' Returns the current request's query-string pairs as a NameValueCollection. Items without
        ' "=" are skipped. Only the text before the first "=" and between the first and second "="
        ' is kept, so "a=1=2" yields key "a" with value "1". A repeated key is added again, and
        ' NameValueCollection then returns its values joined by commas.
        Dim RequestParamsForward As New NameValueCollection

        ' The whole query string is URL-decoded as UTF-8 before it is split. A value that
        ' contained an encoded "&" or "=" is therefore split at that character.
        Dim OrigUrlQueryString As String = HttpUtility.UrlDecode(HttpContext.Current.Request.QueryString.ToString, System.Text.Encoding.UTF8)
        Dim OrigUrlQueryStringArr() As String = OrigUrlQueryString.Split("&")

        For Each QueryStringItem As String In OrigUrlQueryStringArr
            If QueryStringItem.Contains("=") Then
                RequestParamsForward.Add(QueryStringItem.Split("=")(0), QueryStringItem.Split("=")(1))
            End If
        Next

        Return RequestParamsForward
    End Function

    ''' <summary>
    ''' 用于统计表2013修改版本的最终统计语句
    ''' </summary>
    ''' <param name="parWorkUserName">录帐用户</param>
    Public Shared Function CreatePayDetailTmpDTV2(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassMode As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableNo As String = Nothing, Optional ByVal TmpTableName As String = Nothing, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByVal parWorkUserName As String = Nothing) As String

        ' Like CreatePayDetailTmpDTV1, but the row source comes from ReportFun.GetPayDetailSQL.
        ' The filters are passed as five ready-made WHERE fragments, one for each alias level: V,
        ' V1, V2, PV and PV1. The parameters added here must cover every @name those fragments
        ' use.
        Dim SQLstr As String = "", NewTableName As String

        ' Each fragment starts empty and gathers " And ..." clauses written against its own
        ' level's aliases. Deeper levels use IsNull chains so a row is filtered by its effective
        ' inherited value.
        Dim SQLOrigVPartParamStr As String = "", SQLV1PartParamStr As String = "", SQLV2PartParamStr As String = ""
        Dim SQLOrigPVPartParamStr As String = "", SQLVorderPartParamStr As String = ""



        ' sDate and eDate start as Nothing, so a missing string argument leaves the matching date
        ' unbound and out of the SQL.
        Dim Params As IDataParameterCollection = New ToolsFun.DbClass.ParameterCollection, sDate As String = Nothing, eDate As String = Nothing, Param As IDataParameter
        If SDateStr IsNot Nothing Then sDate = ToolsFun.WebDateFun.StrToDate(SDateStr, 1)
        If sDate <> Nothing Then
            Param = New SqlParameter("@SDate", SqlDbType.DateTime)
            Param.Value = sDate
            Params.Add(Param)
        End If

        If EDateStr IsNot Nothing Then eDate = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
        If eDate <> Nothing Then
            Param = New SqlParameter("@EDate", SqlDbType.DateTime)
            Param.Value = eDate
            Params.Add(Param)
        End If


        ' -1 asks for the year to be derived from the converted end date, as in the V1 entry
        ' point.
        If acmYear = -1 Then acmYear = ToolsFun.WebDateFun.GetWorkCYear(eDate, 0)

        If acmYear > 0 Then
            Param = New SqlParameter("@acmYear", SqlDbType.SmallInt)
            Param.Value = acmYear
            Params.Add(Param)
        End If
        ' Records whether the outlay filter has already bound @parAcvOutlayYear, so the plan
        ' filter does not add the same parameter twice.
        Dim PartSeparateFlag As Boolean = False
        If parOulCode <> Nothing Then

            ' A colon splits "year:code". Example: "105:03" gives outlay year 105 and code pattern
            ' "03%". The test is >= 0, so a leading colon also takes this path; the year part then
            ' goes through CInt, and text that cannot be converted raises an exception before any
            ' SQL runs.
            If parOulCode.IndexOf(":") >= 0 Then
                Dim parAcvOutlayYear = CInt(parOulCode.Split(":")(0)), parAcvOutlayCode = parOulCode.Split(":")(1)
                ' The same outlay-year equality and code LIKE are written once for each level,
                ' each against the coalesced value that level reports.
                SQLOrigVPartParamStr &= " And V.acvOutlayYear=@parAcvOutlayYear And V.acvOutlayCode Like @parAcvOutlayCode "
                SQLV1PartParamStr &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)=@parAcvOutlayYear And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like @parAcvOutlayCode "
                SQLV2PartParamStr &= " And IsNull(V2.acvOutlayYear, IsNull(V1.acvOutlayYear, V.acvOutlayYear))=@parAcvOutlayYear And IsNull(V2.acvOutlayCode,  IsNull(V1.acvOutlayCode, V.acvOutlayCode)) Like @parAcvOutlayCode "
                SQLOrigPVPartParamStr &= " And PV.acvOutlayYear=@parAcvOutlayYear And PV.acvOutlayCode Like @parAcvOutlayCode "
                SQLVorderPartParamStr &= " And IsNull(PV1.acvOutlayYear, PV.acvOutlayYear)=@parAcvOutlayYear And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like @parAcvOutlayCode "

                ' The year binds as SmallInt through DBSQLTool.GetSqlParameter, and the code with
                ' "%" appended as VarChar.
                Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvOutlayYear", parAcvOutlayYear, SqlDbType.SmallInt))
                PartSeparateFlag = True
                Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvOutlayCode", parAcvOutlayCode & "%", SqlDbType.VarChar))
            Else
                ' Without a colon the whole text is the code prefix, and no outlay-year condition
                ' is added.
                Dim parAcvOutlayCode = parOulCode
                SQLOrigVPartParamStr &= "  And V.acvOutlayCode Like @parAcvOutlayCode "
                SQLV1PartParamStr &= " And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like @parAcvOutlayCode "
                SQLV2PartParamStr &= " And IsNull(V2.acvOutlayCode,  IsNull(V1.acvOutlayCode, V.acvOutlayCode)) Like @parAcvOutlayCode "
                SQLOrigPVPartParamStr &= "  And PV.acvOutlayCode Like @parAcvOutlayCode "
                SQLVorderPartParamStr &= " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like @parAcvOutlayCode "
                Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvOutlayCode", parAcvOutlayCode & "%", SqlDbType.VarChar))
            End If

        End If

        ' Plan codes use the same "year:code" convention and fragments; they share
        ' @parAcvOutlayYear with the outlay filter.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") >= 0 Then
                Dim parAcvOutlayYear = CInt(parPlanCode.Split(":")(0)), parAcvPlanCode = parPlanCode.Split(":")(1)
                SQLOrigVPartParamStr &= " And V.acvOutlayYear=@parAcvOutlayYear And V.acvPlanCode Like @parAcvPlanCode "
                SQLV1PartParamStr &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)=@parAcvOutlayYear And IsNull(V1.acvPlanCode, V.acvPlanCode) Like @parAcvPlanCode "
                SQLV2PartParamStr &= " And IsNull(V2.acvOutlayYear, IsNull(V1.acvOutlayYear, V.acvOutlayYear))=@parAcvOutlayYear And IsNull(V2.acvPlanCode,  IsNull(V1.acvPlanCode, V.acvPlanCode)) Like @parAcvPlanCode "
                SQLOrigPVPartParamStr &= " And PV.acvOutlayYear=@parAcvOutlayYear And PV.acvPlanCode Like @parAcvPlanCode "
                SQLVorderPartParamStr &= " And IsNull(PV1.acvOutlayYear, PV.acvOutlayYear)=@parAcvOutlayYear And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like @parAcvPlanCode "

                ' When both filters carry a year, only the outlay filter's year is bound. Both
                ' sets of fragments then compare with that one value, and the plan filter's year
                ' text is not used.
                If Not PartSeparateFlag Then Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvOutlayYear", parAcvOutlayYear, SqlDbType.SmallInt))
                Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvPlanCode", parAcvPlanCode & "%", SqlDbType.VarChar))
            Else
                Dim parAcvPlanCode = parPlanCode
                SQLOrigVPartParamStr &= "  And V.acvPlanCode Like @parAcvPlanCode "
                SQLV1PartParamStr &= " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like @parAcvPlanCode "
                SQLV2PartParamStr &= " And IsNull(V2.acvPlanCode,  IsNull(V1.acvPlanCode, V.acvPlanCode)) Like @parAcvPlanCode "
                SQLOrigPVPartParamStr &= "  And PV.acvPlanCode Like @parAcvPlanCode "
                SQLVorderPartParamStr &= " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like @parAcvPlanCode "
                Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvPlanCode", parAcvPlanCode & "%", SqlDbType.VarChar))
            End If

        End If

        ' The budget department is compared with LIKE, but no "%" is appended, so it matches
        ' exactly unless the caller's value itself contains wildcards.
        If parAcmBgtDepCode <> Nothing Then
            SQLOrigVPartParamStr &= "  And V.acvBgtDepCode Like @parAcvBgtDepCode "
            SQLV1PartParamStr &= " And IsNull(V1.acvBgtDepCode, V.acvBgtDepCode) Like @parAcvBgtDepCode "
            SQLV2PartParamStr &= " And IsNull(V2.acvBgtDepCode,  IsNull(V1.acvBgtDepCode, V.acvBgtDepCode)) Like @parAcvBgtDepCode "
            SQLOrigPVPartParamStr &= "  And PV.acvBgtDepCode Like @parAcvBgtDepCode "
            SQLVorderPartParamStr &= " And IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) Like @parAcvBgtDepCode "
            Params.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvBgtDepCode", parAcmBgtDepCode, SqlDbType.VarChar))
        End If

        ' GetPayDetailSQL receives the converted dates, the year, parPassMode and the five
        ' fragments; the literal arguments are fixed for this report.
        SQLstr = DB.IxreVio.DAT.ReportFun.GetPayDetailSQL(eDate, sDate, 5, acmYear, True, True, True, True, True, parPassMode, 5, Nothing, SQLOrigVPartParamStr, SQLV1PartParamStr, SQLV2PartParamStr, SQLOrigPVPartParamStr, SQLVorderPartParamStr)


        ' This suffix also includes the day: an underscore, fraction digits, seconds, minutes,
        ' hour, day, month and year, 22 characters in all.
        NewTableName = TmpTableName + Format(Date.Now, "_fffffffssmmHHddMMyyyy")

        ' Only "#" names are cut to 116 characters. A 100-character "#" name plus the 22-character
        ' suffix, 122 in all, loses the last 6 suffix characters.
        If TmpTableName.StartsWith("#") AndAlso NewTableName.Length > 116 Then NewTableName = Left(NewTableName, 116)
        Dim SQLBuilder As New System.Text.StringBuilder
        With SQLBuilder
            ' The single Append wraps the whole row source as derived table EV under SELECT INTO,
            ' the same shape as in CreatePayDetailTmpDTV1.
            .Append("SELECT * INTO " & NewTableName & " FROM (" & SQLstr & ") EV " & vbCrLf)
        End With
        ' On success the generated name is returned. Any exception returns Nothing, so callers
        ' must check for it before querying the table.
        Try
            MsDbFun.GetDbVal(SQLBuilder.ToString, Params, Conn, Nothing, -1)
            Return NewTableName
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


End Class
