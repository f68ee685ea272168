Imports System.Data.SqlClient
Imports DB.BaseSql.DAT

''' <summary>
''' Part 050 (DB.BaseSql.DAT): the base part of the request, payment and cash records, their
''' flags, numbering, list queries and the post to the accounting catalog. Keys: acmNo
''' 50001..50999 in year 113; the year-wide word numbers, the cash batches (csmNo is a smallint) and
''' the plan codes of the child count are in year 150, which only this part uses; the cash batch
''' posted in year 113 is no. 519, below every part's range.
''' </summary>
<Collection("Database")>
Public Class BaseActTests
    ''' <summary>The values of one row joined with "|" (NULL as "-").</summary>
    Private Shared Function Row(ByVal sql As String, ParamArray ByVal values As Object()) As String
        ' Each value is bound in order as @p0, @p1 and so on, so the SQL text refers to its
        ' arguments by position.
        Using cn = Db.Connection(), cm As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cm.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Using r = cm.ExecuteReader()
                ' No row gives Nothing, which then fails the caller's string comparison.
                If Not r.Read() Then Return Nothing
                ' Only the first row is read. Each of its columns passes through Text and the
                ' results are joined with "|", for example "K2|6|15000".
                Return String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Text(r(i))))
            End Using
        End Using
    End Function

    ''' <summary>A job's "Y"; otherwise what it showed the user.</summary>
    Private Shared Sub Ok(ByVal result As Object)
        ' The response is flushed first so that WebContext.Output holds everything the job wrote
        ' before the failure message quotes it.
        Web.HttpContext.Current.Response.Flush()
        ' Any result other than "Y" fails, and the message shows the returned value together with
        ' the page output.
        Assert.True(CStr(result) = "Y", "Returned " & CStr(result) & ": " & WebContext.Output.ToString())
    End Sub

    ''' <summary>A value as the checks write it: dates as yyyy/MM/dd, amounts without trailing zeros, NULL as "-".</summary>
    Private Shared Function Text(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "-"
        ' With the invariant culture, "/" prints as a slash. A date at midnight prints as
        ' 2024/03/05; any other time prints as 2024/04/01 09:30.
        If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "yyyy/MM/dd", "yyyy/MM/dd HH:mm"), Globalization.CultureInfo.InvariantCulture)
        ' "0.####" drops trailing zeros, so 12000.00 prints as 12000 and 4800.50 as 4800.5; a
        ' Double is converted with CDec first.
        If TypeOf v Is Decimal OrElse TypeOf v Is Double Then Return CDec(v).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        ' Integers and text go through the invariant conversion, so a count of 1 prints as "1".
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' ---------- 1. request and its stages ----------

    <Fact>
    Public Sub ARequestAndItsReSignAndAwardStagesAreInsertedEditedAndDeleted()
        ' The web context is opened first, because Ok and the final output check flush it and read
        ' it.
        WebContext.Open()
        ' The mark date is passed as "113/03/05" and read back as 2024/03/05, with the year read
        ' as 113 + 1911.
        Assert.Equal("Y", BaseAct.InsertActMainData(113, 50001, "K1", 3, 5, "2024/03/05", parAcmBgtUnitNo:="D50001", parAcmWordNum:="1135001",
                                                    parAcmMarkDate:="113/03/05", parAcmMoney:=12000, parAcmMemo:="購買文具", parAcmCreateUser:="王小明",
                                                    parAcmPassFlag:="1", parAcmPassDate:="113/03/06", parAcmPassUser:="U5001", parAcmAutoBidFlag:="1"))
        Ok(BaseAct.InsertActVisaData(113, 50001, 1, 113, 3, parAcvPlanCode:="P50001", parAcvOutlayCode:="O50001", parAcvMoney:=12000, parAcvBgtDepCode:="D50001"))
        ' On insert, the modify user is the same as the create user, and the pass date "113/03/06"
        ' is stored as 2024/03/06.
        Assert.Equal("K1|1135001|2024/03/05|12000|購買文具|王小明|王小明|1|2024/03/06|U5001",
                     Row("SELECT acmKidNum, acmWordNum, acmMarkDate, acmMoney, acmMemo, acmCreateUser, acmModifyUser, acmPassFlag, acmPassDate, acmPassUser FROM actMain WHERE acmYear = 113 AND acmNo = 50001"))

        ' The edit passes a new kind, day, money, memo and modify user under the same word number.
        Ok(BaseAct.EditActMainData(113, 50001, "K2", 3, 6, "2024/03/06", parAcmWordNum:="1135001", parAcmMoney:=15000, parAcmMemo:="購買紙張", parAcmModifyUser:="陳志明"))
        Ok(BaseAct.EditActVisaData(113, 50001, 1, 113, 4, parAcvPlanCode:="P50001", parAcvOutlayCode:="O50001", parAcvMoney:=15000))
        Assert.Equal("K2|6|15000|購買紙張|陳志明", Row("SELECT acmKidNum, acmDay, acmMoney, acmMemo, acmModifyUser FROM actMain WHERE acmYear = 113 AND acmNo = 50001"))
        ' The month changed from 3 to 4. The budget department was not passed to the edit and is
        ' now null, which prints as "-".
        Assert.Equal("4|15000|-", Row("SELECT acvBgtMonth, acvMoney, acvBgtDepCode FROM actVisa WHERE acmYear = 113 AND acmNo = 50001 AND acvNo = 1"))

        ' Re-sign 1 and award 1 of the request.
        Ok(BaseAct.InsertActMain1Data(113, 50001, 1, 4, 1, "2024/04/01", parAcmMoney:=3000, parAcmMemo:="追加", parAcmCreateUser:="王小明"))
        ' The re-sign line is written under re-sign 1 of the request.
        Ok(BaseAct.InsertActVisa1Data(113, 50001, 1, 1, 1, 113, 4, parAcvPlanCode:="P50001", parAcvMoney:=3000))
        Ok(BaseAct.EditActMain1Data(113, 50001, 1, 4, 2, "2024/04/02", parAcmMoney:=3500, parAcmMemo:="追加二"))
        Ok(BaseAct.EditActVisa1Data(113, 50001, 1, 1, 1, 113, 4, parAcvPlanCode:="P50001", parAcvMoney:=3500))
        Assert.Equal("3500|追加二", Row("SELECT acmMoney, acmMemo FROM actMain1 WHERE acmYear = 113 AND acmNo = 50001 AND acmNo1 = 1"))
        Assert.Equal("3500", Row("SELECT acvMoney FROM actVisa1 WHERE acmYear = 113 AND acmNo = 50001 AND acmNo1 = 1 AND acvNo1 = 1"))

        ' The award is written under re-sign 1, and its line below takes the request number as
        ' parAcmNoPrv.
        Ok(BaseAct.InsertActMain2Data(113, 50001, 1, 1, 4, 10, "2024/04/10", parAcmMoney:=3400, parAcmMemo:="決標"))
        Ok(BaseAct.InsertActVisa2Data(113, 50001, 1, 1, 1, 1, 1, 113, 4, parAcvPlanCode:="P50001", parAcvMoney:=3400, parAcmNoPrv:=50001))
        Ok(BaseAct.EditActMain2Data(113, 50001, 1, 1, 4, 11, "2024/04/11", parAcmMoney:=3300, parAcmMemo:="決標二"))
        Ok(BaseAct.EditActVisa2Data(113, 50001, 1, 1, 1, 1, 1, 113, 4, parAcvPlanCode:="P50001", parAcvMoney:=3300, parAcmNoPrv:=50001))
        ' Head and line are joined on the full key, so one row shows that both edits reached the
        ' same award.
        Assert.Equal("3300|決標二|3300", Row("SELECT M.acmMoney, M.acmMemo, V.acvMoney FROM actMain2 M JOIN actVisa2 V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo AND V.acmNo1 = M.acmNo1 AND V.acmNo2 = M.acmNo2 WHERE M.acmYear = 113 AND M.acmNo = 50001"))

        ' The deletes run in the reverse of the insert order: award lines, award, re-sign lines,
        ' re-sign, request lines, then the request. Each head delete takes the user name.
        Ok(BaseAct.DeleteActVisa2Data(113, 50001, 1, 1))
        Ok(BaseAct.DeleteActMain2Data(113, 50001, 1, 1, "陳志明"))
        Ok(BaseAct.DeleteActVisa1Data(113, 50001, 1))
        Ok(BaseAct.DeleteActMain1Data(113, 50001, 1, "陳志明"))
        Ok(BaseAct.DeleteActVisaData(113, 50001))
        Ok(BaseAct.DeleteActMainData(113, 50001, "陳志明"))
        ' The six counts are added in one query, so a row left in any stage table fails the check.
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM actMain WHERE acmYear = 113 AND acmNo = 50001) + (SELECT COUNT(*) FROM actVisa WHERE acmYear = 113 AND acmNo = 50001) + " &
                                      "(SELECT COUNT(*) FROM actMain1 WHERE acmYear = 113 AND acmNo = 50001) + (SELECT COUNT(*) FROM actVisa1 WHERE acmYear = 113 AND acmNo = 50001) + " &
                                      "(SELECT COUNT(*) FROM actMain2 WHERE acmYear = 113 AND acmNo = 50001) + (SELECT COUNT(*) FROM actVisa2 WHERE acmYear = 113 AND acmNo = 50001)")))
        Web.HttpContext.Current.Response.Flush()
        ' An empty output shows that no step wrote a message to the page.
        Assert.Equal("", WebContext.Output.ToString())
    End Sub
    <Fact>
    Public Sub AnAutoAwardedRequestIsCopiedToItsAwardStage()
        WebContext.Open()
        ' Two requests are added, and only the one with award flag "1" is expected to gain an
        ' award stage.
        AddRequest(50027, autoBid:="1")
        AddRequest(50028)
        ' Only the request flagged for an automatic award gets award 1 with its lines.
        Ok(BaseBidMDL.SaveAutoBidData(113, 50027))
        ' The unflagged request still returns "Y", but the count below shows nothing was written
        ' for it.
        Ok(BaseBidMDL.SaveAutoBidData(113, 50028))
        ' The award copied from the request sits under re-sign 0 as award 1 and keeps the
        ' request's money, memo and flag.
        Assert.Equal("0|1|12000|購買文具|1", Row("SELECT acmNo1, acmNo2, acmMoney, acmMemo, acmAutoBidFlag FROM actMain2 WHERE acmYear = 113 AND acmNo = 50027"))
        ' The copied line keeps line number 1 and the 12000 of the request line.
        Assert.Equal("1|1|12000", Row("SELECT acvNo, acvNo2, acvMoney FROM actVisa2 WHERE acmYear = 113 AND acmNo = 50027 AND acmNo2 = 1"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actMain2 WHERE acmYear = 113 AND acmNo = 50028")))
        ' A re-sign flagged the same way is copied from the re-sign stage.
        Ok(BaseAct.InsertActMain1Data(113, 50027, 1, 4, 1, "2024/04/01", parAcmMoney:=3000, parAcmMemo:="追加", parAcmAutoBidFlag:="1"))
        Ok(BaseAct.InsertActVisa1Data(113, 50027, 1, 1, 1, 113, 4, parAcvPlanCode:="P50001", parAcvMoney:=3000))
        ' The third argument picks re-sign 1 as the source of the copy.
        Ok(BaseBidMDL.SaveAutoBidData(113, 50027, 1))
        Assert.Equal("3000|追加|3000", Row("SELECT M.acmMoney, M.acmMemo, V.acvMoney FROM actMain2 M JOIN actVisa2 V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo AND V.acmNo1 = M.acmNo1 AND V.acmNo2 = M.acmNo2 WHERE M.acmYear = 113 AND M.acmNo = 50027 AND M.acmNo1 = 1"))

        ' Without a re-sign number, only the award under re-sign 0 is removed; the re-sign's award
        ' remains, as the count of 1 shows.
        Ok(BaseBidMDL.DeleteAutoBidData(113, 50027))
        Assert.Equal("1", Row("SELECT COUNT(*) FROM actMain2 WHERE acmYear = 113 AND acmNo = 50027"))
        ' Passing re-sign 1 removes the last award together with its lines.
        Ok(BaseBidMDL.DeleteAutoBidData(113, 50027, 1))
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM actMain2 WHERE acmYear = 113 AND acmNo = 50027) + (SELECT COUNT(*) FROM actVisa2 WHERE acmYear = 113 AND acmNo = 50027)")))
    End Sub

    ' ---------- 2. product, purchase, travel and extra details ----------

    <Fact>
    Public Sub TheProductTravelAndExtraDetailsAreInsertedEditedAndDeleted()
        ' Purchase, product, trip, overtime and payment-purchase rows of case 50002 are written,
        ' edited and deleted, and every step must return "Y".
        WebContext.Open()
        ' Request side: the purchase case, its products and the trip form.
        Ok(BaseAct.InsertActMainProdData(113, 50002, parAcmProdCaseKind:="1", parAcmProdCaseName:="影印機採購", parAcmProdMoney:=80000, parAcmProdCaseDate:="113/05/02"))
        ' The edit renames the case and adds the supplier.
        Ok(BaseAct.EditActMainProdData(113, 50002, parAcmProdCaseKind:="1", parAcmProdCaseName:="影印機租賃", parAcmProdFactory:="大同公司"))
        ' With no stage numbers given, the purchase case is stored under acmNo1 = 0 and acmNo2 =
        ' 0.
        Assert.Equal("影印機租賃|大同公司", Row("SELECT acmProdCaseName, acmProdFactory FROM actMainProd WHERE acmYear = 113 AND acmNo = 50002 AND acmNo1 = 0 AND acmNo2 = 0"))
        Ok(BaseAct.InsertActDtlProdData(113, 50002, 0, 1, "A01", "影印機", parAcdProdUnit:="台", parAcdProdQry:=2, parAcdProdPrice:=30000, parAcdMoney:=60000))
        Assert.Equal("影印機|台|60000", Row("SELECT acdProdName, acdProdUnit, acdMoney FROM actDtlProd WHERE acmYear = 113 AND acmNo = 50002 AND acmNo1 = 0 AND acdNo = 1"))
        ' The stay dates are passed as "113/05/06" and "113/05/07" and come back as 2024 dates.
        Ok(BaseAct.InsertActMainTrlData(113, 50002, parAcmTrlAddr:="台中", parAcmTrlMemo:="出差", parAcmTrlStayFlag:="1", parAcmTrlStaySDate:="113/05/06", parAcmTrlStayEDate:="113/05/07"))
        Assert.Equal("台中|2024/05/06|2024/05/07", Row("SELECT acmTrlAddr, acmTrlStaySDate, acmTrlStayEDate FROM actMainTrl WHERE acmYear = 113 AND acmNo = 50002"))

        ' Payment side: the overtime lines and the purchase of payment 113/1.
        Ok(BaseAct.InsertActPayDtlExtraData(113, 50002, 113, 1, 1, parActExtUserNo:="U5002", parAcdExtHD1:=2, parAcdExtHD2:=3, parAcdExtHour:=5, parAcdExtPrice:=200, parAcdMoney:=1000, parAcvNo:=1))
        ' The overtime line keeps both hour counts, their total of 5 and the money as passed; 5
        ' hours at 200 gives the 1000.
        Assert.Equal("U5002|2|3|5|1000", Row("SELECT actExtUserNo, acdExtHD1, acdExtHD2, acdExtHour, acdMoney FROM actPayDtlExtra WHERE acmYear = 113 AND acmNo = 50002 AND acdNo = 1"))
        Ok(BasePayMDL.InsertActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1, parAcmProdCaseName:="影印機租賃", parAcmProdMoney:=55000))
        ' This edit passes no money, and the check below shows the insert's 55000 is kept.
        Ok(BasePayMDL.EditActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1, parAcmProdCaseName:="影印機租賃", parAcmProdFactory:="大同公司"))
        Assert.Equal("影印機租賃|55000|大同公司", Row("SELECT acmProdCaseName, acmProdMoney, acmProdFactory FROM actPayProd WHERE acmYear = 113 AND acmNo = 50002 AND acpPayYear = 113 AND acpPayNo = 1"))
        ' The second edit passes both money and memo, and both replace the stored values.
        Ok(BasePayMDL.EditActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1, parAcmProdCaseName:="影印機租賃", parAcmProdFactory:="大同公司", parAcmProdMoney:=52000, parAcmProdMemo:="議價"))
        Assert.Equal("52000|議價", Row("SELECT acmProdMoney, acmProdMemo FROM actPayProd WHERE acmYear = 113 AND acmNo = 50002 AND acpPayYear = 113 AND acpPayNo = 1"))
        ' The payment's product line under payment 113/1 is found below by acdNo 1.
        Ok(BasePayMDL.InsertActPayDtlProdData(113, 50002, 113, 1, parAcdNo:=1, parAcdProdName:="影印機", parAcdProdQry:=2, parAcdMoney:=50000))
        Assert.Equal("影印機|50000", Row("SELECT acdProdName, acdMoney FROM actPayDtlProd WHERE acmYear = 113 AND acmNo = 50002 AND acdNo = 1"))

        ' Payment-side rows are deleted first, then the overtime, trip, product lines and finally
        ' the purchase case.
        Ok(BasePayMDL.DeleteActPayDtlProdData(113, 50002, 113, 1))
        Ok(BasePayMDL.DeleteActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1))
        Ok(BaseAct.DeleteActPayDtlExtraData(113, 50002, 113, 1))
        Ok(BaseAct.DeleteActMainTrlData(113, 50002))
        Ok(BaseAct.DeleteActDtlProdData(113, 50002))
        Ok(BaseAct.DeleteActMainProdData(113, 50002))
        ' Each of the six tables is checked separately for rows of case 50002.
        For Each t In {"actMainProd", "actDtlProd", "actMainTrl", "actPayDtlExtra", "actPayProd", "actPayDtlProd"}
            Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM " & t & " WHERE acmYear = 113 AND acmNo = 50002")))
        Next
        Web.HttpContext.Current.Response.Flush()
        Assert.Equal("", WebContext.Output.ToString())
    End Sub

    ' ---------- 3. payment ----------

    ''' <summary>Request 113/acmNo of one line (plan P50001, outlay O50001, 12000) with the given auto flags, as the request page saves it.</summary>
    Private Shared Sub AddRequest(ByVal acmNo As Integer, Optional ByVal autoPrePay As String = Nothing, Optional ByVal autoBid As String = Nothing, Optional ByVal bgtKindSet As String = Nothing)
        ' The word number is "113" joined with the case number, so 50003 gets "11350003"; later
        ' steps look cases up by it.
        Ok(BaseAct.InsertActMainData(113, acmNo, "K1", 3, 5, "2024/03/05", parAcmBgtUnitNo:="D50001", parAcmWordNum:="113" & acmNo, parAcmMarkDate:="113/03/05",
                                     parAcmMoney:=12000, parAcmMemo:="購買文具", parAcmCreateUser:="王小明", parAcmAutoPrePayFlag:=autoPrePay, parAcmAutoBidFlag:=autoBid))
        ' One line of 12000 with source "1A"; the budget-kind argument may be Nothing.
        Ok(BaseAct.InsertActVisaData(113, acmNo, 1, 113, 3, parAcvPlanCode:="P50001", parAcvOutlayYear:=113, parAcvOutlayCode:="O50001", parAcvBgtSourceCode:="1A", parAcvMoney:=12000,
                                     parAcvBgtDepCode:="D50001", parAcvBgtKindSet:=bgtKindSet))
    End Sub

    ''' <summary>
    ''' A payment head, its line and its GBA row are written, read back, edited and deleted.
    ''' </summary>
    <Fact>
    Public Sub APaymentWithItsLinesIsInsertedEditedAndDeleted()
        WebContext.Open()
        AddRequest(50003)
        ' Payment 113/1 is kind 2 for 5000, with the mark date passed as "113/04/02".
        Ok(BasePayMDL.InsertActPayData(113, 50003, 113, 1, 4, 2, "2024/04/02", parAcpPayKind:="2", parAcpBgtUnitNo:="D50001", paracpMarkDate:="113/04/02",
                                       parAcpMoney:=5000, parAcpMemo:="四月份支付", parAcpCreateUser:="陳志明"))
        ' The line insert's result is not passed to Ok; the query below checks its effect instead.
        BasePayMDL.InsertActPayVisaData(113, 50003, 113, 1, 1, 0, 0, 0, 0, 1, 50003, parAcvPlanCode:="P50001", parAcvOutlayCode:="O50001", parAcvMoney:=5000, parAcvBgtDepCode:="D50001")
        ' The GBA row repeats the line's plan, outlay year 113, outlay code and source "1A".
        Ok(BasePayMDL.InsertPayVisaGBA(113, 50003, 113, 1, 1, 0, 0, 0, 0, 1, "P50001", 113, "O50001", "1A", "1", "0", 50003))
        Assert.Equal("2|2024/04/02|5000|四月份支付|陳志明", Row("SELECT acpPayKind, acpMarkDate, acpMoney, acpMemo, acpCreateUser FROM actPay WHERE acmYear = 113 AND acmNo = 50003 AND acpPayNo = 1"))
        Assert.Equal("P50001|O50001|5000|D50001", Row("SELECT acvPlanCode, acvOutlayCode, acvMoney, acvBgtDepCode FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50003 AND acpPayNo = 1 AND acvNo = 1"))
        Assert.Equal("P50001|113|1A", Row("SELECT acvPlanCode, acvOutlayYear, acvBgtSourceCode FROM actPayVisaGBA WHERE acmYear = 113 AND acmNo = 50003 AND acpPayNo = 1"))
        ' The case is found by its number or word number, and its kind-2 payment with it.
        Assert.Equal("購買文具", BasePayMDL.ActMainData(113, "11350003").Rows(0)("acmMemo"))
        ' The same case is read here by its integer number instead of its word number.
        Assert.Equal(12000D, CDec(BasePayMDL.ActMainData(113, 50003).Rows(0)("acmMoney")))
        ' Single fails unless exactly one kind-2 payment is found for the word number.
        Assert.Equal(5000D, CDec(BasePayMDL.CheckHaveActPayData(113, "11350003").Rows.Cast(Of DataRow).Single()("acpMoney")))

        Ok(BasePayMDL.EditActPayData(113, 50003, 113, 1, 4, 3, "2024/04/03", parAcpPayKind:="2", parAcpMoney:=4500, parAcpMemo:="四月份支付二", parAcpModifyUser:="林美華"))
        ' The line edit takes its fields by position. Nothing and 0 fill the fields this test
        ' leaves unset, and the memo "文具" and 4500 are the values checked below.
        BasePayMDL.EditActPayVisaData(113, 50003, 113, 1, 1, 0, 0, 0, 0, 1, 50003, "P50001", 0, "O50001", "1A", Nothing, Nothing, "0", 0, 4500, Nothing, "文具",
                                      Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing)
        Web.HttpContext.Current.Response.Flush()
        ' The line edit's result is not checked, so an empty page output is checked instead to
        ' show it wrote no message.
        Assert.Equal("", WebContext.Output.ToString())
        ' acpPayDay is 3, the day passed to the edit.
        Assert.Equal("3|4500|四月份支付二|林美華", Row("SELECT acpPayDay, acpMoney, acpMemo, acpModifyUser FROM actPay WHERE acmYear = 113 AND acmNo = 50003 AND acpPayNo = 1"))
        Assert.Equal("4500|文具|1A", Row("SELECT acvMoney, acvMemo, acvBgtSourceCode FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50003 AND acpPayNo = 1 AND acvNo = 1"))

        ' On one shared command and transaction each delete sends only its own parameters.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The command starts with empty text and goes to both deletes together with the same
            ' connection and transaction.
            Dim cm As New SqlCommand("", cn, trans)
            Ok(BasePayMDL.DeletePayVisaGBA(113, 50003, 113, 1, parAcvNo:=2, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            Ok(BasePayMDL.DeletePayVisaGBA(113, 50003, 113, 1, parAcvNo:=1, parSqlCm:=cm, parTrans:=trans, parCn:=cn))
            trans.Commit()
        End Using
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actPayVisaGBA WHERE acmYear = 113 AND acmNo = 50003")))
        ' A delete with nothing left to remove still returns "Y".
        Ok(BasePayMDL.DeletePayVisaGBA(113, 50003, 113, 1))
        BasePayMDL.DeleteActPayVisaData(113, 50003, 113, 1)
        ' The head goes last, after its lines and GBA rows, and the delete takes the user name.
        Ok(BasePayMDL.DeleteActPayData(113, 50003, 113, 1, "林美華"))
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM actPay WHERE acmYear = 113 AND acmNo = 50003) + (SELECT COUNT(*) FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50003) + " &
                                      "(SELECT COUNT(*) FROM actPayVisaGBA WHERE acmYear = 113 AND acmNo = 50003)")))
    End Sub

    <Fact>
    Public Sub AnAutoPrepaidRequestGetsItsTemporaryPaymentAndACarriedOverLineItsBudgetKind()
        WebContext.Open()
        ' Request 50004 has the prepay flag and line budget kind K5004; request 50005 has neither.
        AddRequest(50004, autoPrePay:="1", bgtKindSet:="K5004")
        AddRequest(50005)

        ' Only the request flagged for automatic prepayment is copied, as payment 113/1 of prepaid lines.
        Ok(BasePayMDL.SaveAutoTempPay(113, 50004))
        ' The unflagged request also returns "Y", yet no payment is written for it.
        Ok(BasePayMDL.SaveAutoTempPay(113, 50005))
        ' The temporary payment is kind "0" and copies the request's budget unit, money, memo and
        ' prepay flag.
        Assert.Equal("0|D50001|12000|購買文具|1", Row("SELECT acpPayKind, acpBgtUnitNo, acpMoney, acpMemo, acmAutoPrePayFlag FROM actPay WHERE acmYear = 113 AND acmNo = 50004 AND acpPayYear = 113 AND acpPayNo = 1"))
        ' The copied line keeps the plan, outlay, money and budget department and is marked as
        ' prepaid.
        Assert.Equal("P50001|O50001|12000|1|D50001", Row("SELECT acvPlanCode, acvOutlayCode, acvMoney, acvPrePayFlag, acvBgtDepCode FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50004 AND acpPayNo = 1 AND acvSubNo = 1"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actPay WHERE acmYear = 113 AND acmNo = 50005")))

        ' A line carried over to payment 2 takes the budget kind of its request line.
        BasePayMDL.InsertActPayVisaDataForCarryOver(113, 50004, 113, 2, 1, 0, 0, 0, 0, 1, 50004, parAcvPlanCode:="P50001", parAcvMoney:=3000)
        CarryOverFun.UpdateAcvBgtKindSetByActPayVisa(113, 50004, 113, 2)
        Assert.Equal("K5004|1|3000", Row("SELECT acvBgtKindSet, acvAutoTRFlag, acvMoney FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50004 AND acpPayNo = 2"))

        ' Removing the temporary payment leaves the case with no payment head but one line, which
        ' the counts below check.
        Ok(BasePayMDL.DeleteAutoTempPay(113, 50004))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actPay WHERE acmYear = 113 AND acmNo = 50004")))
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50004")))
    End Sub

    ' ---------- 4. pass and ready flags ----------

    <Fact>
    Public Sub TheApprovalsOfARequestAndItsPaymentAreStamped()
        WebContext.Open()
        AddRequest(50006)
        ' A purchase case is needed because the secretary's approval below is stored on it.
        Ok(BaseAct.InsertActMainProdData(113, 50006, parAcmProdCaseName:="影印機採購"))
        ' The table to stamp is passed by name, and the user carries the "-(代)" mark.
        Ok(BaseAct.UpdateAccPassFlag("actMain", 113, 50006, "1", "2024/04/01", "U5001-(代)", 11000, parAcmPassMemo:="同意", parAcmPassDTime:="2024/04/01 09:30"))
        Ok(BaseAct.UpdateAcmUnitPassFlag("actMain", 113, 50006, "1", "2024/03/30", "U5002-(代)", 11500, parAcmUnitPassDTime:="2024/03/30 16:00"))
        ' The pass fields keep "U5002-(代)", but acmModifyUser is "U5002" with the mark removed;
        ' the dates and times are stored as given.
        Assert.Equal("1|2024/04/01|2024/04/01 09:30|U5001-(代)|11000|同意|1|2024/03/30|U5002-(代)|11500|U5002",
                     Row("SELECT acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, acmPassMoney, acmPassMemo, acmUnitPassFlag, acmUnitPassDate, acmUnitPassUser, acmUnitPassMoney, acmModifyUser FROM actMain WHERE acmYear = 113 AND acmNo = 50006"))
        ' The secretary's approval goes to the purchase case; the request keeps who did it, without the "-(代)" mark.
        Ok(BaseAct.UpdateSecrearyFlag(113, 50006, 0, "1", "U5003-(代)", "2024/04/02", 10000, "可", parAcmPassDTime:="2024/04/02 10:00"))
        Assert.Equal("1|U5003-(代)|2024/04/02|10000|可", Row("SELECT acmProdAssFlag, acmProdAssUser, acmProdAssDate, acmProdAssMoney, acmProdAssMemo FROM actMainProd WHERE acmYear = 113 AND acmNo = 50006"))
        ' The modify time is the pass time given to the secretary call.
        Assert.Equal("U5003|2024/04/02 10:00", Row("SELECT acmModifyUser, acmModifyDTime FROM actMain WHERE acmYear = 113 AND acmNo = 50006"))

        Ok(BasePayMDL.InsertActPayData(113, 50006, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=5000, parAcpCreateUser:="陳志明"))
        BasePayMDL.InsertActPayVisaData(113, 50006, 113, 1, 1, 0, 0, 0, 0, 1, 50006, parAcvPlanCode:="P50001", parAcvMoney:=5000)
        ' The payment pass date "113/04/03" is stored as 2024/04/03, together with batch 7 and the
        ' memo.
        Ok(BasePayMDL.UpdateAccPassFlag("actPay", 113, 50006, 113, 1, "1", "113/04/03", 5000, 7, "付款", "U5001", parAcpPassDTime:="2024/04/03 11:00"))
        Ok(BasePayMDL.UpdateAcpUnitPassFlag("actPay", 113, 50006, "1", "113/04/02", "U5002", 5000, parAcpPayYear:=113, parAcpPayNo:=1))
        Ok(BasePayMDL.UpdatePassMoney("actPayVisa", "1", 113, 50006, 1, 0, 0, 0, 0, 113, 1, 1, parAcvPassMoney:=4800))
        Assert.Equal("1|2024/04/03|U5001|5000|7|付款|1|2024/04/02|U5002|5000", Row("SELECT acpPassFlag, acpPassDate, acpPassUser, acpPassMoney, acpPassBat, acpPassMemo, " &
                                                                                   "acpUnitPassFlag, acpUnitPassDate, acpUnitPassUser, acpUnitPassMoney FROM actPay WHERE acmYear = 113 AND acmNo = 50006 AND acpPayNo = 1"))
        Assert.Equal("4800", Row("SELECT acvPassMoney FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50006 AND acpPayNo = 1"))
        ' Two updates on one shared command and transaction: the second sends only its own parameters.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' Both updates share one command, connection and transaction, as the payment delete
            ' test does.
            Dim cm As New SqlCommand("", cn, trans)
            Ok(BasePayMDL.UpdatePassMoney("actPayVisa", "1", 113, 50006, 1, 0, 0, 0, 0, 113, 1, 1, parAcvPassMoney:=4700, parCn:=cn, parSqlCm:=cm, parTrans:=trans))
            Ok(BasePayMDL.UpdatePassMoney("actPayVisa", "1", 113, 50006, 1, 0, 0, 0, 0, 113, 1, 1, parAcvPassMoney:=4600, parCn:=cn, parSqlCm:=cm, parTrans:=trans))
            trans.Commit()
        End Using
        ' 4600 is the second call's value; the first call's 4700 parameter did not carry over into
        ' the second statement.
        Assert.Equal("4600", Row("SELECT acvPassMoney FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50006 AND acpPayNo = 1"))
        ' A flag other than "1" takes the approval back.
        Ok(BasePayMDL.UpdateAcpUnitPassFlag("actPay", 113, 50006, "0", "", "U5002", parAcpPayYear:=113, parAcpPayNo:=1))
        ' Flag "0" clears the pass money to null even though 4800 is passed.
        Ok(BasePayMDL.UpdatePassMoney("actPayVisa", "0", 113, 50006, 1, 0, 0, 0, 0, 113, 1, 1, parAcvPassMoney:=4800))
        ' The user "U5002" was passed, yet both the date and the user are null after the approval
        ' is taken back.
        Assert.Equal("0|-|-", Row("SELECT acpUnitPassFlag, acpUnitPassDate, acpUnitPassUser FROM actPay WHERE acmYear = 113 AND acmNo = 50006 AND acpPayNo = 1"))
        Assert.Equal("-", Row("SELECT acvPassMoney FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50006 AND acpPayNo = 1"))

        ' Payment kind by the case's word number, on the payment and, with the main flag, on the request.
        BasePayMDL.UpdateAcpProdVisaKind(113, "11350006", 1, "2", "林美華", "1")
        ' The last argument "1" also writes kind 2 on the request; the payment gets kind 2 and the
        ' modify user.
        Assert.Equal("2|林美華|2", Row("SELECT P.acpProdVisaKind, P.acpModifyUser, M.acmProdVisaKind FROM actPay P JOIN actMain M ON M.acmYear = P.acmYear AND M.acmNo = P.acmNo WHERE P.acmYear = 113 AND P.acmNo = 50006"))
    End Sub

    <Fact>
    Public Sub ARequestIsSettledWhenItsPaymentsUseUpItsLines()
        WebContext.Open()
        AddRequest(50007)
        Ok(BasePayMDL.InsertActPayData(113, 50007, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=5000))
        ' Prepay flag "0" marks the line as an actual payment, not a prepayment.
        BasePayMDL.InsertActPayVisaData(113, 50007, 113, 1, 1, 0, 0, 0, 0, 1, 50007, parAcvPlanCode:="P50001", parAcvMoney:=5000, parAcvPrePayFlag:="0")

        ' 12000 requested, 5000 paid: not settled.
        BasePayMDL.UpdateMyFinalFlag(113, "11350007", "1", "113/05/01")
        Assert.Equal("0|-", Row("SELECT acmFinalKind, acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 50007"))
        ' Paid in full: settled on the given date, kept inside the case's year.
        BasePayMDL.InsertActPayVisaData(113, 50007, 113, 2, 1, 0, 0, 0, 0, 1, 50007, parAcvPlanCode:="P50001", parAcvMoney:=7000, parAcvPrePayFlag:="0")
        ' The second head is written after its line. Payments 1 and 2 together pay 5000 + 7000 =
        ' 12000.
        Ok(BasePayMDL.InsertActPayData(113, 50007, 113, 2, 5, 2, "2024/05/02", parAcpMoney:=7000))
        ' "114/01/05" lies past the case's year, so 2024/12/31, the last day of year 113, is
        ' stored.
        BasePayMDL.UpdateMyFinalFlag(113, "11350007", "1", "114/01/05")
        Assert.Equal("1|2024/12/31", Row("SELECT acmFinalKind, acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 50007"))
    End Sub

    <Fact>
    Public Sub ASecondLevelLineCountsOnlyUnderItsOwnFirstLevelLine()
        WebContext.Open()
        AddRequest(50661)
        ' Line 1 goes down to a second level and is paid there; line 2 stops at its first level.
        Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 50661, 2, 5000)")
        Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvMoney) VALUES (113, 50661, 1, 1, 1, 3000), (113, 50661, 2, 1, 1, 5000)")
        Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvMoney) VALUES (113, 50661, 1, 1, 1, 1, 1, 3000)")
        Ok(BasePayMDL.InsertActPayData(113, 50661, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=3000))
        BasePayMDL.InsertActPayVisaData(113, 50661, 113, 1, 1, 1, 1, 1, 1, 1, 50661, parAcvMoney:=3000, parAcvPrePayFlag:="0")
        ' Line 2 is still unpaid: not settled.
        BasePayMDL.UpdateMyFinalFlag(113, "11350661", "1", "113/05/01")
        Assert.Equal("0|-", Row("SELECT acmFinalKind, acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 50661"))
        BasePayMDL.InsertActPayVisaData(113, 50661, 113, 1, 2, 1, 1, 0, 0, 2, 50661, parAcvMoney:=5000, parAcvPrePayFlag:="0")
        BasePayMDL.UpdateMyFinalFlag(113, "11350661", "1", "113/05/01")
        ' With both lines paid, the case is settled on the given date, 2024/05/01, which lies
        ' inside year 113.
        Assert.Equal("1|2024/05/01", Row("SELECT acmFinalKind, acmFinalDate FROM actMain WHERE acmYear = 113 AND acmNo = 50661"))
    End Sub

    <Fact>
    Public Sub TheReadyFlagsFollowTheStageTable()
        WebContext.Open()
        AddRequest(50008)
        ' The accountant passes the request; the payment is not passed yet.
        Ok(BaseAct.UpdateAccPassFlag("actMain", 113, 50008, "1", "2024/04/01", "U5001"))
        Ok(BasePayMDL.InsertActPayData(113, 50008, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=5000))
        ' The stage lists the kinds that are ready: kind K1 once the accountant passed it.
        Db.Exec("INSERT INTO actMainStage (UseID, UseName, acmKidNum, acmAccPass) VALUES ('50008', N'會計已審', 'K1', '1')")
        ' Both stage tables say that kind K1 is ready once the accountant has passed it; UseID
        ' holds the case number as text.
        Db.Exec("INSERT INTO actPayStage (UseID, UseName, acmKidNum, acmAccPass) VALUES ('50008', N'會計已審', 'K1', '1')")

        ' Each call takes the stage table and the table whose ready flag it sets.
        BaseAct.UpdateActReadyFlag("actMainStage", "actMain", 113, 50008)
        BaseAct.UpdatePayReadyFlag("actPayStage", "actPay", 113, 50008)
        ' "1|0" means the passed request is ready and the payment is not.
        Assert.Equal("1|0", Row("SELECT M.acmReadyFlag, P.acpReadyFlag FROM actMain M JOIN actPay P ON P.acmYear = M.acmYear AND P.acmNo = M.acmNo WHERE M.acmYear = 113 AND M.acmNo = 50008"))

        ' Once the payment is passed too it is ready; the request taken back is not.
        Ok(BasePayMDL.UpdateAccPassFlag("actPay", 113, 50008, 113, 1, "1", "113/04/03", parAcpPassUser:="U5001"))
        ' Flag "0" with no date takes back the request's approval.
        Ok(BaseAct.UpdateAccPassFlag("actMain", 113, 50008, "0", Nothing, "U5001"))
        BaseAct.UpdateActReadyFlag("actMainStage", "actMain", 113, 50008)
        BaseAct.UpdatePayReadyFlag("actPayStage", "actPay", 113, 50008)
        Assert.Equal("0|1", Row("SELECT M.acmReadyFlag, P.acpReadyFlag FROM actMain M JOIN actPay P ON P.acmYear = M.acmYear AND P.acmNo = M.acmNo WHERE M.acmYear = 113 AND M.acmNo = 50008"))
        Web.HttpContext.Current.Response.Flush()
        Assert.Equal("", WebContext.Output.ToString())
    End Sub

    ' ---------- 5. generic insert, update and delete ----------

    <Fact>
    Public Sub TheGenericStatementTakesItsColumnsFromTheParameterNames()
        WebContext.Open()
        ' Each parameter name is "@par" followed by the column name, so "@parAcmTrlAddr" fills
        ' acmTrlAddr.
        Dim ps As New ToolsFun.DbClass.ParameterCollection From {
            New SqlParameter("@parAcmYear", 113), New SqlParameter("@parAcmNo", 50009), New SqlParameter("@parAcmTrlAddr", "高雄"), New SqlParameter("@parAcmTrlMemo", "會議")}
        ' With no method given, the call inserts a row into actMainTrl.
        Ok(BaseAct.SQLMDLFun(ps, "actMainTrl"))
        Assert.Equal("高雄|會議", Row("SELECT acmTrlAddr, acmTrlMemo FROM actMainTrl WHERE acmYear = 113 AND acmNo = 50009"))

        ' "@parOld..." parameters find the row; the others are set.
        ps = New ToolsFun.DbClass.ParameterCollection From {
            New SqlParameter("@parAcmTrlAddr", "屏東"), New SqlParameter("@parOldAcmYear", 113), New SqlParameter("@parOldAcmNo", 50009)}
        ' Only acmTrlAddr changes; acmTrlMemo keeps "會議", as the next check shows.
        Ok(BaseAct.SQLMDLFun(ps, "actMainTrl", BaseAct.MDLMethod.Update))
        Assert.Equal("屏東|會議", Row("SELECT acmTrlAddr, acmTrlMemo FROM actMainTrl WHERE acmYear = 113 AND acmNo = 50009"))

        ' A delete reads only the "@parOld..." ones.
        ps = New ToolsFun.DbClass.ParameterCollection From {
            New SqlParameter("@parAcmTrlAddr", "台東"), New SqlParameter("@parOldAcmYear", 113), New SqlParameter("@parOldAcmNo", 50009)}
        Ok(BaseAct.SQLMDLFun(ps, "actMainTrl", BaseAct.MDLMethod.Delete))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM actMainTrl WHERE acmYear = 113 AND acmNo = 50009")))
    End Sub

    ' ---------- 6. list queries ----------

    Private Shared codesSeeded As Boolean

    ''' <summary>The plan, outlay, source and department names the lists show.</summary>
    Private Shared Sub SeedCodes()
        ' codesSeeded is Shared, so the seed rows are written once per run even though two tests
        ' call this method.
        If codesSeeded Then Return
        codesSeeded = True
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', 'P50001', N'文具採購計畫')")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'O50001', N'業務費')")
        Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D50001', N'總務科')")
    End Sub

    <Fact>
    Public Sub TheListsShowARequestWithItsStagesAndPayments()
        WebContext.Open()
        SeedCodes()
        AddRequest(50010)
        ' Re-sign 1 is 3000 with kind K1 and work unit D50001.
        Ok(BaseAct.InsertActMain1Data(113, 50010, 1, 4, 1, "2024/04/01", parAcmKidNum:="K1", parAcmMoney:=3000, parAcmMemo:="追加", parAcmWorkUnitNo:="D50001"))
        Ok(BaseAct.InsertActVisa1Data(113, 50010, 1, 1, 1, 113, 4, parAcvPlanCode:="P50001", parAcvOutlayYear:=113, parAcvOutlayCode:="O50001", parAcvMoney:=3000))
        ' Payment 113/1 is 5000 with budget unit D50001.
        Ok(BasePayMDL.InsertActPayData(113, 50010, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=5000, parAcpBgtUnitNo:="D50001"))
        BasePayMDL.InsertActPayVisaData(113, 50010, 113, 1, 1, 0, 0, 0, 0, 1, 50010, parAcvPlanCode:="P50001", parAcvOutlayYear:=113, parAcvOutlayCode:="O50001", parAcvMoney:=5000)
        ' A supplement signed under the request's number.
        AddRequest(50011)
        ' The source word number ties 50011 to the word number of 50010, so 50011 lists as its
        ' supplement.
        Db.Exec("UPDATE actMain SET acmSourWordNum = '11350010' WHERE acmYear = 113 AND acmNo = 50011")

        ' The request list: the case, its name of department, and how many stages and payments it has.
        Dim main As DataRow = BaseAct.GetAllActMainDT(113, parAcmNo:=50010).Rows.Cast(Of DataRow).Single()
        ' One re-sign and one payment give counters of 1 and 1; BgtDepName is the name of D50001,
        ' and the top word number is the case's own.
        Assert.Equal("11350010|12000|總務科|1|1|11350010", String.Join("|", main("acmWordNum"), Text(main("acmMoney")), main("BgtDepName"), main("M1Counter"), main("PCounter"), main("TopWordNum")))
        ' The re-sign list (stage 2) shows re-sign 1 with its own money.
        Dim resign As DataRow = BaseAct.GetAllActMainDT(113, parAcmNo:=50010, parVisaStageFlag:="2").Rows.Cast(Of DataRow).Single()
        ' DepName is the name of the re-sign's work unit, D50001.
        Assert.Equal("1|3000|追加|總務科", String.Join("|", resign("acmNo1"), Text(resign("acmMoney")), resign("acmMemo"), resign("DepName")))
        ' The lines with their code names and what is left of them.
        Dim line As DataRow = BaseAct.GetActVisaDT(113, 50010).Rows.Cast(Of DataRow).Single()
        ' The names come from the seeded code rows, and 9000 equals 12000 less the 3000 of re-sign
        ' 1.
        Assert.Equal("文具採購計畫|業務費|總務科|12000|9000", String.Join("|", line("PlanName"), line("OulName"), line("acvBgtDepName"), Text(line("acvMoney")), Text(line("VisaMoneyLeft"))))
        Dim line1 As DataRow = BaseAct.GetActVisa1DT(113, 50010).Rows.Cast(Of DataRow).Single()
        ' The re-sign line carries the work unit of its head.
        Assert.Equal("1|文具採購計畫|3000|D50001", String.Join("|", line1("acvNo1"), line1("PlanName"), Text(line1("acvMoney")), line1("acmWorkUnitNo")))
        ' The visa list shows the same money and counters as the request list.
        Assert.Equal("12000|1|1", String.Join("|", BaseAct.GetAllVisaDT(113, parAcmNo:=50010).Rows.Cast(Of DataRow).Select(Function(r) Text(r("acmMoney")) & "|" & r("M1Counter") & "|" & r("PCounter"))))
        ' The payment lines of payment 113/1 with the payment's head.
        Dim pay As DataRow = BasePayDT.GetAllPayVisaDT(113, 50010, 50010, parAcpPayYear:=113, parAcpPayNo:=1).Rows.Cast(Of DataRow).Single()
        ' The year 113 and month 3 match those given to the request line in AddRequest.
        Assert.Equal("5000|5000|總務科|業務費|113|3", String.Join("|", Text(pay("acvMoney")), Text(pay("acpMoney")), pay("acpBgtDepName"), pay("OulName"), pay("acvBgtYear"), pay("acvBgtMonth")))
        ' The supplements signed under the request's number.
        Assert.Equal("補簽號共有：11350011", BaseActDT.GetAllAcmWordNum("11350010"))
        ' A case with no supplements under its word number gives an empty string.
        Assert.Equal("", BaseActDT.GetAllAcmWordNum("11350011"))
    End Sub

    <Fact>
    Public Sub TheRemainderQueryListsTheLinesAndWhatIsLeftOfThem()
        WebContext.Open()
        AddRequest(50012)
        Ok(BasePayMDL.InsertActPayData(113, 50012, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=5000))
        BasePayMDL.InsertActPayVisaData(113, 50012, 113, 1, 1, 0, 0, 0, 0, 1, 50012, parAcvPlanCode:="P50001", parAcvOutlayYear:=113, parAcvOutlayCode:="O50001", parAcvMoney:=5000)

        ' The page binds the dates, the year and the word number to the query text.
        Dim dt As New DataTable
        ' The text is built from the end date, start date, year and word number, yet it still
        ' refers to @SDate, @EDate, @acmYear and @parAcmWordNum, which are bound next.
        Using cn = Db.Connection(), cm As New SqlCommand(BaseCode.NewBaseSQL("2024/12/31", "2024/01/01", 113, parAcmWordNum:="11350012"), cn)
            cm.Parameters.AddWithValue("@SDate", "2024/01/01")
            cm.Parameters.AddWithValue("@EDate", "2024/12/31")
            cm.Parameters.AddWithValue("@acmYear", 113)
            cm.Parameters.AddWithValue("@parAcmWordNum", "11350012")
            ' Two rows are expected: the 5000 payment line, and the request line's remaining 7000,
            ' which is 12000 less 5000.
            Call New SqlDataAdapter(cm).Fill(dt)
        End Using
        ' The payment line (kind 11) and what is left of the request line (kind 1, last used by a payment).
        Assert.Equal("1:11:5000:5000|1:1:7000:11", String.Join("|", dt.Select("", "acvMoney_Kind Desc").Select(Function(r) String.Join(":", r("acvNo"), r("acvMoney_Kind"), Text(r("acvMoney")), If(CInt(r("acvMoney_Kind")) = 11, Text(r("PVMoney")), Text(r("acvMoney_ResFlag")))))))
    End Sub

    ' ---------- 7. numbering ----------

    <Fact>
    Public Sub WordNumbersAreHandedOutPerYearAndAClashIsRenumbered()
        ' Word numbers are handed out per year; a clash moves a case to the next free number and
        ' saves it there.
        WebContext.Open()
        ' Year 150 holds only these requests, so the numbers of the year are the test's own.
        Assert.Equal("15000001", BasicActFun.GetNewWordNum(150))
        ' The word number 15000001 is year 150 followed by sequence 00001; case 50013 takes it
        ' with work user U5001.
        Ok(BaseAct.InsertActMainData(150, 50013, "K1", 3, 5, "2061/03/05", parAcmWordNum:="15000001", parAcmWorkUserNo:="U5001", parAcmMarkDate:="150/03/05"))
        ' Case 50014 jumps to sequence 9, so numbers 2 to 8 stay unused.
        Ok(BaseAct.InsertActMainData(150, 50014, "K2", 3, 6, "2061/03/06", parAcmWordNum:="15000009", parAcmWordNumSubNo:=0, parAcmMarkDate:="150/03/06"))
        ' The next number is the highest, 15000009, plus one, so the gap is not filled.
        Assert.Equal("15000010", BasicActFun.GetNewWordNum(150))
        ' GetAcmWordNum gives the same next number as GetNewWordNum.
        Assert.Equal("15000010", BaseAct.GetAcmWordNum(150))
        ' The same person's open request of the same kind keeps its number; another kind gets a new one.
        Assert.Equal("15000001", BasicActFun.GetNewAcmWordNum("U5001", "K1", parAcmMarkDateStr:="150/03/31", parAcmYear:=150))
        Assert.Equal("15000010", BasicActFun.GetNewAcmWordNum("U5001", "K9", parAcmMarkDateStr:="150/03/31", parAcmYear:=150))
        ' Sub-numbers under one word number.
        Assert.Equal(1, BasicActFun.GetNewWordNumSubNo("15000001", 150))
        ' The sub-number of 50013's own word number comes back as the text "0", while
        ' GetNewWordNumSubNo returns an integer.
        Assert.Equal("0", BaseAct.GetAcmWordNumSubNo(150, 50013, "15000001"))

        ' Request 50014 taking the number of 50013 is given the next free one, saved on it.
        Dim word As String = "15000001"
        ' word is passed by reference: the clash returns "1" and rewrites word from 15000001 to
        ' 15000010.
        Assert.Equal("1", BasicActFun.ChkAcmWordNum(word, 150, 50014))
        Assert.Equal("15000010", word)
        Assert.Equal("15000010", Db.Value("SELECT acmWordNum FROM actMain WHERE acmYear = 150 AND acmNo = 50014"))
        ' Its own number is no clash.
        Assert.Equal("0", BasicActFun.ChkAcmWordNum(word, 150, 50014))
        ' The second argument is left out; a word number no case uses returns Nothing.
        Assert.Null(BasicActFun.ChkExistAcmWordNum("15000099", , 50014, 150))
    End Sub

    <Fact>
    Public Sub TheNextStageAndPaymentNumbersFollowTheHighestOfTheCase()
        WebContext.Open()
        AddRequest(50015)
        ' This builds re-sign 2, award 3 under it, payment 4 under it, and partial payment 6 under
        ' payment 4.
        Ok(BaseAct.InsertActMain1Data(113, 50015, 2, 4, 1, "2024/04/01"))
        Ok(BaseAct.InsertActMain2Data(113, 50015, 2, 3, 4, 10, "2024/04/10"))
        Ok(BasePayMDL.InsertActPayData(113, 50015, 113, 4, 4, 2, "2024/04/02", parAcmNo1:=2))
        Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1) VALUES (113, 50015, 113, 4, 6)")
        ' Each next number is the highest in the case plus one: re-sign 2 gives 3, and award 3
        ' gives 4.
        Assert.Equal(3, BaseActVal.GetMaxAcmNo1Val(113, 50015))
        Assert.Equal(4, BaseActVal.GetMaxAcmNo2Val(113, 50015, 2))
        ' Payment 4 gives 5, which both variants return as text.
        Assert.Equal("5", BasePayVal.GetNewPayNoVal(113, 50015, 113))
        Assert.Equal("5", BasePayVal.GetNewPayNoVal2(113, 50015, 113))
        ' Partial payment 6 under payment 4 gives 7.
        Assert.Equal(7, BasePayVal.GetMaxAcpPayNo1Val(113, 50015, 113, 4))
        Dim nextPart As DataRow = BasePayDT.GetMaxAcpPayNo1DT(113, 50015, 113, 4).Rows(0)
        Assert.Equal("7|2", nextPart("acpPayNo") & "|" & nextPart("PCounter"))
        Dim next1 As DataRow = BasePayDT.GetMaxAcpPayNoDT(113, 50015).Rows(0)
        Assert.Equal("5|2", next1("acpPayNo") & "|" & next1("PCounter"))
        ' Some keys are passed as text; payment 4 is the only one under re-sign 2.
        Assert.Equal({4}, BasePayDT.GetAllPayNoValDT(113, "50015", 2, "113").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("acpPayNo"))).ToArray())
    End Sub

    ' ---------- 8. cash batches ----------

    <Fact>
    Public Sub ACashBatchWithItsLinesAndReceiptIsInsertedEditedAndDeleted()
        ' A petty-cash batch, a payment batch and a receipt of year 150 are written, edited and
        ' deleted.
        WebContext.Open()
        ' Cash batches of year 150, whose small batch numbers are the test's own.
        ' The petty-cash batch (cashMain/cashDtl).
        Ok(BaseCash.InsertCashMainData(150, 5016, "150/05/01", "150/05/31", "五月零用金", 2, 3000, parCreateUser:="陳志明", parModifyUser:="陳志明"))
        ' The detail row links the batch to line sub-number 1 of payment 113/1 of case 50016.
        Ok(BaseCash.InsertCashDtlData(150, 5016, 113, 50016, 1, parAcpPayYear:=113, parAcpPayNo:=1, parAcvSubNo:=1))
        ' This edit also passes a pass flag of "1", a pass date and a pass amount.
        Ok(BaseCash.EditCashMainData(150, 5016, "150/05/01", "150/05/30", "五月零用金二", 2, 3200, "1", "150/06/02", 3200, parModifyUser:="林美華"))
        ' The _BELBERA edit runs last, so its memo and 3300 are what the check reads.
        Ok(BaseCash.EditCashMainData_BELBERA(150, 5016, "150/05/01", "150/05/30", "五月零用金三", 2, 3300, parModifyUser:="林美華", parCsmPayDate:="150/06/03"))
        ' The dates "150/05/01" and "150/05/30" come back as 2061 dates, and ModifyUser comes from
        ' the last edit.
        Assert.Equal("2061/05/01|2061/05/30|五月零用金三|3300|林美華", Row("SELECT csmSDate, csmEDate, csmMemo, csmMoney, ModifyUser FROM cashMain WHERE csmYear = 150 AND csmNo = 5016"))
        Assert.Equal("113|50016|1|1", Row("SELECT acmYear, acmNo, acpPayNo, acvSubNo FROM cashDtl WHERE csmYear = 150 AND csmNo = 5016"))

        ' The payment batch (cashMain1/cashDtl1) and its receipt (cashIn).
        Ok(BaseCash.InsertCashMain1Data(150, 5016, "1", "150/05/01", "150/05/31", "B5016", "五月付款", 1, 5000, parCreateUser:="陳志明", parCsmPassFlag:="1", parCsmPassDate:="2061/06/01", parCsmPassUser:="U5001"))
        ' The order flag 1 and the prior case number are stored with the payment batch line.
        Ok(BaseCash.InsertCashDtl1Data(150, 5016, 113, 50016, 1, parAcpPayYear:=113, parAcpPayNo:=1, parAcvSubNo:=1, parAcmNoPrv:=50016, parCsmOrderFlag:=1))
        Ok(BaseCash.EditCashMain1Data(150, 5016, "1", "150/05/01", "150/05/31", "B5016", "五月付款二", 1, 5200, parModifyUser:="林美華"))
        ' The receipt is keyed by the batch's year and number and is read back as cinYear 150 and
        ' cinNo 5016.
        Ok(BaseCash.InsertCashInData(150, 5016, 113, 50016, "150/06/05", 5200, "繳回", parCreateUser:="陳志明"))
        Ok(BaseCash.EditCashInData(150, 5016, 113, 50016, "150/06/06", 5100, "繳回二", parModifyUser:="林美華"))
        Assert.Equal("B5016|五月付款二|5200|林美華", Row("SELECT csmBatchNo, csmMemo, csmMoney, ModifyUser FROM cashMain1 WHERE csmYear = 150 AND csmNo = 5016"))
        Assert.Equal("50016|1|1", Row("SELECT acmNo, csmOrderFlag, acvSubNo FROM cashDtl1 WHERE csmYear = 150 AND csmNo = 5016"))
        Assert.Equal("2061/06/06|5100|繳回二", Row("SELECT cinDate, cinMoney, cinMemo FROM cashIn WHERE cinYear = 150 AND cinNo = 5016"))

        ' The deletes run receipt, payment batch lines and head, then petty-cash lines and head.
        Ok(BaseCash.DeleteCashInData(150, 5016, "林美華"))
        Ok(BaseCash.DeleteCashDtl1Data(150, 5016))
        Ok(BaseCash.DeleteCashMain1Data(150, 5016, parUserName:="林美華"))
        Ok(BaseCash.DeleteCashDtlData(150, 5016))
        Ok(BaseCash.DeleteCashMainData(150, 5016, parUserName:="林美華"))
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM cashMain WHERE csmYear = 150 AND csmNo = 5016) + (SELECT COUNT(*) FROM cashDtl WHERE csmYear = 150 AND csmNo = 5016) + " &
                                      "(SELECT COUNT(*) FROM cashMain1 WHERE csmYear = 150 AND csmNo = 5016) + (SELECT COUNT(*) FROM cashDtl1 WHERE csmYear = 150 AND csmNo = 5016) + " &
                                      "(SELECT COUNT(*) FROM cashIn WHERE cinYear = 150 AND cinNo = 5016)")))
    End Sub

    ' ---------- 9. post to the accounting catalog ----------

    Private Const Acc As String = "AccSys.dbo.Y113"

    ''' <summary>Case 113/acmNo with the passed payment 113/1 of one line: plan ABCD12XY, outlay 7, 3000, budget department D50018 (alias A58).</summary>
    Private Shared Sub AddPaidCase(ByVal acmNo As Integer)
        ' Three tests call this method, so the department row is inserted only when it is absent.
        If CInt(Db.Value("SELECT COUNT(*) FROM codDepartName WHERE dptCode = 'D50018'")) = 0 Then
            ' Alias A58 appears in the accounting rows as "U-A58".
            Db.Exec("INSERT INTO codDepartName (dptCode, dptAliasNo, dptName) VALUES ('D50018', 'A58', N'秘書室')")
        End If
        Ok(BaseAct.InsertActMainData(113, acmNo, "K1", 4, 2, "2024/04/02", parAcmBgtUnitNo:="D50018", parAcmWordNum:="113" & acmNo, parAcmMemo:="案件說明",
                                     parAcmWorkUnitNo:="D50018", parAcmWorkUserNo:="U5018", parAcmPayName:="王小明"))
        ' The payment is saved with pass flag "1".
        Ok(BasePayMDL.InsertActPayData(113, acmNo, 113, 1, 4, 2, "2024/04/02", paracpMarkDate:="113/04/02", parAcpMemo:="四月份支付", parAcpCreateUser:="陳志明", paracpPassFlag:="1"))
        ' The line has prepay flag "0" and 3000 on budget department D50018.
        BasePayMDL.InsertActPayVisaData(113, acmNo, 113, 1, 1, 0, 0, 0, 0, 1, acmNo, parAcvPlanCode:="ABCD12XY", parAcvOutlayCode:="7", parAcvBgtSourceCode:="1A",
                                        parAcvMoney:=3000, parAcvBgtDepCode:="D50018", parAcvPrePayFlag:="0")
    End Sub

    Private Shared Function AccCount(ByVal table As String, ByVal where As String, ByVal visaNo As Integer) As Integer
        Return CInt(Db.Value("SELECT COUNT(*) FROM " & Acc & table & " WHERE " & where, visaNo))
    End Function

    <Fact>
    Public Sub APaymentIsPostedToTheAccountingTablesAndTakenBack()
        WebContext.Open()
        AddPaidCase(50018)
        ' The detail's pass date is stamped with today's date, so the expected string is built
        ' from the current date.
        Dim today As String = Format(Date.Now, "yyyy/MM/dd")
        Dim visaNo As Integer

        ' The new voucher number comes back through parNewVisaNo, which is why visaNo is checked
        ' after the call.
        PayVisaToAccData.ChkAccExchNo(113, 50018, parAcpPayYear:=113, parAcpPayNo:=1, parNewVisaNo:=visaNo)

        Assert.True(visaNo > 0)
        ' The payment line is stamped with the voucher number and detail number 101.
        Assert.Equal(visaNo & "|101", Row("SELECT FK_VisaNo, FK_DetailNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50018"))
        ' The head's apply unit is "U-" plus the department, F_DepanNo is the word number, and
        ' F_Worker is the work user.
        Assert.Equal("2024/04/02|U-D50018|四月份支付|陳志明|11350018|U5018", Row("SELECT F_MakeDate, F_ApplyUnit, F_MainMemo, F_CreateUser, F_DepanNo, F_Worker FROM " & Acc & "_VisaMain WHERE PK_VisaNo = @p0", visaNo))
        ' The top subject "U-A58" uses the department's alias, the plan code ABCD12XY appears
        ' unchanged, apply and pass money are both 3000, and the payee is the request's payee
        ' name.
        Assert.Equal("U-A58|0-5.1.12.3-7|ABCD12XY|3000|3000|" & today & "|王小明|1|0-5.1-12.3-7",
                     Row("SELECT F_TopSubject, F_DetailSubject, F_OtherSubject, F_ApplyMoney, F_PassMoney, F_PassDate, F_Payee, F_PaySource, F_APaySubject FROM " & Acc & "_VisaDetail WHERE PFK_VisaNo = @p0 AND PK_DetailNo = 101", visaNo))
        ' For a payment outside a cash batch, F_MakeNo is the case's word number 11350018.
        Assert.Equal("11350018|0-5.1-12.3-7|3000", Row("SELECT F_MakeNo, F_DetailSubject, F_Money FROM " & Acc & "_AccExch WHERE PFK_MainNo = @p0 AND PK_DetailNo = 101", visaNo))
        ' The abate row names itself as its own group main number.
        Assert.Equal(1, AccCount("_AbateRelation", "PFK_MainNo = @p0 AND PFK_GroupMainNo = PFK_MainNo AND PFK_DetailNo = 101 AND F_Money = 3000", visaNo))

        ' An empty string means the take-back went through; the checks below show it removed the
        ' rows of all four tables and cleared the line's voucher columns.
        Assert.Equal("", PayVisaToAccData.DeleteAccVisaData(113, 50018, parAcpPayYear:=113, parAcpPayNo:=1))
        Assert.Equal(0, AccCount("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(0, AccCount("_AccExch", "PFK_MainNo = @p0", visaNo))
        Assert.Equal(0, AccCount("_AbateRelation", "PFK_MainNo = @p0", visaNo))
        Assert.Equal(0, AccCount("_VisaMain", "PK_VisaNo = @p0", visaNo))
        Assert.Equal("-|-", Row("SELECT FK_VisaNo, FK_DetailNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50018"))
    End Sub

    <Fact>
    Public Sub ACashPaymentIsPostedUnderItsBatchAndAVoucheredLineCannotBeTakenBack()
        WebContext.Open()
        AddPaidCase(50019)
        ' Cash batch 519 is seeded directly with batch number B0519.
        Db.Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmBatchNo, csmMemo) VALUES (113, 519, 'B0519', N'現金付款')")
        Ok(BaseCash.InsertCashDtl1Data(113, 519, 113, 50019, 1, parAcpPayYear:=113, parAcpPayNo:=1, parAcvSubNo:=1))

        ' The cash batch of the payment: the exchange row carries the batch number.
        PayVisaCashToAccDate.ChkAccExchNo(113, 50019, parAcpPayYear:=113, parAcpPayNo:=1, parCsmNo:=519)
        ' This variant has no output argument, so the voucher number is read back from the line.
        Dim visaNo As Integer = CInt(Db.Value("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50019"))
        Assert.Equal("11350019|U-D50018", Row("SELECT F_DepanNo, F_ApplyUnit FROM " & Acc & "_VisaMain WHERE PK_VisaNo = @p0", visaNo))
        ' Inside a batch, F_MakeNo is the batch number B0519 rather than the word number.
        Assert.Equal("B0519|3000", Row("SELECT F_MakeNo, F_Money FROM " & Acc & "_AccExch WHERE PFK_MainNo = @p0 AND PK_DetailNo = 101", visaNo))
        Assert.Equal(1, AccCount("_VisaDetail", "PFK_VisaNo = @p0 AND F_ApplyMoney = 3000", visaNo))

        ' Once an accounting voucher (V113-0519) abates the line, neither variant takes it back.
        Db.Exec("INSERT INTO " & Acc & "_AccMain (PK_MainNo, F_VouKind, F_MakeCode) VALUES (50519, 2, 'V113-0519')")
        ' This exchange row of voucher 50519 abates detail 101 of this payment's voucher.
        Db.Exec("INSERT INTO " & Acc & "_AccExch (PFK_MainNo, PK_DetailNo, F_VouKind, F_AbatedVouKind, F_AbatedMainNo, F_AbatedDetailNo) VALUES (50519, 1, 2, 1, @p0, 101)", visaNo)
        ' Taking back the batch throws with a message that names the voucher code.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() PayVisaCashToAccDate.DeleteAccVisaData(113, parCsmNo:=519))
        Assert.Contains("已開立傳票(V113-0519)", ex.Message)
        ' Taking back the single payment meets the same refusal.
        ex = Assert.ThrowsAny(Of Exception)(Function() PayVisaToAccData.DeleteAccVisaData(113, 50019, parAcpPayYear:=113, parAcpPayNo:=1))
        Assert.Contains("已開立傳票(V113-0519)", ex.Message)
        ' The detail row is still there after both refusals.
        Assert.Equal(1, AccCount("_VisaDetail", "PFK_VisaNo = @p0", visaNo))

        ' With the voucher gone, the batch's rows are taken back and its lines let go of the head.
        Db.Exec("DELETE FROM " & Acc & "_AccExch WHERE PFK_MainNo = 50519")
        ' The voucher head 50519 stays in _AccMain; removing its exchange row is enough for the
        ' batch take-back to return "".
        Assert.Equal("", PayVisaCashToAccDate.DeleteAccVisaData(113, parCsmNo:=519))
        Assert.Equal(0, AccCount("_VisaDetail", "PFK_VisaNo = @p0", visaNo))
        Assert.Equal(0, AccCount("_AccExch", "PFK_MainNo = @p0", visaNo))
        PayVisaCashToAccDate.ClearVisaNo(113, 519)
        Assert.Equal("-|-", Row("SELECT FK_VisaNo, FK_DetailNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50019"))
    End Sub

    ' ---------- 10. checks before saving ----------

    <Fact>
    Public Sub AStageIsLockedWhileALaterStageHoldsData()
        WebContext.Open()
        AddRequest(50020)
        ' The check returns "OK" while the request has no later stage.
        Assert.Equal("OK", BaseFun.ChkStageData(113, 50020))
        Ok(BaseAct.InsertActMain1Data(113, 50020, 1, 4, 1, "2024/04/01"))
        Ok(BaseAct.InsertActMain2Data(113, 50020, 1, 1, 4, 10, "2024/04/10"))
        ' The payment is tied to re-sign 1.
        Ok(BasePayMDL.InsertActPayData(113, 50020, 113, 1, 4, 2, "2024/04/02", parAcmNo1:=1))

        Dim msg As String = BaseFun.ChkStageData(113, 50020)
        ' The message lists the re-sign, award and payment stages with one row each.
        Assert.StartsWith("[動支再簽請示階段]已有 1 筆資料。[動支決標階段]已有 1 筆資料。[動支核銷階段]已有 1 筆資料。", msg)
        Assert.Contains("因此無法無法異動本階段資料。", msg)
        ' From the award stage only the payments count; another re-sign number has none.
        Assert.StartsWith("[動支核銷階段]已有 1 筆資料。", BaseFun.ChkStageData(113, 50020, 3))
        Assert.Equal("OK", BaseFun.ChkStageData(113, 50020, 2, parAcmNo1:=2))
    End Sub

    <Fact>
    Public Sub TheMonthDateAndMoneyChecksOfARequest()
        ' A detail month before the countersign month is refused; a later year treats the date as 1 January.
        Assert.Equal("簽證明細月份不允許小於簽證日期的月份。", BaseFun.CheckVisaMonth(113, 5, "113/05/10", 113, 4))
        Assert.Equal("簽證明細年度不允許小於簽證日期的年度。", BaseFun.CheckVisaMonth(113, 5, "113/05/10", 112, 12))
        Assert.Equal("OK", BaseFun.CheckVisaMonth(113, 5, "113/05/10", 113, 6, 113, 6))
        ' Year 114 reads the date as 1 January, so month 1 passes even though May comes after
        ' January.
        Assert.Equal("OK", BaseFun.CheckVisaMonth(114, 1, "113/05/10", 114, 1, 114, 1))
        ' For year 113 and argument 2, the stop date is 2024/12/31.
        Assert.Equal("2024/12/31", BaseFun.GetBasicDataStopDate(113, 2))

        ' The first day of the budget year that a date falls in.
        Dim m, d As Integer, w As String = Nothing
        ' m, d and w are set by reference; in the date's own year they hold its month 5, day 10
        ' and "2024/05/10".
        BaseFun.GetAcmWorkDate(113, "113/05/10", m, d, w)
        Assert.Equal("5/10/2024/05/10", m & "/" & d & "/" & w)
        ' A later year gives 1 January.
        BaseFun.GetAcmWorkDate(114, "113/05/10", m, d)
        Assert.Equal("1/1", m & "/" & d)
        ' An earlier year gives 31 December.
        BaseFun.GetAcmWorkDate(112, "113/05/10", m, d)
        Assert.Equal("12/31", m & "/" & d)
        ' No year: the work year of today.
        BaseFun.GetAcmWorkDate(0, (Today.Year - 1911) & "/03/05", m, d)
        ' The year is today's year less 1911, so the date falls in the work year and keeps 3/5.
        Assert.Equal("3/5", m & "/" & d)

        ' The re-signs of a work unit may not exceed what the unit was given.
        WebContext.Open()
        ' The request gives work unit D50001 10000.
        Ok(BaseAct.InsertActMainData(113, 50021, "K1", 3, 5, "2024/03/05", parAcmWordNum:="11350021", parAcmWorkUnitNo:="D50001", parAcmMoney:=10000))
        Ok(BaseAct.InsertActMain1Data(113, 50021, 1, 4, 1, "2024/04/01", parAcmWorkUnitNo:="D50001", parAcmMoney:=6000))
        ' The command's connection is created but not opened here.
        Using cn = Db.Connection(), cm = cn.CreateCommand()
            ' The first re-sign of 6000 is within the 10000.
            Assert.Equal("Y", BasicActFun.ChkWorkDepMoney(113, "11350021", "D50001", parSqlCm:=cm))
            ' A second re-sign of 5000 brings the unit's total to 6000 + 5000 = 11000.
            Ok(BaseAct.InsertActMain1Data(113, 50021, 2, 4, 2, "2024/04/02", parAcmWorkUnitNo:="D50001", parAcmMoney:=5000))
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() BasicActFun.ChkWorkDepMoney(113, "11350021", "D50001", parSqlCm:=cm))
            ' The message shows both sums with thousands separators on separate lines: 10,000
            ' given and 11,000 asked.
            Assert.Contains("本承辦單位所分配金額：10,000" & vbCrLf & "本承辦單位已請示總額：11,000", ex.Message)
        End Using
    End Sub

    ' ---------- a harmless mistake the code checks for ----------

    <Fact>
    Public Sub NothingIsDeletedWithoutAKey()
        WebContext.Open()
        ' A case number of 0 counts as no key, so the delete throws instead of running.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() BaseAct.DeleteActVisaData(113, 0))
        Assert.Equal("沒有Key值可以刪除。", ex.Message)
    End Sub

    ' ---------- 11. code, payee-name, rejection and audit tables ----------

    ''' <summary>Runs SQL text a part built, as the pages do.</summary>
    Private Shared Function Query(ByVal sql As String) As DataTable
        ' Fills a table from SQL text that a method built; Fill opens the connection itself.
        Using cn = Db.Connection(), cm As New SqlCommand(sql, cn)
            Dim dt As New DataTable
            Call New SqlDataAdapter(cm).Fill(dt)
            Return dt
        End Using
    End Function

    <Fact>
    Public Sub TheCostKindAndPayeeNameTablesAreMaintained()
        WebContext.Open()
        ' The payee names of payment 113/1 of case 50024, with the name of the payment method.
        Db.Exec("INSERT INTO codPaymentMethod (pmmCode, pmmName) VALUES ('50001', N'匯款')")
        ' Payee row 0 of payment 113/1 of case 50024 is 3000 paid by method 50001.
        Ok(actPayName.InsertData(113, 50024, 113, 1, 0, 1, "王小明", "0040001", "台灣銀行", "王小明", "123456789", 3000, "50001"))
        ' The update changes the account number and the money.
        Ok(actPayName.UpdateData(113, 50024, 113, 1, 0, 1, "王小明", "0040001", "台灣銀行", "王小明", "987654321", 3200, "50001"))
        Dim name As DataRow = actPayName.GetSelectData(113, 50024, 113, 1).Rows.Cast(Of DataRow).Single()
        ' The method name is joined in from codPaymentMethod.
        Assert.Equal("王小明|987654321|3200|匯款", String.Join("|", name("acnPayName"), name("acnDepositorNo"), Text(name("acnMoney")), name("acnPayMethodName")))
        ' Deleting row 0 leaves the payment with no payee names.
        Ok(actPayName.DeleteData(113, 50024, 113, 1, 0))
        Assert.Equal(0, actPayName.GetSelectData(113, 50024, 113, 1).Rows.Count)

        ' A cost kind, renamed under a new code, then dropped.
        Assert.Equal("Y", codCostKind.InsertData("C50001", "印刷費", "51", "印刷", "2024/01/01"))
        ' The rename finds the row by its old code and writes the new code, name, alias and stop
        ' flag.
        Assert.Equal("Y", codCostKind.UpdateData("C50002", "印刷裝訂費", "52", parCskStopFlag:="1", parCskStopDate:="2024/12/31", parOldCskCode:="C50001"))
        Dim kind As DataRow = codCostKind.GetSelectData("C50002").Rows.Cast(Of DataRow).Single()
        Assert.Equal("印刷裝訂費|52|1|2024/12/31", String.Join("|", kind("cskName"), kind("cskAliasNo"), kind("cskStopFlag"), Text(kind("cskStopDate"))))
        ' The old code finds nothing after the rename.
        Assert.Equal(0, codCostKind.GetSelectData("C50001").Rows.Count)
        Assert.Equal("Y", codCostKind.DeleteData("C50002"))
        ' The LIKE pattern covers both the old and the new code.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM codCostKind WHERE cskCode LIKE 'C5000%'")))
    End Sub

    <Fact>
    Public Sub TheLatestRejectionAndTheOnSiteAuditMarksOfALine()
        WebContext.Open()
        AddRequest(50025)
        ' The user's last change is at 2024-03-06 10:00.
        Db.Exec("UPDATE actMain SET acmUserModifyDTime = '2024-03-06 10:00' WHERE acmYear = 113 AND acmNo = 50025")
        ' Two rejections after the last change by the user, one before it.
        Db.Exec("INSERT INTO actRejectData (acmYear, acmNo, acmNo1, acmNo2, acpPayYear, acpPayNo, acpPayNo1, actRejectDTime) VALUES " &
                "(113, 50025, 0, 0, 0, 0, 0, '2024-03-05 09:00'), (113, 50025, 0, 0, 0, 0, 0, '2024-03-07 09:00'), (113, 50025, 0, 0, 0, 0, 0, '2024-03-08 09:00')")
        ' Of the three rejections, only those on 03-07 and 03-08 come after that change, and the
        ' single row returned is the later one.
        Assert.Equal("2024/03/08 09:00", Text(actRejectData.GetRejectDataDT("0", 113, 50025).Rows.Cast(Of DataRow).Single()("actRejectDTime")))
        ' This moves the change past all three rejections.
        Db.Exec("UPDATE actMain SET acmUserModifyDTime = '2024-03-09 10:00' WHERE acmYear = 113 AND acmNo = 50025")
        Assert.Equal(0, actRejectData.GetRejectDataDT("5", 113, 50025).Rows.Count)

        ' The on-site audit mark of line 1 is set, then taken off.
        BaseReport.UpdateInspect(True, 113, 50025, 1, 0, 0, 0, 0, 113, 1, 1)
        ' inspect is 1, stored with the payment year, number and sub-number that were passed.
        Assert.Equal("1|113|1|1", Row("SELECT inspect, acpPayYear, acpPayNo, acvSubNo FROM RptDtl08 WHERE acmYear = 113 AND acmNo = 50025 AND acvNo = 1"))
        ' Taking the mark off removes the row, and this call passes only the case and the line.
        BaseReport.UpdateInspect(False, 113, 50025, 1)
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM RptDtl08 WHERE acmYear = 113 AND acmNo = 50025")))
    End Sub

    <Fact>
    Public Sub ThePickListsOfferTheCodesOfEarlierYears()
        WebContext.Open()
        SeedCodes()
        ' Request 50026 spends on plan P50026 and outlay O50026 of year 112's codes.
        Ok(BaseAct.InsertActMainData(113, 50026, "K1", 3, 5, "2024/03/05", parAcmBgtUnitNo:="D50026"))
        ' The line uses outlay year 112 and business code B50026.
        Ok(BaseAct.InsertActVisaData(113, 50026, 1, 113, 3, parAcvPlanCode:="P50026", parAcvOutlayYear:=112, parAcvOutlayCode:="O50026", parAcvBizCode:="B50026", parAcvMoney:=800))
        ' P50026 is at level 1 with child P500261 at level 2, both in version 112.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES ('112', 'P50026', N'前期計畫', 1), ('112', 'P500261', N'前期子計畫', 2)")
        Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('112', 'O50026', N'前期用途')")
        Db.Exec("INSERT INTO codBizName (codCodeVer, BizCode, bizName) VALUES ('113', 'B50026', N'業務五')")
        Db.Exec("INSERT INTO codDepBiz (codCodeVer, dpzDepCode, dpzBizCode) VALUES ('113', 'D50001', 'B50026')")
        Db.Exec("INSERT INTO codPlanCategory (plnCateCode, plnCateName) VALUES ('PC500', N'一般類')")

        ' The pattern "P50026%" also matches P500261, yet with GetFlag 0 only P50026 is returned.
        Dim plans As DataTable = Query(codPlanCodeSQL.GetPreviousPlanCodeSQL(113, Code:="P50026%", GetFlag:=0))
        ' The value column is version and code joined by ":", and Name shows the code, the year
        ' and the name.
        Assert.Equal("112:P50026=P50026 (112年度)前期計畫", String.Join(",", plans.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r("Name"))))
        Dim outlays As DataTable = Query(codOutlayCodeSQL.GetPreviousOulCodeSQL(113, Code:="O50026"))
        Assert.Equal("112:O50026=O50026 (112年度)前期用途", String.Join(",", outlays.Rows.Cast(Of DataRow).Select(Function(r) r(0) & "=" & r("Name"))))
        ' The built text ends so that a Where clause can be added after it.
        Assert.Equal(1, Query(CStr(codOutlayCodeSQL.GetBasePreviousData(113)) & " Where acvOutlayCode = 'O50026'").Rows.Count)
        Assert.Equal("113:B50026=業務五", String.Join(",", Query(codBizCode.GetCodBizCodeSql(113, parBizCode:="B50026")).Rows.Cast(Of DataRow).Select(Function(r) r("bizCode") & "=" & r("bizName"))))
        Dim depBiz As DataRow = Query(codBizCode.GetDepBizSql(113, "D50001", "B50026")).Rows.Cast(Of DataRow).Single()
        ' The department name comes from the seeded D50001.
        Assert.Equal("總務科|業務五", depBiz("dptName") & "|" & depBiz("BizName"))
        Assert.Equal("一般類", codPlanCategory.GetSelectData("PC500").Rows.Cast(Of DataRow).Single()("plnCateName"))
        ' The distinct plan codes of a table, sorted.
        Dim src As New DataTable
        src.Columns.Add("plan", GetType(String))
        For Each c In {"P2", "P1", "P2", "P1", "P3"}
            src.Rows.Add(c)
        Next
        ' Five rows with repeats give three distinct values, in sorted order.
        Assert.Equal({"P1", "P2", "P3"}, New DataSetHelper().SelectDistinct("plans", src, "plan").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ThePlanCodesCountTheirChildren()
        ' Q50 has children Q501 and Q502, and Q5021 sits under Q502.
        Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('150', 'Q50', N'計畫'), ('150', 'Q501', N'子計畫一'), ('150', 'Q502', N'子計畫二'), ('150', 'Q5021', N'孫計畫')")
        ' The recount runs over the whole table: the counts it gives other rows that had none are put back after.
        Dim unset As New List(Of String)
        ' Rows of other versions whose count is null are recorded before the recount so they can
        ' be reset afterwards.
        Using cn = Db.Connection(), cm As New SqlCommand("SELECT codCodeVer + '|' + plnPlanCode FROM codPlanCode WHERE plnChildCnt IS NULL AND codCodeVer <> '150'", cn)
            cn.Open()
            Using r = cm.ExecuteReader()
                While r.Read()
                    unset.Add(r.GetString(0))
                End While
            End Using
        End Using
        ' The Finally block restores the nulls even when the check fails.
        Try
            codPlanCodeDML.UpdateChildCnt()
            ' Q50 counts 3 because it includes the grandchild Q5021; Q502 counts 1; the leaves
            ' count 0.
            Assert.Equal("Q50:3|Q501:0|Q502:1|Q5021:0", String.Join("|", Query("SELECT plnPlanCode, plnChildCnt FROM codPlanCode WHERE codCodeVer = '150' ORDER BY plnPlanCode").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))
        Finally
            For Each k In unset
                ' The key is version and code joined by "|", matching the text collected above.
                Db.Exec("UPDATE codPlanCode SET plnChildCnt = NULL WHERE codCodeVer + '|' + plnPlanCode = @p0", k)
            Next
        End Try
    End Sub

    ' ---------- 12. payment, list, posting and cash cases ----------

    <Fact>
    Public Sub APassedPaymentKeepsItsApprovalAndLosesOnlyTheLineNamed()
        WebContext.Open()
        AddRequest(50029)
        ' Saved as passed: the approval amount, batch and memo are kept with the flag.
        Ok(BasePayMDL.InsertActPayData(113, 50029, 113, 1, 4, 2, "2024/04/02", parAcpMoney:=5000, paracpPassFlag:="1", parAcpPassDate:="113/04/03",
                                       parAcpPassMoney:=4800, parAcpPassBat:=7, parAcpPassMemo:="付款", parAcpPassUser:="U5001"))
        ' The approval fields given to the insert are kept as passed.
        Assert.Equal("1|4800|7|付款", Row("SELECT acpPassFlag, acpPassMoney, acpPassBat, acpPassMemo FROM actPay WHERE acmYear = 113 AND acmNo = 50029 AND acpPayNo = 1"))
        ' Of its two lines only sub-number 2 is deleted, and the delete stays.
        BasePayMDL.InsertActPayVisaData(113, 50029, 113, 1, 1, 0, 0, 0, 0, 1, 50029, parAcvPlanCode:="P50001", parAcvMoney:=3000)
        ' Sub-number 2 holds 2000 beside sub-number 1's 3000.
        BasePayMDL.InsertActPayVisaData(113, 50029, 113, 1, 1, 0, 0, 0, 0, 2, 50029, parAcvPlanCode:="P50001", parAcvMoney:=2000)
        BasePayMDL.DeleteActPayVisaData(113, 50029, 113, 1, paracvSubNo:=2)
        ' Of the 3000 + 2000, only the 2000 line was removed.
        Assert.Equal("1|3000", Row("SELECT COUNT(*), SUM(acvMoney) FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50029"))
    End Sub

    <Fact>
    Public Sub TheResignStageOfTheMoreLinesListsTheCaseOfTheAssignedUnit()
        WebContext.Open()
        AddRequest(50030)
        Db.Exec("INSERT INTO actVisaMore (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 50030, 1, 800)")
        ' The case is assigned to handling unit D50030, not D50001, the unit it was created with.
        Db.Exec("INSERT INTO actMainAss (acmYear, acmNo, assWorkUnitNo) VALUES (113, 50030, 'D50030')")
        ' Re-sign stage, by the handling unit the case is assigned to, in the default order.
        Dim resign As DataRow = BaseActVisaMore.GetAllVisaMoreDT(113, parAcmNo:=50030, parWorkUnitNo:="D50030", parVisaStageFlag:="1").Rows.Cast(Of DataRow).Single()
        ' The row shows the case number, the word number and the request's 12000.
        Assert.Equal("50030|11350030|12000", String.Join("|", resign("acmNo"), resign("acmWordNum"), Text(resign("acmMoney"))))
    End Sub

    <Fact>
    Public Sub ALineWithItsOwnDetailNumberIsTakenBackWhole()
        WebContext.Open()
        AddPaidCase(50031)
        ' The line keeps the detail number an earlier post gave it.
        Db.Exec("UPDATE actPayVisa SET FK_DetailNo = 7 WHERE acmYear = 113 AND acmNo = 50031")
        ' The cash variant runs here without a batch number.
        PayVisaCashToAccDate.ChkAccExchNo(113, 50031, parAcpPayYear:=113, parAcpPayNo:=1)
        Dim visaNo As Integer = CInt(Db.Value("SELECT FK_VisaNo FROM actPayVisa WHERE acmYear = 113 AND acmNo = 50031"))
        ' The abate row uses detail 7, kept on the line, instead of 101.
        Assert.Equal(1, AccCount("_AbateRelation", "PFK_MainNo = @p0 AND PFK_DetailNo = 7", visaNo))
        ' The take-back returns "" and removes the abate row with detail 7.
        Assert.Equal("", PayVisaCashToAccDate.DeleteAccVisaData(113, 50031, parAcpPayYear:=113, parAcpPayNo:=1))
        Assert.Equal(0, AccCount("_AbateRelation", "PFK_MainNo = @p0", visaNo))
    End Sub

    <Fact>
    Public Sub ARejectedCashBatchStaysRejected()
        WebContext.Open()
        Ok(BaseCash.InsertCashMain1Data(150, 5017, "1", "150/05/01", "150/05/31", "B5017", "退件", 1, 800, parCsmPassFlag:="0"))
        ' Flag "0" is stored as given.
        Assert.Equal("0", Row("SELECT csmPassFlag FROM cashMain1 WHERE csmYear = 150 AND csmNo = 5017"))
        Ok(BaseCash.EditCashMain1Data(150, 5017, "1", "150/05/01", "150/05/31", "B5017", "退件二", 1, 800, parCsmPassFlag:="0"))
        ' After the edit, the flag is still "0" and the memo has changed.
        Assert.Equal("0|退件二", Row("SELECT csmPassFlag, csmMemo FROM cashMain1 WHERE csmYear = 150 AND csmNo = 5017"))
        Ok(BaseCash.DeleteCashMain1Data(150, 5017, parUserName:="林美華"))
    End Sub

    ' ---------- 13. values the writes were given, and the filters of the line lists ----------

    <Fact>
    Public Sub TheProductMoneyThePayReturnMoneyAndAnAwardLineWithoutPriorNumberAreWritten()
        ' Values given to inserts and edits are written as passed, and values left out of an edit
        ' are kept.
        WebContext.Open()
        ' An edit writes the product money it is given and keeps the memo it is not given.
        Ok(BaseAct.InsertActMainProdData(113, 50201, parAcmProdCaseName:="影印機採購", parAcmProdMoney:=80000, parAcmProdMemo:="一台"))
        Ok(BaseAct.EditActMainProdData(113, 50201, parAcmProdCaseName:="影印機採購", parAcmProdMoney:=75000))
        Assert.Equal("75000|一台", Row("SELECT acmProdMoney, acmProdMemo FROM actMainProd WHERE acmYear = 113 AND acmNo = 50201"))
        ' A re-sign without a product kind keeps its pay-return money.
        Ok(BaseAct.InsertActMain1Data(113, 50201, 1, 4, 1, "2024/04/01", parAcmPayReMoney:=800))
        Assert.Equal("800", Row("SELECT acmPayReMoney FROM actMain1 WHERE acmYear = 113 AND acmNo = 50201 AND acmNo1 = 1"))
        ' An award line stored without a prior number is found by its edit.
        Ok(BaseAct.InsertActVisa2Data(113, 50201, 1, 1, 1, 1, 1, 113, 4, parAcvMoney:=3400))
        Ok(BaseAct.EditActVisa2Data(113, 50201, 1, 1, 1, 1, 1, 113, 4, parAcvMoney:=3300))
        Assert.Equal("3300", Row("SELECT acvMoney FROM actVisa2 WHERE acmYear = 113 AND acmNo = 50201"))
    End Sub

    <Fact>
    Public Sub TheLineListsFollowTheWordNumberTheStageAndTheGivenFilters()
        WebContext.Open()
        AddRequest(50202)
        AddRequest(50203)
        ' Case 50203 is a supplement of 50202's word number.
        Db.Exec("UPDATE actMain SET acmSourWordNum = '11350202' WHERE acmYear = 113 AND acmNo = 50203")
        AddRequest(50204)
        ' Case 50204's top word number is stored as an empty string.
        Db.Exec("UPDATE actMain SET acmTopWordNum = '' WHERE acmYear = 113 AND acmNo = 50204")
        Ok(BaseAct.EditActVisaData(113, 50204, 1, 113, 3, parAcvPlanCode:="P50001", parAcvOutlayYear:=113, parAcvOutlayCode:="O50001", parAcvMoney:=9000, parAcvMemo:="影印紙"))
        ' Joins the distinct case numbers of a table with "|".
        Dim nos = Function(dt As DataTable) String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) r("acmNo")).Distinct())
        ' Stage 31 with a case number lists the lines of every case under that case's word number, and no others.
        Assert.Equal("50202|50203", nos(BaseAct.GetAllVisaDT(113, parAcmNo:=50203, parVisaStageFlag:="31")))
        ' Stage 1 lists a case whose top word number is stored empty, in its default order.
        Assert.Equal("50204", nos(BaseAct.GetAllVisaDT(113, parAcmNo:=50204, parVisaStageFlag:="1")))
        ' The line list of a later stage given a word number shows every case under it; a memo keeps only its lines.
        Assert.Equal("50202|50203", nos(BaseAct.GetActVisaDT(113, 50203, parAcmWordNum:="11350202", parVisaStageFlag:="1")))
        ' "影印紙" matches 50204's line, while "文具" matches no line, which leaves the part after the
        ' slash empty.
        Assert.Equal("50204/", nos(BaseAct.GetActVisaDT(113, 50204, parAcvMemo:="影印紙")) & "/" & nos(BaseAct.GetActVisaDT(113, 50204, parAcvMemo:="文具")))
        ' Stage 32 of the case list takes the caller's select, filter and order.
        Assert.Equal("50204", nos(Query(BaseAct.GetAllActMainSqlV2(113, parSelectTxt:=" SELECT Distinct M.acmNo ", parWhereTxt:=" And M.acmNo = 50204", parOrderTxt:="M.acmNo", parVisaStageFlag:="32"))))
    End Sub
End Class
