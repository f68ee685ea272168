' Reads cash borrow-and-repay records and totals advances and repayments for a cash code between
' two cash batches. GetCashBorrowData takes the given batch and the one before it and uses their
' creation dates as the current period's end and start. It sums amounts for that period and up to
' the earlier date through GetCashRePayMoneyDT, and it zeroes the period totals when an earlier
' batch was created on the same day. SelectCashRePayDT lists records with display dates and
' outstanding amounts, and InsertCashRePayToCashOrderNo records an order number for a batch.
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports ToolsFun.MsDbFun
Imports ToolsFun


Public Class cashRePay

    ''' <summary>
    ''' Display dates take 1911 from the year and do not pad, e.g. 2024-03-05 gives "113/3/5"; a
    ''' NULL date gives NULL. The outstanding amount counts NULLs as 0, e.g. 5000 lent and 2000
    ''' returned gives 3000.
    ''' </summary>
    Private Shared Function SelectCashRePaySql(ByVal strWhereTxt As String) As String
        Dim strReturn As String = "SELECT * " & vbCrLf
        strReturn &= "       ,CAST(YEAR(crpDate)-1911 AS VARCHAR)+'/'+CAST(MONTH(crpDate) AS VARCHAR)+'/'+CAST(DAY(crpDate) AS VARCHAR) AS [預借日期] " & vbCrLf
        strReturn &= "       ,CAST(YEAR(crpExpectReturnDate)-1911 AS VARCHAR)+'/'+CAST(MONTH(crpExpectReturnDate) AS VARCHAR)+'/'+CAST(DAY(crpExpectReturnDate) AS VARCHAR) AS [預計還款日] " & vbCrLf
        strReturn &= "       ,CAST(YEAR(crpRpDate)-1911 AS VARCHAR)+'/'+CAST(MONTH(crpRpDate) AS VARCHAR)+'/'+CAST(DAY(crpRpDate) AS VARCHAR) AS [還款日] " & vbCrLf
        strReturn &= "       ,(SELECT TOP 1 sysOrgName FROM basBaseData) AS sysOrgName " & vbCrLf
        strReturn &= "       --,(SELECT SUM(crpMoney) FROM cashRePay WHERE crpNo=RP.crpNo) AS [總預借金額] " & vbCrLf
        strReturn &= "       --,(SELECT SUM(crpRpMoney) FROM cashRePay WHERE crpNo=RP.crpNo) AS [總還款金額] " & vbCrLf
        strReturn &= "       ,ISNULL(RP.crpMoney,0)-ISNULL(RP.crpRpMoney,0) AS [未歸還金額] " & vbCrLf
        ' The order-number join is a LEFT JOIN, so records without an order number still appear.
        ' strWhereTxt, which must be empty or start with AND, can filter on O columns.
        strReturn &= "FROM cashRePay RP LEFT JOIN cashOrderNo O ON RP.crpYear=O.cnYear AND RP.crpNo=O.csmNo " & vbCrLf
        strReturn &= "WHERE 1=1 " & vbCrLf
        strReturn &= strWhereTxt
        Return strReturn
    End Function
    Public Shared Function SelectCashRePayDT(ByVal strWhereTxt As String) As DataTable
        Dim dtReturn As DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = SelectCashRePaySql(strWhereTxt)
        Try
            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Return dtReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    '新增cashOrderNo
    Public Shared Sub InsertCashRePayToCashOrderNo(ByVal cnPhase As String, ByVal cskKind As String _
                                                    , ByVal cnYear As Integer, ByVal csCode As String, ByVal csmNo As Integer)
        ' The order number comes from CtrlSet for this phase, kind, year and code. A failure in
        ' that lookup propagates as is, while an insert failure is rethrown with a prefixed
        ' message.
        Dim cnOrderNo As Integer = CtrlSet.GetMaxCnOrderNoData(cnPhase, cskKind, "", cnYear, csCode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Try
            CtrlSet.InsertCashOrderNoData(csCode, cnPhase, cskKind, csmNo, cnYear, cnOrderNo, Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            Throw New Exception("新增cashOrderNo錯誤!" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Finds earlier batches (same year, smaller csmNo, phase '1', kind '0', same csCode) created
    ''' on the same calendar day. Style 111 renders CreateDTime as yyyy/mm/dd, the form
    ''' GetCashBorrowData passes in.
    ''' </summary>
    Private Shared Function GetCashMain1SameDateSql() As String
        Dim strReturn As String = "SELECT M1.* " & vbCrLf
        strReturn &= "FROM cashMain1 M1 INNER JOIN cashOrderNo O ON M1.csmYear=O.cnYear AND M1.csmNo=O.csmNo " & vbCrLf
        strReturn &= "WHERE 1=1 " & vbCrLf
        strReturn &= "  AND M1.csmYear=@csmYear " & vbCrLf
        strReturn &= "  AND M1.csmNo<@csmNo " & vbCrLf
        strReturn &= "  AND O.cnPhase='1' AND O.cskKind='0' AND O.csCode=@csCode " & vbCrLf
        strReturn &= "  AND CONVERT(VARCHAR(10),CreateDTime,111)=@CreateDate " & vbCrLf
        strReturn &= "ORDER BY M1.csmYear,M1.csmNo DESC " & vbCrLf
        Return strReturn
    End Function
    Private Shared Function GetCashMain1SameDateDT(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal csCode As String, ByVal CreateDate As String) As DataTable
        Dim dtReturn As DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = GetCashMain1SameDateSql()
        Try
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmNo", csmNo)
            cmdTemp.Parameters.AddWithValue("@csCode", csCode)
            cmdTemp.Parameters.AddWithValue("@CreateDate", CreateDate)

            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Return dtReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns at most two batches at or below csmNo, newest first. The first row is csmNo itself
    ''' when it qualifies, and the second is the batch before it.
    ''' </summary>
    Private Shared Function GetCashMain1Top2DataSql() As String
        Dim strReturn As String = "SELECT TOP 2 M1.* " & vbCrLf
        strReturn &= "FROM cashMain1 M1 INNER JOIN cashOrderNo O ON M1.csmYear=O.cnYear AND M1.csmNo=O.csmNo " & vbCrLf
        strReturn &= "WHERE M1.csmYear=@csmYear AND M1.csmNo<=@csmNo " & vbCrLf
        strReturn &= "  AND O.cnPhase='1' AND O.cskKind='0' AND O.csCode=@csCode " & vbCrLf
        strReturn &= "ORDER BY M1.csmYear,M1.csmNo DESC " & vbCrLf
        Return strReturn
    End Function
    Private Shared Function GetCashMain1Top2DataDT(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal csCode As String) As DataTable
        Dim dtReturn As DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = GetCashMain1Top2DataSql()
        Try
            cmdTemp.Parameters.AddWithValue("@csmYear", csmYear)
            cmdTemp.Parameters.AddWithValue("@csmNo", csmNo)
            cmdTemp.Parameters.AddWithValue("@csCode", csCode)

            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Return dtReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Shared Function GetCashRePayMoneySql(ByVal SDate As String) As String
        Dim strReturn = "SELECT ( " & vbCrLf
        strReturn &= "--本期預借金額 " & vbCrLf
        strReturn &= "SELECT ISNULL(SUM(ISNULL(crpMoney,0)),0)  " & vbCrLf
        strReturn &= "FROM cashRePay RP INNER JOIN cashOrderNo O ON O.cnYear=RP.crpYear AND O.csmNo=RP.crpNo " & vbCrLf
        strReturn &= "WHERE 1=1 AND RP.crpYear=@crpYear " & vbCrLf
        strReturn &= "  AND O.cnPhase='3' AND O.cskKind='0' AND O.csCode=@csCode " & vbCrLf
        If Not String.IsNullOrEmpty(SDate) Then
            strReturn &= " AND crpDate>@SDate "
        End If
        strReturn &= " AND crpDate <=@EDate) AS TotalCrpMoney " & vbCrLf
        strReturn &= ", " & vbCrLf
        strReturn &= "(--本期歸還金額 " & vbCrLf
        strReturn &= "SELECT ISNULL(SUM(ISNULL(crpRpMoney,0)),0) " & vbCrLf
        strReturn &= "FROM cashRePay RP INNER JOIN cashOrderNo O ON O.cnYear=RP.crpYear AND O.csmNo=RP.crpNo " & vbCrLf
        strReturn &= "WHERE 1=1 AND RP.crpYear=@crpYear " & vbCrLf
        strReturn &= "  AND O.cnPhase='3' AND O.cskKind='0' AND O.csCode=@csCode " & vbCrLf
        If Not String.IsNullOrEmpty(SDate) Then
            strReturn &= " AND crpRpDate>@SDate "
        End If
        strReturn &= " AND crpRpDate<=@EDate) AS TotalCrpRpMoney " & vbCrLf
        strReturn &= ", " & vbCrLf
        strReturn &= "( " & vbCrLf
        strReturn &= "--上期預借金額 " & vbCrLf
        strReturn &= "SELECT ISNULL(SUM(ISNULL(crpMoney,0)),0) " & vbCrLf
        strReturn &= "FROM cashRePay RP INNER JOIN cashOrderNo O ON O.cnYear=RP.crpYear AND O.csmNo=RP.crpNo " & vbCrLf
        strReturn &= "WHERE 1=1 AND RP.crpYear=@crpYear " & vbCrLf
        strReturn &= "  AND O.cnPhase='3' AND O.cskKind='0' AND O.csCode=@csCode " & vbCrLf
        strReturn &= "  AND crpDate <=@BfEDate) AS TotalBfCrpMoney " & vbCrLf
        strReturn &= ", " & vbCrLf
        strReturn &= "(--上期歸還金額 " & vbCrLf
        strReturn &= "SELECT ISNULL(SUM(ISNULL(crpRpMoney,0)),0) " & vbCrLf
        strReturn &= "FROM cashRePay RP INNER JOIN cashOrderNo O ON O.cnYear=RP.crpYear AND O.csmNo=RP.crpNo " & vbCrLf
        strReturn &= "WHERE 1=1 AND RP.crpYear=@crpYear " & vbCrLf
        strReturn &= "  AND O.cnPhase='3' AND O.cskKind='0' AND O.csCode=@csCode " & vbCrLf
        strReturn &= "  AND crpRpDate<=@BfEDate) AS TotalBfCrpRpMoney " & vbCrLf

        Return strReturn
    End Function
    Private Shared Function GetCashRePayMoneyDT(ByVal crpYear As Integer, ByVal SDate As String, ByVal EDate As String _
                                                , ByVal BfEDate As String _
                                                , ByVal csCode As String) As DataTable
        Dim dtReturn As DataTable
        Dim cmdTemp As New SqlCommand
        cmdTemp.CommandText = GetCashRePayMoneySql(SDate)
        Try
            cmdTemp.Parameters.AddWithValue("@crpYear", crpYear)
            cmdTemp.Parameters.AddWithValue("@SDate", SDate)
            cmdTemp.Parameters.AddWithValue("@EDate", EDate)
            cmdTemp.Parameters.AddWithValue("@BfEDate", BfEDate)
            cmdTemp.Parameters.AddWithValue("@csCode", csCode)

            dtReturn = MyDBTools.DBSQLTool.GetDBTable(cmdTemp)
            Return dtReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    '取得借款基本資料
    Public Shared Function GetCashBorrowData(ByVal csmYear As Integer, ByVal csmNo As Integer, ByVal csCode As String) As DataTable
        ' Row 0 is the given batch (or the latest one below it) and row 1 is the batch before it.
        ' E.g. dates 2024/03/20 and 2024/03/05 give a current period after 03/05 up to 03/20, and
        ' earlier totals up to 03/05.
        Dim dtG1 As DataTable = GetCashMain1Top2DataDT(csmYear, csmNo, csCode)
        Dim SDate As Date = Nothing
        Dim EDate As Date = Nothing
        Dim SDateTxt As String = ""
        Dim EDateTxt As String = ""
        Dim BfEDateTxt As String = ""
        If dtG1.Rows.Count > 0 Then
            ' SDate holds row 0's date but feeds EDateTxt, the period end. EDate holds row 1's
            ' date and feeds SDateTxt and BfEDateTxt.
            Date.TryParse(dtG1.Rows(0).Item("CreateDTime").ToString, SDate)
            EDateTxt = SDate.ToString("yyyy/MM/dd")
        End If

        ' With only one qualifying batch, SDateTxt and BfEDateTxt stay empty, and the current
        ' totals run from the year's first record.
        If dtG1.Rows.Count > 1 Then
            Date.TryParse(dtG1.Rows(1).Item("CreateDTime").ToString, EDate)
            SDateTxt = EDate.ToString("yyyy/MM/dd")
            BfEDateTxt = SDateTxt
        End If

        ' Row 0's date is formatted yyyy/MM/dd to match the style-111 text in the query; with no
        ' rows, SDate keeps its default value.
        Dim dtSameDate As DataTable = GetCashMain1SameDateDT(csmYear, csmNo, csCode, SDate.Year.ToString & "/" & SDate.Month.ToString("00") & "/" & SDate.Day.ToString("00"))
        Dim dtResult As DataTable = GetCashRePayMoneyDT(csmYear, SDateTxt, EDateTxt, BfEDateTxt, csCode)
        '如果同一日內還有比本筆單號更早的單，則將累計先歸0，因為SQL不分先後撈取
        If dtSameDate.Rows.Count > 0 Then
            dtResult.Rows(0).Item("TotalCrpMoney") = 0
            dtResult.Rows(0).Item("TotalCrpRpMoney") = 0
        End If
        Return dtResult
    End Function

End Class
