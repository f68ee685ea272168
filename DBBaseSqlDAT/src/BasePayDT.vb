' Reads pay-request data into DataTables and works out the next serial numbers for pay rows in
' actPay and actPay1. The select text either comes from BasePaySql or is built inline, and each
' method passes it to ToolsFun.MsDbFun.GetDbTable. The number methods forward their optional
' connection and transaction. The next-number methods return one row with two columns: acpPayNo
' holds the current maximum plus one, and PCounter holds the row count plus one.
Imports Microsoft.VisualBasic 

Public Class BasePayDT

#Region "Select"

#Region "请款资料主档"

    ''' <summary>
    ''' Lists pay-visa detail rows joined with their pay header and code names. Arguments go by
    ''' position into BasePaySql.GetAllPayVisaSql, whose list has no parAcvNo, so both lists must
    ''' keep the same order from parAcvNo1 on. This method's parAcpPayNo defaults to 0, and the
    ''' builder adds a filter whenever the value is above -1. So leaving parAcpPayNo out still adds
    ''' the condition acpPayNo = 0.
    ''' </summary>
    Public Shared Function GetAllPayVisaDT(ByVal parAcmYear As Integer,
                                   Optional ByVal parAcmNoPrv As Integer = 0,
                                   Optional ByVal parAcmNo As Integer = 0,
                                   Optional ByVal parAcmNo1 As Integer = -1,
                                   Optional ByVal parAcmNo2 As Integer = -1,
                                   Optional ByVal parAcpPayYear As Integer = 0,
                                   Optional ByVal parAcpPayNo As Integer = 0,
                                           Optional ByVal parAcvNo As Integer = 0,
                                           Optional ByVal parAcvNo1 As Integer = 0,
                                   Optional ByVal parAcvNo2 As Integer = 0,
                                   Optional ByVal parAcvSubNo As Integer = 0,
                                   Optional ByVal parAcvBgtYear As Integer = 0,
                                   Optional ByVal parAcvBgtMonth As Integer = 0,
                                   Optional ByVal parAcmWordNum As String = Nothing,
                                   Optional ByVal parAcmPassFlag As Integer = -1,
                                   Optional ByVal parSAcvMonth As Integer = 0,
                                   Optional ByVal parEAcvMonth As Integer = 0,
                                   Optional ByVal parMarkUnitNo As String = Nothing,
                                   Optional ByVal parWorkUnitNo As String = Nothing,
                                   Optional ByVal parBgtUnitNo As String = Nothing,
                                   Optional ByVal parAcmKidNum As String = Nothing,
                                   Optional ByVal parSelectTxt As String = Nothing,
                                   Optional ByVal parWhereTxt As String = Nothing,
                                   Optional ByVal parOrderTxt As String = Nothing,
                                   Optional ByVal parVisaStageFlag As String = "1") As DataTable

        Dim tmpSql As String = Nothing

        tmpSql = BasePaySql.GetAllPayVisaSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, parAcmNo2, parAcpPayYear, parAcpPayNo,
                                             parAcvNo1, parAcvNo2, parAcvSubNo, parAcvBgtYear, parAcvBgtMonth, parAcmWordNum, parAcmPassFlag,
                                             parSAcvMonth, parEAcvMonth, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, parAcmKidNum,
                                             parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag)


        ' No connection or transaction is passed here, unlike the number methods below.
        Return ToolsFun.MsDbFun.GetDbTable(tmpSql)

    End Function

    ''' <summary>
    ''' Lists the pay numbers of one request and pay year, largest first, so row 0 holds the current
    ''' maximum acpPayNo. The year and acmNo1 are written into the text as integers, while the two
    ''' string keys go in as parameters.
    ''' </summary>
    Public Shared Function GetAllPayNoValDT(ByVal parAcmYear As Integer, _
                                            ByVal parAcmNo As String, _
                                            ByVal parAcmNo1 As Integer, _
                                            ByVal parAcpPayYear As String, _
                                            Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                            Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                                            Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim tmpSql As String = Nothing

        tmpSql = " Select acpPayNo From actPay P " & _
                 " Where P.acmYear =  " & parAcmYear & _
                 "   And P.acmNo= @parAcmNo " & _
                 "   And P.acmNo1= " & parAcmNo1 & _
                 "   And P.acpPayYear= @parAcpPayYear " & _
                 " Order By acpPayNo Desc "

        Dim SqlCm As New SqlClient.SqlCommand(tmpSql)
        With SqlCm.Parameters
            ' If(CObj(...), DBNull.Value) sends DBNull when the string is Nothing, because ADO.NET
            ' treats a parameter whose Value is Nothing as not supplied.
            .Add(New SqlClient.SqlParameter("@parAcmNo", If(CObj(parAcmNo), DBNull.Value)))
            .Add(New SqlClient.SqlParameter("@parAcpPayYear", If(CObj(parAcpPayYear), DBNull.Value)))
        End With

        Return ToolsFun.MsDbFun.GetDbTable(SqlCm, parCn, parTrans)

    End Function

    ''' <summary>
    ''' Gives the next acpPayNo for a request across all pay years. ISNULL turns an empty MAX into
    ''' 0, so the first pay gets 1. Example: existing numbers 2 and 7 give acpPayNo 8 and PCounter
    ''' 3.
    ''' </summary>
    Public Shared Function GetMaxAcpPayNoDT(ByVal parYear As Integer,
                                            ByVal parAcmNo As Integer,
                                            Optional ByVal parAcmNo1 As Integer = -1,
                                            Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing,
                                            Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing,
                                            Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim tmpSql As String = "SELECT (ISNULL(MAX(acpPayNo),0)+1) As acpPayNo , (Count(acpPayNo) +1) As PCounter  " &
                                "FROM actPay " &
                                "WHERE  acmYear = " & parYear & " And acmNo= " & parAcmNo

        ' A value of -1 means any acmNo1, while 0 and above restrict the count to that sub-number.
        If parAcmNo1 > -1 Then
            tmpSql += " And acmNo1= " & parAcmNo1
        End If

        Return ToolsFun.MsDbFun.GetDbTable(tmpSql, Conn:=parCn, Transaction:=parTrans)

    End Function

    Public Shared Function GetMaxAcpPayNo1DT(ByVal parAcmYear As Integer, _
                                            ByVal parAcmNo As Integer, _
                                            ByVal parAcpPayYear As Integer, _
                                            ByVal parAcpPayNo As Integer, _
                                            Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                            Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                                            Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim tmpSql As String = "SELECT (ISNULL(MAX(acpPayNo1),0)+1 ) As acpPayNo, (Count(acpPayNo) +1 ) As PCounter FROM actPay1 WHERE  acmYear = " & parAcmYear & " And acmNo= " & parAcmNo & " And acpPayYear= " & parAcpPayYear & " And acpPayNo =" & parAcpPayNo

        Return ToolsFun.MsDbFun.GetDbTable(tmpSql, Conn:=parCn, Transaction:=parTrans)

    End Function

#End Region

#Region "GBA的请款单"
    ''' <summary>
    ''' Fetches GBA pay-visa rows through the parameterized command from
    ''' BasePaySql.GetPayVisaGBASql. A zero or -1 argument, as that builder defines it, leaves that
    ''' key unfiltered.
    ''' </summary>
    Public Shared Function GetPayVisaGBADT(Optional ByVal parField As String = Nothing,
                                                  Optional ByVal parAcmYear As Integer = 0,
                                                  Optional ByVal parAcmNo As Integer = 0,
                                                  Optional ByVal parAcvNo As Integer = 0,
                                                  Optional ByVal parAcmNo1 As Integer = -1,
                                                  Optional ByVal parAcvNo1 As Integer = -1,
                                                  Optional ByVal parAcmNo2 As Integer = -1,
                                                  Optional ByVal parAcvNo2 As Integer = -1,
                                                  Optional ByVal parAcpPayYear As Integer = 0,
                                                  Optional ByVal parAcpPayNo As Integer = 0) As DataTable

        Dim SqlCm As SqlClient.SqlCommand = BasePaySql.GetPayVisaGBASql(parField, parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo)
        ' Both stay Nothing, so GetDbTable gets no caller connection or transaction.
        Dim parCn As SqlClient.SqlConnection = Nothing
        Dim parSTrans As SqlClient.SqlTransaction = Nothing

        Return ToolsFun.MsDbFun.GetDbTable(SqlCm, parCn, parSTrans)

    End Function
#End Region

#End Region

End Class
