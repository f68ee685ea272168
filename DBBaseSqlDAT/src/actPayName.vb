Imports System.Data.SqlClient
Imports MyDBTools
Imports ToolsFun
''' <summary>
''' Holds the shared data-access methods for rows of the actPayName table, each row keyed by
''' acmYear, acmNo, acpPayYear, acpPayNo and acpPayNo1. Each write method follows the same path: it
''' builds a ParameterCollection, passes it to DBSQLTool.CheckConnection together with the SQL from
''' the matching Get*Sql function, and executes the command. It commits only when CheckConnection
''' reports that this call set up the connection itself. GetSelectData instead builds a filtered
''' query through GetSelectSql and returns a DataTable.
''' </summary>
Public Class actPayName
    ''' <summary>
    ''' Rewrites one row that is located by its old key values. It can move the row to a new
    ''' acmYear, acmNo, acpPayYear or acpPayNo. It returns "Y" on success, and "N" only when it owns
    ''' the transaction and the statement failed.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer,
                                            ByVal parAcnNameNo As Integer,
                                      Optional ByVal parAcnPayName As String = Nothing, Optional ByVal parAcnBankNo As String = Nothing, Optional ByVal parAcnBankNmae As String = Nothing,
                                     Optional ByVal parAcnDepositor As String = Nothing, Optional ByVal parAcnDepositorNo As String = Nothing,
                                     Optional ByVal parAcnMoney As Double = 0, Optional ByVal parAcnPayMethod As String = Nothing,
                                     Optional parOldAcmYear As Integer = 0, Optional parOldAcmNo As Integer = 0, Optional parOldAcpPayYear As Integer = 0,
                                     Optional parOldAcpPayNo As Integer = 0,
                            Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim parArgs As New MyDBTools.DBBaseTool.ParameterCollection
        Dim spar As SqlClient.SqlParameter

        ' IIf evaluates both branches and yields Object, so any key that is zero or negative is
        ' sent as DBNull instead of a number. For example, parAcmYear 0 becomes NULL in the SET
        ' list.
        spar = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcmYear > 0, parAcmYear, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : spar.Value = IIf(parAcmNo > 0, parAcmNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcpPayYear > 0, parAcpPayYear, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcpPayNo > 0, parAcpPayNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnNameNo", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcnNameNo > 0, parAcnNameNo, DBNull.Value) : parArgs.Add(spar)
        ' In VB, comparing a String with Nothing treats Nothing as an empty string, so both
        ' Nothing and "" are sent as DBNull.
        spar = New SqlClient.SqlParameter("@parAcnPayName", SqlDbType.NVarChar, 0) : spar.Value = IIf(parAcnPayName <> Nothing, parAcnPayName, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnBankNo", SqlDbType.VarChar, 0) : spar.Value = IIf(parAcnBankNo <> Nothing, parAcnBankNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnBankName", SqlDbType.NVarChar, 0) : spar.Value = IIf(parAcnBankNmae <> Nothing, parAcnBankNmae, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnDepositor", SqlDbType.NVarChar, 0) : spar.Value = IIf(parAcnDepositor <> Nothing, parAcnDepositor, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnDepositorNo", SqlDbType.VarChar, 0) : spar.Value = IIf(parAcnDepositorNo <> Nothing, parAcnDepositorNo, DBNull.Value) : parArgs.Add(spar)
        ' Only a positive amount is stored; zero or a negative amount becomes DBNull.
        spar = New SqlClient.SqlParameter("@parAcnMoney", SqlDbType.Money, 0) : spar.Value = IIf(parAcnMoney > 0, parAcnMoney, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnPayMethod", SqlDbType.VarChar, 0) : spar.Value = IIf(parAcnPayMethod <> Nothing, parAcnPayMethod, DBNull.Value) : parArgs.Add(spar)
        ' Unlike the other keys, acpPayNo1 is passed through unchanged, so 0 is written as 0
        ' rather than NULL.
        spar = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0) : spar.Value = parAcpPayNo1 : parArgs.Add(spar)
        ' When an old key is not supplied (zero or less), the new value stands in for it, so the
        ' WHERE clause then matches the row's current key. For example, parOldAcmYear 0 with
        ' parAcmYear 12 gives @parOldAcmYear 12.
        spar = New SqlClient.SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parOldAcmYear > 0, parOldAcmYear, parAcmYear) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parOldAcmNo", SqlDbType.Int, 0) : spar.Value = IIf(parOldAcmNo > 0, parOldAcmNo, parAcmNo) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, parAcpPayYear) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt, 0) : spar.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, parAcpPayNo) : parArgs.Add(spar)
        ' The old acpPayNo1 is always the new one. GetEditSql also matches acnNameNo on its new
        ' value, so the row is found by the same acpPayNo1 and acnNameNo it is given.
        spar = New SqlClient.SqlParameter("@parOldAcpPayNo1", SqlDbType.SmallInt, 0) : spar.Value = parAcpPayNo1 : parArgs.Add(spar)


        ' A True result is treated as meaning this call owns parSqlCm, parSqlCn and parSqlTrans:
        ' it commits or rolls back and disposes them below. With False, the caller's objects are
        ' used and left open.
        Dim Rcount As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, parArgs, GetEditSql)
        Try
            ' Executes the UPDATE on the command that CheckConnection prepared with parArgs and
            ' GetEditSql.
            MsDbFun.GetDbVal(parSqlCm)
            If Rcount = True Then
                ' A caller-supplied transaction is not committed here, so this update joins
                ' whatever larger unit of work the caller is running.
                parSqlTrans.Commit()
            End If
            UpdateData = "Y"
            Exit Function
        Catch ex As Exception
            ' When this call owns the transaction, the failure is rolled back and reported through
            ' WebMsgFun.Show, and "N" is returned. When the transaction is the caller's, the
            ' exception propagates and nothing is rolled back here.
            If Rcount = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            UpdateData = "N"
            Exit Function
        Finally
            ' This runs after both Exit Function paths. Cleanup is limited to owned objects, so a
            ' caller's shared connection stays usable.
            If Rcount = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Adds one row using GetInsertSql. Unlike UpdateData, it writes acnPayMethod. Ownership,
    ''' commit, rollback and the "Y"/"N" result work the same way as in UpdateData.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer,
                                             ByVal parAcnNameNo As Integer,
                                      Optional ByVal parAcnPayName As String = Nothing, Optional ByVal parAcnBankNo As String = Nothing, Optional ByVal parAcnBankNmae As String = Nothing,
                                     Optional ByVal parAcnDepositor As String = Nothing, Optional ByVal parAcnDepositorNo As String = Nothing,
                                     Optional ByVal parAcnMoney As Double = 0, Optional ByVal parAcnPayMethod As String = Nothing,
                             Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim parArgs As New MyDBTools.DBBaseTool.ParameterCollection
        Dim spar As SqlClient.SqlParameter

        spar = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcmYear > 0, parAcmYear, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : spar.Value = IIf(parAcmNo > 0, parAcmNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcpPayYear > 0, parAcpPayYear, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcpPayNo > 0, parAcpPayNo, DBNull.Value) : parArgs.Add(spar)
        ' acpPayNo1 is inserted as given, including 0, while the other numeric keys turn into NULL
        ' when they are zero or less.
        spar = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0) : spar.Value = parAcpPayNo1 : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnNameNo", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcnNameNo > 0, parAcnNameNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnPayName", SqlDbType.NVarChar, 0) : spar.Value = IIf(parAcnPayName <> Nothing, parAcnPayName, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnBankNo", SqlDbType.VarChar, 0) : spar.Value = IIf(parAcnBankNo <> Nothing, parAcnBankNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnBankName", SqlDbType.NVarChar, 0) : spar.Value = IIf(parAcnBankNmae <> Nothing, parAcnBankNmae, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnDepositor", SqlDbType.NVarChar, 0) : spar.Value = IIf(parAcnDepositor <> Nothing, parAcnDepositor, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnDepositorNo", SqlDbType.VarChar, 0) : spar.Value = IIf(parAcnDepositorNo <> Nothing, parAcnDepositorNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnMoney", SqlDbType.Money, 0) : spar.Value = IIf(parAcnMoney > 0, parAcnMoney, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcnPayMethod", SqlDbType.VarChar, 0) : spar.Value = IIf(parAcnPayMethod <> Nothing, parAcnPayMethod, DBNull.Value) : parArgs.Add(spar)


        ' CheckConnection pairs this parameter set with the INSERT text; parameter names are
        ' matched to the @ placeholders in GetInsertSql.
        Dim Rcount As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, parArgs, GetInsertSql)
        Try
            ' Executes the INSERT; a failure here, such as a duplicate key, goes to the Catch
            ' block, which rolls back only an owned transaction.
            MsDbFun.GetDbVal(parSqlCm)
            If Rcount = True Then
                parSqlTrans.Commit()
            End If
            InsertData = "Y"
            Exit Function
        Catch ex As Exception
            If Rcount = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            InsertData = "N"
            Exit Function
        Finally
            If Rcount = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes the single row matching all five key columns, following the same transaction
    ''' ownership and "Y"/"N" result as UpdateData.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer,
                            Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim parArgs As New MyDBTools.DBBaseTool.ParameterCollection
        Dim spar As SqlClient.SqlParameter

        ' A key of zero or less becomes DBNull. Under SQL Server's default ANSI_NULLS setting, "=
        ' NULL" matches nothing, so such a call deletes no rows yet still returns "Y".
        spar = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcmYear > 0, parAcmYear, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : spar.Value = IIf(parAcmNo > 0, parAcmNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcpPayYear > 0, parAcpPayYear, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : spar.Value = IIf(parAcpPayNo > 0, parAcpPayNo, DBNull.Value) : parArgs.Add(spar)
        spar = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0) : spar.Value = parAcpPayNo1 : parArgs.Add(spar)

        Dim Rcount As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, parArgs, GetDeleteSql)
        Try
            ' Executes the DELETE; deleting zero rows is not treated as an error.
            MsDbFun.GetDbVal(parSqlCm)
            If Rcount = True Then
                parSqlTrans.Commit()
            End If
            DeleteData = "Y"
            Exit Function
        Catch ex As Exception
            If Rcount = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            DeleteData = "N"
            Exit Function
        Finally
            If Rcount = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns matching rows, with acnPayMethodName filled in from codPaymentMethod. The defaults
    ''' are uneven: acmNo 0 and acpPayNo1 0 are active filters, while acpPayNo -1 is off. For
    ''' example, GetSelectData(parAcmYear:=7) filters acmYear = 7, acmNo = 0 and acpPayNo1 = 0; pass
    ''' -1 to drop the acmNo or acpPayNo1 filter.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal paracpPayNo1 As Integer = 0,
                               Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                               Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Try

            Dim parArgs As New MyDBTools.DBBaseTool.ParameterCollection
            Dim spar As SqlClient.SqlParameter

            ' Each test here must stay identical to the matching test in GetSelectSql, so that
            ' every placeholder the SQL contains has a parameter and no unused parameter is sent.
            If parAcmYear > 0 Then
                spar = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) : spar.Value = parAcmYear : parArgs.Add(spar)
            End If

            ' The test is greater than -1, not greater than 0, so acmNo 0 is a real filter value.
            ' The year filters instead treat 0 as "no filter".
            If parAcmNo > -1 Then
                spar = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0) : spar.Value = parAcmNo : parArgs.Add(spar)
            End If

            If parAcpPayYear > 0 Then
                spar = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0) : spar.Value = parAcpPayYear : parArgs.Add(spar)
            End If
            If parAcpPayNo > -1 Then
                spar = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0) : spar.Value = parAcpPayNo : parArgs.Add(spar)
            End If
            If paracpPayNo1 > -1 Then
                spar = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0) : spar.Value = paracpPayNo1 : parArgs.Add(spar)
            End If

            ' The same filter values go to GetSelectSql, which decides which "And" clauses to
            ' emit. CreateSqlCommand then binds the parameters collected above, on the caller's
            ' connection and transaction if one is given.
            Dim sqlcmd As SqlClient.SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear,
                                                                                               parAcpPayNo, paracpPayNo1,
                                                                                                parSelectTxt, parWhereTxt, parOrderTxt),
                                                                                  parArgs, parSqlCm, parSqlCn, parSqlTrans)
            Return MsDbFun.GetDbTable(sqlcmd)

        Catch ex As Exception
            Throw (ex)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Matches on all five key columns. "Where 1=1" lets every condition begin with "And".
    ''' </summary>
    Public Shared Function GetDeleteSql()
        Return " Delete From  actPayName
               Where 1=1 
                   And acmYear = @parAcmYear And acmNo = @parAcmNo 
                   And acpPayYear = @parAcpPayYear And acpPayNo = @parAcpPayNo 
                   And acpPayNo1=@parAcpPayNo1 
"
    End Function
    Public Shared Function GetEditSql() As String
        Return " Update actPayName Set 
   acmYear = @paracmYear, acmNo = @paracmNo 
, acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo 
, acnPayName = @paracnPayName, acnBankNo = @paracnBankNo 
, acnBankName = @parAcnBankName, acnDepositor = @paracnDepositor 
, acnDepositorNo = @paracnDepositorNo, acnMoney = @paracnMoney, acnNameNo=@paracnNameNo 
, acpPayNo1=@parAcpPayNo1 
                             Where 1=1 
 And acmYear = @parOldacmYear And acmNo = @parOldacmNo
 And acpPayYear = @parOldacpPayYear And acpPayNo = @parOldacpPayNo And acnNameNo=@parAcnNameNo And acpPayNo1=@parOldAcpPayNo1 
"
    End Function
    ''' <summary>
    ''' The column list and the Values list are in the same order; adding a column means adding its
    ''' placeholder at the same position and a parameter in InsertData.
    ''' </summary>
    Public Shared Function GetInsertSql()
        Return " Insert Into actPayName ( 
acmYear , acmNo , acpPayYear
 , acpPayNo , acnPayName , acnBankNo
 , acnBankName , acnDepositor , acnDepositorNo
 , acnMoney , acnNameNo, acnPayMethod, acpPayNo1                      
                                  ) Values (
@paracmYear , @paracmNo , @paracpPayYear
 , @paracpPayNo , @paracnPayName , @paracnBankNo
 , @parAcnBankName , @paracnDepositor , @paracnDepositorNo
 , @paracnMoney, @paracnNameNo, @parAcnPayMethod, @parAcpPayNo1                       
                            )"
    End Function
    ''' <summary>
    ''' Builds the query text only; parameter values are bound by GetSelectData. The default for
    ''' parAcpPayNo here is 0, which enables that filter, whereas GetSelectData defaults it to -1.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim str As String

        ' Custom select text replaces the whole select list and must not include a From clause,
        ' since " From actPayName PN" is appended after it.
        If parSelectTxt <> Nothing Then
            str = parSelectTxt
        Else
            str = " Select PN.*, pmmName As acnPayMethodName "
        End If

        str = str & "  From  actPayName PN 
"
        ' A left join keeps rows whose acnPayMethod has no code in codPaymentMethod; their
        ' acnPayMethodName comes back NULL.
        str = str & " Left Join codPaymentMethod PM On PN.acnPayMethod = PM.pmmCode 
"
        ' "Where 1=1" lets each optional filter below be appended as " And ..." regardless of
        ' which filters precede it.
        str = str & "                                Where 1=1 
"

        If parAcmYear > 0 Then str = str & " And acmYear =  @paracmYear"
        If parAcmNo > -1 Then str = str & " And acmNo =  @paracmNo"
        If parAcpPayYear > 0 Then str = str & " And acpPayYear =  @paracpPayYear"
        If parAcpPayNo > -1 Then str = str & " And acpPayNo =  @paracpPayNo"
        If parAcpPayNo1 > -1 Then str = str & " And acpPayNo1 =  @paracpPayNo1"
        ' parWhereTxt is appended verbatim with no separator, so it must start with a space and a
        ' connective such as " And ".
        If parWhereTxt <> Nothing Then str = str & parWhereTxt
        str = str & "  Order By  "
        ' Without parOrderTxt the query orders by "1", which means the first column of the select
        ' list, so it varies when parSelectTxt is supplied.
        If parOrderTxt <> Nothing Then
            str = str & parOrderTxt
        Else
            str = str & "  1  "
        End If

        Return str
    End Function
End Class
