' Builds and runs SQL Server queries for several reports: spending against budget by unit, plan
' and outlay code; per-employee payment totals; the petty cash book; a batch's itemised list; and
' a batch's balance summary. Each …DT function normalises its arguments, gets the query text from
' the matching …SQL function, binds the named parameters that text uses, and fills a DataTable
' through SqlDataAdapter with the SqlDbConnStr connection string from application settings. The
' SQL functions only concatenate text, so the parameter names they emit must match those their DT
' caller adds. Switches such as ShowUnit, WorkUnitFlag or batNo decide both the shape of the query
' and which parameters it needs.
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' All members are Shared, and each DT function creates its own SqlConnection, command and DataSet,
''' so nothing carries over from one call to the next.
''' </summary>
Public Class PayReport

    ''' <summary>
    ''' Returns the spending-against-budget report, with one row per report key (unit, outlay year,
    ''' plan, outlay code) and budget, adjustment, distribution, payment and carry-over columns.
    ''' Year and months are bound as parameters, while the show, filter and flag arguments go to the
    ''' SQL builder and shape the text itself. Unit and Plan become LIKE patterns, so an empty Unit
    ''' means every unit and Plan is matched as a prefix.
    ''' </summary>
    Public Shared Function GetPay_UnitDT(ByVal Year As Integer, ByVal Unit As String, ByVal Plan As String, ByVal S_Month As Integer, Optional ByVal E_Month As Integer = 0, Optional ByVal ShowUnit As Boolean = True, Optional ByVal ShowPlan As Boolean = True, Optional ByVal ShowOutlay As Boolean = True, Optional ByVal OnlyTravel As Boolean = False, Optional ByVal Outlay As String = "", Optional ByVal WorkUnitFlag As Boolean = False, Optional ByVal PassVisaKind As Integer = 0, Optional ByVal UnitSumFlag As Boolean = False, Optional ByVal acmBgtKind As Integer = -1, Optional ByVal MapFlag As Boolean = True) As DataTable
        Dim DTAdapter As SqlDataAdapter
        Dim DTCmd As SqlCommand
        Dim DTConn As SqlConnection
        Dim DTDataSet As DataSet
        Dim S_MonthPar, E_MonthPar As SqlParameter
        Dim YearPar, PlanIDPar, UnitIDPar As SqlParameter
        Dim BasicSql As String
        ' A single month may be given in either slot: S_Month 3 with E_Month 0 gives 3 to 3, and
        ' S_Month 0 with E_Month 5 gives 5 to 5. When both are 0, both stay 0.
        If E_Month = 0 Then
            E_Month = S_Month
        ElseIf S_Month = 0 Then
            S_Month = E_Month
        End If
        '#########################
        If Plan Is Nothing Then Plan = ""
        ' Plan may carry a prefix before a colon, and only the part after the first colon is kept:
        ' "A:1234" becomes "1234" and "a:b:c" becomes "b". A Nothing plan has just been turned
        ' into "", so IndexOf is never called on Nothing.
        If Plan.IndexOf(":") >= 0 Then
            Plan = Plan.Split(":")(1)
        End If
        If Outlay Is Nothing Then Outlay = ""
        ' Outlay is cut the same way. A leading "!" that survives the cut later turns the outlay
        ' filter into NOT LIKE.
        If Outlay.IndexOf(":") >= 0 Then
            Outlay = Outlay.Split(":")(1)
        End If
        ' GetPay_UnitSQL4, the unmapped query, is used when counting by work unit or when MapFlag
        ' is off. Otherwise GetPay_UnitSQL5 is used, which remaps unit, plan, outlay code and
        ' outlay year through codMapUnit. Because this branch is taken whenever WorkUnitFlag is
        ' True, GetPay_UnitSQL5 is reached from here only with WorkUnitFlag False.
        If WorkUnitFlag Or Not MapFlag Then '依隊計
            BasicSql = GetPay_UnitSQL4(ShowUnit, ShowPlan, ShowOutlay, OnlyTravel, Outlay, WorkUnitFlag, PassVisaKind, UnitSumFlag, acmBgtKind)
        Else
            BasicSql = GetPay_UnitSQL5(ShowUnit, ShowPlan, ShowOutlay, OnlyTravel, Outlay, WorkUnitFlag, PassVisaKind, UnitSumFlag, acmBgtKind)
        End If
        '#########################
        DTConn = New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr"))
        ' The text refers to @年度, @起月, @訖月, @單位 and @計畫, and each one is added below. Renaming any
        ' of them in the SQL builders needs the same change here.
        DTCmd = New SqlCommand(BasicSql, DTConn)
        ' @年度 selects the report year in the payment, visa, budget and codMapUnit conditions
        ' alike.
        YearPar = New SqlParameter("@年度", SqlDbType.Int)
        YearPar.Value = Year
        DTCmd.Parameters.Add(YearPar)
        ' @起月 bounds only the period amount 報支金額. Cumulative amounts use @訖月 alone.
        S_MonthPar = New SqlParameter("@起月", SqlDbType.Int)
        S_MonthPar.Value = S_Month
        DTCmd.Parameters.Add(S_MonthPar)
        E_MonthPar = New SqlParameter("@訖月", SqlDbType.Int)
        E_MonthPar.Value = E_Month
        DTCmd.Parameters.Add(E_MonthPar)
        '--------------------------------------------
        UnitIDPar = New SqlParameter("@單位", SqlDbType.VarChar, 10)
        ' In Visual Basic, Nothing and "" compare equal here, so both a missing and an empty unit
        ' become the pattern "%". That pattern matches every resolved unit, including ''.
        If Unit = vbNullString Then
            UnitIDPar.Value = "%"
        Else
            UnitIDPar.Value = Unit
        End If
        DTCmd.Parameters.Add(UnitIDPar)
        '--------------------------------------------
        PlanIDPar = New SqlParameter("@計畫", SqlDbType.VarChar, 30)
        ' Appending "%" makes the plan a prefix filter: "12" matches "12", "1203" and "12031000",
        ' and an empty plan gives "%", which matches all.
        PlanIDPar.Value = Plan + "%"
        DTCmd.Parameters.Add(PlanIDPar)

        ' SqlDataAdapter.Fill opens a closed connection itself for the length of the fill and
        ' closes it again, so the query actually runs inside Fill below.
        DTConn.Open()
        DTAdapter = New SqlDataAdapter(DTCmd)
        DTConn.Close()
        DTDataSet = New DataSet

        ' The table name given to Fill is the key read back on return, so both must stay the same
        ' string.
        DTAdapter.Fill(DTDataSet, "PayReportOfUnit")

        Return DTDataSet.Tables("PayReportOfUnit")
    End Function

    ''' <summary>
    ''' Builds the mapped unit-report query in three nested layers. The derived table DSet lists
    ''' report keys from payments, visas and budgets, with ROLLUP subtotals. The middle layer sums
    ''' payment amounts per key and adds correlated visa subqueries. The outer layers format labels
    ''' and add budget sums. Wherever a unit, plan, outlay code or outlay year is compared, a
    ''' matching codMapUnit row can replace it with its non-empty cmuMap value.
    ''' </summary>
    Public Shared Function GetPay_UnitSQL5(Optional ByVal ShowUnit As Boolean = True, Optional ByVal ShowPlan As Boolean = True, Optional ByVal ShowOutlay As Boolean = True, Optional ByVal OnlyTravel As Boolean = False, Optional ByVal Outlay As String = "", Optional ByVal WorkUnitFlag As Boolean = False, Optional ByVal PassVisaKind As Integer = 0, Optional ByVal UnitSumFlag As Boolean = False, Optional ByVal acmBgtKind As Integer = -1) As String

        Dim BasicSql As String = ""
        Dim PP As String = ""
        ' Outlay is pasted into quoted LIKE literals further down instead of being bound as a
        ' parameter. Doubling single quotes keeps an apostrophe inside the literal: "0'2" becomes
        ' "0''2".
        If Outlay IsNot Nothing Then Outlay = Outlay.Replace("'", "''")
        ' Hiding all three levels would leave no key to report on, so that case is treated as
        ' showing all of them.
        If Not ShowUnit AndAlso Not ShowPlan AndAlso Not ShowOutlay Then
            ShowUnit = True
            ShowPlan = True
            ShowOutlay = True
        End If
        ' With units shown, each AllDataSet row is already one report key, so this layer only
        ' shapes columns and uses DISTINCT instead of GROUP BY.
        If ShowUnit Then
            BasicSql = "Select DISTINCT 部門名稱," & vbCrLf
            BasicSql &= "ISNULL(單位,'') as 單位,ISNULL(計畫,'') as 計畫,ISNULL(用途別代碼,'') as  用途別代碼,   " & vbCrLf
            ' 代號 takes the deepest level present: the outlay's 代號 when an outlay code exists, else
            ' the plan's, else the department's. A plan-subtotal row has a NULL outlay code, so it
            ' shows the plan's 代號.
            BasicSql &= "科目年度別,(CASE WHEN 用途別代碼 IS NOT NULL THEN 用途別代號 WHEN 計畫 IS NOT NULL THEN 計畫代號 ELSE 部門代號 END) AS 代號," & vbCrLf
            ' Labels are indented with full-width spaces by depth. An outlay code of length 4 gets
            ' two fixed spaces plus LEN/2 = 2 more, four in all, and a code of length 2 gets
            ' three. A plan code of length 8 gets LEN/4 = 2. Rows with neither code are unit
            ' totals and show the department name, or '小計' when UnitSumFlag is set.
            BasicSql &= "(CASE WHEN 用途別代碼 IS NOT NULL THEN '　　'+REPLICATE('　',LEN(用途別代碼)/2) +用途別名稱 WHEN 計畫 IS NOT NULL THEN REPLICATE('　',LEN(計畫)/4) +計畫名稱 ELSE " & IIf(UnitSumFlag, "'小計'", "部門名稱") & " END) AS [隊別計畫用途別]," & vbCrLf
            BasicSql &= "報支金額, 累計報支數,  " & vbCrLf
            ' 備註 reports the gap between 累計報支數 and 累計未核支數 when that gap is not zero. CONVERT style
            ' 1 on MONEY adds thousands separators, and REPLACE drops '.00', so a gap of 12345
            ' reads '累計支用數含未核支金額:$12,345' while 12345.50 keeps '12,345.50'. A NULL operand makes
            ' the gap NULL, which IsNull reads as 0, giving an empty note.
            BasicSql &= "'備註'=  (CASE  When (IsNull(累計報支數 - 累計未核支數,0)) <> 0 THEN '累計支用數含未核支金額:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST((累計報支數 - 累計未核支數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            ' When counting by work unit, a second note for 調用數 is joined onto 備註 with string '+',
            ' using the same number formatting.
            If WorkUnitFlag Then
                BasicSql &= " + (CASE  When (IsNull([調用數],0)) <> 0 THEN ' 預算及分配含調用數:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST((調用數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            End If
            BasicSql &= ",[調用數] "
            ' 結轉數 is 結轉動支數 up to the end month less 結轉報支數, and 全年結轉數 is the whole year's 結轉動支數
            ' less 結轉報支數. With 50,000 committed by the end month, 80,000 for the year and 30,000
            ' paid, they are 20,000 and 50,000.
            BasicSql &= ",([結轉動支數]-[結轉報支數]) as [結轉數],([全年結轉動支數]-[結轉報支數]) as [全年結轉數] "
        Else
            ' Without units, rows that share an outlay year, plan and outlay code are merged by
            ' the GROUP BY added after AllDataSet. Amounts are summed, and MIN or MAX picks one
            ' name, code or label from the merged rows.
            BasicSql = "Select DISTINCT ISNULL(MIN(部門名稱),'') as 部門名稱,MIN(ISNULL(單位,'')) as 單位,MAX(ISNULL(計畫,'')) as 計畫,MAX(ISNULL(用途別代碼,'')) as 用途別代碼,   " & vbCrLf
            BasicSql &= "MIN(科目年度別) as 科目年度別,MIN(CASE WHEN 用途別代碼 IS NOT NULL THEN 用途別代號 WHEN 計畫 IS NOT NULL THEN 計畫代號 ELSE 部門代號 END) AS 代號," & vbCrLf
            BasicSql &= "MIN(CASE WHEN 用途別代碼 IS NOT NULL THEN '　　'+REPLICATE('　',LEN(用途別代碼)/2) +用途別名稱 WHEN 計畫 IS NOT NULL THEN REPLICATE('　',LEN(計畫)/4) +計畫名稱 ELSE " & IIf(UnitSumFlag, "'小計'", "部門名稱") & " END) AS [隊別計畫用途別]," & vbCrLf
            BasicSql &= "SUM(報支金額) as 報支金額,SUM(累計報支數) as 累計報支數,  " & vbCrLf
            BasicSql &= "'備註'=  (CASE  When SUM(IsNull(累計報支數 - 累計未核支數,0)) <> 0 THEN '累計支用數含未核支金額:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST(SUM(累計報支數 - 累計未核支數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            If WorkUnitFlag Then
                BasicSql &= " + (CASE  When SUM(IsNull([調用數],0)) <> 0 THEN ' 預算及分配含調用數:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST(SUM(調用數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            End If
            BasicSql &= ",SUM([調用數]) as [調用數] "
            BasicSql &= ",SUM(ISNULL([結轉動支數],0)-ISNULL([結轉報支數],0)) as [結轉數],SUM(ISNULL([全年結轉動支數],0)-ISNULL([結轉報支數],0)) as [全年結轉數] "
        End If
        ' AllDataSet, the derived table opened here, is the text built in PP below. Its closing
        ' parenthesis and alias are added after PP is appended.
        BasicSql &= "From ( "
        '-----------------------------------------------------------------------------------
        PP &= "SELECT ISNULL(單位,'') as 單位,科目年度別,計畫,用途別代碼,MAX(部門代號) as 部門代號,MAX(計畫代號) as 計畫代號,MAX(用途別代號) as 用途別代號,MAX(部門名稱) as 部門名稱,MAX(計畫名稱) as 計畫名稱,MAX(用途別名稱) as 用途別名稱," & vbCrLf
        ' Sums, per key, the payment details whose pay header acpPassFlag is not '0', taking
        ' acvPassMoney when present and acvMoney otherwise. Keys with no payment have a NULL
        ' header, read as '0', so they add 0.
        PP &= "SUM(CASE WHEN ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) ELSE 0 END) as 累計未核支數 " & vbCrLf
        ' PassVisaKind 3 or more counts only the joined payment details. Smaller values also bring
        ' in visa amounts and adjustments through subqueries.
        If PassVisaKind >= 3 Then
            ' 報支金額 takes payments from the start month on, and a missing pay month counts as month
            ' 1. The end-month limit comes from the DSet join condition. At level 4 or more only
            ' approved pay headers count and the approved amount is preferred; at level 3 the raw
            ' acvMoney of any pay counts. No match gives NULL, which is turned into 0.
            PP &= ",ISNULL(SUM(CASE WHEN ISNULL(B_PM.acpPayMonth,1)>=@起月 " & IIf(PassVisaKind >= 4, " And ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(B_PD.acvPassMoney,B_PD.acvMoney) ", "THEN B_PD.acvMoney ") & "END),0) as 報支金額"
            ' 累計報支數 is the same sum without the start-month limit, so it covers the year up to the
            ' end month.
            PP &= ",ISNULL(SUM( " & IIf(PassVisaKind >= 4, "(CASE WHEN ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(B_PD.acvPassMoney,B_PD.acvMoney) END) ", "B_PD.acvMoney ") & "),0) as 累計報支數"
            If WorkUnitFlag Then
                ' In this mode, 調用數 is money whose main record names a budget unit different from
                ' its work unit, or from its mark unit when there is no work unit. With
                ' WorkUnitFlag off it is 0.
                PP &= ",ISNULL(SUM(CASE WHEN NULLIF(B_AM.acmBgtUnitNo,'')<>ISNULL(acmWorkUnitNo,acmMarkUnitNo) " & IIf(PassVisaKind >= 4, " And ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(B_PD.acvPassMoney,B_PD.acvMoney) ", "THEN B_PD.acvMoney ") & "END),0) "
            Else
                PP &= ",0 "
            End If
            PP &= " as [調用數] " & vbCrLf
        Else
            ' Payments with no matching ActVisa row count their approved amount. Payments with one
            ' count minus their adjust amount (acvPassAdjustMoney, else acvAdjustMoney) when
            ' acmPassFlag is not '0'. Only pay months from @起月 on count. A 1,000 payment without a
            ' visa adds 1,000, and a 200 adjustment on a visa-linked one subtracts 200.
            PP &= ",SUM(CASE WHEN V.acmNo IS NULL AND ISNULL(B_PM.acpPassFlag,'0')<>'0' AND ISNULL(B_PM.acpPayMonth,1)>=@起月 THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) WHEN V.acmNo IS NOT NULL AND ISNULL(acmPassFlag,'0')<>'0' AND ISNULL(B_PM.acpPayMonth,1)>=@起月 THEN ISNULL(ISNULL(B_PD.acvPassAdjustMoney,B_PD.acvAdjustMoney),0)*-1 ELSE 0 END) "
            '--------------------------------------------------------
            PP &= "+(SELECT ISNULL(SUM(AV.acvMoney),0) "
            ' This subquery adds visa acvMoney whose budget month lies from @起月 to @訖月 of the
            ' report year. The budget month is acvBgtMonth, else the main's acmMonth. The visas
            ' are restricted to the current key by the correlated conditions further on.
            PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
            ' MPZ supplies mapped codes for each visa. The LEFT join keeps visas with no mapping
            ' row, whose cmuMap columns are then NULL and fall back to the visa's own values.
            PP &= " LEFT OUTER JOIN codMapUnit MPZ ON "
            If WorkUnitFlag Then
                ' 1=0 never matches, so under WorkUnitFlag every MPZ column is NULL and no
                ' remapping happens.
                PP &= " 1=0 "
            Else
                ' A mapping row applies when all of these hold: it is for the report year; its
                ' outlay year equals the visa's, with 0 or NULL on either side read as the report
                ' year; the visa's plan and outlay codes start with the row's codes; and the
                ' visa's work or mark unit matches cmuWorkUnitNo, where an empty value matches any
                ' unit. For example, cmuPlanCode '12' with an empty cmuOutlayCode covers every
                ' visa whose plan begins '12'.
                PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(AV.acvOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
                PP &= " AND ISNULL(AV.acvPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
                PP &= " AND ISNULL(AV.acvOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
                PP &= " AND ISNULL(ISNULL(AM.acmWorkUnitNo,AM.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
            End If
            PP &= " WHERE AM.acmYear=@年度 And "
            ' A missing visa budget year counts as the main's year. A missing budget month counts
            ' as the main's month or, failing that, as month 1.
            PP &= "     ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)>=@起月 " & vbCrLf

            ' The budget kind is written into the text as a quoted literal, so acmBgtKind 1 gives
            ' ='1'. The default, -1, adds no condition.
            If acmBgtKind >= 0 Then
                PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
            End If
            ' From PassVisaKind 2 on, only visas under a main record whose acmPassFlag is not '0'
            ' count.
            If PassVisaKind >= 2 Then PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "

            ' The visa's unit must equal the key's unit unless the key has none. The unit is taken
            ' from the first of these that is present: non-empty acmBgtUnitNo (skipped under
            ' WorkUnitFlag), non-empty mapped unit, acmWorkUnitNo, acmMarkUnitNo, then ''. A visa
            ' with budget unit 'A' and work unit 'B' therefore belongs to 'A'.
            PP &= " And (ISNULL(單位,'') ='' or ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(AM.acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,''))))=ISNULL(單位,'')) "
            ' Codes match as prefixes, so subtotal keys collect their children. A key with plan
            ' '12' and a NULL outlay takes every visa whose mapped plan starts '12', whatever its
            ' outlay. A NULL 科目年度別, as on unit-total keys, matches any year.
            PP &= " And " & " (科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(AV.acvOutlayYear,0))=科目年度別) And ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(AV.acvPlanCode,''))" & " Like ISNULL(計畫,'')+'%' And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like ISNULL(用途別代碼,'')+'%'  "
            ' Apart from matching the key, the visa must also pass the caller's @單位 pattern. Here
            ' the unit comes from the budget unit, work unit and mark unit, without the mapped
            ' unit.
            PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
            PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
            ' OnlyTravel keeps only outlay codes starting '0291', after mapping.
            If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '0291%'  " & vbCrLf
            If (Outlay.Length > 0) Then
                ' A leading '!' inverts the caller's outlay filter: "!03" excludes codes beginning
                ' '03', while "03" keeps only those.
                If Outlay.StartsWith("!") Then
                    PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
                Else
                    PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
                End If
            End If
            PP &= ") as 報支金額" & vbCrLf
            '-------------------------------------------------
            PP &= ",SUM(CASE WHEN V.acmNo IS NULL AND ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) WHEN V.acmNo IS NOT NULL AND ISNULL(acmPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassAdjustMoney,B_PD.acvAdjustMoney),0)*-1 ELSE 0 END) " & vbCrLf
            '---------------------------------------------
            PP &= "+(SELECT ISNULL(SUM(AV.acvMoney),0) "
            PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
            PP &= " LEFT OUTER JOIN codMapUnit MPZ ON "
            If WorkUnitFlag Then
                PP &= " 1=0 "
            Else
                PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(AV.acvOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
                PP &= " AND ISNULL(AV.acvPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
                PP &= " AND ISNULL(AV.acvOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
                PP &= " AND ISNULL(ISNULL(AM.acmWorkUnitNo,AM.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
            End If
            PP &= " WHERE AM.acmYear=@年度 And "
            ' Only the end month bounds this visa subquery, matching the cumulative meaning of the
            ' column.
            PP &= "     ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月 " & vbCrLf

            If acmBgtKind >= 0 Then
                PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
            End If
            If PassVisaKind >= 2 Then PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "

            PP &= " And (ISNULL(單位,'') ='' or ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(AM.acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,''))))=ISNULL(單位,'')) "
            PP &= " And " & " (科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(AV.acvOutlayYear,0))=科目年度別) And ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(AV.acvPlanCode,''))" & " Like ISNULL(計畫,'')+'%' And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like ISNULL(用途別代碼,'')+'%'  "
            PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
            PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
            If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '0291%'  " & vbCrLf
            If (Outlay.Length > 0) Then
                If Outlay.StartsWith("!") Then
                    PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
                Else
                    PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
                End If
            End If
            PP &= ") as 累計報支數" & vbCrLf
            ' Under WorkUnitFlag, 調用數 collects payments and visa amounts whose budget unit differs
            ' from the work unit or, failing that, the mark unit. The budget unit falls back to
            ' the mapped unit. Otherwise 調用數 is 0.
            If WorkUnitFlag Then
                PP &= ",SUM(CASE WHEN ISNULL(AM.acmBgtUnitNo,ISNULL(MPZ.cmuMapWorkUnitNo,''))<>ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,'')) AND V.acmNo IS NULL AND ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) WHEN ISNULL(AM.acmBgtUnitNo,ISNULL(MPZ.cmuMapWorkUnitNo,''))<>ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,'')) AND V.acmNo IS NOT NULL AND ISNULL(acmPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassAdjustMoney,B_PD.acvAdjustMoney),0)*-1 ELSE 0 END) " & vbCrLf
                '-------------------------------------------------
                PP &= "+(SELECT ISNULL(SUM(AV.acvMoney),0) "
                PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
                PP &= " LEFT OUTER JOIN codMapUnit MPZ ON "
                If WorkUnitFlag Then
                    PP &= " 1=0 "
                Else
                    PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(AV.acvOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
                    PP &= " AND ISNULL(AV.acvPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
                    PP &= " AND ISNULL(AV.acvOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
                    PP &= " AND ISNULL(ISNULL(AM.acmWorkUnitNo,AM.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
                End If
                PP &= " WHERE AM.acmYear=@年度 And "
                PP &= "     ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月 " & vbCrLf

                If acmBgtKind >= 0 Then
                    PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
                End If
                If PassVisaKind >= 2 Then PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
                ' This inequality limits the visa part of 調用數 to amounts whose budget unit
                ' differs, mirroring the CASE test applied to the payment rows above.
                PP &= " And ISNULL(AM.acmBgtUnitNo,ISNULL(MPZ.cmuMapWorkUnitNo,''))<>ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,'')) "
                PP &= " And (ISNULL(單位,'') ='' or ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(AM.acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,''))))=ISNULL(單位,'')) "
                PP &= " And " & " (科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(AV.acvOutlayYear,0))=科目年度別) And ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(AV.acvPlanCode,''))" & " Like ISNULL(計畫,'')+'%' And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like ISNULL(用途別代碼,'')+'%'  "
                PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
                PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
                If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '0291%'  " & vbCrLf
                If (Outlay.Length > 0) Then
                    If Outlay.StartsWith("!") Then
                        PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
                    Else
                        PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
                    End If
                End If
                PP &= ") "
            Else
                PP &= ",0 "
            End If
            PP &= " as [調用數] " & vbCrLf
        End If
        '-------------------------------------------------
        PP &= ",SUM(CASE WHEN ISNULL(B_AM.acmBgtKind,'0')='1' AND B_PM.acpPayYear<B_PM.acmYear AND ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) ELSE 0 END) as [結轉報支數]" & vbCrLf
        '-----------------------------------------------------------
        PP &= ",(SELECT ISNULL(SUM(AV.acvMoney),0) "
        ' Carry-over figures only look at main records with acmBgtKind '1'. 結轉報支數, just above,
        ' sums approved payments whose pay year is earlier than the record's acmYear. 結轉動支數,
        ' opened here, sums the approved visa money of such mains.
        PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
        PP &= " LEFT OUTER JOIN codMapUnit MPZ ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(AV.acvOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(AV.acvPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(AV.acvOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(ISNULL(AM.acmWorkUnitNo,AM.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
        End If
        PP &= " WHERE AM.acmYear=@年度 And "
        ' A visa counts if its budget year is the report year and its budget month is at most @訖月,
        ' or if its budget year is earlier. With report year 112 and end month 6, budget 112/4
        ' counts, 112/8 does not, and 111/11 does.
        PP &= "   ISNULL(AM.acmBgtKind,'0')='1' AND ((ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 AND ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月) OR (ISNULL(AV.acvBgtYear,AM.acmYear)<@年度))" & vbCrLf

        If acmBgtKind >= 0 Then
            PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        End If
        ' Unlike the period columns, carry-over visas always need a main record whose acmPassFlag
        ' is not '0', whatever PassVisaKind is.
        PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
        PP &= " And (ISNULL(單位,'') ='' or ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(AM.acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,''))))=ISNULL(單位,'')) "
        PP &= " And " & " (科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(AV.acvOutlayYear,0))=科目年度別) And ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(AV.acvPlanCode,''))" & " Like ISNULL(計畫,'')+'%' And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like ISNULL(用途別代碼,'')+'%'  "
        PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
        PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= ") as [結轉動支數] " & vbCrLf
        '-----------------------------------------------------------
        PP &= ",(SELECT ISNULL(SUM(AV.acvMoney),0) "
        PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
        PP &= " LEFT OUTER JOIN codMapUnit MPZ ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(AV.acvOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(AV.acvPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(AV.acvOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(ISNULL(AM.acmWorkUnitNo,AM.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
        End If
        PP &= " WHERE AM.acmYear=@年度 And "
        ' 全年結轉動支數 drops the budget year and month test, so every carry-over visa of the year's
        ' mains counts regardless of @訖月.
        PP &= "   ISNULL(AM.acmBgtKind,'0')='1' " & vbCrLf
        If acmBgtKind >= 0 Then
            PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        End If
        PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
        PP &= " And (ISNULL(單位,'') ='' or ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(AM.acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,''))))=ISNULL(單位,'')) "
        PP &= " And " & " (科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(AV.acvOutlayYear,0))=科目年度別) And ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(AV.acvPlanCode,''))" & " Like ISNULL(計畫,'')+'%' And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like ISNULL(用途別代碼,'')+'%'  "
        PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
        PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(AV.acvOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= ") as [全年結轉動支數] " & vbCrLf
        '-----------------------------------------------------------------------------------
        PP &= "From ActPayVisa B_PD  " & vbCrLf
        ' The outer FROM starts at payment details joined to their pay header and main record. The
        ' visa and mapping joins are LEFT, so payments lacking them still count, and the RIGHT
        ' join to DSet below keeps every key even when no payment matches.
        PP &= "Join ActPay B_PM ON B_PD.acmYear= B_PM.acmYear And B_PD.acmNo=B_PM.acmNo And B_PD.acpPayYear=B_PM.acpPayYear And B_PD.acpPayNo=B_PM.acpPayNo  " & vbCrLf
        PP &= "Join ActMain B_AM ON B_PD.acmYear= B_AM.acmYear And B_PD.acmNo=B_AM.acmNo  "
        ' V is matched on year, main number and visa number. V.acmNo IS NULL is how the sums above
        ' tell visa-linked payments from the rest.
        PP &= "LEFT  OUTER Join ActVisa V ON B_PD.acmYear= V.acmYear And B_PD.acmNo=V.acmNo And B_PD.acvNo=V.acvNo "
        ' MP does for payments what MPZ does for visas, under the same matching rules.
        PP &= " LEFT OUTER JOIN codMapUnit MP ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            PP &= " MP.cmuYear=@年度 AND ISNULL(NULLIF(B_PD.acvOutlayYear,0),@年度)=ISNULL(NULLIF(MP.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(B_PD.acvPlanCode,'') LIKE ISNULL(MP.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(B_PD.acvOutlayCode,'') LIKE ISNULL(MP.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(ISNULL(B_AM.acmWorkUnitNo,B_AM.acmMarkUnitNo),'') LIKE ISNULL(NULLIF(MP.cmuWorkUnitNo,''),'%')"
        End If

        ' DSet is the list of report keys, and payments are attached to it by the ON condition
        ' after its closing parenthesis. Keys with no payment keep NULL payment columns, so their
        ' sums fall to 0 and only the subqueries and budget columns give them values.
        PP &= "RIGHT OUTER JOIN ( " & vbCrLf
        PP &= "SELECT DISTINCT " & vbCrLf
        ' 部門代碼 comes from the 部門名稱 join PX. When ShowUnit is off that join never matches, so every
        ' key has unit ''.
        PP &= "ISNULL(部門代碼,'') as 單位," & vbCrLf
        ' The key's year is the first present of: plan table year, outlay table year, payment or
        ' visa outlay year, budget outlay year, payment or visa main year, budget year. The same
        ' expression is repeated in GROUP BY and HAVING and must stay identical in all three
        ' places.
        PP &= "ISNULL(PY.科目年度別,ISNULL(PZ.科目年度別,ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),ISNULL(B.bgtOutlayYear,ISNULL(ISNULL(B_PD.acmYear,V.acmYear),B.bgtYear))))) as 科目年度別," & vbCrLf

        ' With plans shown, a missing plan becomes '', so detail keys differ from ROLLUP
        ' subtotals, whose plan is NULL. With plans hidden, NULLIF keeps it NULL.
        If ShowPlan Then
            PP &= "ISNULL(計畫代碼,'') as 計畫, " & vbCrLf
        Else
            PP &= "NULLIF(計畫代碼,'') as 計畫, " & vbCrLf
        End If
        PP &= "NULLIF(用途別代碼,'') as 用途別代碼, " & vbCrLf
        PP &= "MAX(ISNULL(部門代號,'')) as 部門代號," & vbCrLf
        PP &= "MAX(ISNULL(計畫代號,'')) as 計畫代號," & vbCrLf
        PP &= "MAX(ISNULL(用途別代號,'')) as 用途別代號," & vbCrLf
        PP &= "MAX(ISNULL(部門名稱,'')) as 部門名稱," & vbCrLf
        If ShowPlan Then
            ' Plan names from another year carry that year in front: year 111 in a 112 report
            ' gives '(111年度)' followed by the name.
            PP &= "MAX(CASE WHEN PY.科目年度別<>@年度 THEN  '('+LTRIM(PY.科目年度別)+'年度)'+ISNULL(計畫名稱,'') ELSE ISNULL(計畫名稱,'') END) as 計畫名稱," & vbCrLf
            PP &= "MAX(ISNULL(用途別名稱,'')) as 用途別名稱 " & vbCrLf
        Else
            PP &= "MAX(ISNULL(計畫名稱,'')) as 計畫名稱," & vbCrLf
            PP &= "MAX(CASE WHEN PZ.科目年度別<>@年度 THEN  '('+LTRIM(PZ.科目年度別)+'年度)'+ISNULL(用途別名稱,'') ELSE ISNULL(用途別名稱,'') END) as 用途別名稱 " & vbCrLf
        End If
        PP &= "From ActPayVisa B_PD  " & vbCrLf
        PP &= "Join ActPay B_PM ON B_PD.acmYear= B_PM.acmYear And B_PD.acmNo=B_PM.acmNo And B_PD.acpPayYear=B_PM.acpPayYear And B_PD.acpPayNo=B_PM.acpPayNo  " & vbCrLf
        ' At PassVisaKind 3 and above the keys come only from payment details. Below it, the FULL
        ' join also lets visas without payments create keys.
        If PassVisaKind >= 3 Then
            PP &= "LEFT OUTER Join actVisa V " & vbCrLf
        Else
            PP &= "FULL OUTER Join actVisa V " & vbCrLf
        End If
        PP &= "ON B_PD.acmYear= V.acmYear And B_PD.acmNo=V.acmNo And B_PD.acvNo=V.acvNo " & vbCrLf
        ' ISNULL takes the main record's key from whichever side exists, so visa-only rows still
        ' find their main. Rows with neither side are dropped by this inner join.
        PP &= "Join ActMain B_AM ON ISNULL(B_PD.acmYear,V.acmYear)= B_AM.acmYear And ISNULL(B_PD.acmNo,V.acmNo)=B_AM.acmNo  " & vbCrLf

        ' The FULL join with BgtBudget adds keys for budget lines that have no matching payment or
        ' visa, so budgets appear even with no spending.
        PP &= "FULL OUTER Join BgtBudget B " & vbCrLf
        ' A budget matches when three things hold: its department equals the record's resolved
        ' unit (a record with no unit compares bgtDepCode with itself); its outlay year equals the
        ' record's, with NULL read as 0; and the record's plan and outlay codes begin with the
        ' budget's codes.
        PP &= "ON bgtDepCode=ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",B_AM.acmMarkUnitNo),bgtDepCode) " & vbCrLf
        PP &= "AND ISNULL(bgtOutlayYear,0)=ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),0) And ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),'') Like bgtPlanCode+'%' And ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),'') Like bgtOutlayCode+'%' " & vbCrLf
        PP &= " LEFT OUTER JOIN codMapUnit MP ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            ' This MP join works on the combined row and falls back to the budget's year and codes
            ' for budget-only rows.
            PP &= " MP.cmuYear=@年度 AND ISNULL(NULLIF(ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),bgtOutlayYear),0),@年度)=ISNULL(NULLIF(MP.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),bgtPlanCode),'') LIKE ISNULL(MP.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'') LIKE ISNULL(MP.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(ISNULL(ISNULL(B_AM.acmWorkUnitNo,B_AM.acmMarkUnitNo),bgtDepCode),'') LIKE ISNULL(NULLIF(MP.cmuWorkUnitNo,''),'%')"
        End If
        ' Department names and unit codes come from 部門名稱, matched on the unit resolved in the
        ' usual order, with bgtDepCode last for budget-only rows.
        If ShowUnit Then
            PP &= "LEFT OUTER Join 部門名稱 PX ON 部門代碼=ISNULL(" & IIf(WorkUnitFlag, "NULL", "NullIF(acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MP.cmuMapWorkUnitNo,''),ISNULL(acmWorkUnitNo,ISNULL(B_AM.acmMarkUnitNo,ISNULL(bgtDepCode,部門代碼))))) " & vbCrLf
        Else
            PP &= "LEFT OUTER Join 部門名稱 PX ON 1=0 "
        End If
        If ShowPlan Then
            ' Codes are matched against plan table rows by LIKE without a wildcard, which is an
            ' exact match, unless neither units nor outlays are shown. In that case '%' is added,
            ' so a code also matches every table row that is a prefix of it, giving one key per
            ' plan level.
            PP &= "LEFT OUTER Join 計畫科目 PY ON PY.科目年度別=ISNULL(NULLIF(MP.cmuMapOutlayYear,0),ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),bgtOutlayYear)) And ISNULL(NULLIF(MP.cmuMapPlanCode,''),ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),bgtPlanCode)) Like PY.計畫代碼 " & IIf(ShowUnit Or ShowOutlay, "", "+'%'") & " " & vbCrLf
        Else
            PP &= "LEFT OUTER Join 計畫科目 PY ON 1=0 "
        End If
        '---------------------------------------------
        If ShowOutlay Then
            ' Outlay codes always match by prefix, so one record produces a key for every outlay
            ' table row its code starts with. For example, '02010100' can yield keys for '02',
            ' '0201', '020101' and '02010100' if those rows exist, which builds the outlay
            ' hierarchy.
            PP &= "LEFT OUTER Join 用途別科目 PZ ON PZ.科目年度別=ISNULL(NULLIF(MP.cmuMapOutlayYear,0),ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),bgtOutlayYear)) And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode)) Like PZ.用途別代碼+'%'  " & vbCrLf
        Else
            PP &= "LEFT OUTER Join 用途別科目 PZ ON 1=0 "
        End If
        ' Keys are limited to the caller's plan and unit patterns, to rows whose payment, visa or
        ' budget belongs to the report year, and to items dated no later than @訖月.
        PP &= "Where   ISNULL(NULLIF(MP.cmuMapPlanCode,''),ISNULL(ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),bgtPlanCode),'')) Like @計畫 And  " & vbCrLf
        PP &= "(B_PD.acmYear=@年度 or V.acmYear=@年度 or B.bgtYear=@年度) And "
        PP &= "ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(acmBgtUnitNo,'')") & ",ISNULL(MP.cmuMapWorkUnitNo,ISNULL(acmWorkUnitNo,ISNULL(B_AM.acmMarkUnitNo,ISNULL(bgtDepCode,''))))) Like @單位 And  "
        ' A row qualifies if any one of these is at most @訖月: its pay month, its visa budget month
        ' (else the main's month), or, for budget kinds '0', '3' and '4', the month of bgtDate.
        ' Rows with none of these dated by then create no key.
        PP &= "(B_PM.acpPayMonth<=@訖月 or (V.acmNo IS NOT NULL AND ISNULL(V.acvBgtMonth,B_AM.acmMonth)<=@訖月) or (b.bgtNo IS NOT NULL AND (B.bgtKind='0' or B.bgtKind='3' or B.bgtKind='4') and MONTH(bgtDate)<=@訖月)) " & vbCrLf
        If acmBgtKind >= 0 Then
            PP &= " And ISNULL(B_AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        End If
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'')) Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        ' ROLLUP over unit, year, plan and outlay yields detail keys plus subtotal rows whose
        ' trailing columns are NULL. These are per plan (outlay NULL), per year (plan and outlay
        ' NULL), per unit (all three NULL), and a grand total.
        PP &= "GROUP BY "
        PP &= "ISNULL(部門代碼,''), " & vbCrLf
        PP &= "ISNULL(PY.科目年度別,ISNULL(PZ.科目年度別,ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),ISNULL(B.bgtOutlayYear,ISNULL(ISNULL(B_PD.acmYear,V.acmYear),B.bgtYear)))))," & vbCrLf
        If ShowPlan Then
            PP &= "ISNULL(計畫代碼,''), " & vbCrLf
        Else
            PP &= "NULLIF(計畫代碼,''), " & vbCrLf
        End If
        PP &= "NULLIF(用途別代碼,'') WITH ROLLUP " & vbCrLf
        ' HAVING drops the grand total, where the unit is rolled up, and the per-year level, where
        ' the year is present but plan and outlay are rolled up. That leaves details, plan
        ' subtotals and unit totals: keys U1/112/P1/0201 keep U1/112/P1/0201, U1/112/P1/NULL and
        ' U1/NULL/NULL/NULL.
        PP &= "HAVING " & vbCrLf
        PP &= " GROUPING(ISNULL(部門代碼,''))=0 AND " & vbCrLf

        PP &= " (NOT (GROUPING(ISNULL(PY.科目年度別, ISNULL(PZ.科目年度別, ISNULL(ISNULL(B_PD.acvOutlayYear, V.acvOutlayYear),ISNULL(B.bgtOutlayYear, ISNULL(ISNULL(B_PD.acmYear, V.acmYear),B.bgtYear)))))) = 0 AND "
        If ShowPlan Then
            PP &= " GROUPING(ISNULL(計畫代碼,''))=1 AND " & vbCrLf
        Else
            PP &= " GROUPING(NULLIF(計畫代碼,''))=1 AND " & vbCrLf
        End If
        PP &= " GROUPING(NULLIF(用途別代碼,'')) = 1)) "
        '---------------------------------------------------------------------------
        '「未查詢預算」及其他雜項PD及V主檔只找得到單位
        PP &= ") DSet ON (ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MP.cmuMapWorkUnitNo,''),ISNULL(acmWorkUnitNo,ISNULL(B_AM.acmMarkUnitNo,''))))=單位 or NULLIF(單位,'') IS NULL) " & vbCrLf
        ' A payment joins every key it falls under. Its unit must match the key's, or the key has
        ' no unit. The key's year must be NULL or equal to the payment's. The payment's mapped
        ' plan and outlay codes must start with the key's codes. A unit total, whose year, plan
        ' and outlay are NULL, therefore takes all of that unit's payments.
        PP &= "AND (科目年度別 IS NULL OR ISNULL(NULLIF(MP.cmuMapOutlayYear,0),ISNULL(B_PD.acvOutlayYear,B_PD.acmYear))=科目年度別) AND ISNULL(NULLIF(MP.cmuMapPlanCode,''),B_PD.acvPlanCode) Like ISNULL(計畫,'')+'%' AND ISNULL(NULLIF(MP.cmuMapOutlayCode,''),B_PD.acvOutlayCode) Like ISNULL(用途別代碼,'')+'%' " & vbCrLf
        ' Only payments of the report year, posted on main records of the report year, are joined
        ' to a key.
        PP &= "AND   ISNULL(B_PD.acpPayYear,@年度)=@年度 And   " & vbCrLf
        PP &= "ISNULL(B_PD.acmYear,@年度)=@年度 And   " & vbCrLf
        ' The payment side must also pass the caller's unit pattern, with its unit resolved as in
        ' the join condition but falling back to the key's own unit.
        PP &= "ISNULL(" & IIf(WorkUnitFlag, "NULL", "NULLIF(acmBgtUnitNo,'')") & ",ISNULL(NULLIF(MP.cmuMapWorkUnitNo,''),ISNULL(acmWorkUnitNo,ISNULL(B_AM.acmMarkUnitNo,ISNULL(單位,''))))) Like @單位 And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MP.cmuMapPlanCode,''),ISNULL(ISNULL(B_PD.acvPlanCode,計畫),''))" & " Like @計畫 And  " & vbCrLf
        ' Payments after @訖月 are left out. A missing pay month is read as @訖月 and passes.
        PP &= "ISNULL(B_PM.acpPayMonth,@訖月)<=@訖月 " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(B_PD.acvOutlayCode,ISNULL(用途別代號,''))) Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(ISNULL(B_PD.acvOutlayCode,用途別代號),'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MP.cmuMapOutlayCode,''),ISNULL(ISNULL(B_PD.acvOutlayCode,用途別代號),'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        '1030216排除計畫及用途別為有隊之單位
        PP &= " WHERE NOT (NULLIF(單位,'') IS NULL AND NULLIF(計畫,'') IS  NULL AND NULLIF(用途別代碼,'') IS NULL)  "
        ' These filters drop two kinds of key. The first has no unit, plan or outlay, such as the
        ' unit '' total produced when units are hidden. The second has a unit and a year but
        ' neither plan nor outlay. A unit's summary therefore comes only from its total key, whose
        ' year is NULL.
        PP &= " AND NOT (NULLIF(單位,'') IS NOT NULL AND NULLIF(科目年度別,'') IS NOT NULL AND NULLIF(計畫,'') IS NULL AND NULLIF(用途別代碼,'') IS NULL) "
        ' Keys without any payment see a NULL main record here, read as '0'. With any other
        ' acmBgtKind, only keys whose joined payment's main has that kind remain.
        If acmBgtKind >= 0 Then PP &= " And ISNULL(B_AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        ' Grouping by the key columns collapses each key's joined payment rows back to one row.
        PP &= "GROUP BY ISNULL(單位,''),科目年度別,計畫,用途別代碼 "
        BasicSql &= PP
        BasicSql &= ") AllDataSet  " & vbCrLf
        ' With units shown, no grouping is added. Otherwise rows that differ only by unit are
        ' merged, and when plans are also hidden, only year and outlay code remain as keys.
        If ShowUnit Then
        ElseIf ShowPlan Then
            BasicSql &= "GROUP BY 科目年度別,計畫, 用途別代碼 "
        Else
            BasicSql &= "GROUP BY 科目年度別,用途別代碼 "
        End If

        ' The outermost SELECT wraps the text built so far as T and adds budget figures through
        ' subqueries correlated to T's 單位, 科目年度別, 計畫 and 用途別代碼.
        PP = "SELECT 部門名稱,單位,計畫,用途別代碼,科目年度別,代號,[隊別計畫用途別]," & vbCrLf
        PP &= " " & vbCrLf
        pP &= "ISNULL((  " & vbCrLf
        ' MPZ here maps a budget row's codes and department the same way it maps visas, so budgets
        ' line up with mapped keys.
        PP &= "SELECT SUM(bgtMoney) FROM BgtBudget  " & vbCrLf
        PP &= " LEFT OUTER JOIN codMapUnit MPZ ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(BgtBudget.bgtOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(BgtBudget.bgtPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(BgtBudget.bgtOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(BgtBudget.bgtDepCode,'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
        End If
        PP &= "WHERE   " & vbCrLf
        ' 預算數 draws on kind '3' budget lines of the report year, dated no later than @訖月, whose
        ' PassFlag is not '0'.
        PP &= "(BgtBudget.bgtKind='3') AND BgtBudget.bgtYear=@年度 And MONTH(bgtDate)<=@訖月 And ISNULL(BgtBudget.PassFlag,'0')<>'0' And " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "(  " & vbCrLf
        ' The first way to match is exact: mapped department, year, plan and outlay all equal the
        ' row's values, with a NULL plan or outlay on the row read as ''.
        PP &= "ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,''))=ISNULL(單位,'') And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(BgtBudget.bgtOutlayYear,0))=ISNULL(科目年度別,0)) And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,''))=ISNULL(計畫,'') And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,''))=ISNULL(用途別代碼,'')  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "OR   " & vbCrLf
        PP &= "(   " & vbCrLf
        ' The second way applies to budgets whose bgtIndepFlag is not '1'. They also match by
        ' prefix, so they add into every subtotal above them, while flagged budgets count only on
        ' their exact row. For a row with plan 'P1' and an empty outlay, an unflagged budget
        ' P1/0201 counts and a flagged one does not.
        PP &= "NOT ISNULL(BgtBudget.bgtIndepFlag,'0')='1' And  " & vbCrLf
        PP &= "(ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,'')) LIKE ISNULL(NULLIF((單位),''),'%')) And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(BgtBudget.bgtOutlayYear,0))=ISNULL(科目年度別,0)) AND  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,'')) LIKE ISNULL(計畫,'')+'%' AND  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) LIKE ISNULL(用途別代碼,'')+'%'  " & vbCrLf
        PP &= ")  )  " & vbCrLf
        PP &= "And   " & vbCrLf
        ' The budget must also pass the caller's unit and plan patterns, tested on its mapped
        ' department and plan.
        PP &= "ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,'')) Like @單位 And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,'')) Like @計畫  " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) Like '0291%'  " & vbCrLf
        If Outlay.Length > 0 Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        ' 預算數 is the budget sum plus the row's 調用數 and 全年結轉數, each NULL counting as 0. A budget of
        ' 500,000 with 20,000 調用數 and 50,000 全年結轉數 gives 570,000.
        PP &= "),0) + ISNULL([調用數],0)+ISNULL([全年結轉數],0) as 預算數," & vbCrLf

        PP &= " " & vbCrLf
        pP &= "ISNULL((  SELECT SUM(bgtMoney) FROM BgtBudget  " & vbCrLf
        PP += " LEFT OUTER JOIN codMapUnit MPZ ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(BgtBudget.bgtOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(BgtBudget.bgtPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(BgtBudget.bgtOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(BgtBudget.bgtDepCode,'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
        End If
        PP &= "WHERE   " & vbCrLf
        ' Kinds '0' and '4' go into 預算調整數 under the same matching rules, and they are not added to
        ' 預算數.
        PP &= "(BgtBudget.bgtKind='0' or BgtBudget.bgtKind='4') AND BgtBudget.bgtYear=@年度 And MONTH(bgtDate)<=@訖月 And ISNULL(BgtBudget.PassFlag,'0')<>'0' And " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "(  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,''))=ISNULL(單位,'') And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(BgtBudget.bgtOutlayYear,0))=ISNULL(科目年度別,0)) And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,''))=ISNULL(計畫,'') And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,''))=ISNULL(用途別代碼,'')  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "OR   " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "NOT ISNULL(BgtBudget.bgtIndepFlag,'0')='1' And  " & vbCrLf
        PP &= "(ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,'')) LIKE ISNULL(NULLIF((單位),''),'%')) And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(BgtBudget.bgtOutlayYear,0))=ISNULL(科目年度別,0)) AND  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,'')) LIKE ISNULL(計畫,'')+'%' AND  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) LIKE ISNULL(用途別代碼,'')+'%'  " & vbCrLf
        PP &= ")  )  " & vbCrLf
        PP &= "And   " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,'')) Like @單位 And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,'')) Like @計畫  " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) Like '0291%'  " & vbCrLf
        If Outlay.Length > 0 Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= "),0) as 預算調整數,"

        ' 調整後預算數 is returned as a constant 0 column.
        PP &= "0 As 調整後預算數,"

        PP &= "  " & vbCrLf
        pP &= "ISNULL((  " & vbCrLf
        ' 累計分配數 sums the monthly amounts of kind '0', '3' and '4' budgets for months up to @訖月.
        ' The month condition sits in the LEFT join, so a budget with no such month rows adds
        ' NULL, which SUM skips. A kind '3' budget of 100 per month with @訖月 6 adds 600.
        PP &= "SELECT SUM(bgtMonth.bgtmMoney)   " & vbCrLf
        PP &= "FROM  bgtBudget LEFT OUTER JOIN bgtMonth  " & vbCrLf
        PP &= "ON    bgtBudget.bgtYear=bgtMonth.bgtYear AND bgtBudget.bgtNo=bgtMonth.bgtNo AND bgtMonth.bgtmMonth<=@訖月  " & vbCrLf
        PP += " LEFT OUTER JOIN codMapUnit MPZ ON "
        If WorkUnitFlag Then
            PP &= " 1=0 "
        Else
            PP &= " MPZ.cmuYear=@年度 AND ISNULL(NULLIF(BgtBudget.bgtOutlayYear,0),@年度)=ISNULL(NULLIF(MPZ.cmuOutlayYear,0),@年度)"
            PP &= " AND ISNULL(BgtBudget.bgtPlanCode,'') LIKE ISNULL(MPZ.cmuPlanCode,'')+'%'"
            PP &= " AND ISNULL(BgtBudget.bgtOutlayCode,'') LIKE ISNULL(MPZ.cmuOutlayCode,'')+'%'"
            PP &= " AND ISNULL(BgtBudget.bgtDepCode,'') LIKE ISNULL(NULLIF(MPZ.cmuWorkUnitNo,''),'%')"
        End If
        PP &= "WHERE (bgtBudget.bgtKind='0' or bgtBudget.bgtKind='3' or bgtBudget.bgtKind='4') AND bgtBudget.bgtYear=@年度 And MONTH(bgtDate)<=@訖月 And ISNULL(BgtBudget.PassFlag,'0')<>'0' And " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "(  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,''))=ISNULL(單位,'') And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(BgtBudget.bgtOutlayYear,0))=ISNULL(科目年度別,0)) And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,''))=ISNULL(計畫,'') And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,''))=ISNULL(用途別代碼,'')  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "OR   " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "NOT ISNULL(BgtBudget.bgtIndepFlag,'0')='1' And  (ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,'')) LIKE ISNULL(NULLIF((單位),''),'%')) And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(NULLIF(MPZ.cmuMapOutlayYear,0),ISNULL(BgtBudget.bgtOutlayYear,0))=ISNULL(科目年度別,0)) AND  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,'')) LIKE ISNULL(計畫,'')+'%' AND  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) LIKE ISNULL(用途別代碼,'')+'%'  " & vbCrLf
        PP &= ")  )  " & vbCrLf
        PP &= "And   " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapWorkUnitNo,''),ISNULL(BgtBudget.bgtDepCode,'')) Like @單位 And  " & vbCrLf
        PP &= "ISNULL(NULLIF(MPZ.cmuMapPlanCode,''),ISNULL(BgtBudget.bgtPlanCode,'')) Like @計畫  " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) Like '0291%'  " & vbCrLf
        If Outlay.Length > 0 Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(NULLIF(MPZ.cmuMapOutlayCode,''),ISNULL(BgtBudget.bgtOutlayCode,'')) Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        ' Added to the distribution are 調用數 and 結轉數, the carry-over up to the end month, not the
        ' whole-year figure used in 預算數.
        PP &= "),0) + ISNULL([調用數],0)+ ISNULL([結轉數],0) as 累計分配數," & vbCrLf

        ' Below PassVisaKind 3, 結轉數 is added to 累計報支數; at 3 and above the paid amount is left as
        ' summed. 可用餘額 is a constant 0 column.
        If PassVisaKind >= 3 Then
            PP &= "報支金額, 累計報支數,0 as 可用餘額,備註 " & vbCrLf
        Else
            PP &= "報支金額, ISNULL(累計報支數,0) + ISNULL([結轉數],0) as 累計報支數,0 as 可用餘額,備註 " & vbCrLf
        End If
        ' The earlier layers are wrapped here, so after this only the ordering is added to the
        ' text.
        PP &= "FROM (" & BasicSql & ") T "
        ' With UnitSumFlag, the NULL year of a unit-total key sorts as 9999, which puts the '小計'
        ' row after the unit's details. Without it, SQL Server sorts the NULL first, so the
        ' department row heads its unit.
        If UnitSumFlag Then
            PP &= "Order By 單位, ISNULL(科目年度別,'9999'), 計畫, 用途別代碼 "
        Else
            PP &= "Order By 單位, 科目年度別  , 計畫, 用途別代碼 "
        End If
        BasicSql = PP

        Return BasicSql
    End Function

    ''' <summary>
    ''' Builds the same three-layer report query as GetPay_UnitSQL5 but without any codMapUnit
    ''' remapping, so units, plans, outlay codes and years are compared as recorded. GetPay_UnitDT
    ''' uses it when counting by work unit or when mapping is turned off. Column meanings and
    ''' parameters are the same apart from the unit rules noted below.
    ''' </summary>
    Public Shared Function GetPay_UnitSQL4(Optional ByVal ShowUnit As Boolean = True, Optional ByVal ShowPlan As Boolean = True, Optional ByVal ShowOutlay As Boolean = True, Optional ByVal OnlyTravel As Boolean = False, Optional ByVal Outlay As String = "", Optional ByVal WorkUnitFlag As Boolean = False, Optional ByVal PassVisaKind As Integer = 0, Optional ByVal UnitSumFlag As Boolean = False, Optional ByVal acmBgtKind As Integer = -1) As String

        Dim BasicSql As String = ""
        Dim PP As String = ""
        If Outlay IsNot Nothing Then Outlay = Outlay.Replace("'", "''")
        If Not ShowUnit AndAlso Not ShowPlan AndAlso Not ShowOutlay Then
            ShowUnit = True
            ShowPlan = True
            ShowOutlay = True
        End If
        If ShowUnit Then
            BasicSql = "Select DISTINCT 部門名稱," & vbCrLf
            BasicSql &= "ISNULL(單位,'') as 單位,ISNULL(計畫,'') as 計畫,ISNULL(用途別代碼,'') as  用途別代碼,   " & vbCrLf
            BasicSql &= "科目年度別,(CASE WHEN 用途別代碼 IS NOT NULL THEN 用途別代號 WHEN 計畫 IS NOT NULL THEN 計畫代號 ELSE 部門代號 END) AS 代號," & vbCrLf
            BasicSql &= "(CASE WHEN 用途別代碼 IS NOT NULL THEN '　　'+REPLICATE('　',LEN(用途別代碼)/2) +用途別名稱 WHEN 計畫 IS NOT NULL THEN REPLICATE('　',LEN(計畫)/4) +計畫名稱 ELSE " & IIf(UnitSumFlag, "'小計'", "部門名稱") & " END) AS [隊別計畫用途別]," & vbCrLf
            BasicSql &= "報支金額, 累計報支數,  " & vbCrLf
            BasicSql &= "'備註'=  (CASE  When (IsNull(累計報支數 - 累計未核支數,0)) <> 0 THEN '累計支用數含未核支金額:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST((累計報支數 - 累計未核支數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            If WorkUnitFlag Then
                BasicSql &= " + (CASE  When (IsNull([調用數],0)) <> 0 THEN ' 預算及分配含調用數:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST((調用數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            End If
            BasicSql &= ",[調用數] "
            BasicSql &= ",([結轉動支數]-[結轉報支數]) as [結轉數],([全年結轉動支數]-[結轉報支數]) as [全年結轉數] "
        Else
            BasicSql = "Select DISTINCT ISNULL(MIN(部門名稱),'') as 部門名稱,MIN(ISNULL(單位,'')) as 單位,MAX(ISNULL(計畫,'')) as 計畫,MAX(ISNULL(用途別代碼,'')) as 用途別代碼,   " & vbCrLf
            BasicSql &= "MIN(科目年度別) as 科目年度別,MIN(CASE WHEN 用途別代碼 IS NOT NULL THEN 用途別代號 WHEN 計畫 IS NOT NULL THEN 計畫代號 ELSE 部門代號 END) AS 代號," & vbCrLf
            BasicSql &= "MIN(CASE WHEN 用途別代碼 IS NOT NULL THEN '　　'+REPLICATE('　',LEN(用途別代碼)/2) +用途別名稱 WHEN 計畫 IS NOT NULL THEN REPLICATE('　',LEN(計畫)/4) +計畫名稱 ELSE " & IIf(UnitSumFlag, "'小計'", "部門名稱") & " END) AS [隊別計畫用途別]," & vbCrLf
            BasicSql &= "SUM(報支金額) as 報支金額,SUM(累計報支數) as 累計報支數,  " & vbCrLf
            BasicSql &= "'備註'=  (CASE  When SUM(IsNull(累計報支數 - 累計未核支數,0)) <> 0 THEN '累計支用數含未核支金額:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST(SUM(累計報支數 - 累計未核支數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            If WorkUnitFlag Then
                BasicSql &= " + (CASE  When SUM(IsNull([調用數],0)) <> 0 THEN ' 預算及分配含調用數:$'+CONVERT (varchar(20),REPLACE (CONVERT (varchar(20), CAST(SUM(調用數) As MONEY) , 1),'.00',''))  ELSE '' END) " & vbCrLf
            End If
            BasicSql &= ",SUM([調用數]) as [調用數] "
            BasicSql &= ",SUM(ISNULL([結轉動支數],0)-ISNULL([結轉報支數],0)) as [結轉數],SUM(ISNULL([全年結轉動支數],0)-ISNULL([結轉報支數],0)) as [全年結轉數] "
        End If
        BasicSql &= "From ( "
        '-----------------------------------------------------------------------------------
        PP &= "SELECT ISNULL(單位,'') as 單位,科目年度別,計畫,用途別代碼,MAX(部門代號) as 部門代號,MAX(計畫代號) as 計畫代號,MAX(用途別代號) as 用途別代號,MAX(部門名稱) as 部門名稱,MAX(計畫名稱) as 計畫名稱,MAX(用途別名稱) as 用途別名稱," & vbCrLf
        PP &= "SUM(CASE WHEN ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) ELSE 0 END) as 累計未核支數 " & vbCrLf
        If PassVisaKind >= 3 Then
            PP &= ",ISNULL(SUM(CASE WHEN ISNULL(B_PM.acpPayMonth,1)>=@起月 " & IIf(PassVisaKind >= 4, " And ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(B_PD.acvPassMoney,B_PD.acvMoney) ", "THEN B_PD.acvMoney ") & "END),0) as 報支金額"
            PP &= ",ISNULL(SUM( " & IIf(PassVisaKind >= 4, "(CASE WHEN ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(B_PD.acvPassMoney,B_PD.acvMoney) END) ", "B_PD.acvMoney ") & "),0) as 累計報支數"
            If WorkUnitFlag Then
                PP &= ",ISNULL(SUM(CASE WHEN NULLIF(B_AM.acmBgtUnitNo,'')<>ISNULL(acmWorkUnitNo,acmMarkUnitNo) " & IIf(PassVisaKind >= 4, " And ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(B_PD.acvPassMoney,B_PD.acvMoney) ", "THEN B_PD.acvMoney ") & "END),0) "
            Else
                PP &= ",0 "
            End If
            PP &= " as [調用數] " & vbCrLf
        Else
            PP &= ",SUM(CASE WHEN V.acmNo IS NULL AND ISNULL(B_PM.acpPassFlag,'0')<>'0' AND ISNULL(B_PM.acpPayMonth,1)>=@起月 THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) WHEN V.acmNo IS NOT NULL AND ISNULL(acmPassFlag,'0')<>'0' AND ISNULL(B_PM.acpPayMonth,1)>=@起月 THEN ISNULL(ISNULL(B_PD.acvPassAdjustMoney,B_PD.acvAdjustMoney),0)*-1 ELSE 0 END) "
            '--------------------------------------------------------
            PP &= "+(SELECT ISNULL(SUM(AV.acvMoney),0) "
            PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
            PP &= " WHERE AM.acmYear=@年度 And "
            PP &= "     ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)>=@起月 " & vbCrLf
            If acmBgtKind >= 0 Then
                PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
            End If
            If PassVisaKind >= 2 Then PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
            ' Without mapping, a visa's unit is its work unit under WorkUnitFlag. Otherwise it is
            ' the non-empty budget unit or the work unit, with the mark unit as last resort. The
            ' key's unit must equal it unless the key has none.
            PP &= " And (ISNULL(單位,'') ='' or ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'')=ISNULL(單位,'')) "
            PP &= " And " & " (科目年度別 IS NULL OR ISNULL(AV.acvOutlayYear,0)=科目年度別) And ISNULL(AV.acvPlanCode,'')" & " Like ISNULL(計畫,'')+'%' And ISNULL(AV.acvOutlayCode,'') Like ISNULL(用途別代碼,'')+'%'  "
            PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
            PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
            If OnlyTravel Then PP &= "And ISNULL(AV.acvOutlayCode,'') Like '0291%'  " & vbCrLf
            If (Outlay.Length > 0) Then
                If Outlay.StartsWith("!") Then
                    PP &= " And ISNULL(AV.acvOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
                Else
                    PP &= " And ISNULL(AV.acvOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
                End If
            End If
            PP &= ") as 報支金額" & vbCrLf
            '-------------------------------------------------
            PP &= ",SUM(CASE WHEN V.acmNo IS NULL AND ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) WHEN V.acmNo IS NOT NULL AND ISNULL(acmPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassAdjustMoney,B_PD.acvAdjustMoney),0)*-1 ELSE 0 END) " & vbCrLf
            '---------------------------------------------
            PP &= "+(SELECT ISNULL(SUM(AV.acvMoney),0) "
            PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
            PP &= " WHERE AM.acmYear=@年度 And "
            PP &= "     ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月 " & vbCrLf
            If acmBgtKind >= 0 Then
                PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
            End If
            If PassVisaKind >= 2 Then PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
            PP &= " And (ISNULL(單位,'') ='' or ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'')=ISNULL(單位,'')) "
            PP &= " And " & " (科目年度別 IS NULL OR ISNULL(AV.acvOutlayYear,0)=科目年度別) And ISNULL(AV.acvPlanCode,'')" & " Like ISNULL(計畫,'')+'%' And ISNULL(AV.acvOutlayCode,'') Like ISNULL(用途別代碼,'')+'%'  "
            PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
            PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
            If OnlyTravel Then PP &= "And ISNULL(AV.acvOutlayCode,'') Like '0291%'  " & vbCrLf
            If (Outlay.Length > 0) Then
                If Outlay.StartsWith("!") Then
                    PP &= " And ISNULL(AV.acvOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
                Else
                    PP &= " And ISNULL(AV.acvOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
                End If
            End If
            PP &= ") as 累計報支數" & vbCrLf
            If WorkUnitFlag Then
                PP &= ",SUM(CASE WHEN ISNULL(B_AM.acmBgtUnitNo,'')<>ISNULL(B_AM.acmWorkUnitNo,ISNULL(B_AM.acmMarkUnitNo,'')) AND V.acmNo IS NULL AND ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) WHEN ISNULL(B_AM.acmBgtUnitNo,'')<>ISNULL(B_AM.acmWorkUnitNo,ISNULL(B_AM.acmMarkUnitNo,'')) AND V.acmNo IS NOT NULL AND ISNULL(acmPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassAdjustMoney,B_PD.acvAdjustMoney),0)*-1 ELSE 0 END) " & vbCrLf
                '-------------------------------------------------
                PP &= "+(SELECT ISNULL(SUM(AV.acvMoney),0) "
                PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
                PP &= " WHERE AM.acmYear=@年度 And "
                PP &= "     ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 And ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月 " & vbCrLf
                If acmBgtKind >= 0 Then
                    PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
                End If
                If PassVisaKind >= 2 Then PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
                ' Here the budget unit, read as '' when missing, is compared with the work or mark
                ' unit. A visa with no budget unit but with a work unit therefore counts toward
                ' 調用數.
                PP &= " And ISNULL(AM.acmBgtUnitNo,'')<>ISNULL(AM.acmWorkUnitNo,ISNULL(AM.acmMarkUnitNo,'')) "
                PP &= " And (ISNULL(單位,'') ='' or ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'')=ISNULL(單位,'')) "
                PP &= " And " & " (科目年度別 IS NULL OR ISNULL(AV.acvOutlayYear,0)=科目年度別) And ISNULL(AV.acvPlanCode,'')" & " Like ISNULL(計畫,'')+'%' And ISNULL(AV.acvOutlayCode,'') Like ISNULL(用途別代碼,'')+'%'  "
                PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
                PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
                If OnlyTravel Then PP &= "And ISNULL(AV.acvOutlayCode,'') Like '0291%'  " & vbCrLf
                If (Outlay.Length > 0) Then
                    If Outlay.StartsWith("!") Then
                        PP &= " And ISNULL(AV.acvOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
                    Else
                        PP &= " And ISNULL(AV.acvOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
                    End If
                End If
                PP &= ") "
            Else
                PP &= ",0 "
            End If
            PP &= " as [調用數] " & vbCrLf
        End If
        '-------------------------------------------------
        PP &= ",SUM(CASE WHEN ISNULL(B_AM.acmBgtKind,'0')='1' AND B_PM.acpPayYear<B_PM.acmYear AND ISNULL(B_PM.acpPassFlag,'0')<>'0' THEN ISNULL(ISNULL(B_PD.acvPassMoney,B_PD.acvMoney),0) ELSE 0 END) as [結轉報支數]" & vbCrLf
        '-----------------------------------------------------------
        PP &= ",(SELECT ISNULL(SUM(AV.acvMoney),0) "
        PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
        PP &= " WHERE AM.acmYear=@年度 And "
        PP &= "   ISNULL(AM.acmBgtKind,'0')='1' AND ((ISNULL(AV.acvBgtYear,AM.acmYear)=@年度 AND ISNULL(ISNULL(AV.acvBgtMonth,AM.acmMonth),1)<=@訖月) OR (ISNULL(AV.acvBgtYear,AM.acmYear)<@年度))" & vbCrLf
        If acmBgtKind >= 0 Then
            PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        End If
        PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
        PP &= " And (ISNULL(單位,'') ='' or ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'')=ISNULL(單位,'')) "
        PP &= " And " & " (科目年度別 IS NULL OR ISNULL(AV.acvOutlayYear,0)=科目年度別) And ISNULL(AV.acvPlanCode,'')" & " Like ISNULL(計畫,'')+'%' And ISNULL(AV.acvOutlayCode,'') Like ISNULL(用途別代碼,'')+'%'  "
        PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
        PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
        If OnlyTravel Then PP &= "And ISNULL(AV.acvOutlayCode,'') Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(AV.acvOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(AV.acvOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= ") as [結轉動支數] " & vbCrLf
        '-----------------------------------------------------------
        PP &= ",(SELECT ISNULL(SUM(AV.acvMoney),0) "
        PP &= " FROM ActVisa AV Join ActMain AM ON AV.acmYear=AM.acmYear AND AV.acmNo=AM.acmNo "
        PP &= " WHERE AM.acmYear=@年度 And "
        PP &= "   ISNULL(AM.acmBgtKind,'0')='1' " & vbCrLf
        If acmBgtKind >= 0 Then
            PP &= " And ISNULL(AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        End If
        PP &= " And ISNULL(AM.acmPassFlag,'0')<>'0' "
        PP &= " And (ISNULL(單位,'') ='' or ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'')=ISNULL(單位,'')) "
        PP &= " And " & " (科目年度別 IS NULL OR ISNULL(AV.acvOutlayYear,0)=科目年度別) And ISNULL(AV.acvPlanCode,'')" & " Like ISNULL(計畫,'')+'%' And ISNULL(AV.acvOutlayCode,'') Like ISNULL(用途別代碼,'')+'%'  "
        PP &= " And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "AM.acmWorkUnitNo", "ISNULL(NullIF(AM.acmBgtUnitNo,''),AM.acmWorkUnitNo)") & ",AM.acmMarkUnitNo),'') LIKE @單位 "
        PP &= " And ISNULL(AV.acvPlanCode,'') Like @計畫 "
        If OnlyTravel Then PP &= "And ISNULL(AV.acvOutlayCode,'') Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(AV.acvOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(AV.acvOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= ") as [全年結轉動支數] " & vbCrLf
        '-----------------------------------------------------------------------------------
        PP &= "From ActPayVisa B_PD  " & vbCrLf
        PP &= "Join ActPay B_PM ON B_PD.acmYear= B_PM.acmYear And B_PD.acmNo=B_PM.acmNo And B_PD.acpPayYear=B_PM.acpPayYear And B_PD.acpPayNo=B_PM.acpPayNo  " & vbCrLf
        PP &= "Join ActMain B_AM ON B_PD.acmYear= B_AM.acmYear And B_PD.acmNo=B_AM.acmNo  "
        PP &= "LEFT  OUTER Join ActVisa V ON B_PD.acmYear= V.acmYear And B_PD.acmNo=V.acmNo And B_PD.acvNo=V.acvNo "

        ' As in the mapped version, DSet supplies the keys and payments are attached by the ON
        ' condition after its closing parenthesis.
        PP &= "RIGHT OUTER JOIN ( " & vbCrLf
        PP &= "SELECT DISTINCT " & vbCrLf
        PP &= "ISNULL(部門代碼,'') as 單位," & vbCrLf
        PP &= "ISNULL(PY.科目年度別,ISNULL(PZ.科目年度別,ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),ISNULL(B.bgtOutlayYear,ISNULL(ISNULL(B_PD.acmYear,V.acmYear),B.bgtYear))))) as 科目年度別," & vbCrLf

        If ShowPlan Then
            PP &= "ISNULL(計畫代碼,'') as 計畫, " & vbCrLf
        Else
            PP &= "NULLIF(計畫代碼,'') as 計畫, " & vbCrLf
        End If
        PP &= "NULLIF(用途別代碼,'') as 用途別代碼, " & vbCrLf
        PP &= "MAX(ISNULL(部門代號,'')) as 部門代號," & vbCrLf
        PP &= "MAX(ISNULL(計畫代號,'')) as 計畫代號," & vbCrLf
        PP &= "MAX(ISNULL(用途別代號,'')) as 用途別代號," & vbCrLf
        PP &= "MAX(ISNULL(部門名稱,'')) as 部門名稱," & vbCrLf
        If ShowPlan Then
            PP &= "MAX(CASE WHEN PY.科目年度別<>@年度 THEN  '('+LTRIM(PY.科目年度別)+'年度)'+ISNULL(計畫名稱,'') ELSE ISNULL(計畫名稱,'') END) as 計畫名稱," & vbCrLf
            PP &= "MAX(ISNULL(用途別名稱,'')) as 用途別名稱 " & vbCrLf
        Else
            PP &= "MAX(ISNULL(計畫名稱,'')) as 計畫名稱," & vbCrLf
            PP &= "MAX(CASE WHEN PZ.科目年度別<>@年度 THEN  '('+LTRIM(PZ.科目年度別)+'年度)'+ISNULL(用途別名稱,'') ELSE ISNULL(用途別名稱,'') END) as 用途別名稱 " & vbCrLf
        End If
        PP &= "From ActPayVisa B_PD  " & vbCrLf
        PP &= "Join ActPay B_PM ON B_PD.acmYear= B_PM.acmYear And B_PD.acmNo=B_PM.acmNo And B_PD.acpPayYear=B_PM.acpPayYear And B_PD.acpPayNo=B_PM.acpPayNo  " & vbCrLf
        If PassVisaKind >= 3 Then
            PP &= "LEFT OUTER Join actVisa V " & vbCrLf
        Else
            PP &= "FULL OUTER Join actVisa V " & vbCrLf
        End If
        PP &= "ON B_PD.acmYear= V.acmYear And B_PD.acmNo=V.acmNo And B_PD.acvNo=V.acvNo " & vbCrLf
        PP &= "Join ActMain B_AM ON ISNULL(B_PD.acmYear,V.acmYear)= B_AM.acmYear And ISNULL(B_PD.acmNo,V.acmNo)=B_AM.acmNo  " & vbCrLf

        PP &= "FULL OUTER Join BgtBudget B " & vbCrLf
        ' Budgets match records on unit, outlay year and code prefixes as recorded. A record with
        ' no unit compares bgtDepCode with itself.
        PP &= "ON bgtDepCode=ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",B_AM.acmMarkUnitNo),bgtDepCode) " & vbCrLf
        PP &= "AND ISNULL(bgtOutlayYear,0)=ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),0) And ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),'') Like bgtPlanCode+'%' And ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),'') Like bgtOutlayCode+'%' " & vbCrLf
        If ShowUnit Then
            ' A key's unit is the record's resolved unit, else the budget's department.
            PP &= "LEFT OUTER Join 部門名稱 PX ON 部門代碼=ISNULL(ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",B_AM.acmMarkUnitNo),bgtDepCode),部門代碼) " & vbCrLf
        Else
            PP &= "LEFT OUTER Join 部門名稱 PX ON 1=0 "
        End If
        If ShowPlan Then
            ' Plan rows are matched on the recorded outlay year and plan code: exactly, unless
            ' neither units nor outlays are shown, in which case by prefix.
            PP &= "LEFT OUTER Join 計畫科目 PY ON PY.科目年度別=ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),bgtOutlayYear) And ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),bgtPlanCode) Like PY.計畫代碼 " & IIf(ShowUnit Or ShowOutlay, "", "+'%'") & " " & vbCrLf
        Else
            PP &= "LEFT OUTER Join 計畫科目 PY ON 1=0 "
        End If
        '---------------------------------------------
        If ShowOutlay Then
            ' Outlay rows match by prefix, as in the mapped query, giving one key per outlay
            ' level.
            PP &= "LEFT OUTER Join 用途別科目 PZ ON PZ.科目年度別=ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),bgtOutlayYear) And ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode) Like PZ.用途別代碼+'%'  " & vbCrLf
        Else
            PP &= "LEFT OUTER Join 用途別科目 PZ ON 1=0 "
        End If
        PP &= "Where   ISNULL(ISNULL(ISNULL(B_PD.acvPlanCode,V.acvPlanCode),bgtPlanCode),'') Like @計畫 And  " & vbCrLf
        PP &= "(B_PD.acmYear=@年度 or V.acmYear=@年度 or B.bgtYear=@年度) And "
        ' A row passes the unit filter if either its main record's unit or its budget department
        ' matches @單位. This lets budget-only rows, which have no main record, pass on their
        ' department.
        PP &= "(ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",B_AM.acmMarkUnitNo),'') Like @單位 or ISNULL(bgtDepCode,'') Like @單位) And  "
        '--------------------------------------------------------
        PP &= "(B_PM.acpPayMonth<=@訖月 or (V.acmNo IS NOT NULL AND ISNULL(V.acvBgtMonth,B_AM.acmMonth)<=@訖月) or (b.bgtNo IS NOT NULL AND (B.bgtKind='0' or B.bgtKind='3' or B.bgtKind='4') and MONTH(bgtDate)<=@訖月)) " & vbCrLf
        If acmBgtKind >= 0 Then
            PP &= " And ISNULL(B_AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        End If
        If OnlyTravel Then PP &= "And ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'') Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(ISNULL(ISNULL(B_PD.acvOutlayCode,V.acvOutlayCode),bgtOutlayCode),'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= "GROUP BY "
        PP &= "ISNULL(部門代碼,''), " & vbCrLf
        PP &= "ISNULL(PY.科目年度別,ISNULL(PZ.科目年度別,ISNULL(ISNULL(B_PD.acvOutlayYear,V.acvOutlayYear),ISNULL(B.bgtOutlayYear,ISNULL(ISNULL(B_PD.acmYear,V.acmYear),B.bgtYear)))))," & vbCrLf
        If ShowPlan Then
            PP &= "ISNULL(計畫代碼,''), " & vbCrLf
        Else
            PP &= "NULLIF(計畫代碼,''), " & vbCrLf
        End If
        PP &= "NULLIF(用途別代碼,'') WITH ROLLUP " & vbCrLf
        PP &= "HAVING " & vbCrLf
        PP &= " GROUPING(ISNULL(部門代碼,''))=0 AND " & vbCrLf

        PP &= " (NOT (GROUPING(ISNULL(PY.科目年度別, ISNULL(PZ.科目年度別, ISNULL(ISNULL(B_PD.acvOutlayYear, V.acvOutlayYear),ISNULL(B.bgtOutlayYear, ISNULL(ISNULL(B_PD.acmYear, V.acmYear),B.bgtYear)))))) = 0 AND "
        If ShowPlan Then
            PP &= " GROUPING(ISNULL(計畫代碼,''))=1 AND " & vbCrLf
        Else
            PP &= " GROUPING(NULLIF(計畫代碼,''))=1 AND " & vbCrLf
        End If
        PP &= " GROUPING(NULLIF(用途別代碼,'')) = 1)) "
        '---------------------------------------------------------------------------
        '「未查詢預算」及其他雜項PD及V主檔只找得到單位
        PP &= ") DSet ON (ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",B_AM.acmMarkUnitNo),'')=單位 or NULLIF(單位,'') IS NULL) " & vbCrLf
        ' Payments join keys on their recorded outlay year (else main year) and on plan and outlay
        ' prefixes. A payment with a NULL plan or outlay code fails the LIKE and joins no key.
        PP &= "AND (科目年度別 IS NULL OR ISNULL(B_PD.acvOutlayYear,B_PD.acmYear)=科目年度別) AND B_PD.acvPlanCode" & " Like ISNULL(計畫,'')+'%' AND B_PD.acvOutlayCode Like ISNULL(用途別代碼,'')+'%' " & vbCrLf
        PP &= "AND   ISNULL(B_PD.acpPayYear,@年度)=@年度 And   " & vbCrLf
        PP &= "ISNULL(B_PD.acmYear,@年度)=@年度 And   " & vbCrLf
        ' The unit pattern falls back to the key's unit when the payment side has none.
        PP &= "ISNULL(ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",B_AM.acmMarkUnitNo),單位),'') Like @單位 And  " & vbCrLf
        PP &= "ISNULL(ISNULL(B_PD.acvPlanCode,計畫),'')" & " Like @計畫 And  " & vbCrLf
        PP &= "ISNULL(B_PM.acpPayMonth,@訖月)<=@訖月 " & vbCrLf
        ' The OnlyTravel and outlay filters fall back to the key's 用途別代號 when the payment carries
        ' no outlay code.
        If OnlyTravel Then PP &= "And ISNULL(B_PD.acvOutlayCode,用途別代號) Like '0291%'  " & vbCrLf
        If (Outlay.Length > 0) Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(ISNULL(B_PD.acvOutlayCode,用途別代號),'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(ISNULL(B_PD.acvOutlayCode,用途別代號),'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        '1030216排除計畫及用途別為有隊之單位
        PP &= " WHERE NOT (NULLIF(單位,'') IS NULL AND NULLIF(計畫,'') IS  NULL AND NULLIF(用途別代碼,'') IS NULL)  "
        PP &= " AND NOT (NULLIF(單位,'') IS NOT NULL AND NULLIF(科目年度別,'') IS NOT NULL AND NULLIF(計畫,'') IS NULL AND NULLIF(用途別代碼,'') IS NULL) "
        If acmBgtKind >= 0 Then PP &= " And ISNULL(B_AM.acmBgtKind,'0')='" & acmBgtKind & "' "
        PP &= "GROUP BY ISNULL(單位,''),科目年度別,計畫,用途別代碼 "
        BasicSql &= PP
        BasicSql &= ") AllDataSet  " & vbCrLf
        If ShowUnit Then
        ElseIf ShowPlan Then
            BasicSql &= "GROUP BY 科目年度別,計畫, 用途別代碼 "
        Else
            BasicSql &= "GROUP BY 科目年度別,用途別代碼 "
        End If

        PP = "SELECT 部門名稱,單位,計畫,用途別代碼,科目年度別,代號,[隊別計畫用途別]," & vbCrLf
        PP &= " " & vbCrLf
        pP &= "ISNULL((  " & vbCrLf
        ' Budget subqueries here compare bgtDepCode, bgtPlanCode and bgtOutlayCode directly.
        ' Matching is otherwise the same as in the mapped query.
        PP &= "SELECT SUM(bgtMoney) FROM BgtBudget  " & vbCrLf
        PP &= "WHERE   " & vbCrLf
        PP &= "(BgtBudget.bgtKind='3') AND BgtBudget.bgtYear=@年度 And MONTH(bgtDate)<=@訖月 And ISNULL(BgtBudget.PassFlag,'0')<>'0' And " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "(  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtDepCode,'')=ISNULL(單位,'') And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(BgtBudget.bgtOutlayYear,0)=ISNULL(科目年度別,0)) And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'')=ISNULL(計畫,'') And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtOutlayCode,'')=ISNULL(用途別代碼,'')  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "OR   " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "NOT ISNULL(BgtBudget.bgtIndepFlag,'0')='1' And  " & vbCrLf
        PP &= "(ISNULL(BgtBudget.bgtDepCode,'') LIKE ISNULL(NULLIF((單位),''),'%')) And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(BgtBudget.bgtOutlayYear,0)=ISNULL(科目年度別,0)) AND  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'') LIKE ISNULL(計畫,'')+'%' AND  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtOutlayCode,'') LIKE ISNULL(用途別代碼,'')+'%'  " & vbCrLf
        PP &= ")  )  " & vbCrLf
        PP &= "And   " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtDepCode,'') Like @單位 And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'') Like @計畫  " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(BgtBudget.bgtOutlayCode,'') Like '0291%'  " & vbCrLf
        If Outlay.Length > 0 Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(BgtBudget.bgtOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(BgtBudget.bgtOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= "),0) + ISNULL([調用數],0)+ISNULL([全年結轉數],0) as 預算數," & vbCrLf

        PP &= " " & vbCrLf
        pP &= "ISNULL((  SELECT SUM(bgtMoney) FROM BgtBudget  " & vbCrLf
        PP &= "WHERE   " & vbCrLf
        PP &= "(BgtBudget.bgtKind='0' or BgtBudget.bgtKind='4') AND BgtBudget.bgtYear=@年度 And MONTH(bgtDate)<=@訖月 And ISNULL(BgtBudget.PassFlag,'0')<>'0' And " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "(  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtDepCode,'')=ISNULL(單位,'') And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(BgtBudget.bgtOutlayYear,0)=ISNULL(科目年度別,0)) And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'')=ISNULL(計畫,'') And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtOutlayCode,'')=ISNULL(用途別代碼,'')  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "OR   " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "NOT ISNULL(BgtBudget.bgtIndepFlag,'0')='1' And  " & vbCrLf
        PP &= "(ISNULL(BgtBudget.bgtDepCode,'') LIKE ISNULL(NULLIF((單位),''),'%')) And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(BgtBudget.bgtOutlayYear,0)=ISNULL(科目年度別,0)) AND  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'') LIKE ISNULL(計畫,'')+'%' AND  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtOutlayCode,'') LIKE ISNULL(用途別代碼,'')+'%'  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= ")  "
        PP &= "And   " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtDepCode,'') Like @單位 And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'') Like @計畫 " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(BgtBudget.bgtOutlayCode,'') Like '0291%'  " & vbCrLf
        If Outlay.Length > 0 Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(BgtBudget.bgtOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(BgtBudget.bgtOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= "),0) as 預算調整數,"

        PP &= "0 As 調整後預算數,"

        PP &= "  " & vbCrLf
        pP &= "ISNULL((  " & vbCrLf
        PP &= "SELECT SUM(bgtMonth.bgtmMoney)   " & vbCrLf
        PP &= "FROM  bgtBudget LEFT OUTER JOIN bgtMonth  " & vbCrLf
        PP &= "ON    bgtBudget.bgtYear=bgtMonth.bgtYear AND bgtBudget.bgtNo=bgtMonth.bgtNo AND bgtMonth.bgtmMonth<=@訖月  " & vbCrLf
        PP &= "WHERE (bgtBudget.bgtKind='0' or bgtBudget.bgtKind='3' or bgtBudget.bgtKind='4') AND bgtBudget.bgtYear=@年度 And MONTH(bgtDate)<=@訖月 And ISNULL(BgtBudget.PassFlag,'0')<>'0' And " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "(  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtDepCode,'')=ISNULL(單位,'') And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(BgtBudget.bgtOutlayYear,0)=ISNULL(科目年度別,0)) And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'')=ISNULL(計畫,'') And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtOutlayCode,'')=ISNULL(用途別代碼,'')  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "OR   " & vbCrLf
        PP &= "(   " & vbCrLf
        PP &= "NOT ISNULL(BgtBudget.bgtIndepFlag,'0')='1' And  (ISNULL(BgtBudget.bgtDepCode,'') LIKE ISNULL(NULLIF((單位),''),'%')) And  " & vbCrLf
        PP &= "(科目年度別 IS NULL OR ISNULL(BgtBudget.bgtOutlayYear,0)=ISNULL(科目年度別,0)) AND  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'') LIKE ISNULL(計畫,'')+'%' AND  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtOutlayCode,'') LIKE ISNULL(用途別代碼,'')+'%'  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= ")  " & vbCrLf
        PP &= "And   " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtDepCode,'') Like @單位 And  " & vbCrLf
        PP &= "ISNULL(BgtBudget.bgtPlanCode,'') Like @計畫 " & vbCrLf
        If OnlyTravel Then PP &= "And ISNULL(BgtBudget.bgtOutlayCode,'') Like '0291%'  " & vbCrLf
        If Outlay.Length > 0 Then
            If Outlay.StartsWith("!") Then
                PP &= " And ISNULL(BgtBudget.bgtOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' " & vbCrLf
            Else
                PP &= " And ISNULL(BgtBudget.bgtOutlayCode,'') Like '" & Outlay & "%' " & vbCrLf
            End If
        End If
        PP &= "),0) + ISNULL([調用數],0)+ ISNULL([結轉數],0) as 累計分配數," & vbCrLf

        If PassVisaKind >= 3 Then
            PP &= "報支金額, 累計報支數,0 as 可用餘額,備註 " & vbCrLf
        Else
            PP &= "報支金額, ISNULL(累計報支數,0) + ISNULL([結轉數],0) as 累計報支數,0 as 可用餘額,備註 " & vbCrLf
        End If
        PP &= "FROM (" & BasicSql & ") T "
        If UnitSumFlag Then
            PP &= "Order By 單位, ISNULL(科目年度別,'9999'), 計畫, 用途別代碼 "
        Else
            PP &= "Order By 單位, 科目年度別  , 計畫, 用途別代碼 "
        End If
        BasicSql = PP

        Return BasicSql
    End Function

    ''' <summary>
    ''' Returns per-employee payment totals for a year and month range, using the query from
    ''' GetPay_ExpensesSQL and the same parameter names as the unit report. Months, plan and outlay
    ''' are normalised as in GetPay_UnitDT. Plan and Outlay must not be Nothing here, because
    ''' IndexOf is called on them directly.
    ''' </summary>
    Public Shared Function GetPay_ExpensesDT(ByVal Year As Integer, ByVal Unit As String, ByVal Plan As String, ByVal S_Month As Integer, Optional ByVal E_Month As Integer = 0, Optional ByVal OnlyTravel As Boolean = False, Optional ByVal Outlay As String = "", Optional ByVal WorkUnitFlag As Boolean = False, Optional ByVal TopBigFlag As Boolean = False) As DataTable
        Dim DTAdapter As SqlDataAdapter
        Dim DTCmd As SqlCommand
        Dim DTConn As SqlConnection
        Dim DTDataSet As DataSet
        Dim S_MonthPar, E_MonthPar As SqlParameter
        Dim YearPar, PlanIDPar, UnitIDPar As SqlParameter
        Dim BasicSql As String
        ' A single month in either slot is used for both ends of the range: S_Month 4 with E_Month
        ' 0 gives April only.
        If E_Month = 0 Then
            E_Month = S_Month
        ElseIf S_Month = 0 Then
            S_Month = E_Month
        End If
        '#########################
        If Plan.IndexOf(":") >= 0 Then
            Plan = Plan.Split(":")(1)
        End If
        If Outlay.IndexOf(":") >= 0 Then
            Outlay = Outlay.Split(":")(1)
        End If
        '-----------------------------------------------
        BasicSql = GetPay_ExpensesSQL(TopBigFlag, OnlyTravel, Outlay, WorkUnitFlag)

        ' The query bounds the pay month by @起月 and @訖月. The defaulting above sets both whenever
        ' either was non-zero.
        DTConn = New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr"))
        DTCmd = New SqlCommand(BasicSql, DTConn)
        YearPar = New SqlParameter("@年度", SqlDbType.Int)
        YearPar.Value = Year
        DTCmd.Parameters.Add(YearPar)
        S_MonthPar = New SqlParameter("@起月", SqlDbType.Int)
        S_MonthPar.Value = S_Month
        DTCmd.Parameters.Add(S_MonthPar)
        E_MonthPar = New SqlParameter("@訖月", SqlDbType.Int)
        E_MonthPar.Value = E_Month
        DTCmd.Parameters.Add(E_MonthPar)
        '--------------------------------------------
        UnitIDPar = New SqlParameter("@單位", SqlDbType.VarChar, 10)
        If Unit = vbNullString Then
            UnitIDPar.Value = "%"
        Else
            UnitIDPar.Value = Unit
        End If
        DTCmd.Parameters.Add(UnitIDPar)
        '--------------------------------------------
        PlanIDPar = New SqlParameter("@計畫", SqlDbType.VarChar, 30)
        PlanIDPar.Value = Plan + "%"
        DTCmd.Parameters.Add(PlanIDPar)

        ' As in GetPay_UnitDT, the query runs inside Fill, which opens and closes the connection
        ' itself.
        DTConn.Open()
        DTAdapter = New SqlDataAdapter(DTCmd)
        DTConn.Close()
        DTDataSet = New DataSet

        DTAdapter.Fill(DTDataSet, "PayReportOfUnit")

        Return DTDataSet.Tables("PayReportOfUnit")
    End Function

    ''' <summary>
    ''' Builds the per-employee query: approved payment details grouped by the main record's work
    ''' user, with the name from 員工基本資料 when a row exists. The defaults here (OnlyTravel and
    ''' WorkUnitFlag True) differ from GetPay_ExpensesDT's, but that function passes all four
    ''' arguments.
    ''' </summary>
    Public Shared Function GetPay_ExpensesSQL(Optional ByVal TopBigFlag As Boolean = False, Optional ByVal OnlyTravel As Boolean = True, Optional ByVal Outlay As String = "", Optional ByVal WorkUnitFlag As Boolean = True)
        Dim BasicSql As String = ""
        If Outlay IsNot Nothing Then Outlay = Outlay.Replace("'", "''")

        ' The LEFT join keeps users missing from 員工基本資料, whose 員工姓名 is NULL. 備註 is returned as an
        ' empty column.
        BasicSql = "Select AM.acmWorkUserNo As 員工代碼, P.員工姓名, Sum(PD.acvMoney) As 核支金額, '備註'='' From " & _
            "ActPayVisa PD Join ActPay PM " & _
            "ON PD.acmYear= PM.acmYear And PD.acmNo=PM.acmNo And PD.acpPayYear=PM.acpPayYear And PD.acpPayNo=PM.acpPayNo " & _
            "Join ActMain AM " & _
            "ON PD.acmYear= AM.acmYear And PD.acmNo=AM.acmNo " & _
            "Left Outer Join 員工基本資料 P " & _
            "ON AM.acmWorkUserNo=P.員工代碼 " & _
            "Where  "
        ' Each optional filter ends in "And", so the fixed conditions appended next complete the
        ' WHERE clause whichever filters were added.
        If OnlyTravel Then BasicSql &= " PD.acvOutlayCode Like '0291%' And "
        If (Outlay.Length > 0) Then
            ' A leading "!" inverts the outlay prefix filter, as in the unit report. Quotes in
            ' Outlay were doubled above.
            If Outlay.StartsWith("!") Then
                BasicSql &= " ISNULL(PD.acvOutlayCode,'') NOT Like '" & Outlay.Substring(1) & "%' And "
            Else
                BasicSql &= " ISNULL(PD.acvOutlayCode,'') Like '" & Outlay & "%' And "
            End If
        End If
        BasicSql &= " ISNULL(PD.acvPlanCode,'') Like @計畫 And "
        ' Only pay headers with acpPassFlag 1 and details with a non-zero amount count, within the
        ' report year and the inclusive month range: months 3 to 5 take pay months 3, 4 and 5. The
        ' unit is resolved from the main record as in the unmapped unit report.
        BasicSql &= "PM.acpPassFlag=1 And ISNULL(PD.acvMoney,0)<>0 " & _
            "And PD.acmYear=@年度 And  PM.acpPayMonth >= @起月 And  " & _
            "PM.acpPayMonth <= @訖月 " & _
            "And ISNULL(ISNULL(" & IIf(WorkUnitFlag, "acmWorkUnitNo", "ISNULL(NullIF(acmBgtUnitNo,''),acmWorkUnitNo)") & ",acmMarkUnitNo),'') Like @單位  " & _
            "Group By AM.acmWorkUserNo, P.員工姓名"
        ' TopBigFlag sorts the largest totals first; otherwise totals run in ascending order.
        If TopBigFlag Then
            BasicSql &= " ORDER BY 核支金額 DESC"
        Else
            BasicSql &= " ORDER BY 核支金額"
        End If

        Return BasicSql
    End Function

    ''' <summary>
    ''' Returns the petty cash book. With batNo 0 or more, the rows are that batch's. With a
    ''' negative batNo, a date range applies together with unit, plan and outlay filters.
    ''' parTableKind "1" switches to the cashmain1/cashdtL1 tables and, for a date range, adds batch
    ''' summary rows.
    ''' </summary>
    Public Shared Function GetCash_BookDT(ByVal Year As Integer, ByVal S_Month As Integer, ByVal S_Day As Integer, ByVal E_Month As Integer, ByVal E_Day As Integer, Optional ByVal Unit As String = "", Optional ByVal Plan As String = "", Optional ByVal Outlay As String = "", Optional ByVal batNo As Integer = -1, Optional ByVal parTableKind As String = Nothing) As DataTable
        Dim DTAdapter As SqlDataAdapter
        Dim DTCmd As SqlCommand
        Dim DTConn As SqlConnection
        Dim DTDataSet As DataSet
        Dim YearPar As SqlParameter
        Dim BasicSql As String

        ' The SQL text depends only on batNo and parTableKind. The year and dates reach it as
        ' parameters below.
        BasicSql = GetCash_BookSQL(Year, S_Month, S_Day, E_Month, E_Day, batNo, parTableKind)
        DTConn = New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr"))
        DTCmd = New SqlCommand(BasicSql, DTConn)
        YearPar = New SqlParameter("@年度", SqlDbType.Int)
        YearPar.Value = Year
        DTCmd.Parameters.Add(YearPar)

        ' The SQL refers to @起日, @訖日, @單位, @計畫 and @用途別 only when batNo is negative, so those
        ' parameters are added only then. This function and GetCash_BookSQL must keep that rule in
        ' step.
        If batNo < 0 Then
            Dim S_DayPar, E_DayPar As SqlParameter
            Dim PlanIDPar, UnitIDPar, OutlayIDPar As SqlParameter
            ' Plan and Outlay must not be Nothing when batNo is negative, because IndexOf is
            ' called on them.
            If Plan.IndexOf(":") >= 0 Then Plan = Plan.Split(":")(1)
            If Outlay.IndexOf(":") >= 0 Then Outlay = Outlay.Split(":")(1)

            S_DayPar = New SqlParameter("@起日", SqlDbType.DateTime)
            ' Year is counted from 1911 here, so Year 112, S_Month 3 and S_Day 1 give 2023-03-01.
            ' An impossible date, such as month 2 day 30, makes the Date constructor throw
            ' ArgumentOutOfRangeException before any query runs.
            S_DayPar.Value = New Date(Year + 1911, S_Month, S_Day)
            DTCmd.Parameters.Add(S_DayPar)
            E_DayPar = New SqlParameter("@訖日", SqlDbType.DateTime)
            ' @訖日 carries no time of day, so a record stamped later on the end date compares
            ' greater and falls outside the range.
            E_DayPar.Value = New Date(Year + 1911, E_Month, E_Day)
            DTCmd.Parameters.Add(E_DayPar)

            UnitIDPar = New SqlParameter("@單位", SqlDbType.VarChar, 10)
            If Unit = vbNullString Then
                UnitIDPar.Value = "%"
            Else
                UnitIDPar.Value = Unit
            End If
            DTCmd.Parameters.Add(UnitIDPar)

            PlanIDPar = New SqlParameter("@計畫", SqlDbType.VarChar, 30)
            PlanIDPar.Value = Plan + "%"
            DTCmd.Parameters.Add(PlanIDPar)

            ' Outlay becomes a prefix pattern like Plan. An empty outlay gives "%", which matches
            ' every outlay code that is not NULL.
            OutlayIDPar = New SqlParameter("@用途別", SqlDbType.VarChar, 30)
            OutlayIDPar.Value = Outlay + "%"
            DTCmd.Parameters.Add(OutlayIDPar)

        End If

        DTConn.Open()
        DTAdapter = New SqlDataAdapter(DTCmd)
        DTConn.Close()
        DTDataSet = New DataSet

        DTAdapter.Fill(DTDataSet, "PettyCashBook")

        Return DTDataSet.Tables("PettyCashBook")
    End Function

    ''' <summary>
    ''' Builds the cash book text. Rows from up to three sources are UNIONed into LastDataSet, each
    ''' with a 排序號 used for ordering. The outer SELECT formats the date, joins plan and outlay names
    ''' into 科目, and keeps the display columns.
    ''' </summary>
    Public Shared Function GetCash_BookSQL(ByVal Year As Integer, ByVal S_Month As Integer, ByVal S_Day As Integer, ByVal E_Month As Integer, ByVal E_Day As Integer, Optional ByVal batNo As Integer = -1, Optional ByVal parTableKind As String = Nothing) As String
        Dim BasicSql As String = ""

        ' Only "1" is kept; any other value, Nothing included, becomes "". The table names
        ' therefore end up as either cashmain/cashdtL or cashmain1/cashdtL1.
        If parTableKind <> "1" Then parTableKind = ""

        ' 日期 is shown as month/day without year or padding, so 2023-03-05 reads '3/5' and a NULL
        ' date shows ''. 科目 is the plan name followed by up to four outlay level names, each
        ' already starting with '＼'. If any part is NULL, '+' makes the whole 科目 NULL under SQL
        ' Server's default settings.
        BasicSql = "Select '日期'=  CASE " & _
" When 日期 is not Null Then CONVERT ( varchar(10), Month(日期))+'/'+CONVERT ( varchar(10), Day(日期))  " & _
" Else ''  " & _
" END, " & _
" [計畫名稱]+[1級用途別名稱]+[2級用途別名稱]+[3級用途別名稱]+[4級用途別名稱] As 科目, " & _
" 摘要, 受款人, 收入金額, 支出金額, 餘額 from " & _
" ( " & _
"  "
        ' Income rows come from cashIn, and only in date-range mode.
        If batNo < 0 Then
            ' Income not assigned to a batch (csmNo NULL or 0) gets 排序號 0. Assigned income gets 2,
            ' the same as expense lines, so within its batch it sorts among them by date.
            BasicSql += "Select " & _
" '排序號'= " & _
" CASE  " & _
" When IsNull(csmNo,0)=0 Then 0 " & _
" Else 2 " & _
" END, " & _
" '計畫代號'='', '計畫名稱'='', '1級用途別代碼'='', " & _
" '1級用途別代號'='', " & _
" '1級用途別名稱'='', " & _
" '2級用途別代碼'='', " & _
" '2級用途別代號'='', " & _
" '2級用途別名稱'='', " & _
" '3級用途別代碼'='', " & _
" '3級用途別代號'='', " & _
" '3級用途別名稱'='',  " & _
" '4級用途別代碼'='', " & _
" '4級用途別代號'='', " & _
" '4級用途別名稱'='',  " & _
" cinYear As acvOutlayYear, " & _
" IsNull(csmNo,0) As csmNo, " & _
" 'acvPlanCode'='', " & _
" 'acvOutlayCode'='', " & _
" cinDate As 日期, " & _
" cinMemo As 摘要, " & _
" '受款人'='', " & _
" cinMoney As 收入金額, " & _
" '支出金額'= NULL, " & _
" '餘額'= NULL, " & _
" '撥入'='' " & _
" From cashIn " & _
" Where cinYear=@年度 "
            If batNo >= 0 Then
                BasicSql += " AND IsNull(csmNo,0)=" & batNo
            Else
                ' Income dates are limited to @起日 through @訖日, inclusive.
                BasicSql += " And cinDate>=@起日 And cinDate<=@訖日  "
            End If
            ' UNION requires every branch to list the same number of columns in the same order. It
            ' also drops rows that are identical in all columns.
            BasicSql += " Union  "  '收入
        End If

        ' Expense rows, one per payment detail in a batch. Plan 代號 and name come from the first
        ' matching 計畫科目 row. Outlay levels 1 to 3 use the first 2, 4 and 6 characters of the code,
        ' and level 4 uses the full code; level 4 is blank when the outlay year is below 93 or the
        ' code is shorter than 8 characters. The outlay lookups are not TOP 1, so each must find
        ' at most one row or SQL Server raises an error.
        BasicSql += "Select   " & _
" '排序號'=2,   " & _
" '計畫代號'=(Select Top 1 計畫代號 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear),  " & _
" '計畫名稱'=(Select Top 1 計畫名稱 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear),  " & _
" '1級用途別代碼'= SUBSTRING(acvOutlayCode,1,2),   " & _
" '1級用途別代號'= (Select 用途別代號 from 用途別科目 where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,2)),  " & _
" '1級用途別名稱'= '＼'+(Select 用途別名稱 from 用途別科目 where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,2)),  " & _
" '2級用途別代碼'= SUBSTRING(acvOutlayCode,1,4),   " & _
" '2級用途別代號'= (Select 用途別代號 from 用途別科目 where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,4)),  " & _
" '2級用途別名稱'= '＼'+(Select 用途別名稱 from 用途別科目 where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,4)),  " & _
" '3級用途別代碼'= SUBSTRING(acvOutlayCode,1,6),   " & _
" '3級用途別代號'= (Select 用途別代號 from 用途別科目 where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,6)),  " & _
" '3級用途別名稱'= '＼'+(Select 用途別名稱 from 用途別科目 where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,6)),  " & _
" '4級用途別代碼'=  " & _
" CASE   " & _
" When acvOutlayYear < 93  Or LEN(acvOutlayCode) < 8 Then ''  " & _
" ELSE acvOutlayCode  " & _
" END,  " & _
" '4級用途別代號'=  " & _
" CASE  " & _
" When acvOutlayYear<93  Or LEN(acvOutlayCode) < 8 Then ''  " & _
" ELSE  " & _
" (Select 用途別代號 from 用途別科目   " & _
" where acvOutlayYear=科目年度別 And 用途別代碼=acvOutlayCode)  " & _
" END,  " & _
" '4級用途別名稱'=  " & _
" CASE  " & _
" When acvOutlayYear<93  Or LEN(acvOutlayCode) < 8 Then ''  " & _
" ELSE  " & _
" '＼'+(Select 用途別名稱 from 用途別科目" & _
" where acvOutlayYear=科目年度別 And 用途別代碼=acvOutlayCode)  " & _
" END,  " & _
" PV.acvOutlayYear,  " & _
" CM.csmNo,  " & _
" PV.acvPlanCode,  " & _
" PV.acvOutlayCode,   "
        ' With parTableKind "1", the date is looked up in cashMain/cashDtl by main number and pay
        ' year. If nothing matches, the date is NULL and shows as ''. A NULL csmSDate on a
        ' matching row becomes '', which SQL Server converts to 1900-01-01 and shows as '1/1'.
        ' More than one match raises an error. With any other parTableKind, the batch start date
        ' is used.
        If parTableKind = "1" Then
            BasicSql &= " ( Select IsNull(AA.csmSDate,'')  From cashMain AA join cashDtl BB on AA.csmYear = BB.csmYear AND AA.csmNo = BB.csmNo where BB.acmNo=CD.acmNo And  BB.acpPayYear=CD.acpPayYear ) "
            BasicSql &= " As 日期, "
        Else
            BasicSql &= " CM.csmSDate As 日期, "
        End If
        ' The visa memo is used unless it is empty or NULL, in which case the pay header memo is
        ' used. 撥入 shows '√' when csmInFlag is 1.
        BasicSql &= "IsNull(NullIF(PV.acvMemo,''), PM.acpMemo) As 摘要,  " & _
" AM.acmPayName As 受款人,  " & _
" '收入金額'= NULL,  " & _
" PV.acvMoney As 支出金額,  " & _
" '餘額'= NULL, " & _
" '撥入'=  " & _
" CASE   " & _
" When IsNull(CM.csmInFlag,'0') = 1 Then '√'  " & _
" Else ''  " & _
" END  " & _
" From cashmain" & parTableKind & " CM  " & _
" join cashdtL" & parTableKind & " CD   " & _
" On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo  " & _
" Join actPayVisa PV  " & _
" On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acpPayYear=PV.acpPayYear And   " & _
" CD.acpPayNo=PV.acpPayNo And CD.acvNo=PV.acvNo And CD.acvSubNo=PV.acvSubNo   " & _
" Join actPay PM  " & _
" On PV.acmYear=PM.acmYear And PV.acmNo=PM.acmNo And PV.acpPayYear=PM.acpPayYear And   " & _
" PV.acpPayNo=PM.acpPayNo  " & _
" Join actMain AM  " & _
" On PM.acmYear=AM.acmYear And PM.acmNo=AM.acmNo  " & _
" Where   " & _
" CM.csmYear=@年度 And    "
        ' A batch is chosen by its number, written into the text. Otherwise rows are chosen by the
        ' main's work unit, the batch start date range, and the plan and outlay patterns.
        If batNo >= 0 Then
            BasicSql += " IsNull(CM.csmNo,0)=" & batNo
        Else
            BasicSql += " AM.acmWorkUnitNo Like @單位 And  "
            BasicSql += " CM.csmSDate >=@起日 And CM.csmSDate<=@訖日 And PV.acvPlanCode Like @計畫 And  " & _
 " PV.acvOutlayCode Like @用途別  "
        End If
        ' Summary rows are added only for the "1" tables in date-range mode.
        If parTableKind = "1" Then
            If batNo < 0 Then '結轉出但實際未結轉
                ' This adds one summary row per batch, with 排序號 3 so it follows the batch's
                ' income and details. For a batch from 2023-03-01 to 2023-03-31, 摘要 reads
                ' '112年3月1日至112年3月31日，第 5 批，共付零用金合計'. 餘額 is income recorded against batches
                ' numbered up to this one, less csmMoney of the year's batches numbered up to this one.
                ' With 50,000 in and batches of 12,000 and 8,000, it is 30,000.
                BasicSql &= " Union   " & _
" Select   " & _
" '排序號'=3,  " & _
" '計畫代號'='', '計畫名稱'='', '1級用途別代碼'='',  '1級用途別代號'='',  '1級用途別名稱'='',  '2級用途別代碼'='',  '2級用途別代號'='',  '2級用途別名稱'='',  '3級用途別代碼'='',  '3級用途別代號'='',  '3級用途別名稱'='',  " & _
" '4級用途別代碼'='',  '4級用途別代號'='',  '4級用途別名稱'='',  " & _
" CM.csmYear As acvOutlayYear,  " & _
" CM.csmNo,  " & _
" 'acvPlanCode'='',  " & _
" 'acvOutlayCode'='',  " & _
" '日期'=null,  " & _
" '摘要'= (Select Top 1 CONVERT ( varchar(10), Year(csmSDate)-1911)+'年'+CONVERT ( varchar(10), Month(csmSDate))+'月'+CONVERT ( varchar(10), Day(csmSDate))+'日至'+  " & _
" CONVERT ( varchar(10), Year(csmEDate)-1911)+'年'+CONVERT ( varchar(10), Month(csmEDate))+'月'+CONVERT ( varchar(10), Day(csmEDate))+'日，'+  " & _
" '第 '+CONVERT ( varchar(10), csmNo)+' 批，共付零用金合計'  " & _
" From cashMain" & parTableKind & _
" Where csmYear = CM.csmYear And csmNo = CM.csmNo), " & _
" '受款人'='',  " & _
" '收入金額'= NULL,  " & _
" Sum(PV.acvMoney) As 支出金額,  " & _
" '餘額'= (Select IsNull(Sum(cinMoney),0)-(Select IsNull(Sum(csmMoney),0) From cashMain" & parTableKind & " where csmYear=CM.csmYear And csmNo<=CM.csmNo)" & _
" From CashIn  Where csmYear=@年度 And csmNo <=CM.csmNo),   " & _
"'撥入'=''  " & _
" From cashmain" & parTableKind & " CM  " & _
" join cashdtL" & parTableKind & " CD   " & _
" On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo  " & _
" Join actPayVisa PV  " & _
" On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acpPayYear=PV.acpPayYear And   " & _
" CD.acpPayNo=PV.acpPayNo And CD.acvNo=PV.acvNo And CD.acvSubNo=PV.acvSubNo   " & _
" Join actPay PM  " & _
" On PV.acmYear=PM.acmYear And PV.acmNo=PM.acmNo And PV.acpPayYear=PM.acpPayYear And   " & _
" PV.acpPayNo=PM.acpPayNo  " & _
" Join actMain AM  " & _
" On PM.acmYear=AM.acmYear And PM.acmNo=AM.acmNo  " & _
" Where   " & _
" CM.csmYear=@年度 And    "
                If batNo >= 0 Then
                    BasicSql += " IsNull(CM.csmNo,0)=" & batNo
                Else
                    BasicSql += " CM.csmSDate >=@起日 And CM.csmSDate<=@訖日 "
                End If
                BasicSql += " Group By  CM.csmYear,CM.csmNo   "
            End If
        End If
        ' Rows are ordered by batch, then 排序號 (0 for unbatched income, 2 for lines, 3 for
        ' summaries), then date. csmNo and 排序號 serve only for ordering and are not in the outer
        ' column list.
        BasicSql += ") As LastDataSet Order by csmNo, 排序號, 日期"
        Return BasicSql
    End Function

    ''' <summary>
    ''' Returns the itemised list for one batch of the cashmain1/cashdtL1 tables, identified by year
    ''' and batch number.
    ''' </summary>
    Public Shared Function GetCash_ListDT(ByVal CsmYear As Integer, ByVal CsmNo As Integer) As DataTable
        Dim DTAdapter As SqlDataAdapter
        Dim DTCmd As SqlCommand
        Dim DTConn As SqlConnection
        Dim DTDataSet As DataSet
        Dim YearPar, NoPar As SqlParameter
        Dim BasicSql As String

        ' The list SQL is fixed text, and only @年度 and @批號 change between calls.
        BasicSql = GetCash_ListSQL()
        DTConn = New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr"))
        DTCmd = New SqlCommand(BasicSql, DTConn)

        YearPar = New SqlParameter("@年度", SqlDbType.Int)
        YearPar.Value = CsmYear
        DTCmd.Parameters.Add(YearPar)

        NoPar = New SqlParameter("@批號", SqlDbType.Int)
        NoPar.Value = CsmNo
        DTCmd.Parameters.Add(NoPar)

        DTConn.Open()
        DTAdapter = New SqlDataAdapter(DTCmd)
        DTConn.Close()
        DTDataSet = New DataSet

        DTAdapter.Fill(DTDataSet, "PettyCashList")

        Return DTDataSet.Tables("PettyCashList")
    End Function

    ''' <summary>
    ''' The list has three UNIONed parts over the same batch: subtotals by the first 2 outlay
    ''' characters, subtotals by the first 4, and one row per detail using the first 8. Subtotal
    ''' rows carry 小計 1, the line count in 數量, and 明細金額 0. Detail rows carry 小計 0, 數量 1, and their
    ''' amount in both money columns.
    ''' </summary>
    Public Shared Function GetCash_ListSQL() As String
        Dim BasicSql As String = ""

        ' For outlay years below 93, the 2-character group looks up its name under code+'00' and
        ' the 4-character group under its own code. From 93 on, the 2- and 4-character codes are
        ' looked up as they are.
        BasicSql = "Select * From ( " & _
"Select   " & _
" acvOutlayYear,   " & _
" acvPlanCode,   " & _
" '計畫代號'=(Select Top 1 計畫代號 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear),   " & _
" '計畫名稱'=(Select Top 1 計畫名稱 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear),   " & _
" acvOutlayCode,   " & _
" '用途別代號'= " & _
"			CASE " & _
"			When acvOutlayYear<93 Then  " & _
"				(Select 用途別代號 from 用途別科目  " & _
"				Where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,2)+'00') " & _
"			ELSE " & _
"				(Select 用途別代號 from 用途別科目  " & _
"				where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,2)) " & _
"			END, " & _
"	'用途別名稱'= " & _
"			CASE " & _
"			When acvOutlayYear<93 Then  " & _
"				(Select 用途別名稱 from 用途別科目  " & _
"				Where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,2)+'00') " & _
"			ELSE " & _
"				(Select 用途別名稱 from 用途別科目  " & _
"				where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,2)) " & _
"			END,  " & _
"  '摘要'='', " & _
"	'商號名稱'='', " & _
"	'單位'='張', " & _
"	Count(*) As 數量, " & _
"	sum(acvMoney) as 金額,   " & _
" '明細金額'=0    " & _
", 1 as 小計 " & _
"	From " & _
"	( " & _
"	Select  " & _
"		PV.acvOutlayYear, " & _
"		PV.acvPlanCode, " & _
"		SUBSTRING(PV.acvOutlayCode,1,2) As acvOutlayCode, " & _
"		PV.acvMemo, " & _
"		PV.acvMoney " & _
"	From cashmain1 CM " & _
"	join cashdtL1 CD  " & _
"	On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & _
"	Join actPayVisa PV " & _
"	On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acpPayYear=PV.acpPayYear And  " & _
"		CD.acpPayNo=PV.acpPayNo And CD.acvNo=PV.acvNo And CD.acvSubNo=PV.acvSubNo  " & _
"	Where CM.csmYear=@年度 And CM.csmNo=@批號 " & _
"	) AllDataSet " & _
"	Group by acvPlanCode,acvOutlayCode,acvOutlayYear " & _
"	union " & _
"	Select  " & _
"	acvOutlayYear, " & _
"	acvPlanCode, " & _
"	'計畫代號'=(Select Top 1 計畫代號 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear), " & _
"	'計畫名稱'=(Select Top 1 計畫名稱 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear), " & _
"	acvOutlayCode, " & _
"	'用途別代號'= " & _
"			CASE " & _
"			When acvOutlayYear<93 Then  " & _
"				(Select 用途別代號 from 用途別科目  " & _
"				Where acvOutlayYear=科目年度別 And 用途別代碼=acvOutlayCode) " & _
"			ELSE " & _
"				(Select 用途別代號 from 用途別科目  " & _
"				where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,4)) " & _
"			END, " & _
"	'用途別名稱'= " & _
"			CASE " & _
"			When acvOutlayYear<93 Then  " & _
"				(Select 用途別名稱 from 用途別科目  " & _
"				Where acvOutlayYear=科目年度別 And 用途別代碼=acvOutlayCode) " & _
"			ELSE " & _
"				(Select 用途別名稱 from 用途別科目  " & _
"				where acvOutlayYear=科目年度別 And 用途別代碼=SUBSTRING(acvOutlayCode,1,4)) " & _
"			END,  " & _
"  '摘要'='', " & _
"	'商號名稱'='', " & _
"	'單位'='張', " & _
"	Count(*) As 數量, " & _
"	sum(acvMoney) as 金額,   " & _
" '明細金額'=0    " & _
", 1 as 小計 " & _
"	From " & _
"	( " & _
"	Select  " & _
"		PV.acvOutlayYear, " & _
"		PV.acvPlanCode, " & _
"		SUBSTRING(PV.acvOutlayCode,1,4) As acvOutlayCode, " & _
"		PV.acvMemo, " & _
"		PV.acvMoney " & _
"	From cashmain1 CM " & _
"	join cashdtL1 CD  " & _
"	On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & _
"	Join actPayVisa PV " & _
"	On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acpPayYear=PV.acpPayYear And  " & _
"		CD.acpPayNo=PV.acpPayNo And CD.acvNo=PV.acvNo And CD.acvSubNo=PV.acvSubNo  " & _
"	Where CM.csmYear=@年度 And CM.csmNo=@批號 " & _
"	) My " & _
"	Group by acvPlanCode,acvOutlayCode,acvOutlayYear "
        ' Detail rows show the visa memo and a fixed 商號名稱. Because UNION drops rows that are
        ' identical in every column, two details with the same year, plan, code, memo and amount
        ' appear as one row.
        BasicSql &= "	Union " & _
"	Select  " & _
"	acvOutlayYear, " & _
"	acvPlanCode, " & _
"	'計畫代號'=(Select Top 1 計畫代號 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear), " & _
"	'計畫名稱'=(Select Top 1 計畫名稱 From 計畫科目 Where 計畫代碼=acvPlanCode AND 科目年度別=acvOutlayYear), " & _
"	acvOutlayCode, " & _
"	'用途別代號'= " & _
"				(Select 用途別代號 from 用途別科目  " & _
"				Where acvOutlayYear=科目年度別 And 用途別代碼=acvOutlayCode), " & _
"	'用途別名稱'= " & _
"				(Select 用途別名稱 from 用途別科目  " & _
"				where acvOutlayYear=科目年度別 And 用途別代碼=acvOutlayCode),  " & _
"   (acvMemo) As 摘要, " & _
"	'商號名稱'='詳零用金備查簿', " & _
"	'單位'='張', " & _
"	1 As 數量, " & _
"	(acvMoney) as 金額, " & _
"	(acvMoney) as 明細金額    " & _
", 0 as 小計 " & _
"	From " & _
"	( " & _
"	Select  " & _
"		PV.acvOutlayYear, " & _
"		PV.acvPlanCode, " & _
"		SUBSTRING(PV.acvOutlayCode,1,8) As acvOutlayCode, " & _
"		PV.acvMemo, " & _
"		PV.acvMoney " & _
"	From cashmain1 CM " & _
"	join cashdtL1 CD  " & _
"	On CM.csmYear=CD.csmYear And CM.csmNo=CD.csmNo " & _
"	Join actPayVisa PV " & _
"	On CD.acmYear=PV.acmYear And CD.acmNo=PV.acmNo And CD.acpPayYear=PV.acpPayYear And  " & _
"		CD.acpPayNo=PV.acpPayNo And CD.acvNo=PV.acvNo And CD.acvSubNo=PV.acvSubNo  " & _
"	Where CM.csmYear=@年度 And CM.csmNo=@批號 " & _
"	) My "
        ' Sorting on plan and then outlay code puts each group before its members, because a code
        ' sorts before any longer code it begins: '02' comes before '0201', which comes before
        ' '02010100'.
        BasicSql &= ") As AllDataSet Order by acvPlanCode,acvOutlayCode,acvOutlayYear "

        Return BasicSql
    End Function
    '本期結存
    Public Shared Function GetCash_RestDT(ByVal CsmYear As Integer, ByVal CsmNo As Integer) As DataTable
        ' Returns the single-row balance summary for one batch, binding @年度 and @批號 for
        ' GetCash_RestSQL.
        Dim DTAdapter As SqlDataAdapter
        Dim DTCmd As SqlCommand
        Dim DTConn As SqlConnection
        Dim DTDataSet As DataSet
        Dim YearPar, NoPar As SqlParameter
        Dim BasicSql As String

        ' The SQL text is fixed, and only the two parameters change between calls.
        BasicSql = GetCash_RestSQL()
        DTConn = New SqlConnection(ConfigurationSettings.AppSettings("SqlDbConnStr"))
        DTCmd = New SqlCommand(BasicSql, DTConn)

        YearPar = New SqlParameter("@年度", SqlDbType.Int)
        YearPar.Value = CsmYear
        DTCmd.Parameters.Add(YearPar)

        NoPar = New SqlParameter("@批號", SqlDbType.Int)
        NoPar.Value = CsmNo
        DTCmd.Parameters.Add(NoPar)

        DTConn.Open()
        DTAdapter = New SqlDataAdapter(DTCmd)
        DTConn.Close()
        DTDataSet = New DataSet

        DTAdapter.Fill(DTDataSet, "PettyCashList")

        Return DTDataSet.Tables("PettyCashList")
    End Function
    Public Shared Function GetCash_RestSQL() As String
        ' 上期結存 is income of the year dated before the batch start, less csmMoney of the year's
        ' batches numbered below this one. 本期收入 is income dated from the batch's start to its end.
        ' 本期支出 is this batch's csmMoney. 本期結存 is income up to the end date, less csmMoney of
        ' the year's batches up to and including this one. That equals 上期結存 + 本期收入 - 本期支出: opening 40,000
        ' - 25,000 = 15,000, then 10,000 in and 6,000 out, give 19,000. Batch dates become
        ' 'yyyy/m/d' strings, dropping any time part, before they are compared with cinDate.
        ' Income with a NULL csmYear counts by its cinYear. If the batch does not exist, the
        ' date subqueries return NULL, no date test passes, and 本期支出 is NULL.
        Return "SELECT (Select IsNull(Sum(cinMoney),0)-(Select IsNull(Sum(csmMoney),0) From cashMain1 where csmYear=@年度 And csmNo<@批號) From CashIn Where IsNull(csmYear, cinYear)=@年度 And cinDate < (Select CONVERT (varchar(4),Year(csmSDate))+'/'+CONVERT (varchar(2),Month(csmSDate))+'/'+CONVERT (varchar(2),Day(csmSDate)) From cashMain1 where csmYear=@年度 And csmNo=@批號)) as 上期結存, (Select IsNull(Sum(cinMoney),0) From CashIn Where IsNull(csmYear, cinYear)=@年度 And cinDate >= (Select Top 1 CONVERT (varchar(4),Year(csmSDate))+'/'+CONVERT (varchar(2),Month(csmSDate))+'/'+CONVERT (varchar(2),Day(csmSDate)) From cashMain1 where csmYear=@年度 And csmNo=@批號) And cinDate <= (Select Top 1 CONVERT (varchar(4),Year(csmEDate))+'/'+CONVERT (varchar(2),Month(csmEDate))+'/'+CONVERT (varchar(2),Day(csmEDate)) From cashMain1 where csmYear=@年度 And csmNo=@批號)) as 本期收入, (Select IsNull(csmMoney,0) From cashMain1 where csmYear = @年度 And csmNo = @批號) as 本期支出, (Select IsNull(Sum(cinMoney),0)-(Select IsNull(Sum(csmMoney),0) From cashMain1 where csmYear=@年度 And csmNo<=@批號) From CashIn Where IsNull(csmYear, cinYear)=@年度 And cinDate <= (Select CONVERT (varchar(4),Year(csmEDate))+'/'+CONVERT (varchar(2),Month(csmEDate))+'/'+CONVERT (varchar(2),Day(csmEDate)) From cashMain1 where csmYear=@年度 And csmNo=@批號)) as 本期結存 "
    End Function

End Class
