Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool

''' <summary>
''' Reads codPaymentMethod rows and writes actPayName rows. Each SQL builder here contains @
''' placeholders, and the matching executing method must add a parameter with each of those names,
''' or SQL Server rejects the statement as using an undeclared variable.
''' </summary>
Public Class codPaymentMethod

    ''' <summary>
    ''' 获取编辑字段的语句数组
    ''' </summary>
    Public Shared Function GetEditSql() As String
        ' Every column is set from its @par value, including the key columns acmYear, acmNo,
        ' acpPayYear and acpPayNo. The Where clause finds the row by the @parOld key values plus
        ' @parAcnNameNo, so an update can move a row to a new key. acnNameNo itself is never
        ' changed.
        Dim tmpStrSql As String
        tmpStrSql = " Update actPayName Set " & vbCrLf & _
        "               acmYear = @parAcmYear, acmNo = @parAcmNo " & vbCrLf & _
        ", acpPayYear = @parAcpPayYear, acpPayNo = @parAcpPayNo " & vbCrLf & _
        ", acnPayName = @parAcnPayName, acnBankNo = @parAcnBankNo, acnBankName = @parAcnBankName " & vbCrLf & _
        ", acnDepositor = @parAcnDepositor, acnDepositorNo = @parAcnDepositorNo " & vbCrLf & _
        ", acnMoney = @parAcnMoney, acnPayMethod = @parAcnPayMethod " & vbCrLf & _
        "    Where 1=1 " & vbCrLf & _
        "                And acmYear = @parOldAcmYear And acmNo = @parOldAcmNo " & vbCrLf & _
        "                And acpPayYear = @parOldAcpPayYear And acpPayNo = @parOldAcpPayNo " & vbCrLf & _
        "                And acnNameNo = @parAcnNameNo " & vbCrLf
        Return tmpStrSql
    End Function
    ''' <summary>
    ''' 获取插入字段的语句数组
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        ' Twelve columns take twelve placeholders in the same order, each named after its column
        ' with a par prefix. InsertData adds exactly these twelve parameters.
        Dim tmpStrSql As String
        tmpStrSql = " Insert Into actPayName ( " & vbCrLf & _
        "acmYear , acmNo , acpPayYear , acpPayNo , acnNameNo" & vbCrLf & _
        " , acnPayName , acnBankNo , acnBankName" & vbCrLf & _
        " , acnDepositor , acnDepositorNo , acnMoney , acnPayMethod" & vbCrLf & _
        "                                  ) Values (" & vbCrLf & _
        "@parAcmYear , @parAcmNo , @parAcpPayYear , @parAcpPayNo , @parAcnNameNo" & vbCrLf & _
        " , @parAcnPayName , @parAcnBankNo , @parAcnBankName" & vbCrLf & _
        " , @parAcnDepositor , @parAcnDepositorNo , @parAcnMoney , @parAcnPayMethod" & vbCrLf & _
        "                            )"
        Return tmpStrSql
    End Function
    ''' <summary>
    ''' 获取删除的语句
    ''' </summary>
    Public Shared Function GetDeleteSql()
        ' The condition uses the four key columns but not acnNameNo, so every actPayName row under
        ' the given key pair is removed at once.
        Dim tmpStrSql As String
        tmpStrSql = " Delete From  actPayName" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And acmYear = @parAcmYear And acmNo = @parAcmNo " & vbCrLf & _
        " And acpPayYear = @parAcpPayYear And acpPayNo = @parAcpPayNo " & vbCrLf
        Return tmpStrSql
    End Function
    ''' <summary>
    ''' 获取查询语句
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parPmmCode As Integer = 0, _
               Optional ByVal parStopDate As String = Nothing, _
                Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                     Optional ByVal parOrderTxt As String = Nothing _
                         ) As String
        Dim tmpStrSql As String
       
        ' Custom text is used verbatim as the whole select clause, with nothing put in front, so
        ' it must contain Select itself.
        If parSelectTxt <> Nothing Then
            tmpStrSql = parSelectTxt
        Else
            tmpStrSql = " Select *  "
        End If
        tmpStrSql = tmpStrSql & "  From  codPaymentMethod   " & vbCrLf
        ' Where 1=1 lets each optional condition start with And. With no arguments, every
        ' codPaymentMethod row is returned.
        tmpStrSql = tmpStrSql & "                                Where 1=1 " & vbCrLf
        ' The value arrives through @parPmmCode. GetSelectData adds that parameter under the same
        ' non-zero test, so the two tests must change together.
        If parPmmCode <> 0 Then
            tmpStrSql = tmpStrSql & " And pmmCode =  @parPmmCode"
        End If
        If parStopDate <> Nothing Then
            Dim tmpNowCreateEndDate As String
            tmpNowCreateEndDate = WebDateFun.StrToDate(parStopDate)
            ' The clause is added only when the converted date is non-empty, while GetSelectData
            ' adds @parPmmStopDate whenever the raw text is non-empty. A method counts if it was
            ' created on or before that date and is either not stopped or stopped after it; the
            ' same parameter serves both comparisons.
            If tmpNowCreateEndDate <> Nothing Then
                tmpStrSql = tmpStrSql & " And (IsNull(pmmCreateDate,'')<=@parPmmStopDate " & _
                " And (IsNull(pmmStopFlag,'')<>'1' OR pmmStopDate >@parPmmStopDate)) "
            End If
        End If
        ' Appended raw after the previous condition, so the text must begin with its own And.
        If parWhereTxt <> Nothing Then
            tmpStrSql = tmpStrSql & parWhereTxt
        End If
        tmpStrSql = tmpStrSql & "  Order By  "
        If parOrderTxt <> Nothing Then
            tmpStrSql = tmpStrSql & parOrderTxt
        Else
            ' The default order sorts by the first selected column.
            tmpStrSql = tmpStrSql & "  1  "
        End If

        Return tmpStrSql
    End Function
    ''' <summary>
    ''' 执行查询
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parPmmCode As Integer = 0, _
          Optional ByVal parPmmStopDate As String = Nothing, _
          Optional ByVal parSelectTxt As String = Nothing, _
          Optional ByVal parWhereTxt As String = Nothing, _
          Optional ByVal parOrderTxt As String = Nothing, _
          Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
          Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
          Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Try
            Dim tmpPc As New ParameterCollection
            Dim oPm As SqlClient.SqlParameter
            ' Each parameter is created only under the same condition that makes GetSelectSql
            ' write its placeholder, so the SQL and the parameter list stay in step.
            If parPmmCode <> 0 Then
                oPm = New SqlClient.SqlParameter("@parPmmCode", SqlDbType.VarChar, 0)
                oPm.Value = parPmmCode
                tmpPc.Add(oPm)
            End If
            If parPmmStopDate <> Nothing Then
                oPm = New SqlClient.SqlParameter("@parPmmStopDate", SqlDbType.VarChar, 0)
                ' The parameter carries the converted date text, not the raw input, matching the
                ' value GetSelectSql tests.
                oPm.Value = WebDateFun.StrToDate(parPmmStopDate)
                tmpPc.Add(oPm)
            End If
            Dim scm As SqlClient.SqlCommand
            ' The SQL is built from the same filter arguments, and the optional command,
            ' connection and transaction are handed to CreateSqlCommand along with it and the
            ' parameters. The resulting command is what GetDBTable runs.
            scm = CreateSqlCommand(GetSelectSql(parPmmCode, parPmmStopDate, _
                                    parSelectTxt, parWhereTxt, parOrderTxt), tmpPc, parSqlCm, parSqlCn, parSqlTrans)
            Return MyDBTools.DBSQLTool.GetDBTable(scm)
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' 执行插入
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                         ByVal parAcpPayNo As Integer, ByVal parAcnNameNo As Integer, _
                         Optional ByVal parAcnPayName As String = Nothing, Optional ByVal parAcnBankNo As String = Nothing, _
                         Optional ByVal parAcnBankNmae As String = Nothing, Optional ByVal parAcnDepositor As String = Nothing, _
                         Optional ByVal parAcnDepositorNo As String = Nothing, Optional ByVal parAcnMoney As Double = 0, _
                         Optional ByVal parAcnPayMethod As String = Nothing, _
                         Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcmNo As Integer = Nothing, _
                         Optional ByVal parOldAcpPayYear As Integer = Nothing, _
                         Optional ByVal parOldAcpPayNo As Integer = Nothing, _
                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                         ) As String
        Dim tmpPc As New ParameterCollection
        Dim oPm As SqlClient.SqlParameter
        ' Key values of 0 or below are sent as DBNull, e.g. parAcmNo 0 writes NULL into acmNo. SQL
        ' types follow the columns: acmNo is Int and the other keys are SmallInt.
        oPm = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcmYear > 0, parAcmYear, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : oPm.Value = IIf(parAcmNo > 0, parAcmNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcpPayYear > 0, parAcpPayYear, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcpPayNo > 0, parAcpPayNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnNameNo", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcnNameNo > 0, parAcnNameNo, DBNull.Value) : tmpPc.Add(oPm)
        ' A text argument that is Nothing or empty compares equal to Nothing, so both cases are
        ' stored as NULL.
        oPm = New SqlClient.SqlParameter("@parAcnPayName", SqlDbType.NVarChar, 0) : oPm.Value = IIf(parAcnPayName <> Nothing, parAcnPayName, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnBankNo", SqlDbType.VarChar, 0) : oPm.Value = IIf(parAcnBankNo <> Nothing, parAcnBankNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnBankName", SqlDbType.NVarChar, 0) : oPm.Value = IIf(parAcnBankNmae <> Nothing, parAcnBankNmae, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnDepositor", SqlDbType.NVarChar, 0) : oPm.Value = IIf(parAcnDepositor <> Nothing, parAcnDepositor, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnDepositorNo", SqlDbType.VarChar, 0) : oPm.Value = IIf(parAcnDepositorNo <> Nothing, parAcnDepositorNo, DBNull.Value) : tmpPc.Add(oPm)
        ' Amounts of 0 or below are stored as NULL, so a zero amount is written as NULL rather
        ' than 0.
        oPm = New SqlClient.SqlParameter("@parAcnMoney", SqlDbType.Money, 0) : oPm.Value = IIf(parAcnMoney > 0, parAcnMoney, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnPayMethod", SqlDbType.VarChar, 0) : oPm.Value = IIf(parAcnPayMethod <> Nothing, parAcnPayMethod, DBNull.Value) : tmpPc.Add(oPm)

        ' The SQL and parameters are handed only to CheckConnection, so parSqlCm is the command
        ' that carries them into GetDBVal. The Boolean result decides ownership. When it is True,
        ' this method commits or rolls back and then disposes the command and connection. When it
        ' is False, the caller's transaction and connection are not touched here.
        Dim tmpBoolean As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpPc, GetInsertSql())
        Try
            ' The value GetDBVal returns is not used. Success is always reported as "Y", and any
            ' failure surfaces only as an exception.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If tmpBoolean Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' On failure, a transaction this method owns is rolled back before the exception is
            ' rethrown.
            If tmpBoolean Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' This runs after commit or rollback, and only for objects this method owns.
            If tmpBoolean Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' 执行修改
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                         ByVal parAcpPayNo As Integer, ByVal parAcnNameNo As Integer, _
                         Optional ByVal parAcnPayName As String = Nothing, Optional ByVal parAcnBankNo As String = Nothing, _
                         Optional ByVal parAcnBankNmae As String = Nothing, Optional ByVal parAcnDepositor As String = Nothing, _
                         Optional ByVal parAcnDepositorNo As String = Nothing, Optional ByVal parAcnMoney As Double = 0, _
                         Optional ByVal parAcnPayMethod As String = Nothing, _
                         Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcmNo As Integer = Nothing, _
                         Optional ByVal parOldAcpPayYear As Integer = Nothing, _
                         Optional ByVal parOldAcpPayNo As Integer = Nothing, _
                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                         ) As String
        Dim tmpPc As New ParameterCollection
        Dim oPm As SqlClient.SqlParameter
        oPm = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcmYear > 0, parAcmYear, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : oPm.Value = IIf(parAcmNo > 0, parAcmNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcpPayYear > 0, parAcpPayYear, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcpPayNo > 0, parAcpPayNo, DBNull.Value) : tmpPc.Add(oPm)
        ' @parAcnNameNo appears only in the Where clause of GetEditSql, so it selects the row but
        ' never changes it.
        oPm = New SqlClient.SqlParameter("@parAcnNameNo", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcnNameNo > 0, parAcnNameNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnPayName", SqlDbType.NVarChar, 0) : oPm.Value = IIf(parAcnPayName <> Nothing, parAcnPayName, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnBankNo", SqlDbType.VarChar, 0) : oPm.Value = IIf(parAcnBankNo <> Nothing, parAcnBankNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnBankName", SqlDbType.NVarChar, 0) : oPm.Value = IIf(parAcnBankNmae <> Nothing, parAcnBankNmae, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnDepositor", SqlDbType.NVarChar, 0) : oPm.Value = IIf(parAcnDepositor <> Nothing, parAcnDepositor, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnDepositorNo", SqlDbType.VarChar, 0) : oPm.Value = IIf(parAcnDepositorNo <> Nothing, parAcnDepositorNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnMoney", SqlDbType.Money, 0) : oPm.Value = IIf(parAcnMoney > 0, parAcnMoney, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcnPayMethod", SqlDbType.VarChar, 0) : oPm.Value = IIf(parAcnPayMethod <> Nothing, parAcnPayMethod, DBNull.Value) : tmpPc.Add(oPm)
        ' An old key of 0 or below, which is the default, falls back to the new key value. For
        ' example, parOldAcmNo 0 with parAcmNo 15 sends 15, so the Where clause looks for the
        ' current key and the key stays the same. The fallback is the plain new value, so a 0 here
        ' stays 0 rather than becoming DBNull.
        oPm = New SqlClient.SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parOldAcmYear > 0, parOldAcmYear, parAcmYear) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parOldAcmNo", SqlDbType.Int, 0) : oPm.Value = IIf(parOldAcmNo > 0, parOldAcmNo, parAcmNo) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, parAcpPayYear) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, parAcpPayNo) : tmpPc.Add(oPm)

        ' The same ownership rule as in InsertData applies: True means this method commits or
        ' rolls back and disposes the command and connection.
        Dim tmpBoolean As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpPc, GetEditSql())
        Try
            ' An update that matches no row raises no SQL error, so "Y" is returned in that case
            ' too.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If tmpBoolean Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If tmpBoolean Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If tmpBoolean Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' 执行删除
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                         ByVal parAcpPayNo As Integer, _
                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                         ) As String
        Dim tmpPc As New ParameterCollection
        Dim oPm As SqlClient.SqlParameter
        ' Only the four key parameters are sent, matching the placeholders in GetDeleteSql. A key
        ' of 0 or below becomes DBNull, and a comparison with NULL matches no row under SQL
        ' Server's default settings, so nothing is deleted.
        oPm = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcmYear > 0, parAcmYear, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : oPm.Value = IIf(parAcmNo > 0, parAcmNo, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcpPayYear > 0, parAcpPayYear, DBNull.Value) : tmpPc.Add(oPm)
        oPm = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : oPm.Value = IIf(parAcpPayNo > 0, parAcpPayNo, DBNull.Value) : tmpPc.Add(oPm)

        ' The same ownership rule as in InsertData applies to the transaction, command and
        ' connection.
        Dim tmpBoolean As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, tmpPc, GetDeleteSql())
        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If tmpBoolean Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If tmpBoolean Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If tmpBoolean Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


End Class
