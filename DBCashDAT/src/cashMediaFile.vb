''' <summary>
''' Builds the per-person transfer rows for one batch (csmYear, csmMainNo). GetPayNameList1Sql
''' supplies the query text, GetPayNameList1DT binds the two keys and runs it, and
''' GetPayNameList1ToMedia copies each result row into a table of the same shape. While copying it
''' adds a zero-padded serial number and picks either the post-office or the ordinary account and
''' branch columns. Both the padding width and that choice come from the bank setup tables, which
''' are read on every call.
''' </summary>
Public Class cashMediaFile
    Private Shared Function GetPayNameList1Sql()
        ' Total amount and count are correlated subqueries over the same batch, so every row
        ' carries the batch-wide sum and count. The date falls back from csmBillDate to csmDate,
        ' and 入帳日期 is that year minus 1911 with unpadded month and day, e.g. 2020, 3, 5 gives
        ' 109/3/5. The (郵局) columns split csmAccountNo into characters 1–7 and 8–21.
        Dim strSql As String = "SELECT '' AS [資料流水號] " & vbCrLf &
                               "       ,ISNULL(PN1.csmBillDate,PN1.csmDate) AS [轉帳日期] " & vbCrLf &
                               "       ,(SELECT SUM(ISNULL(csmBillAmount,0)) FROM cashPayNameList1 PNL2 WHERE PNL2.csmYear=PNL1.csmYear AND PNL2.csmMainNo=PNL1.csmMainNo) AS [轉帳總金額] " & vbCrLf &
                               "       ,(SELECT COUNT(*) FROM cashPayNameList1 PNL2 WHERE PNL2.csmYear=PNL1.csmYear AND PNL2.csmMainNo=PNL1.csmMainNo) AS [轉帳總筆數] " & vbCrLf &
                               "       ,SUBSTRING(csmAccountNo,8,14) AS [個人帳號(郵局)] --郵局帳號 " & vbCrLf &
                               "       ,csmAccountNo AS [個人帳號] " & vbCrLf &
                               "       ,csmAccountID AS [個人身份證號] " & vbCrLf &
                               "       ,ISNULL(PNL1.csmBillAmount,0) AS [個人轉帳金額] " & vbCrLf &
                               "       ,csmPayName AS [個人姓名] " & vbCrLf &
                               "       ,PNL1.csmBankNo AS [個人總行] " & vbCrLf &
                               "       ,PNL1.csmBankSubNo AS [個人分行] " & vbCrLf &
                               "       ,SUBSTRING(csmAccountNo,1,7) AS [個人分行(郵局)] --郵局局號 " & vbCrLf &
                               "       ,'' AS [個人行名] " & vbCrLf &
                               "       ,PNL1.csmAccountName AS [個人戶名] " & vbCrLf &
                               "       ,CAST(YEAR(ISNULL(PN1.csmBillDate,PN1.csmDate))-1911 AS varchar) + '/' +  CAST(MONTH(ISNULL(PN1.csmBillDate,PN1.csmDate)) AS varchar) + '/' +  CAST(DAY(ISNULL(PN1.csmBillDate,PN1.csmDate)) AS varchar) AS [入帳日期] " & vbCrLf &
                               "       , ISNULL(PN1.csmPayNameDesc, M1.csmMemo) AS [備註] " & vbCrLf &
                               "FROM cashPayNameList1 PNL1 INNER JOIN cashPayName1 PN1 " & vbCrLf &
                               "  ON PNL1.csmYear=PN1.csmYear AND PNL1.csmMainNo=PN1.csmMainNo " & vbCrLf &
                               "LEFT JOIN dbo.cashMain1 M1 ON M1.csmYear=PN1.csmYear AND M1.csmNo=PN1.csmNo " & vbCrLf &
                               "WHERE PNL1.csmYear=@csmYear AND PNL1.csmMainNo=@csmMainNo " & vbCrLf
        Return strSql
    End Function
    Private Shared Function GetPayNameList1DT(ByVal csmYear As Integer, ByVal csmMainNo As Integer) As DataTable
        Dim getDT As New DataTable
        Dim mySqlCmd As New SqlClient.SqlCommand
        mySqlCmd.CommandText = GetPayNameList1Sql()
        Try
            mySqlCmd.Parameters.AddWithValue("@csmYear", csmYear)
            mySqlCmd.Parameters.AddWithValue("@csmMainNo", csmMainNo)
            getDT = MyDBTools.DBSQLTool.GetDBTable(mySqlCmd)
            Return getDT
        Catch ex As Exception
            ' Throw without an argument rethrows the original exception with its stack trace
            ' intact.
            Throw
        End Try
    End Function
    Public Shared Function GetPayNameList1ToMedia(ByVal csmYear As Integer, ByVal csmMainNo As Integer) As DataTable
        Dim colDT = GetPayNameList1DT(csmYear, csmMainNo) 'NULL 那則為沒資料
        Dim regDT As New DataTable '回傳資料表
        Dim newRow As DataRow '自訂資料列
        ' Clone copies columns only, so regDT starts empty with the query's schema; its (郵局)
        ' helper columns stay unset in output rows.
        regDT = colDT.Clone
        '-------------------
        '判斷郵局帳號
        Dim postFlag As Boolean = False
        ' Only the first in-use bank row counts. With none, BankNo stays empty and postFlag stays
        ' False.
        Dim bdft = basBankDFTop.SelectBasBankDFTopDT(" AND ISNULL(UseFlag,0)=1 ")
        Dim BankNo As String = ""
        If bdft.Rows.Count > 0 Then
            BankNo = bdft.Rows(0).Item("BankNo")
            If Left(BankNo, 3) = "700" Then
                postFlag = True
            End If
        End If
        '判斷資料總個數的長度、以供00表示
        Dim cSize As Integer = 1 '資料總個數的長度
        Dim dataNo As String = ""
        ' The bank's FieldSize for variable 01 sets how many zeros go into dataNo, the serial's
        ' format string. With no row, dataNo stays empty and ToString("") prints the bare number.
        Dim bDT As DataTable = BL.Emp.BIZ.CRUD.basBankDFDetail.SelectAnyData("*", " AND BankNo='" & BankNo.Replace("'", "''") & "' AND VariableName=01", Nothing)
        If bDT.Rows.Count > 0 Then
            cSize = Convert.ToInt32(bDT.Rows(0).Item("FieldSize"))
            For i = 1 To cSize
                dataNo += "0"
            Next
        End If
        '用0填滿個數
        If colDT.Rows.Count > 0 Then
            For Each dr As DataRow In colDT.Rows
                Dim rowIndex As Integer = colDT.Rows.IndexOf(dr) '順序
                newRow = regDT.NewRow
                ' The serial is the 1-based position in colDT. With FieldSize 3 the fourth row
                ' gets "004"; a longer number is not truncated.
                newRow.Item("資料流水號") = (rowIndex + 1).ToString(dataNo) '資料流水號
                newRow.Item("轉帳日期") = dr.Item("轉帳日期")
                newRow.Item("轉帳總金額") = dr.Item("轉帳總金額")
                newRow.Item("轉帳總筆數") = dr.Item("轉帳總筆數")
                ' When postFlag is set, the account and branch receive the post-office splits
                ' instead of the raw values.
                newRow.Item("個人帳號") = If(postFlag = True, dr.Item("個人帳號(郵局)"), dr.Item("個人帳號"))
                newRow.Item("個人身份證號") = dr.Item("個人身份證號")
                newRow.Item("個人轉帳金額") = dr.Item("個人轉帳金額")
                newRow.Item("個人姓名") = dr.Item("個人姓名")
                newRow.Item("個人總行") = dr.Item("個人總行")
                newRow.Item("個人分行") = If(postFlag = True, dr.Item("個人分行(郵局)"), dr.Item("個人分行"))
                newRow.Item("個人行名") = dr.Item("個人行名")
                newRow.Item("個人戶名") = dr.Item("個人戶名")
                newRow.Item("入帳日期") = dr.Item("入帳日期")
                newRow.Item("備註") = dr.Item("備註")
                regDT.Rows.Add(newRow)
            Next
        End If

        ' A batch with no rows yields an empty table with the schema, not Nothing.
        Return regDT
    End Function

End Class
