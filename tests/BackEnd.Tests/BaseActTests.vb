Imports System.Data.SqlClient
Imports DB.BaseSql.DAT

''' <summary>
''' Part 050 (DB.BaseSql.DAT): the base part of the request, payment and cash records, their
''' flags, numbering, list queries and the post to the accounting catalog. Keys: acmNo and csmNo
''' 50001..50999 in year 113.
''' </summary>
<Collection("Database")>
Public Class BaseActTests
    ''' <summary>The values of one row joined with "|" (NULL as "-").</summary>
    Private Shared Function Row(ByVal sql As String, ParamArray ByVal values As Object()) As String
        Using cn = Db.Connection(), cm As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cm.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Using r = cm.ExecuteReader()
                If Not r.Read() Then Return Nothing
                Return String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Text(r(i))))
            End Using
        End Using
    End Function

    ''' <summary>A job's "Y"; otherwise what it showed the user.</summary>
    Private Shared Sub Ok(ByVal result As Object)
        Web.HttpContext.Current.Response.Flush()
        Assert.True(CStr(result) = "Y", "Returned " & CStr(result) & ": " & WebContext.Output.ToString())
    End Sub

    ''' <summary>A value as the checks write it: dates as yyyy/MM/dd, amounts without trailing zeros, NULL as "-".</summary>
    Private Shared Function Text(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "-"
        If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "yyyy/MM/dd", "yyyy/MM/dd HH:mm"), Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Decimal OrElse TypeOf v Is Double Then Return CDec(v).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' ---------- 1. request and its stages ----------

    <Fact>
    Public Sub ARequestAndItsReSignAndAwardStagesAreInsertedEditedAndDeleted()
        WebContext.Open()
        Assert.Equal("Y", BaseAct.InsertActMainData(113, 50001, "K1", 3, 5, "2024/03/05", parAcmBgtUnitNo:="D5001", parAcmWordNum:="1135001",
                                                    parAcmMarkDate:="113/03/05", parAcmMoney:=12000, parAcmMemo:="購買文具", parAcmCreateUser:="王小明",
                                                    parAcmPassFlag:="1", parAcmPassDate:="113/03/06", parAcmPassUser:="U5001", parAcmAutoBidFlag:="1"))
        Ok(BaseAct.InsertActVisaData(113, 50001, 1, 113, 3, parAcvPlanCode:="P5001", parAcvOutlayCode:="O5001", parAcvMoney:=12000, parAcvBgtDepCode:="D5001"))
        Assert.Equal("K1|1135001|2024/03/05|12000|購買文具|王小明|王小明|1|2024/03/06|U5001",
                     Row("SELECT acmKidNum, acmWordNum, acmMarkDate, acmMoney, acmMemo, acmCreateUser, acmModifyUser, acmPassFlag, acmPassDate, acmPassUser FROM actMain WHERE acmYear = 113 AND acmNo = 50001"))

        Ok(BaseAct.EditActMainData(113, 50001, "K2", 3, 6, "2024/03/06", parAcmWordNum:="1135001", parAcmMoney:=15000, parAcmMemo:="購買紙張", parAcmModifyUser:="陳志明"))
        Ok(BaseAct.EditActVisaData(113, 50001, 1, 113, 4, parAcvPlanCode:="P5001", parAcvOutlayCode:="O5001", parAcvMoney:=15000))
        Assert.Equal("K2|6|15000|購買紙張|陳志明", Row("SELECT acmKidNum, acmDay, acmMoney, acmMemo, acmModifyUser FROM actMain WHERE acmYear = 113 AND acmNo = 50001"))
        Assert.Equal("4|15000|-", Row("SELECT acvBgtMonth, acvMoney, acvBgtDepCode FROM actVisa WHERE acmYear = 113 AND acmNo = 50001 AND acvNo = 1"))

        ' Re-sign 1 and award 1 of the request.
        Ok(BaseAct.InsertActMain1Data(113, 50001, 1, 4, 1, "2024/04/01", parAcmMoney:=3000, parAcmMemo:="追加", parAcmCreateUser:="王小明"))
        Ok(BaseAct.InsertActVisa1Data(113, 50001, 1, 1, 1, 113, 4, parAcvPlanCode:="P5001", parAcvMoney:=3000))
        Ok(BaseAct.EditActMain1Data(113, 50001, 1, 4, 2, "2024/04/02", parAcmMoney:=3500, parAcmMemo:="追加二"))
        Ok(BaseAct.EditActVisa1Data(113, 50001, 1, 1, 1, 113, 4, parAcvPlanCode:="P5001", parAcvMoney:=3500))
        Assert.Equal("3500|追加二", Row("SELECT acmMoney, acmMemo FROM actMain1 WHERE acmYear = 113 AND acmNo = 50001 AND acmNo1 = 1"))
        Assert.Equal("3500", Row("SELECT acvMoney FROM actVisa1 WHERE acmYear = 113 AND acmNo = 50001 AND acmNo1 = 1 AND acvNo1 = 1"))

        Ok(BaseAct.InsertActMain2Data(113, 50001, 1, 1, 4, 10, "2024/04/10", parAcmMoney:=3400, parAcmMemo:="決標"))
        Ok(BaseAct.InsertActVisa2Data(113, 50001, 1, 1, 1, 1, 1, 113, 4, parAcvPlanCode:="P5001", parAcvMoney:=3400, parAcmNoPrv:=50001))
        Ok(BaseAct.EditActMain2Data(113, 50001, 1, 1, 4, 11, "2024/04/11", parAcmMoney:=3300, parAcmMemo:="決標二"))
        Ok(BaseAct.EditActVisa2Data(113, 50001, 1, 1, 1, 1, 1, 113, 4, parAcvPlanCode:="P5001", parAcvMoney:=3300, parAcmNoPrv:=50001))
        Assert.Equal("3300|決標二|3300", Row("SELECT M.acmMoney, M.acmMemo, V.acvMoney FROM actMain2 M JOIN actVisa2 V ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo AND V.acmNo1 = M.acmNo1 AND V.acmNo2 = M.acmNo2 WHERE M.acmYear = 113 AND M.acmNo = 50001"))

        Ok(BaseAct.DeleteActVisa2Data(113, 50001, 1, 1))
        Ok(BaseAct.DeleteActMain2Data(113, 50001, 1, 1, "陳志明"))
        Ok(BaseAct.DeleteActVisa1Data(113, 50001, 1))
        Ok(BaseAct.DeleteActMain1Data(113, 50001, 1, "陳志明"))
        Ok(BaseAct.DeleteActVisaData(113, 50001))
        Ok(BaseAct.DeleteActMainData(113, 50001, "陳志明"))
        Assert.Equal(0, CInt(Db.Value("SELECT (SELECT COUNT(*) FROM actMain WHERE acmYear = 113 AND acmNo = 50001) + (SELECT COUNT(*) FROM actVisa WHERE acmYear = 113 AND acmNo = 50001) + " &
                                      "(SELECT COUNT(*) FROM actMain1 WHERE acmYear = 113 AND acmNo = 50001) + (SELECT COUNT(*) FROM actVisa1 WHERE acmYear = 113 AND acmNo = 50001) + " &
                                      "(SELECT COUNT(*) FROM actMain2 WHERE acmYear = 113 AND acmNo = 50001) + (SELECT COUNT(*) FROM actVisa2 WHERE acmYear = 113 AND acmNo = 50001)")))
        Web.HttpContext.Current.Response.Flush()
        Assert.Equal("", WebContext.Output.ToString())
    End Sub
    ' ---------- 2. product, purchase, travel and extra details ----------

    <Fact>
    Public Sub TheProductTravelAndExtraDetailsAreInsertedEditedAndDeleted()
        WebContext.Open()
        ' Request side: the purchase case, its products and the trip form.
        Ok(BaseAct.InsertActMainProdData(113, 50002, parAcmProdCaseKind:="1", parAcmProdCaseName:="影印機採購", parAcmProdMoney:=80000, parAcmProdCaseDate:="113/05/02"))
        Ok(BaseAct.EditActMainProdData(113, 50002, parAcmProdCaseKind:="1", parAcmProdCaseName:="影印機租賃", parAcmProdFactory:="大同公司"))
        Assert.Equal("影印機租賃|大同公司", Row("SELECT acmProdCaseName, acmProdFactory FROM actMainProd WHERE acmYear = 113 AND acmNo = 50002 AND acmNo1 = 0 AND acmNo2 = 0"))
        Ok(BaseAct.InsertActDtlProdData(113, 50002, 0, 1, "A01", "影印機", parAcdProdUnit:="台", parAcdProdQry:=2, parAcdProdPrice:=30000, parAcdMoney:=60000))
        Assert.Equal("影印機|台|60000", Row("SELECT acdProdName, acdProdUnit, acdMoney FROM actDtlProd WHERE acmYear = 113 AND acmNo = 50002 AND acmNo1 = 0 AND acdNo = 1"))
        Ok(BaseAct.InsertActMainTrlData(113, 50002, parAcmTrlAddr:="台中", parAcmTrlMemo:="出差", parAcmTrlStayFlag:="1", parAcmTrlStaySDate:="113/05/06", parAcmTrlStayEDate:="113/05/07"))
        Assert.Equal("台中|2024/05/06|2024/05/07", Row("SELECT acmTrlAddr, acmTrlStaySDate, acmTrlStayEDate FROM actMainTrl WHERE acmYear = 113 AND acmNo = 50002"))

        ' Payment side: the overtime lines and the purchase of payment 113/1.
        Ok(BaseAct.InsertActPayDtlExtraData(113, 50002, 113, 1, 1, parActExtUserNo:="U5002", parAcdExtHD1:=2, parAcdExtHD2:=3, parAcdExtHour:=5, parAcdExtPrice:=200, parAcdMoney:=1000, parAcvNo:=1))
        Assert.Equal("U5002|2|3|5|1000", Row("SELECT actExtUserNo, acdExtHD1, acdExtHD2, acdExtHour, acdMoney FROM actPayDtlExtra WHERE acmYear = 113 AND acmNo = 50002 AND acdNo = 1"))
        Ok(BasePayMDL.InsertActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1, parAcmProdCaseName:="影印機租賃", parAcmProdMoney:=55000))
        Ok(BasePayMDL.EditActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1, parAcmProdCaseName:="影印機租賃", parAcmProdFactory:="大同公司"))
        Assert.Equal("影印機租賃|55000|大同公司", Row("SELECT acmProdCaseName, acmProdMoney, acmProdFactory FROM actPayProd WHERE acmYear = 113 AND acmNo = 50002 AND acpPayYear = 113 AND acpPayNo = 1"))
        Ok(BasePayMDL.InsertActPayDtlProdData(113, 50002, 113, 1, parAcdNo:=1, parAcdProdName:="影印機", parAcdProdQry:=2, parAcdMoney:=50000))
        Assert.Equal("影印機|50000", Row("SELECT acdProdName, acdMoney FROM actPayDtlProd WHERE acmYear = 113 AND acmNo = 50002 AND acdNo = 1"))

        Ok(BasePayMDL.DeleteActPayDtlProdData(113, 50002, 113, 1))
        Ok(BasePayMDL.DeleteActPayProdData(113, 50002, parAcpPayYear:=113, parAcpPayNo:=1))
        Ok(BaseAct.DeleteActPayDtlExtraData(113, 50002, 113, 1))
        Ok(BaseAct.DeleteActMainTrlData(113, 50002))
        Ok(BaseAct.DeleteActDtlProdData(113, 50002))
        Ok(BaseAct.DeleteActMainProdData(113, 50002))
        For Each t In {"actMainProd", "actDtlProd", "actMainTrl", "actPayDtlExtra", "actPayProd", "actPayDtlProd"}
            Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM " & t & " WHERE acmYear = 113 AND acmNo = 50002")))
        Next
        Web.HttpContext.Current.Response.Flush()
        Assert.Equal("", WebContext.Output.ToString())
    End Sub
End Class
