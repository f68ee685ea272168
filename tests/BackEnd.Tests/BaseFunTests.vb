Imports System.Data.SqlClient
Imports DB.VelneMex.DAT

''' <summary>
''' Part 040 (DB.VelneMex.DAT): subsidy category codes, their outlay codes, the base SQL of the
''' statistics reports, the dated pay-detail tables and the query-string snapshot. The code versions
''' are 940..942: the codes are bound as smallint, so the part's own range 40001.. does not fit.
''' </summary>
<Collection("Database")>
Public Class BaseFunTests
    ''' <summary>Runs a query with named parameters, as the report pages run the SQL the part builds.</summary>
    Private Shared Function Query(ByVal sql As String, ByVal params As IDictionary(Of String, Object)) As DataTable
        Using cn As SqlConnection = Db.Connection(), cm As New SqlCommand(sql, cn)
            For Each kv In params
                cm.Parameters.AddWithValue(kv.Key, kv.Value)
            Next
            Dim dt As New DataTable
            Call New SqlDataAdapter(cm).Fill(dt)
            Return dt
        End Using
    End Function

    Private Shared Function Rows(ByVal dt As DataTable, ByVal ParamArray cols As String()) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", cols.Select(Function(c) If(IsDBNull(r(c)), "-", Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture))))).ToArray()
    End Function

    ' ---------- 1. subsidy category codes ----------

    <Fact>
    Public Sub SubsidyCategoriesOfACodeVersion()
        Db.Exec("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatName, SubCatLevel) VALUES ('940', 'S2', N'社福補助', 1), ('940', 'S1', N'教育補助', 1), ('941', 'S1', N'其他', 1)")

        Dim all As DataTable = New BLLSubsidy().GetSelectData(940)
        Dim one As DataTable = New BLLSubsidy().GetSelectData(940, "S2", " Select SubCatCode, SubCatName ", " And SubCatLevel = 1 ", " SubCatName ")

        Assert.Equal({"S1:教育補助", "S2:社福補助"}, Rows(all, "SubCatCode", "SubCatName"))
        Assert.Equal({"S2:社福補助"}, Rows(one, "SubCatCode", "SubCatName"))
    End Sub

    <Fact>
    Public Sub ACategoryReadLeavesTheCallersConnectionAndTransactionOpen()
        Db.Exec("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatName, SubCatLevel) VALUES ('943', 'S1', N'教育補助', 1)")
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal({"S1"}, Rows(New BLLSubsidy(cn, trans).GetSelectData(943), "SubCatCode"))
            Using cm As New SqlCommand("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatName, SubCatLevel) VALUES ('943', 'S2', N'社福補助', 1)", cn, trans)
                cm.ExecuteNonQuery()
            End Using
            trans.Commit()
        End Using
        Assert.Equal({"S1", "S2"}, Rows(New BLLSubsidy().GetSelectData(943), "SubCatCode"))
    End Sub

    ' ---------- 2. outlay codes per subsidy category ----------

    <Fact>
    Public Sub OutlayCodesChosenAndNotChosenForACategory()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES ('941', '04', N'補助及捐助', 1), ('941', '0451', N'對地方補助', 2), ('941', '0452', N'對團體補助', 2)")
        Db.Exec("INSERT INTO codSubsidyOutlay (codCodeVer, SubCatCode, OutlayCode) VALUES ('941', 'S1', '04'), ('941', 'S1', '0452'), ('941', 'S2', '0451')")

        Dim codes As DataTable = New BLLSubOul().GetSelectData(941, "S1")
        Dim chosen As DataTable = New BLLSubOul().LoadSelecteOutlayData(941, "S1")
        Dim notChosen As DataTable = New BLLSubOul().LoadUnSelectOutlayData(941, "S1")

        ' Each name is indented by a full-width space a level below the first. The list is in code-version order only.
        Assert.Equal({"04:04 補助及捐助:1", "0452:　0452 對團體補助:2"}, Rows(codes, "oulOutlayCode", "oulOutlayName", "oulLevel").OrderBy(Function(r) r).ToArray())
        Assert.Equal({"04:04 補助及捐助", "0452:　0452 對團體補助"}, Rows(chosen, "oulOutlayCode", "oulOutlayName"))
        Assert.Equal({"0451:　0451 對地方補助"}, Rows(notChosen, "oulOutlayCode", "oulOutlayName"))
    End Sub

    <Fact>
    Public Sub AnUnknownCategoryHasNoOutlayCodesAndIsOfferedThemAll()
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) VALUES ('942', '05', N'其他', 1), ('942', '0511', N'雜支', 2)")

        Assert.Equal(0, New BLLSubOul().LoadSelecteOutlayData(942, "S9").Rows.Count)
        Assert.Equal({"05", "0511"}, Rows(New BLLSubOul().LoadUnSelectOutlayData(942, "S9"), "oulOutlayCode"))
    End Sub

    ' ---------- 3. base SQL of the statistics reports ----------

    ''' <summary>
    ''' Case 113/acmNo: a visa of 1000 (outlay year 112) with a level-1 visa of 600 (outlay year 113) under it
    ''' and a payment of 250 on that level-1 visa.
    ''' </summary>
    Private Shared Sub VisaChain(ByVal acmNo As Integer, ByVal outlayCode As String)
        Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmMonth, acmDay, acmWordNum) VALUES (113, @p0, 3, 5, @p1)", acmNo, "W" & acmNo)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, @p0, 1, 'P40', 112, @p1, 1000)", acmNo, outlayCode)
        Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMonth, acmDay) VALUES (113, @p0, 1, 4, 1)", acmNo)
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, @p0, 1, 1, 1, 'P40', 113, @p1, 600)", acmNo, outlayCode)
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay) VALUES (113, @p0, 113, 1, 5, 10)", acmNo)
        Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney) VALUES (113, @p0, 113, 1, 1, 1, 1, 0, 0, 1, 250)", acmNo)
    End Sub

    <Fact>
    Public Sub BaseSqlSplitsTheCaseIntoThePaymentAndWhatIsLeftAtEachLevel()
        VisaChain(40001, "0451")

        Dim sql As String = BaseFun.NewBaseSQL("2024/12/31", Nothing, 113, "0451", parReportTableNo:="7")
        Dim dt As DataTable = Query("SELECT * FROM (" & sql & ") EV WHERE acmNo = 40001 ORDER BY acvMoney_Kind DESC",
                                    New Dictionary(Of String, Object) From {{"@EDate", New Date(2024, 12, 31)}, {"@acmYear", 113}, {"@parOulCode", "04%"}})

        ' The payment (kind 11, outlay year of the level-1 visa), the level-1 visa less the payment,
        ' and the visa less the level-1 visa.
        Assert.Equal({"11:1:250:113", "2:11:350:113", "1:2:400:112"}, Rows(dt, "acvMoney_Kind", "acvMoney_ResFlag", "acvMoney", "acvOutlayYear").Select(Function(s) s.Replace(".0000", "")).ToArray())
    End Sub

    <Fact>
    Public Sub EndDateAndReportTableLimitTheRows()
        VisaChain(40021, "0451")
        Dim params As New Dictionary(Of String, Object) From {{"@EDate", New Date(2024, 4, 30)}, {"@acmYear", 113}}

        ' Paid on 113/05/10, after the end date: the level-1 visa keeps its whole amount.
        Dim beforePay As DataTable = Query("SELECT * FROM (" & BaseFun.NewBaseSQL("2024/04/30", Nothing, 113) & ") EV WHERE acmNo = 40021 ORDER BY acvMoney_Kind DESC", params)
        ' Report table 6 takes only the outlay codes 0251...
        Dim report6 As DataTable = Query("SELECT * FROM (" & BaseFun.NewBaseSQL("2024/04/30", Nothing, 113, parReportTableNo:="6") & ") EV WHERE acmNo = 40021", params)

        Assert.Equal({"2:600", "1:400"}, Rows(beforePay, "acvMoney_Kind", "acvMoney").Select(Function(s) s.Replace(".0000", "")).ToArray())
        Assert.Equal(0, report6.Rows.Count)
    End Sub

    ' ---------- 4. dated pay-detail tables ----------

    <Fact>
    Public Sub PayDetailTablesHoldTheCaseUpToTheEndDate()
        VisaChain(40011, "0452")

        ' Global ## names on a connection the page keeps open, as the report pages do: a #table made by
        ' the parameterised SELECT INTO would end with its sp_executesql.
        Using cn As SqlConnection = Db.Connection()
            Dim v1 As String = BaseFun.CreatePayDetailTmpDTV1("113/12", Nothing, 113, "113:04", TmpTableName:="##PD40A", Conn:=cn)
            Dim v2 As String = BaseFun.CreatePayDetailTmpDTV2("113/12", Nothing, 113, TmpTableName:="##PD40B", Conn:=cn)
            Dim v0 As String = BaseFun.CreatePayDetailTmpDT("113/12", Nothing, 113, TmpTableName:="##PD40C", Conn:=cn)

            Assert.StartsWith("##PD40A_", v1)
            Assert.StartsWith("##PD40B_", v2)
            Assert.StartsWith("##PD40C_", v0)
            For Each name In {v1, v2, v0}
                ' The payment of 250, the 350 left of the level-1 visa and the 400 left of the visa.
                Assert.Equal(1000D, CDec(Db.Value("SELECT SUM(acvMoney) FROM [" & name & "] WHERE acmNo = 40011")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PayDetailTableWithoutDatesTakesMemoAndPayeeFromEachLevel()
        VisaChain(40031, "0452")
        Db.Exec("UPDATE actMain SET acmMemo = N'M40031', acmPayName = N'N-M' WHERE acmYear = 113 AND acmNo = 40031")
        Db.Exec("UPDATE actMain1 SET acmMemo = N'M1-40031', acmPayName = N'N-M1' WHERE acmYear = 113 AND acmNo = 40031")
        Db.Exec("UPDATE actPay SET acpMemo = N'P40031', acpPayName = N'N-P' WHERE acmYear = 113 AND acmNo = 40031")

        Using cn As SqlConnection = Db.Connection()
            ' No dates: every payment and visa of the year, whatever its date.
            Dim name As String = BaseFun.CreatePayDetailTmpDTV1(Nothing, Nothing, 113, TmpTableName:="##PD40D", Conn:=cn)

            Assert.StartsWith("##PD40D_", name)
            Dim dt As DataTable = Query("SELECT * FROM [" & name & "] WHERE acmNo = 40031 ORDER BY acvMoney_Kind DESC", New Dictionary(Of String, Object))
            ' The payment with its header's memo and payee, the level-1 and root remainders with their main records'.
            Assert.Equal({"11:250:P40031:N-P", "2:350:M1-40031:N-M1", "1:400:M40031:N-M"}, Rows(dt, "acvMoney_Kind", "acvMoney", "acmMemo", "acmPayName").Select(Function(s) s.Replace(".0000", "")).ToArray())
        End Using
    End Sub

    ' ---------- 5. query-string snapshot ----------

    <Fact>
    Public Sub QueryStringOfTheCurrentRequest()
        ' A request for a page of the site with a query string, as the report pages get it.
        Dim request As New Web.Hosting.SimpleWorkerRequest("/", WebContext.Site, "default.aspx", "year=113&name=%E6%B8%AC%E8%A9%A6&x=a%3Db&k=1&k=2", New IO.StringWriter)
        Web.HttpContext.Current = New Web.HttpContext(request)
        Try
            Dim params As Specialized.NameValueCollection = BaseFun.CollectPageUrlParams()

            ' The whole string is decoded before it is split, so the encoded = in x's value splits it too.
            Assert.Equal({"year", "name", "x", "k"}, params.AllKeys)
            Assert.Equal({"113", "測試", "a", "1,2"}, params.AllKeys.Select(Function(k) params(k)).ToArray())
        Finally
            Web.HttpContext.Current = Nothing
        End Try
    End Sub
End Class
