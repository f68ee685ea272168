Imports DB.GBA.DAT

''' <summary>Part 039 (GBA voucher numbers back into the payments): case numbers 39001 to 39999, batch numbers 113039....</summary>
<Collection("Database")>
Public Class ActFunTests
    ''' <summary>A voucher record of a GBA batch (process date + process number), with its voucher's dates when entryDate is given.</summary>
    Private Shared Sub GbaRecord(ByVal processDate As String, ByVal processNo As String, ByVal importRecNo As Integer, ByVal voucherNo As Integer,
                                 Optional ByVal accountType As String = "E", Optional ByVal entryDate As String = Nothing,
                                 Optional ByVal postFlag As String = Nothing, Optional ByVal cashDate As String = Nothing)
        ' The batch key is processDate followed by processNo, for example "11303901" + "01" =
        ' "1130390101". This is the form listed in GetGBADataDT's second argument.
        Db.Exec("INSERT INTO Tagtmvoucherrec (gd_fiscalyear, gd_agenno, gd_agentype, gd_accounttype, gd_processdate, gd_processno, gd_importrecno, gd_voucherno, gd_upduserno, gd_upddatetime) " &
                "VALUES (113, '39', 'C', @p0, @p1, @p2, @p3, @p4, 'u039', '20240515120000')", accountType, processDate, processNo, importRecNo, voucherNo)
        ' Without entryDate there is no agtmvoucher row. GetGBADataDT then still returns the
        ' record, with null voucher dates.
        If entryDate IsNot Nothing Then
            Db.Exec("INSERT INTO agtmvoucher (ge_fiscalyear, ge_agenno, ge_agentype, ge_accounttype, ge_voucherno, ge_entrydate, ge_postflag, ge_cashdate, ge_autodate) " &
                    "VALUES (113, '39', 'C', @p0, @p1, @p2, @p3, @p4, '')", accountType, voucherNo, entryDate, postFlag, cashDate)
        End If
    End Sub

    ''' <summary>A payment line of case acmNo in year 113 (actPayVisa, or actPayVisa1 with its second part when tranID1 is given).</summary>
    Private Shared Sub Visa(ByVal acmNo As Integer, ByVal tranBNo As String, ByVal tranID As String, Optional ByVal exchNo As String = Nothing,
                            Optional ByVal makeDate As Object = Nothing, Optional ByVal passDate As Object = Nothing, Optional ByVal year As Integer = 113,
                            Optional ByVal visa1 As Boolean = False, Optional ByVal money As Decimal = 100, Optional ByVal tranID1 As String = Nothing,
                            Optional ByVal adjustMoney As Decimal = 0, Optional ByVal exchNo1 As String = Nothing)
        ' Every line is payment 1 of the same year, with sub-number 1. The lines differ only by
        ' case number, batch, transaction ID and the optional exchange fields.
        If Not visa1 Then
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvTranBNo, acvTranID, acvMoney, acvExchNo, acvExchMakeDate, acvExchPassDate) " &
                    "VALUES (@p0, @p1, @p0, 1, 1, 0, 0, 0, 0, 1, @p2, @p3, @p4, @p5, @p6, @p7)", year, acmNo, tranBNo, tranID, money, exchNo, makeDate, passDate)
        Else
            ' The actPayVisa1 form adds a second part with its own transaction ID, adjustment
            ' amount and exchange number.
            Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvTranBNo, acvTranID, acvMoney, acvExchNo, acvExchMakeDate, acvExchPassDate, acvTranID1, acvAdjustMoney, acvExchNo1) " &
                    "VALUES (@p0, @p1, @p0, 1, 1, 0, 0, 0, 0, 1, 1, 1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)", year, acmNo, tranBNo, tranID, money, exchNo, makeDate, passDate, tranID1, adjustMoney, exchNo1)
        End If
    End Sub

    ''' <summary>
    ''' Year 113 is fixed, and the query is built by concatenating the table, columns and number.
    ''' Unlike the other file's Row, DBNull is kept, so expectations use DBNull.Value.
    ''' </summary>
    Private Shared Function Row(ByVal table As String, ByVal acmNo As Integer, ByVal columns As String) As Object()
        Using cn = Db.Connection(), cm As New SqlCommand("SELECT " & columns & " FROM " & table & " WHERE acmYear = 113 AND acmNo = " & acmNo, cn)
            cn.Open()
            Using rd = cm.ExecuteReader()
                Assert.True(rd.Read())
                Dim values(rd.FieldCount - 1) As Object
                rd.GetValues(values)
                Return values
            End Using
        End Using
    End Function

    <Fact>
    Public Sub ReadsTheAccountTypeERecordsOfTheBatchesWithTheirVoucherDatesAsWesternDates()
        ' This test uses the batches 1130390101 and 1130390201. The year 113 in "1130515" becomes
        ' 2024 in the western form checked below.
        GbaRecord("11303901", "01", 1, 39001, entryDate:="1130515", postFlag:="1", cashDate:="1130520")
        GbaRecord("11303901", "01", 2, 39002)
        ' Account type C is excluded even though its batch is requested.
        GbaRecord("11303901", "01", 3, 39003, accountType:="C", entryDate:="1130516", postFlag:="1", cashDate:="1130521")
        GbaRecord("11303902", "01", 1, 39004, entryDate:="1130517", postFlag:="0", cashDate:="")
        ' Batch 1130390301 is not in the list, so 39005 is left out.
        GbaRecord("11303903", "01", 1, 39005)

        Dim dt As DataTable = GBAFun.GetGBADataDT(113, "'1130390101','1130390201'")

        ' The three expected vouchers are E records of the two requested batches: 39001, 39002 and
        ' 39004.
        Assert.Equal({39001, 39002, 39004}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("gd_voucherno"))).OrderBy(Function(n) n).ToArray())
        Dim posted As DataRow = dt.Select("gd_voucherno = 39001")(0)
        Assert.Equal("2024/05/15", posted("ge_entrydate"))
        Assert.Equal("2024/05/20", posted("ge_cashdate"))
        Assert.Equal("1", posted("ge_postflag"))
        ' The stored empty auto date comes back as DBNull, not as an empty string.
        Assert.Equal(DBNull.Value, posted("ge_autodate"))
        Assert.Equal("u039", posted("gd_upduserno"))
        Assert.Equal(DBNull.Value, dt.Select("gd_voucherno = 39002")(0)("ge_entrydate"))
        Dim unposted As DataRow = dt.Select("gd_voucherno = 39004")(0)
        Assert.Equal("2024/05/17", unposted("ge_entrydate"))
        ' An empty cash date also becomes DBNull.
        Assert.Equal(DBNull.Value, unposted("ge_cashdate"))
    End Sub

    <Fact>
    Public Sub ListsEachBatchWithAPartMissingItsExchangeNumberOrPassDateOnce()
        Dim made As New DateTime(2024, 5, 1)
        Visa(39101, "1130391001", "1")
        ' Both an exchange number and a pass date are present, so this batch is not listed.
        Visa(39102, "1130391002", "1", "600", made, made)
        Visa(39103, "1130391003", "1", "601", made)
        Visa(39104, "", "1")
        Visa(39105, "1130391001", "1", visa1:=True)
        Visa(39106, "1130391004", "1", visa1:=True)
        ' A part counts only with a transaction ID and a positive amount.
        Visa(39107, "1130391005", "1", visa1:=True, money:=0, tranID1:="", adjustMoney:=50)
        Visa(39108, "1130391006", "1", "602", made, made, visa1:=True, tranID1:="2", adjustMoney:=50)
        ' An adjustment of 0 leaves the second part out, and the first part is complete, so batch
        ' 1007 is not listed.
        Visa(39109, "1130391007", "1", "603", made, made, visa1:=True, tranID1:="2", adjustMoney:=0)
        Visa(39110, "1130391008", "1", year:=114)

        Dim dt As DataTable = ActFun.GetNonExchNoDT(113)

        ' Batch 1001 appears once although two cases hold it. Batch 1006 comes from the second
        ' part of 39108, which lacks an exchange number. The blank batch of 39104 and the year-114
        ' batch are absent. The prefix filter ignores batches left by other tests.
        Assert.Equal({"1130391001", "1130391003", "1130391004", "1130391006"},
                     dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("acvTranBNo"))).Where(Function(b) b.StartsWith("1130391")).OrderBy(Function(b) b).ToArray())
    End Sub

    <Fact>
    Public Sub CreatesTheStagingTableUnderABracketedName()
        ' The name contains a space and a closing bracket. The assertions below address the table
        ' as [dbo].[GBA_039 x]]y], so the bracket is doubled in the quoted name.
        ActFun.CreateTempTable("GBA_039 x]y")

        ' The values fill the staging columns in table order: the voucher-record fields first,
        ' then the three voucher dates and the auto date.
        Db.Exec("INSERT INTO [dbo].[GBA_039 x]]y] VALUES (113, '39', 'C', 'E', '11303930', '01', 7, 39301, 'u039', '20240515120000', '2024/05/15', '1', '2024/05/20', NULL)")
        Assert.Equal(39301, CInt(Db.Value("SELECT gd_voucherno FROM [GBA_039 x]]y] WHERE gd_importrecno = 7")))
        Assert.Equal("2024/05/20", Db.Value("SELECT ge_cashdate FROM [GBA_039 x]]y] WHERE gd_importrecno = 7"))
    End Sub

    <Fact>
    Public Sub WritesTheVoucherNumbersAndDatesOfTheStagedRecordsIntoTheBlankColumns()
        ActFun.CreateTempTable("GBA_039_Upd")
        Dim stage As String = "INSERT INTO GBA_039_Upd (gd_fiscalyear, gd_agenno, gd_agentype, gd_accounttype, gd_processdate, gd_processno, gd_importrecno, gd_voucherno, ge_entrydate, ge_postflag, ge_cashdate) " &
                              "VALUES (113, '39', 'C', @p0, '11303920', '01', @p1, @p2, @p3, @p4, @p5)"
        ' All records are in batch "11303920" + "01" = "1130392001". Each transaction ID is
        ' matched to the record whose import number equals it.
        Db.Exec(stage, "E", 1, 39501, "2024/05/15", "1", "2024/05/20")
        Db.Exec(stage, "E", 2, 39502, "2024/05/16", "0", "2024/05/21")
        Db.Exec(stage, "E", 3, 39503, "2024/05/17", "1", "2024/05/22")
        ' Record 4 has account type C, so transaction 4 finds nothing and 39204 stays null.
        Db.Exec(stage, "C", 4, 39504, "2024/05/18", "1", "2024/05/23")
        Visa(39201, "1130392001", "1")
        Visa(39202, "1130392001", "2")
        ' An exchange number of spaces counts as blank; a make date already there is kept.
        Visa(39203, "1130392001", "3", "  ", New DateTime(2024, 1, 2))
        Visa(39204, "1130392001", "4")
        ' The first part keeps its number and gets the pass date; the second part is matched on acvTranID1.
        Visa(39205, "1130392001", "1", "39400", New DateTime(2024, 1, 3), visa1:=True, tranID1:="3", adjustMoney:=50)

        ActFun.UpdateAcvExchNo("GBA_039_Upd", 113)

        Assert.Equal({"39501", New DateTime(2024, 5, 15), New DateTime(2024, 5, 20)}, Row("actPayVisa", 39201, "acvExchNo, acvExchMakeDate, acvExchPassDate"))
        ' Record 2 has post flag '0', so the number and make date are written but the pass date
        ' stays null.
        Assert.Equal({"39502", New DateTime(2024, 5, 16), DBNull.Value}, Row("actPayVisa", 39202, "acvExchNo, acvExchMakeDate, acvExchPassDate"))
        ' Record 3 fills the blank number and the pass date, while the make date already present
        ' stays unchanged.
        Assert.Equal({"39503", New DateTime(2024, 1, 2), New DateTime(2024, 5, 22)}, Row("actPayVisa", 39203, "acvExchNo, acvExchMakeDate, acvExchPassDate"))
        Assert.Equal({DBNull.Value, DBNull.Value, DBNull.Value}, Row("actPayVisa", 39204, "acvExchNo, acvExchMakeDate, acvExchPassDate"))
        ' The first part takes the pass date of record 1. The second part takes record 3's values
        ' through acvTranID1, and its date columns come back as text.
        Assert.Equal({"39400", New DateTime(2024, 1, 3), New DateTime(2024, 5, 20), "39503", "2024/05/17", "2024/05/22"},
                     Row("actPayVisa1", 39205, "acvExchNo, acvExchMakeDate, acvExchPassDate, acvExchNo1, acvExchMakeDate1, acvExchPassDate1"))
    End Sub

    <Fact>
    Public Sub TheV1UpdateTurnsTheStagedRocDatesIntoWesternDates()
        ActFun.CreateTempTable("GBA_039_UpdV1")
        Db.Exec("INSERT INTO GBA_039_UpdV1 (gd_fiscalyear, gd_agenno, gd_agentype, gd_accounttype, gd_processdate, gd_processno, gd_importrecno, gd_voucherno, ge_entrydate, ge_postflag, ge_cashdate) " &
                "VALUES (113, '39', 'C', 'E', '11303940', '01', 1, 39601, '1130515', '1', '1130520')")
        Visa(39211, "1130394001", "1")
        ' The first part has an empty transaction ID, so only the second part, with transaction ID
        ' 1, is matched.
        Visa(39212, "1130394001", "", visa1:=True, tranID1:="1", adjustMoney:=50)

        ActFun.UpdateAcvExchNoV1("GBA_039_UpdV1", 113)

        Assert.Equal({"39601", New DateTime(2024, 5, 15), New DateTime(2024, 5, 20)}, Row("actPayVisa", 39211, "acvExchNo, acvExchMakeDate, acvExchPassDate"))
        Dim part2 As Object() = Row("actPayVisa1", 39212, "acvExchNo, acvExchNo1, acvExchMakeDate1, acvExchPassDate1")
        ' The first part's exchange number stays null, and the second part takes 39601.
        Assert.Equal({DBNull.Value, "39601"}, part2.Take(2).ToArray())
        Assert.Equal(New DateTime(2024, 5, 15), CDate(part2(2)))
        Assert.Equal(New DateTime(2024, 5, 20), CDate(part2(3)))
    End Sub

    <Fact>
    Public Sub CopiesTheGbaRecordsIntoANewTableNamedAfterTheTime()
        GbaRecord("11303950", "01", 1, 39701, entryDate:="1130601", postFlag:="1", cashDate:="1130605")
        GbaRecord("11303950", "01", 2, 39702)
        Dim dt As DataTable = GBAFun.GetGBADataDT(113, "'1130395001'")

        ' The returned name is used below as the table the records were copied into.
        Dim name As String = New ActFun().SaveGBADataToActDB(dt)

        Assert.StartsWith("GBA_", name)
        Assert.Equal(2, CInt(Db.Value("SELECT COUNT(*) FROM " & name)))
        Assert.Equal("2024/06/05", Db.Value("SELECT ge_cashdate FROM " & name & " WHERE gd_voucherno = 39701"))
        ' The voucher without agtmvoucher data is copied with a null entry date, not dropped.
        Assert.Equal(DBNull.Value, Db.Value("SELECT ge_entrydate FROM " & name & " WHERE gd_voucherno = 39702"))
    End Sub
End Class
