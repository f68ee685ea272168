' Builds and runs SQL Server queries for a travel expense report and returns each result as a
' DataTable. GetTrlRptData loads travel detail rows and one summed total row per trip into a temp
' table. It numbers those rows into pages of parDataQty slots, then pivots each page into one wide
' row whose slot columns come from the string helpers GetRowDataToColData, GetRowDataToColDataV1
' and GetMaxData. GetGen01DT and GetGen01MixDT fetch voucher header data for the same keys, and
' GeReportTrl01DT and GeReportTrl02DT copy the first header row onto every page row. Key values go
' in as SQL parameters, while slot numbers are written straight into the SQL text.
Imports System.Text
Imports MyDBTools
Imports BaseFactory
Imports System.Data
Imports DB

''' <summary>
''' Holds only Shared functions and no fields, so every call builds its SQL from scratch and no
''' state is shared between calls.
''' </summary>
Public Class ReportTrl

    ''' <summary>
    ''' Returns SELECT-list columns, each starting with a comma, for slots 1 to parQty, named
    ''' parColNameNew plus the slot number. Slots before the last follow the same rules as
    ''' GetRowDataToColData. The last slot picks parColNameUS for a detail row (DataFlag=0) and
    ''' parColNameTW for a total row (DataFlag=1). For example, with parQty 4 in the [生活費外幣金額] call
    ''' below, slots 1 to 3 carry ISNULL([生活費外幣金額],0), and slot 4 carries that for a detail row but
    ''' Round(ISNULL([生活費],0),0) for a total row.
    ''' </summary>
    Public Shared Function GetRowDataToColDataV1(parColNameUS As String, parColNameTW As String, parColNameNew As String _
                                               , parElseValue As String, parQty As Integer _
                                               , Optional ByVal parTotalNameFlag As Boolean = False _
                                               , Optional ByVal parTotalNameValue As String = "") As String
        Dim MyComm As New StringBuilder
        With MyComm
            ' A parQty of zero or less runs no iterations and returns an empty string.
            For i As Integer = 1 To parQty
                ' The last slot is the one a total row lands in, because GetTrlRptData sets DataNo
                ' to the slot count for every DataFlag=1 row.
                If (i = parQty) Then
                    .Append(", (CASE WHEN DataNo=" & i & " AND DataFlag=0 THEN " & parColNameUS & _
                            " WHEN DataNo=" & i & " AND DataFlag=1 THEN " & parColNameTW & _
                            " ELSE " & parElseValue & _
                            " END)" & _
                            " AS [" & parColNameNew & i & "]" & vbCrLf)
                Else
                    ' Only with parTotalNameFlag set does DataFlag matter in these earlier slots;
                    ' without it the test is on DataNo alone.
                    If parTotalNameFlag Then
                        .Append(", (CASE WHEN DataNo=" & i & " And DataFlag=0 THEN " & parColNameUS & _
                              " WHEN DataNo=" & i & " And DataFlag=1 THEN " & parTotalNameValue & _
                              " ELSE " & parElseValue & _
                              " END)" & _
                              " AS [" & parColNameNew & i & "]" & vbCrLf)
                    Else
                        .Append(", (CASE WHEN DataNo=" & i & _
                                " THEN " & parColNameUS & _
                                " ELSE " & parElseValue & _
                                " END)" & _
                                " AS [" & parColNameNew & i & "]" & vbCrLf)
                    End If
                End If

            Next
        End With

        Return MyComm.ToString

    End Function

    ''' <summary>
    ''' Produces one CASE column per slot 1..parQty, aliased [parColNameNew + i]. A row fills only
    ''' the slot matching its DataNo and gets parElseValue in every other slot, which lets the outer
    ''' MAX per GroupNo fold up to parQty rows into one. Example with parQty 4 and name 月: a row
    ''' with DataNo 2 yields '', its month, '', '' for [月1]..[月4]. Arguments are pasted into the SQL
    ''' as they are, so they must be valid SQL expressions or quoted literals such as "''".
    ''' </summary>
    Public Shared Function GetRowDataToColData(parColName As String, parColNameNew As String, parElseValue As String, parQty As Integer _
                                               , Optional ByVal parTotalNameFlag As Boolean = False _
                                               , Optional ByVal parTotalNameValue As String = "") As String
        Dim MyComm As New StringBuilder
        With MyComm
            For i As Integer = 1 To parQty
                ' With the flag set, DataFlag chooses between parColName for a detail row and
                ' parTotalNameValue for a total row in the matching slot; a DataFlag other than 0
                ' or 1 falls to parElseValue.
                If parTotalNameFlag Then
                    .Append(", (CASE WHEN DataNo=" & i & " And DataFlag=0 THEN " & parColName & _
                            " WHEN DataNo=" & i & " And DataFlag=1 THEN " & parTotalNameValue & _
                            " ELSE " & parElseValue & _
                            " END)" & _
                            " AS [" & parColNameNew & i & "]" & vbCrLf)
                Else
                    .Append(", (CASE WHEN DataNo=" & i & _
                        " THEN " & parColName & _
                        " ELSE " & parElseValue & _
                        " END)" & _
                        " AS [" & parColNameNew & i & "]" & vbCrLf)
                End If

            Next
        End With

        Return MyComm.ToString
    End Function

    ''' <summary>
    ''' Builds the outer MAX aggregates, one per slot, reading [parColName + i] and aliasing it
    ''' [parColNameNew + i]; with parQty 2 and 月 it yields MAX([月1]) AS [月1] and MAX([月2]) AS [月2].
    ''' The names must match columns made by GetRowDataToColData for the same parQty, or the query
    ''' fails on an unknown column.
    ''' </summary>
    Public Shared Function GetMaxData(parColName As String, parColNameNew As String, parQty As Integer) As String
        Dim MyComm As New StringBuilder
        With MyComm
            For i As Integer = 1 To parQty
                .Append(", MAX([" & parColName & i & "]) AS [" & parColNameNew & i & "]" & vbCrLf)
            Next
        End With

        Return MyComm.ToString
    End Function

    ''' <summary>
    ''' Runs one SQL batch: loads rows into #MyTempTable, assigns page (GroupNo) and slot (DataNo)
    ''' numbers, sets TotalPageNo, then pivots each page into one row. The order matters: paging
    ''' must exist before TotalPageNo is taken and before the pivot groups by GroupNo. The final
    ''' SELECT is the only statement in the batch that returns rows.
    ''' </summary>
    Public Shared Function GetTrlRptData(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer, parDataQty As Integer) As DataTable

        Dim MyComm As New StringBuilder
        Dim MyParameters As DBBaseTool.ParameterCollection
        ' Zero means the default of 4 slots per page. The same value sizes the VB-built slot
        ' columns and is sent as @intDataQty, so both sides agree on the slot count.
        If parDataQty = 0 Then parDataQty = 4

        With MyComm
            .Append(vbCrLf)
            .Append("SELECT                                         " & vbCrLf)
            ' IDENTITY(INT,1,1) is allowed only in SELECT ... INTO; it numbers the loaded rows
            ' 1..n, and the GroupNo/DataNo arithmetic below uses that number.
            .Append("IDENTITY(INT,1,1) AS AutoDataNo                " & vbCrLf)
            ' TotalPageNo here, and GroupNo and DataNo from the inner branches, load as 0 and are
            ' overwritten by the UPDATE statements.
            .Append(", 0 As TotalPageNo                             " & vbCrLf)
            .Append(", GroupNo,DataNo                               " & vbCrLf)
            .Append(", [部門名稱]                                   " & vbCrLf)
            .Append(", [員工姓名]                                   " & vbCrLf)
            .Append(", [員工編號]                                   " & vbCrLf)
            .Append(", [身分證號]                                   " & vbCrLf)
            .Append(", [職稱]                                       " & vbCrLf)
            .Append(", [職等名稱]                                   " & vbCrLf)
            .Append(", [職等及職稱]                                 " & vbCrLf)
            .Append(", [出差事由]                                   " & vbCrLf)
            .Append(", [出差備註]                                   " & vbCrLf)
            .Append(", [出差日期]                                   " & vbCrLf)
            .Append(", [總計]                                       " & vbCrLf)
            .Append(", acdTrlDate                                   " & vbCrLf)
            .Append(", acdTrlEDate                                  " & vbCrLf)
            .Append(", acdTrlAddrS                                  " & vbCrLf)
            .Append(", acdTrlAddrE                                  " & vbCrLf)
            .Append(", acdMemo                                      " & vbCrLf)
            .Append(", [飛機]                                       " & vbCrLf)
            .Append(", [高鐵]                                       " & vbCrLf)
            .Append(", [汽車]                                       " & vbCrLf)
            .Append(", [捷運]                                       " & vbCrLf)
            .Append(", [火車]                                       " & vbCrLf)
            .Append(", [輪船]                                       " & vbCrLf)
            .Append(", [住宿費]                                     " & vbCrLf)
            .Append(", [膳雜費]                                     " & vbCrLf)
            .Append(", [生活費外幣金額]                             " & vbCrLf)
            .Append(", [生活費]                                     " & vbCrLf)
            .Append(", [手續費]                                     " & vbCrLf)
            .Append(", [保險費]                                     " & vbCrLf)
            .Append(", [行政費]                                     " & vbCrLf)
            .Append(", [禮品交際費]                                 " & vbCrLf)
            .Append(", [雜費]                                       " & vbCrLf)
            ' [小計] is the per-row sum of the amount columns with NULL counted as 0, rounded to
            ' whole units. [生活費外幣金額] is left out and only the converted [生活費] counts. On a total
            ' row the inputs are already sums, so [小計] is the trip total.
            .Append(",  Round(" & vbCrLf)
            .Append("     IsNull([飛機],0) + IsNull([高鐵],0) + IsNull([汽車],0)   " & vbCrLf)
            .Append("   + IsNull([捷運],0) + IsNull([火車],0) + IsNull([輪船],0)   " & vbCrLf)
            .Append("   + IsNull([住宿費],0) + IsNull([膳雜費],0) + IsNull([生活費],0)   " & vbCrLf)
            .Append("   + IsNull([手續費],0) + IsNull([保險費],0) + IsNull([行政費],0)      " & vbCrLf)
            .Append("   + IsNull([禮品交際費],0) + IsNull([雜費],0) " & vbCrLf)
            .Append("   ,0)")
            .Append("   As [小計]" & vbCrLf)
            .Append(" ,[美金匯率]" & vbCrLf)
            .Append(", [單據張數]" & vbCrLf)
            .Append(", DataFlag                                     " & vbCrLf)
            ' SELECT INTO creates #MyTempTable with column types taken from the query; it fails if
            ' the table already exists in the session.
            .Append("INTO #MyTempTable                              " & vbCrLf)
            .Append("FROM (                                         " & vbCrLf)
            .Append("		SELECT 	                                " & vbCrLf)
            .Append("				0 AS GroupNo, 0 As DataNo       " & vbCrLf)
            ' First branch: one detail row per joined actPayDtlTrl record, with DataFlag 0.
            .Append("				, acpTrlDepName AS [部門名稱]   " & vbCrLf)
            .Append("				, acpTrlEmpName AS [員工姓名]   " & vbCrLf)
            .Append("				, acpTrlEmpCode AS [員工編號]   " & vbCrLf)
            .Append("				, acpTrlEmpID AS [身分證號]     " & vbCrLf)
            .Append("				, acpTrlRankName AS [職稱]      " & vbCrLf)
            .Append("				, acpTrlRankLevelName AS [職等名稱]" & vbCrLf)
            ' Rank name and level name are joined with a tab (CHAR(9)); ISNULL keeps a missing
            ' part from turning the whole value NULL.
            .Append("				, IsNull(acpTrlRankName,'') + CHAR(9) + ISNULL(acpTrlRankLevelName,'') AS [職等及職稱] " & vbCrLf)
            .Append("				, acpTrlMemo AS [出差事由]    " & vbCrLf)
            .Append("				, acpTrlSubMemo AS [出差備註]   " & vbCrLf)
            ' Date text from fn_GetFullTrlDateForGen01Rpt followed by the bill count in fixed
            ' text, where a NULL acpTrlBillCnt shows as 0. The payment number is acpPayNoPrv when
            ' present, else acpPayNo, the same rule as the WHERE clause.
            .Append("				, dbo.fn_GetFullTrlDateForGen01Rpt(P.acmYear, P.acmNo, P.acpPayYear, IsNull(P.acpPayNoPrv, P.acpPayNo)) +'    附單據' + Convert(varchar, IsNull(P.acpTrlBillCnt,0))  + '張' AS [出差日期] " & vbCrLf)
            .Append("				, acpTrlmoney AS [總計]            " & vbCrLf)
            .Append("				, T.acdTrlDate                     " & vbCrLf)
            .Append("				, T.acdTrlEDate                    " & vbCrLf)
            .Append("				, T.acdTrlAddrS                    " & vbCrLf)
            .Append("				, T.acdTrlAddrE                    " & vbCrLf)
            .Append("				, T.acdMemo                        " & vbCrLf)
            .Append("				, T.acdTrlTAir AS [飛機]           " & vbCrLf)
            .Append("				, T.acdTrlThsrc AS [高鐵]          " & vbCrLf)
            .Append("				, T.acdTrlTCar AS [汽車]           " & vbCrLf)
            .Append("				, T.acdTrlMetro AS [捷運]          " & vbCrLf)
            .Append("				, T.acdTrlTRail AS [火車]          " & vbCrLf)
            .Append("				, T.acdTrlTBoats AS [輪船]         " & vbCrLf)
            .Append("				, T.acdTrlStay AS [住宿費]         " & vbCrLf)
            .Append("				, T.acdTrlFMisce AS [膳雜費]       " & vbCrLf)
            .Append("				, T.acdTrlAllowanceCrnMoney AS  [生活費外幣金額]   " & vbCrLf)
            ' [生活費] is the foreign amount times a rate taken from actPayTrlExchangeRate for the
            ' trip's year and numbers, for example 100 × 30.5 = 3050. With no rate row, the rate
            ' is 0, so [生活費] is 0 as well.
            .Append("				, IsNull(T.acdTrlAllowanceCrnMoney,0) *" & vbCrLf)
            .Append("						ISNULL((SELECT Top 1 R.aceMoney " & vbCrLf)
            .Append("						FROM actPayTrlExchangeRate R WHERE R.acmYear=P.acmYear And R.acmTrlNo=P.acmTrlNo AND R.acpTrlNo=P.acpTrlNo)" & vbCrLf)
            .Append("						,0) AS [生活費]   " & vbCrLf)
            .Append("				, T.acdTrlFAgency AS [手續費]      " & vbCrLf)
            .Append("				, T.acdTrlFInsurance AS [保險費]   " & vbCrLf)
            .Append("				, T.acdTrlFAssign AS [行政費]      " & vbCrLf)
            .Append("				, T.acdTrlFEntertain AS [禮品交際費]" & vbCrLf)
            .Append("				, T.acdTrlFOther AS [雜費]" & vbCrLf)
            .Append("				, 0 AS DataFlag" & vbCrLf)
            .Append("               , P.acpTrlBillCnt AS [單據張數]" & vbCrLf)
            ' [美金匯率] repeats the same rate lookup so the rate can be shown on its own.
            .Append("   , ISNULL((SELECT Top 1 R.aceMoney " & vbCrLf)
            .Append("               FROM actPayTrlExchangeRate R WHERE R.acmYear=P.acmYear And R.acmTrlNo=P.acmTrlNo AND R.acpTrlNo=P.acpTrlNo)" & vbCrLf)
            .Append("           ,0) As [美金匯率] " & vbCrLf)
            .Append("		FROM actPayTrl P " & vbCrLf)
            ' Inner join on year and both trip numbers, so a trip with no detail records yields no
            ' rows in either branch.
            .Append("		JOIN actPayDtlTrl T ON P.acmYear=T.acmYear AND P.acpTrlNo=T.acpTrlNo AND P.acmTrlNo=T.acmTrlNo" & vbCrLf)
            .Append("		  Where P.acmYear=@parAcmYear And P.acmNo=@parAcmNo " & vbCrLf)
            ' Matches rows whose acpPayNoPrv equals @parAcpPayNo, or whose acpPayNoPrv is NULL and
            ' acpPayNo equals it.
            .Append("		  And P.acpPayYear=@parAcpPayYear And IsNull(P.acpPayNoPrv, P.acpPayNo)=@parAcpPayNo " & vbCrLf)
            ' UNION ALL keeps both sets; the two SELECTs must line up column by column, and the
            ' result takes its column names from the first branch.
            .Append("UNION All" & vbCrLf)
            .Append("		SELECT " & vbCrLf)
            ' Second branch: one total row per trip, grouped down to acmTrlNo and acpTrlNo, with
            ' DataFlag 1, text through MAX and amounts through SUM.
            .Append("				0 AS GroupNo, 0 As DataNo " & vbCrLf)
            .Append("				, Max(acpTrlDepName) AS [部門名稱]" & vbCrLf)
            .Append("				, Max(acpTrlEmpName) AS [員工姓名]" & vbCrLf)
            .Append("				, Max(acpTrlEmpCode) AS [員工編號]" & vbCrLf)
            .Append("				, Max(acpTrlEmpID )AS [身分證號]  " & vbCrLf)
            .Append("				, Max(acpTrlRankName)AS [職稱]    " & vbCrLf)
            .Append("				, Max(acpTrlRankLevelName )AS [職等名稱]" & vbCrLf)
            .Append("				, Max(IsNull(acpTrlRankName,'') + CHAR(9) + ISNULL(acpTrlRankLevelName,'')) AS [職等及職稱] " & vbCrLf)
            .Append("				, Max(acpTrlMemo) AS [出差事由]    " & vbCrLf)
            .Append("				, Max(acpTrlSubMemo) AS [出差備註]    " & vbCrLf)
            .Append("				, Max(dbo.fn_GetFullTrlDateForGen01Rpt(P.acmYear, P.acmNo, P.acpPayYear, IsNull(P.acpPayNoPrv, P.acpPayNo))) +'    附單據' + Max(Convert(varchar, IsNull(P.acpTrlBillCnt,0)))  + '張' AS [出差日期] " & vbCrLf)
            .Append("				, Max(acpTrlmoney) AS [總計]            " & vbCrLf)
            .Append("				, Max(T.acdTrlDate) AS acdTrlDate              " & vbCrLf)
            .Append("				, Max(T.acdTrlEDate) AS cdTrlEDate               " & vbCrLf)
            .Append("				, Max(T.acdTrlAddrS)  AS acdTrlAddrS             " & vbCrLf)
            .Append("				, Max(T.acdTrlAddrE ) As acdTrlAddrE                   " & vbCrLf)
            .Append("				, Max(T.acdMemo) As acdMemo                  " & vbCrLf)
            .Append("				, Sum(T.acdTrlTAir )AS [飛機]           " & vbCrLf)
            .Append("				, Sum(T.acdTrlThsrc) AS [高鐵]          " & vbCrLf)
            .Append("				, Sum(T.acdTrlTCar )AS [汽車]           " & vbCrLf)
            .Append("				, Sum(T.acdTrlMetro) AS [捷運]          " & vbCrLf)
            .Append("				, Sum(T.acdTrlTRail )AS [火車]          " & vbCrLf)
            .Append("				, Sum(T.acdTrlTBoats) AS [輪船]         " & vbCrLf)
            .Append("				, Sum(T.acdTrlStay) AS [住宿費]         " & vbCrLf)
            .Append("				, Sum(T.acdTrlFMisce) AS [膳雜費]       " & vbCrLf)
            .Append("				, Sum(T.acdTrlAllowanceCrnMoney) AS [生活費外幣金額]   " & vbCrLf)
            ' The foreign amount is summed before multiplying, so the total row's [生活費] is the
            ' trip's summed foreign amount times one rate. The subquery may use P.acmYear,
            ' P.acmTrlNo and P.acpTrlNo because they are GROUP BY columns.
            .Append("				, Sum(IsNull(T.acdTrlAllowanceCrnMoney,0)) *" & vbCrLf)
            .Append("				ISNULL((SELECT Top 1 R.aceMoney " & vbCrLf)
            .Append("				FROM actPayTrlExchangeRate R WHERE R.acmYear=P.acmYear And R.acmTrlNo=P.acmTrlNo AND R.acpTrlNo=P.acpTrlNo)" & vbCrLf)
            .Append("				,0) AS [生活費]   " & vbCrLf)
            .Append("				, Sum(T.acdTrlFAgency )AS [手續費] " & vbCrLf)
            .Append("				, Sum(T.acdTrlFInsurance) AS [保險費]   " & vbCrLf)
            .Append("				, Sum(T.acdTrlFAssign) AS [行政費]  " & vbCrLf)
            .Append("				, Sum(T.acdTrlFEntertain) AS [禮品交際費]" & vbCrLf)
            .Append("				, Sum(T.acdTrlFOther) AS [雜費]" & vbCrLf)
            .Append("				, 1 AS DataFlag" & vbCrLf)
            .Append("               , Max(P.acpTrlBillCnt) AS [單據張數]" & vbCrLf)
            .Append("   , ISNULL((SELECT Top 1 R.aceMoney " & vbCrLf)
            .Append("               FROM actPayTrlExchangeRate R WHERE R.acmYear=P.acmYear And R.acmTrlNo=P.acmTrlNo AND R.acpTrlNo=P.acpTrlNo)" & vbCrLf)
            .Append("           ,0) As [美金匯率] " & vbCrLf)
            .Append("		FROM actPayTrl P " & vbCrLf)
            .Append("		JOIN actPayDtlTrl T ON P.acmYear=T.acmYear AND P.acpTrlNo=T.acpTrlNo AND P.acmTrlNo=T.acmTrlNo" & vbCrLf)
            .Append("		Where P.acmYear=@parAcmYear And P.acmNo=@parAcmNo " & vbCrLf)
            .Append("		And P.acpPayYear=@parAcpPayYear And IsNull(P.acpPayNoPrv, P.acpPayNo)=@parAcpPayNo" & vbCrLf)
            .Append("		GROUP BY  P.acmYear, P.acmNo, P.acpPayYear, IsNull(P.acpPayNoPrv, P.acpPayNo),P.acmTrlNo,P.acpTrlNo" & vbCrLf)
            .Append("   ) DS " & vbCrLf)
            ' Sorting by DataFlag first puts every detail row ahead of every total row; within
            ' each, rows go by travel date.
            .Append("   ORDER BY DataFlag, acdTrlDate" & vbCrLf)
            .Append(";" & vbCrLf)
            .Append("UPDATE #MyTempTable" & vbCrLf)
            ' GroupNo is AutoDataNo divided by @intDataQty rounded up (integer division plus 1
            ' when there is a remainder), and DataNo is the position 1..@intDataQty within that
            ' page. With 4 slots, AutoDataNo 5 gives GroupNo 1+1=2 and DataNo 1; AutoDataNo 8
            ' gives GroupNo 2+0=2 and DataNo 0+4=4.
            .Append("       SET GroupNo = (AutoDataNo /@intDataQty)  + (Case When (AutoDataNo % @intDataQty) = 0 THEN 0 ELSE 1 END )   " & vbCrLf)
            .Append("          , DataNo = (AutoDataNo % @intDataQty) + (Case When (AutoDataNo % @intDataQty) = 0 THEN @intDataQty ELSE 0 END ) " & vbCrLf)
            .Append(";" & vbCrLf)
            ' Total rows then move to the last slot of their page, where the last-slot branches of
            ' the helpers expect them. Example with 4 slots: four detail rows and a total row at
            ' AutoDataNo 5 put the total in GroupNo 2, DataNo 1, which becomes DataNo 4.
            .Append("UPDATE #MyTempTable " & vbCrLf)
            .Append("          Set DataNo =@intDataQty" & vbCrLf)
            .Append("       Where DataFlag=1" & vbCrLf)
            .Append(";" & vbCrLf)
            ' Every row gets the highest page number, which the outer query returns as
            ' TotalPageNo.
            .Append("UPDATE #MyTempTable SET TotalPageNo=(SELECT MAX(GroupNo) FROM #MyTempTable);")

            '輸出時，將資料分組成四筆
            .Append("SELECT " & vbCrLf)
            ' Outer query: groups the slot rows by the header columns and GroupNo, giving one
            ' output row per page; each MAX picks the one row that filled that slot.
            .Append("   GroupNo, " & vbCrLf)
            .Append("  [部門名稱]" & vbCrLf)
            .Append(", [員工姓名]" & vbCrLf)
            .Append(", [員工編號]" & vbCrLf)
            .Append(", [職稱]    " & vbCrLf)
            .Append(", [職等名稱]" & vbCrLf)
            .Append(", [職等及職稱]")
            .Append(", [出差事由]" & vbCrLf)
            .Append(", [出差備註]" & vbCrLf)
            .Append(", [出差日期]" & vbCrLf)
            .Append(", MAX( [單據張數]) AS [單據張數]" & vbCrLf)
            .Append(", Max([美金匯率]) As [美金匯率] " & vbCrLf)
            .Append(", Max([TotalPageNo]) As [TotalPageNo] " & vbCrLf)
            ' Each GetMaxData call must name a column family that the inner GetRowDataToColData or
            ' V1 calls build with the same parDataQty.
            .Append(GetMaxData("月", "月", parDataQty) & vbCrLf)
            .Append(GetMaxData("日", "日", parDataQty) & vbCrLf)
            .Append(GetMaxData("起訖地點", "起訖地點", parDataQty) & vbCrLf)
            .Append("                                 " & vbCrLf)
            .Append("                                 " & vbCrLf)
            .Append(GetMaxData("工作記要", "工作記要", parDataQty) & vbCrLf)

            .Append(GetMaxData("飛機及高鐵", "飛機及高鐵", parDataQty) & vbCrLf)
            .Append("                                     " & vbCrLf)
            .Append(GetMaxData("汽車及捷運", "汽車及捷運", parDataQty) & vbCrLf)
            .Append("                                     " & vbCrLf)
            .Append(GetMaxData("火車及輪船", "火車及輪船", parDataQty) & vbCrLf)

            .Append(GetMaxData("住宿費", "住宿費", parDataQty) & vbCrLf)
            .Append("                             " & vbCrLf)
            .Append(GetMaxData("膳雜費", "膳雜費", parDataQty) & vbCrLf)
            .Append(GetMaxData("飛機", "飛機", parDataQty) & vbCrLf)
            .Append("                         " & vbCrLf)
            .Append(GetMaxData("輪船", "輪船", parDataQty) & vbCrLf)
            ' The [長途陸運] slots are filled from [火車] in the inner query.
            .Append(GetMaxData("長途陸運", "長途陸運", parDataQty) & vbCrLf)
            .Append(GetMaxData("生活費外幣金額", "生活費外幣金額", parDataQty) & vbCrLf)
            .Append(GetMaxData("生活費", "生活費", parDataQty) & vbCrLf)
            .Append("                             " & vbCrLf)
            .Append(GetMaxData("手續費", "手續費", parDataQty) & vbCrLf)
            .Append(GetMaxData("保險費", "保險費", parDataQty) & vbCrLf)
            .Append("                             " & vbCrLf)
            .Append(GetMaxData("行政費", "行政費", parDataQty) & vbCrLf)
            .Append(GetMaxData("禮品交際費", "禮品交際費", parDataQty) & vbCrLf)
            .Append(GetMaxData("雜費", "雜費", parDataQty) & vbCrLf)
            .Append(GetMaxData("小計", "小計", parDataQty) & vbCrLf)
            .Append("FROM " & vbCrLf)
            .Append("(" & vbCrLf)

            ' Inner query: each #MyTempTable row fills only the slot matching its DataNo in every
            ' column family.
            .Append("SELECT" & vbCrLf)
            .Append("  [部門名稱]" & vbCrLf)
            .Append(", [員工姓名]" & vbCrLf)
            .Append(", [員工編號]" & vbCrLf)
            .Append(", [職稱]    " & vbCrLf)
            .Append(", [職等名稱]" & vbCrLf)
            .Append(", [職等及職稱]")
            .Append(", [出差事由]" & vbCrLf)
            .Append(", [出差備註]" & vbCrLf)
            .Append(", [出差日期]" & vbCrLf)
            .Append(", [總計]    " & vbCrLf)
            .Append(" ,[美金匯率]" & vbCrLf)
            .Append(" , TotalPageNo" & vbCrLf)
            .Append(" , [單據張數]" & vbCrLf)
            '月
            .Append("                                                                       " & vbCrLf)
            ' LTrim over an integer month turns it into text without padding; the flag makes total
            ' rows show '' in their slot.
            .Append(GetRowDataToColData("LTrim(MONTH(acdTrlDate))", "月", "''", parDataQty, True, "''"))

            '日
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("LTrim(Day(acdTrlDate)) +'-'+ LTrim(Day(acdTrlEDate))", "區間日", "''", parDataQty))
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("LTrim(Day(acdTrlDate))", "日", "''", parDataQty, True, "''"))

            '起訖地點
            .Append("                                                                       " & vbCrLf)
            ' Start and end places are joined with '<->', and a NULL end becomes ''.
            .Append(GetRowDataToColData("LTrim(IsNull(acdTrlAddrS, '')) +'<->'+ LTrim(IsNull(acdTrlAddrE, ''))", "起訖地點", "''", parDataQty, True, "''"))

            '工作記要
            .Append("                                                                       " & vbCrLf)
            ' On the total row this slot shows the literal label '總計(NT$)' in place of the memo.
            .Append(GetRowDataToColData("IsNull(acdMemo, '')", "工作記要", "''", parDataQty, True, "'總計(NT$)'"))

            '飛機及高鐵
            .Append("                                                                       " & vbCrLf)
            ' The paired amounts are added per row before pivoting, so each slot holds the
            ' combined amount.
            .Append(GetRowDataToColData("ISNULL([飛機], 0) + IsNull([高鐵], 0)", "飛機及高鐵", "0", parDataQty))

            '汽車及捷運
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([汽車], 0) + IsNull([捷運], 0)", "汽車及捷運", "0", parDataQty))

            '火車及輪船
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([火車], 0) + IsNull([輪船], 0)", "火車及輪船", "0", parDataQty))

            '住宿費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([住宿費], 0)", "住宿費", "0", parDataQty))

            '膳雜費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([膳雜費], 0)", "膳雜費", "0", parDataQty))

            '飛機
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([飛機], 0) ", "飛機", "0", parDataQty))

            '輪船
            .Append("                                                                   " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([輪船], 0)", "輪船", "0", parDataQty))

            '長途陸運
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([火車], 0)", "長途陸運", "0", parDataQty))

            '生活費
            .Append("                                                                       " & vbCrLf)
            '小數第2位四捨五入
            .Append(GetRowDataToColDataV1("ISNULL([生活費外幣金額] , 0)", "Round(ISNULL([生活費], 0),0)", "生活費外幣金額", "0", parDataQty))
            ' [生活費] slots are rounded to whole units per row; the V1 call just above fills the
            ' [生活費外幣金額] slots, whose last slot shows this rounded [生活費] when the row is a total.
            .Append(GetRowDataToColData("Round(ISNULL([生活費], 0), 0)", "生活費", "0", parDataQty))

            '手續費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([手續費], 0)", "手續費", "0", parDataQty))

            '保險費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([保險費], 0)", "保險費", "0", parDataQty))

            '行政費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([行政費], 0)", "行政費", "0", parDataQty))

            '禮品交際費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([禮品交際費], 0)", "禮品交際費", "0", parDataQty))

            '雜費
            .Append("                                                                       " & vbCrLf)
            .Append(GetRowDataToColData("ISNULL([雜費], 0)", "雜費", "0", parDataQty))

            ' [小計] is already rounded when it is computed in the load step.
            .Append(GetRowDataToColData("ISNULL([小計], 0)", "小計", "0", parDataQty))

            ' GroupNo has to come out of the inner query because the outer GROUP BY uses it.
            .Append(", GroupNo, DataNo" & vbCrLf)
            .Append("FROM #MyTempTable" & vbCrLf)
            .Append(") DS             " & vbCrLf)
            .Append("                 " & vbCrLf)
            ' [總計] is a grouping column but is not returned, so rows of one page that differ in
            ' [總計] or any header column come out as separate rows.
            .Append("GROUP BY         " & vbCrLf)
            .Append("  [部門名稱]     " & vbCrLf)
            .Append(", [員工姓名]     " & vbCrLf)
            .Append(", [員工編號]     " & vbCrLf)
            .Append(", [職稱]         " & vbCrLf)
            .Append(", [職等名稱]     " & vbCrLf)
            .Append(", [職等及職稱]   " & vbCrLf)
            .Append(", [出差事由]     " & vbCrLf)
            .Append(", [出差備註]   " & vbCrLf)
            .Append(", [出差日期]     " & vbCrLf)
            .Append(", [總計]         " & vbCrLf)
            .Append(", GroupNo " & vbCrLf)
            ' Dropped after the final SELECT has produced its rows, so a later call on the same
            ' session can create #MyTempTable again.
            .Append("; Drop Table #MyTempTable" & vbCrLf)

        End With

        ' Years and payment numbers go in as SmallInt and must fit -32768..32767; acmNo goes in as
        ' Int.
        MyParameters = New DBBaseTool.ParameterCollection
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@intDataQty", IIf(parDataQty = 0, 4, parDataQty), SqlDbType.SmallInt))

        Return DBSQLTool.GetDBTable(MyComm.ToString, MyParameters)

    End Function


    'MixType=1 的報表
    Public Shared Function GetGen01DT(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNo As Integer) As DataTable

        ' Header query for the voucher: one row per distinct key, outlay year, plan code and
        ' outlay code. Each row holds the organisation name, the plan and outlay text, the money
        ' sum through f_num_chn after a fixed prefix, and D1..D10 from fn_GetMoneySingleDigital at
        ' positions 1 to 10.
        Dim MyComm As New StringBuilder
        Dim MyParameters As DBBaseTool.ParameterCollection

        With MyComm
            .Append(vbCrLf)
            .Append("    Select DISTINCT" & vbCrLf)
            ' Scalar subquery: TOP 1 sysOrgName from basBaseData, repeated on every row.
            .Append("   (SELECT Top 1 sysOrgName FROM basBaseData) As AgentName,  " & vbCrLf)
            ' Keys are output as the previous number when set, else the current one, the same
            ' expressions used in GROUP BY.
            .Append("	 PV.acmYear, ISNULL(PV.acmNOPrv, PV.acmNo) AS acmNo, PV.acpPayYear, ISNULL(PV.acpPayNoPrv, PV.acpPayNo) AS acpPayNo" & vbCrLf)
            .Append("	, Max(M.acmWordNum) AS [動支編號]" & vbCrLf)
            .Append("	, Max(P.acpMemo) AS [用途摘要]" & vbCrLf)
            .Append("   , MAX(IsNull(P.acpProdVisaKind,'0')) AS [零用金支付]" & vbCrLf)
            .Append("	, dbo.fn_GetFullPlanNameForGen01Rpt(PV.acvOutlayYear, PV.acvPlanCode) As [計畫科目]" & vbCrLf)
            .Append("	, dbo.fn_GetFullOulNameForGen01Rpt(PV.acvOutlayYear, PV.acvOutlayCode)  AS [用途別科目]" & vbCrLf)
            .Append("	, '新臺幣' + dbo.[f_num_chn](Sum(PV.acvMoney)) AS [總計]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 1) AS [D1]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 2) AS [D2]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 3) AS [D3]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 4) AS [D4]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 5) AS [D5]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 6) AS [D6]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 7) AS [D7]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 8) AS [D8]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 9) AS [D9]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(PV.acvMoney), 10) AS [D10]" & vbCrLf)
            .Append("FROM actPayVisa PV " & vbCrLf)
            ' actPay is matched on acmNoPrv when present but on acpPayNo as stored. The WHERE
            ' filters on actPay's own keys, and the LEFT JOIN keeps rows with no actMain match,
            ' which leaves [動支編號] NULL.
            .Append("  JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)" & vbCrLf)
            .Append("       AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf)
            .Append("  LEFT JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo" & vbCrLf)
            .Append("Where P.acmYear=@parAcmYear And P.acmNo=@parAcmNo And P.acpPayYear=@parAcpPayYear And P.acpPayNo=@parAcpPayNo " & vbCrLf)
            ' Grouping also on outlay year, plan code and outlay code splits the money by those
            ' codes, so several rows can come back; the callers copy only the first.
            .Append(" GROUP BY PV.acmYear, ISNULL(PV.acmNOPrv, PV.acmNo), PV.acpPayYear, ISNULL(PV.acpPayNoPrv, PV.acpPayNo)" & vbCrLf)
            .Append("   , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode" & vbCrLf)
        End With

        MyParameters = New DBBaseTool.ParameterCollection
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.SmallInt))

        Return DBSQLTool.GetDBTable(MyComm.ToString, MyParameters)

    End Function

    ''' <summary>
    ''' Appends every header column to the page table and fills it on each page row from header row
    ''' 0. If the page table has rows, the header table must have at least one row, or Rows(0)
    ''' throws; any further header rows are ignored.
    ''' </summary>
    Public Shared Function GeReportTrl01DT(parAcmYear As Integer, parAcmNo As Integer _
                                          , parAcpPayYear As Integer, parAcpPayNo As Integer _
                                          , parDataQty As Integer) As DataTable
        Dim dtGen01 As DataTable = GetGen01DT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo)
        Dim dt As DataTable = GetTrlRptData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parDataQty)

        For Each col As DataColumn In dtGen01.Columns

            ' Columns.Add with only a name creates a String column, so copied values are stored as
            ' text; a name already in dt would throw DuplicateNameException, and the two queries'
            ' column names do not overlap.
            dt.Columns.Add(col.ColumnName)
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    dr.Item(col.ColumnName) = dtGen01.Rows(0).Item(col.ColumnName)
                Next
            End If
        Next

        Return dt

    End Function

    Public Shared Function GetTrl11DT()

    End Function

    Public Shared Function GetTrl12DT()

    End Function

    ''' <summary>
    ''' Same header columns as GetGen01DT, but read from a derived table DS that is the UNION ALL of
    ''' two SQL texts from actPayVisaMix for the same keys. Both texts must yield the same column
    ''' count and include every DS column this query uses.
    ''' </summary>
    Public Shared Function GetGen01MixDT(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNoPrv As Integer) As DataTable

        Dim MyComm As New StringBuilder
        Dim MyParameters As DBBaseTool.ParameterCollection

        With MyComm
            .Append(vbCrLf)
            .Append("    Select DISTINCT" & vbCrLf)
            .Append("   (SELECT Top 1 sysOrgName FROM basBaseData) As AgentName  " & vbCrLf)
            .Append("	, DS.acmYear, ISNULL(DS.acmNoPrv, DS.acmNo) AS acmNo, DS.acpPayYear, ISNULL(DS.acpPayNoPrv, DS.acpPayNo) AS acpPayNo" & vbCrLf)
            .Append("	, Max(M.acmWordNum) AS [動支編號]" & vbCrLf)
            .Append("	, Max(DS.acpMemo) AS [用途摘要]" & vbCrLf)
            .Append("   , MAX(IsNull(DS.acpProdVisaKind,'0')) AS [零用金支付]" & vbCrLf)
            .Append("	, dbo.fn_GetFullPlanNameForGen01Rpt(DS.acvOutlayYear, DS.acvPlanCode) As [計畫科目]" & vbCrLf)
            .Append("	, dbo.fn_GetFullOulNameForGen01Rpt(DS.acvOutlayYear, DS.acvOutlayCode)  AS [用途別科目]" & vbCrLf)
            .Append("	, '新臺幣' + dbo.[f_num_chn](Sum(DS.acvMoney)) AS [總計]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 1) AS [D1]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 2) AS [D2]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 3) AS [D3]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 4) AS [D4]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 5) AS [D5]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 6) AS [D6]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 7) AS [D7]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 8) AS [D8]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 9) AS [D9]" & vbCrLf)
            .Append("	, dbo.fn_GetMoneySingleDigital(Sum(DS.acvMoney), 10) AS [D10]" & vbCrLf)
            .Append(" From ( " & vbCrLf)
            ' The returned SQL text is embedded as it is inside the FROM clause, so it runs as
            ' part of this one command.
            .Append("       " & DB.ActMixPay.DAT.DAL.actPayVisaMix.GetActPayVisaData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, 0) & vbCrLf)
            .Append("       Union All " & vbCrLf)
            .Append("       " & DB.ActMixPay.DAT.DAL.actPayVisaMix.GetActPayVisa1Data(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, 0) & vbCrLf)
            .Append("       ) DS  " & vbCrLf)
            .Append("  LEFT JOIN actMain M ON M.acmYear=DS.acmYear AND M.acmNo=DS.acmNo" & vbCrLf)
            ' Unlike GetGen01DT, the payment number is compared with DS.acpPayNoPrv directly, so
            ' rows whose acpPayNoPrv is NULL never match.
            .Append("Where DS.acmYear=@parAcmYear And ISNULL(DS.acmNoPrv, DS.acmNo)=@parAcmNo And DS.acpPayYear=@parAcpPayYear And DS.acpPayNoPrv=@parAcpPayNoPrv " & vbCrLf)
            .Append(" GROUP BY DS.acmYear, ISNULL(DS.acmNOPrv, DS.acmNo), DS.acpPayYear, ISNULL(DS.acpPayNoPrv, DS.acpPayNo)" & vbCrLf)
            .Append("   , DS.acvOutlayYear, DS.acvPlanCode, DS.acvOutlayCode" & vbCrLf)
        End With

        MyParameters = New DBBaseTool.ParameterCollection
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        MyParameters.Add(DBSQLTool.GetSqlParameter("@parAcpPayNoPrv", parAcpPayNoPrv, SqlDbType.SmallInt))

        Return DBSQLTool.GetDBTable(MyComm.ToString, MyParameters)

    End Function

    ''' <summary>
    ''' Mixed-payment counterpart of GeReportTrl01DT: the header comes from GetGen01MixDT, and page
    ''' data from GetTrlRptData with parAcpPayNoPrv as the payment number, matched there against
    ''' IsNull(acpPayNoPrv, acpPayNo).
    ''' </summary>
    Public Shared Function GeReportTrl02DT(parAcmYear As Integer, parAcmNo As Integer _
                                           , parAcpPayYear As Integer, parAcpPayNoPrv As Integer _
                                           , parDataQty As Integer) As DataTable
        Dim dtGen01 As DataTable = GetGen01MixDT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv)
        Dim dt As DataTable = GetTrlRptData(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parDataQty)

        For Each col As DataColumn In dtGen01.Columns

            dt.Columns.Add(col.ColumnName)
            ' With no page rows the loop body never runs; with page rows, header row 0 must exist.
            For Each dr In dt.Rows
                dr.Item(col.ColumnName) = dtGen01.Rows(0).Item(col.ColumnName)
            Next
        Next

        Return dt

    End Function

End Class
