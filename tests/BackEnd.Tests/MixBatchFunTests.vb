Imports DB.MixBatch.DAT

''' <summary>
''' Part 034 (batch numbers shared by the payee batches and the travel batches): payee batches 34001 to 34099,
''' travel batches 3401 to 3499 (csmNo is a smallint); the numbering reads the highest number of a whole year,
''' so each test has a year of its own (134 to 136).
''' </summary>
<Collection("Database")>
Public Class MixBatchFunTests
    <Fact>
    Public Sub NewBatchNumbersFollowTheHighestOfBothKindsOfBatch()
        ' No batch in year 134 yet: the first number, padded to BatchNumLen (4), with or without the year in front.
        Assert.Equal({"0001", "1340001"}, {MixBatchFun.GetNewMixBatchNo(134), MixBatchFun.GetNewMixBatchNo(134, True)})
        Assert.Equal({"001", "134001"}, {MixBatchFun.GetNewMixBatchNoV1(134), MixBatchFun.GetNewMixBatchNoV1(134, True)})

        AddPayeeBatch(134, 34001, "1340007")
        AddTravelBatch(134, 3401, "1340012")
        Assert.Equal("1340013", MixBatchFun.GetNewMixBatchNo(134, True))
        Assert.Equal("1340013", MixBatchFun.GetNewMixBatchNoV1(134, True))
    End Sub

    <Fact>
    Public Sub AClashingNumberIsReplacedByTheNextAndSaved()
        AddPayeeBatch(135, 34011, "1350007")
        AddPayeeBatch(135, 34012, "1350003")
        AddTravelBatch(135, 3411, "1350009")

        ' 34012 asks for the number 34011 holds: inside the page's transaction it gets the next one, saved at once.
        Dim batchNo As String = "1350007"
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Assert.Equal("1", MixBatchFun.ChkMixWordNum(batchNo, 135, 34012, True, True, cn, trans))
            trans.Commit()
        End Using
        Assert.Equal("1350010", batchNo)
        Assert.Equal("1350010", Db.Value("SELECT aceWordNum FROM actPayeeMain WHERE aceYear = 135 AND aceNo = 34012"))

        ' A travel batch is renumbered past the payee batches' numbers too.
        batchNo = "1350007"
        Assert.Equal("1", MixBatchFun.ChkCsmBatchNo(batchNo, 135, 3411, True, True))
        Assert.Equal("1350011", batchNo)
        Assert.Equal("1350011", Db.Value("SELECT csmBatchNo FROM cashMain2 WHERE csmYear = 135 AND csmNo = 3411"))

        ' Without auto-save only the caller's number changes.
        batchNo = "1350011"
        Assert.Equal("1", MixBatchFun.ChkAceWordNum(batchNo, 135, 34011, False, True))
        Assert.Equal("1350012", batchNo)
        Assert.Equal("1350007", Db.Value("SELECT aceWordNum FROM actPayeeMain WHERE aceYear = 135 AND aceNo = 34011"))
    End Sub

    <Fact>
    Public Sub ANumberIsTakenWhenAnotherBatchHoldsIt()
        AddPayeeBatch(136, 34021, "1360001")
        AddTravelBatch(136, 3421, "1360002")

        ' A batch's own number is no clash; another batch's number gives that batch's number; a free number gives Nothing.
        Assert.Null(MixBatchFun.ChkExistMixWordNum("1360001", 34021, 136))
        Assert.Equal(34021, CInt(MixBatchFun.ChkExistMixWordNum("1360001", 3421, 136)))
        Assert.Null(MixBatchFun.ChkExistMixWordNum("1369999", 0, 136))

        ' Without a year the session's work year is searched.
        WebContext.Open(New Dictionary(Of String, Object) From {{"Default_Year", 136}})
        Assert.Equal(3421, CInt(MixBatchFun.ChkExistMixWordNum("1360002")))
        Web.HttpContext.Current = Nothing

        ' No number at all counts as taken: a new one is drawn and saved.
        Assert.Equal("", MixBatchFun.ChkExistMixWordNum("", 34021, 136))
        Dim batchNo As String = ""
        Assert.Equal("1", MixBatchFun.ChkMixWordNum(batchNo, 136, 34021, True, True))
        Assert.Equal("1360003", batchNo)
        Assert.Equal("1360003", Db.Value("SELECT aceWordNum FROM actPayeeMain WHERE aceYear = 136 AND aceNo = 34021"))
    End Sub

    Private Shared Sub AddPayeeBatch(ByVal year As Integer, ByVal aceNo As Integer, ByVal wordNum As String)
        Db.Exec("INSERT INTO actPayeeMain (aceYear, aceNo, aceWordNum) VALUES (@p0, @p1, @p2)", year, aceNo, wordNum)
    End Sub

    Private Shared Sub AddTravelBatch(ByVal year As Integer, ByVal csmNo As Integer, ByVal batchNo As String)
        Db.Exec("INSERT INTO cashMain2 (csmYear, csmNo, csmBatchNo) VALUES (@p0, @p1, @p2)", year, csmNo, batchNo)
    End Sub
End Class
