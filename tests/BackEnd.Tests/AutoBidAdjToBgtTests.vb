Imports DB.ActFun.DAT

<Collection("Database")>
Public Class AutoBidAdjToBgtTests
    ''' <summary>The rows of a query as "a|b|c" lines, read on the given connection (its #tables) or on a new one.</summary>
    Private Shared Function Lines(ByVal sql As String, Optional ByVal cn As SqlConnection = Nothing, Optional ByVal trans As SqlTransaction = Nothing) As List(Of String)
        Dim dt As New DataTable
        Using own As SqlConnection = If(cn Is Nothing, Db.Connection(), Nothing), cm As New SqlCommand(sql, If(cn, own), trans), da As New SqlDataAdapter(cm)
            da.Fill(dt)
        End Using
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(IsDBNull(v), "", If(TypeOf v Is Decimal, CDec(v).ToString("0"), v.ToString()))))).ToList()
    End Function

    ''' <summary>
    ''' Case 113/acmNo, sub-number 1 (award acmNo2 = award): line 1 takes its outlay code from actVisa1 and its plan and
    ''' codes from actVisa, line 2 carries its own codes; line 3 has no adjustment and line 4 is no '03' outlay.
    ''' </summary>
    Private Shared Sub PutCase(ByVal acmNo As Integer, Optional ByVal award As Integer = 1, Optional ByVal plan As String = "P41A")
        If award = 1 Then Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmTeaCode, acmWordNum) VALUES (113, @p0, 'T41', @p1)", acmNo, "W" & acmNo)
        Db.Exec("INSERT INTO actmain2 (acmYear, acmNo, acmNo1, acmNo2, acmMemo, acmMarkDate, acmPassFlag, acmModifyUser) VALUES (113, @p0, 1, @p1, N'決標變更', '2024-03-01', '1', 'u41')", acmNo, award)
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvBgtDepCode) VALUES (113, @p0, @p1, @p2, 113, '0201', '10', '1', '11', 'D41')", acmNo, award * 10 + 1, plan)
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvOutlayCode) VALUES (113, @p0, @p1, 1, 1, '03041')", acmNo, award * 10 + 1)
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvOutlayCode, acvPlanCode, acvOutlayYear, acvBgtSourceCode, acvAccKind, acvBizCode, acvBgtDepCode, acvAdjustMoney) VALUES " &
                "(113, @p0, @p1, 1, 1, @p2, 1, NULL, NULL, NULL, NULL, NULL, NULL, 'D42', 5000), " &
                "(113, @p0, @p1 + 1, 1, 1, @p2, 1, '03042', @p3, 112, '10', '1', '12', 'D41', 3000), " &
                "(113, @p0, @p1 + 2, 1, 1, @p2, 1, '03043', @p3, 113, '10', '1', '12', 'D41', 0), " &
                "(113, @p0, @p1 + 3, 1, 1, @p2, 1, '02041', @p3, 113, '10', '1', '12', 'D41', 700)", acmNo, award * 10 + 1, award, plan)
    End Sub

    Private Shared Sub InTransaction(ByVal work As Action(Of SqlConnection, SqlCommand, SqlTransaction))
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Using cm As New SqlCommand("", cn, trans)
                work(cn, cm, trans)
            End Using
            trans.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub AwardChangeIsMirroredIntoTheBudgetAsOffsettingPairs()
        PutCase(41001)
        InTransaction(Sub(cn, cm, trans) AutoBidAdjToBgt.SetBidToBgtData(113, 41001, 1, 0, cn, cm, trans))

        Assert.Equal({"4|1|0|T41|u41|動支編號：W41001，決標變更，決標號：1流用。|2024-03-01"},
                     Lines("SELECT bgsKind, bgsBidFlag, bgsTotal, bgsTeaCode, bgsEditName, bgsMemo, CONVERT(varchar(10), bgsDate, 120) FROM bgtBudgetSet WHERE bgsYear = 113 AND acmNo = 41001"))
        ' A negative row on the line's department and a positive one on 199/34 for each of the two staged lines, all under
        ' the header; the positive rows are numbered one block (two lines) after the negative ones.
        Assert.Equal({"11|-5000|D42|11|P41A|113|03041|10|1|4|1|0|0",
                      "11|5000|199|34|P41A|113|03041|10|1|4|1|2|0",
                      "12|-3000|D41|12|P41A|112|03042|10|1|4|1|1|0",
                      "12|3000|199|34|P41A|112|03042|10|1|4|1|3|0"},
                     Lines("SELECT acvNo, bgtMoney, bgtDepCode, bgtBizCode, bgtPlanCode, bgtOutlayYear, bgtOutlayCode, bgtBgtSourceCode, bgtAccKind, bgtKind, bgtBidFlag" &
                           ", bgtNo - (SELECT MIN(bgtNo) FROM bgtBudget WHERE bgtYear = 113 AND acmNo = 41001), bgsNo - (SELECT bgsNo FROM bgtBudgetSet WHERE bgsYear = 113 AND acmNo = 41001) " &
                           "FROM bgtBudget WHERE bgtYear = 113 AND acmNo = 41001 ORDER BY acvNo, bgtMoney"))
    End Sub

    <Fact>
    Public Sub ACaseWithoutAdjustedLinesWritesNoBudget()
        ' Case 41009 does not exist: nothing is staged, so neither a header nor a row is written.
        InTransaction(Sub(cn, cm, trans) AutoBidAdjToBgt.SetBidToBgtData(113, 41009, 1, 0, cn, cm, trans))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM bgtBudgetSet WHERE acmYear = 113 AND acmNo = 41009")))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM bgtBudget WHERE acmYear = 113 AND acmNo = 41009")))
    End Sub

    <Fact>
    Public Sub StagingKeepsAdjustedOutlayLinesOfTheChosenAward()
        PutCase(41002)
        PutCase(41002, award:=2)
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim table As String = AutoBidAdjToBgt.IntoTmpBidVisaData(113, 41002, 1, 2, cn)
            Assert.Matches("^#A__\d{21}$", table)
            ' Only award 2; its codes fall back from actVisa2 to actVisa1 and actVisa, and actMain gives the officer and word number.
            Assert.Equal({"1|113|41002|21|2|113|P41A|03041|11|D42|5000|T41|W41002", "2|113|41002|22|2|112|P41A|03042|12|D41|3000|T41|W41002"},
                         Lines("SELECT DataNo, acmYear, acmNo, acvNo, acmNo2, acvOutlayYear, acvPlanCode, acvOutlayCode, acvBizCode, acvBgtDepCode, acvAdjustMoney, acmTeaCode, acmWordNum FROM " & table & " ORDER BY DataNo", cn))
            Db.Exec("UPDATE actVisa2 SET acvAdjustMoney = 0 WHERE acmYear = 113 AND acmNo = 41002 AND acvNo = 22")
            ' Award 0 takes every award of the sub-number.
            table = AutoBidAdjToBgt.IntoTmpBidVisaData(113, 41002, 1, 0, cn)
            Assert.Equal({"1|11", "1|12", "2|21"}, Lines("SELECT acmNo2, acvNo FROM " & table & " ORDER BY acvNo", cn))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingRemovesOnlyTheAutomaticRowsOfTheAward()
        PutCase(41003)
        PutCase(41003, award:=2)
        InTransaction(Sub(cn, cm, trans)
                          AutoBidAdjToBgt.SetBidToBgtData(113, 41003, 1, 1, cn, cm, trans)
                          AutoBidAdjToBgt.SetBidToBgtData(113, 41003, 1, 2, cn, cm, trans)
                      End Sub)
        ' A budget row entered by hand for the same case.
        Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, acmYear, acmNo, acmNo1, acmNo2, bgtMoney) VALUES (113, 41003, 113, 41003, 1, 1, 900)")

        InTransaction(Sub(cn, cm, trans) AutoBidAdjToBgt.DeletegbgtBudget(113, 41003, 1, 1, cn, cm, trans))
        Assert.Equal({"1||1", "2|1|4"}, Lines("SELECT acmNo2, bgtBidFlag, COUNT(*) FROM bgtBudget WHERE acmNo = 41003 GROUP BY acmNo2, bgtBidFlag ORDER BY acmNo2"))
        Assert.Equal({"2"}, Lines("SELECT acmNo2 FROM bgtBudgetSet WHERE acmNo = 41003"))

        ' Award 0 removes the automatic rows of every award.
        InTransaction(Sub(cn, cm, trans) AutoBidAdjToBgt.DeletegbgtBudget(113, 41003, 1, 0, cn, cm, trans))
        Assert.Equal({"1|900"}, Lines("SELECT acmNo2, bgtMoney FROM bgtBudget WHERE acmNo = 41003"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM bgtBudgetSet WHERE acmNo = 41003")))
    End Sub

    <Fact>
    Public Sub KeysBeforeTheChangeAreCheckedAgainstTheBudget()
        PutCase(41004, plan:="P41D")
        InTransaction(Sub(cn, cm, trans)
                          AutoBidAdjToBgt.SetBidToBgtData(113, 41004, 1, 0, cn, cm, trans)
                          ' The keys of the positive rows; asking twice merges them without repeats.
                          Dim keys As Collections.SortedList = Nothing
                          AutoBidAdjToBgt.GetOldAutoBidToBgtData(113, 41004, 1, 0, keys, cn, cm, trans)
                          Assert.Same(keys, AutoBidAdjToBgt.GetOldAutoBidToBgtData(113, 41004, 1, 1, keys, cn, cm, trans))
                          Assert.Equal({"P41D;03041;34;10;1;199;03041", "P41D;03042;34;10;1;199;03042"}, keys.Keys.Cast(Of String)())
                          ' Each key has its +5000 / +3000 on department 199 and nothing signed against it yet.
                          Assert.Equal("OK", AutoBidAdjToBgt.ChkOverBgtByBidToBgt(keys, 113, cn, cm, trans))

                          ' A co-sign of 8000 on the first key of another case overdraws it.
                          Using put As New SqlCommand("INSERT INTO actMain (acmYear, acmNo) VALUES (113, 41005); " &
                                                      "INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvBgtDepCode, acvMoney) " &
                                                      "VALUES (113, 41005, 1, 'P41D', 113, '03041', '10', '1', '34', '199', 8000)", cn, trans)
                              put.ExecuteNonQuery()
                          End Using
                          Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() AutoBidAdjToBgt.ChkOverBgtByBidToBgt(keys, 113, cn, cm, trans))
                          Assert.StartsWith("計畫代碼：P41D ;用途別：03041(該經費單位)=>超出總預算 (-3,000) 元", refused.Message)
                          Assert.DoesNotContain("03042", refused.Message)
                      End Sub)
    End Sub
End Class
