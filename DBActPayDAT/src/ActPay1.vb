Imports System.Data.SqlClient
Imports System.Data.SqlTypes
''' <summary>
''' Builds parameterized SQL for the ActPay1 table and runs insert, update, delete and select
''' against it through the MyDBTools helpers. The Get*Sql functions return only statement text.
''' UpdateData, InsertData and DeleteData turn their arguments into a parameter collection, hand it
''' with that text to CheckConnection, execute it through GetDBVal and return "Y". GetSelectData
''' builds parameters for exactly the key filters that GetSelectSql writes and returns a DataTable.
''' Each operation takes an optional command, connection and transaction by reference: when
''' CheckConnection reports True, the method commits or rolls back and releases them itself,
''' otherwise they stay with the caller. Integers and amounts of zero or below, and strings that are
''' Nothing or empty, are written as SQL NULL.
''' </summary>
Public Class ActPay1

#Region " SQL  Function "
    ''' <summary>
    ''' 刪除SQL
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        ' The five key columns acmYear, acmNo, acpPayYear, acpPayNo and acpPayNo1 together select
        ' the row, and "Where 1=1" lets every condition start with And. Every placeholder here
        ' needs a parameter on the command, which DeleteData supplies.
        Return " Delete From  ActPay1
               Where 1=1 
                   And acmYear = @paracmYear
                   And acmNo = @paracmNo
                   And acpPayYear = @paracpPayYear
                   And acpPayNo = @paracpPayNo
                   And acpPayNo1 = @paracpPayNo1
"
    End Function

    ''' <summary>
    ''' 更新SQL
    ''' </summary>
    Public Shared Function GetEditSql() As String
        ' Sets every column, the five key columns included, from the @par values and finds the row
        ' through separate @parOld key values. One statement can therefore both change fields and
        ' move a row to a new key. UpdateData fills each old-key value from the new one when no
        ' old key is given, which makes this an in-place update.
        Return " Update ActPay1 Set 
               acmYear = @paracmYear, acmNo = @paracmNo 
, acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo 
, acpPayNo1 = @paracpPayNo1, acpPayYear1 = @paracpPayYear1 
, acpPayMonth = @paracpPayMonth, acpPayDay = @paracpPayDay 
, acpMarkDate = @paracpMarkDate, acpTeaCode = @paracpTeaCode 
, acpMarkUnitNo = @paracpMarkUnitNo, acpMarkUnitSubNo = @paracpMarkUnitSubNo 
, acpMarkUserNo = @paracpMarkUserNo, acpMoney = @paracpMoney 
, acpMemo = @paracpMemo, acpGroupNo = @paracpGroupNo 
, acpCreateDTime = @paracpCreateDTime, acpCreateUser = @paracpCreateUser 
, acpModifyDTime = @paracpModifyDTime, acpModifyUser = @paracpModifyUser 
, acpPassFlag = @paracpPassFlag, acpPassDate = @paracpPassDate 
, acpPassDTime = @paracpPassDTime, acpPassUser = @paracpPassUser 
, acpPassMoney = @paracpPassMoney, acpPassMemo = @paracpPassMemo 
, acpPassBat = @paracpPassBat, acmDate = @paracmDate 
, acpUserModifyDTime = @paracpUserModifyDTime, acpReadyFlag = @paracpReadyFlag 
, acpSubMemo = @paracpSubMemo, acpUnitPassFlag = @paracpUnitPassFlag 
, acpUnitPassDTime = @paracpUnitPassDTime, acpUnitPassUser = @paracpUnitPassUser 
, acpUnitPassMoney = @paracpUnitPassMoney, acpUnitPassDate = @paracpUnitPassDate 
, acpUnitPassMemo = @paracpUnitPassMemo, acpPayNoPrv = @paracpPayNoPrv 
                    Where 1=1 
                And acmYear = @parOldacmYear And acmNo = @parOldacmNo
                And acpPayYear = @parOldacpPayYear And acpPayNo = @parOldacpPayNo
                And acpPayNo1 = @parOldacpPayNo1
"
    End Function

    ''' <summary>
    ''' 新增SQL
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        ' The column list and the Values list run in the same order, 38 entries each. A new column
        ' must go into both lists at the same position, into GetEditSql, and into the parameters
        ' built by InsertData and UpdateData.
        Return " Insert Into ActPay1 ( 
acmYear , acmNo , acpPayYear
 , acpPayNo , acpPayNo1 , acpPayYear1
 , acpPayMonth , acpPayDay , acpMarkDate
 , acpTeaCode , acpMarkUnitNo , acpMarkUnitSubNo
 , acpMarkUserNo , acpMoney , acpMemo
 , acpGroupNo , acpCreateDTime , acpCreateUser
 , acpModifyDTime , acpModifyUser , acpPassFlag
 , acpPassDate , acpPassDTime , acpPassUser
 , acpPassMoney , acpPassMemo , acpPassBat
 , acmDate , acpUserModifyDTime , acpReadyFlag
 , acpSubMemo , acpUnitPassFlag , acpUnitPassDTime
 , acpUnitPassUser , acpUnitPassMoney , acpUnitPassDate
 , acpUnitPassMemo , acpPayNoPrv                       
                                  ) Values (
@paracmYear , @paracmNo , @paracpPayYear
 , @paracpPayNo , @paracpPayNo1 , @paracpPayYear1
 , @paracpPayMonth , @paracpPayDay , @paracpMarkDate
 , @paracpTeaCode , @paracpMarkUnitNo , @paracpMarkUnitSubNo
 , @paracpMarkUserNo , @paracpMoney , @paracpMemo
 , @paracpGroupNo , @paracpCreateDTime , @paracpCreateUser
 , @paracpModifyDTime , @paracpModifyUser , @paracpPassFlag
 , @paracpPassDate , @paracpPassDTime , @paracpPassUser
 , @paracpPassMoney , @paracpPassMemo , @paracpPassBat
 , @paracmDate , @paracpUserModifyDTime , @paracpReadyFlag
 , @paracpSubMemo , @paracpUnitPassFlag , @paracpUnitPassDTime
 , @paracpUnitPassUser , @paracpUnitPassMoney , @paracpUnitPassDate
 , @paracpUnitPassMemo , @paracpPayNoPrv                       
                            )"
    End Function

    ''' <summary>
    ''' 查詢SQL
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = Nothing, Optional ByVal paracmNo As Integer = Nothing, Optional ByVal paracpPayYear As Integer = Nothing, Optional ByVal paracpPayNo As Integer = Nothing, Optional ByVal paracpPayNo1 As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Returns text only; values for the placeholders it emits must be added to the command
        ' separately, as GetSelectData does with the same > 0 tests.
        Dim strSql As String
        ' In VB a Nothing string compares equal to "", so both Nothing and an empty parSelectTxt
        ' fall back to Select *. A custom text replaces the whole select list and must not carry
        ' its own From, because "  From  ActPay1" is appended directly after it.
        If Not parSelectTxt = Nothing Then
            strSql = parSelectTxt
        Else
            strSql = " Select * "
        End If
        ' "Where 1=1" lets every filter below begin with And, whether or not earlier filters were
        ' added.
        strSql &= "  From  ActPay1
                                Where 1=1 
"
        ' Optional Integer arguments default to 0, so a key filter is written only for a positive
        ' value; a negative one is dropped as well. Example: paracmYear = 5 with paracmNo = 0 adds
        ' only "And acmYear = @paracmYear".
        If paracmYear > 0 Then strSql &= " And acmYear =  @paracmYear"
        If paracmNo > 0 Then strSql &= " And acmNo =  @paracmNo"
        If paracpPayYear > 0 Then strSql &= " And acpPayYear =  @paracpPayYear"
        If paracpPayNo > 0 Then strSql &= " And acpPayNo =  @paracpPayNo"
        If paracpPayNo1 > 0 Then strSql &= " And acpPayNo1 =  @paracpPayNo1"
        ' parWhereTxt is appended raw, with no space or And in front, so the caller must begin it
        ' with its own connector such as " And ...". Any placeholders inside it get no parameters
        ' from this class.
        If Not parWhereTxt = Nothing Then strSql &= parWhereTxt

        ' Order By always appears. Without parOrderTxt the default "1" sorts by the first column
        ' of the select list. Example with only paracmYear = 5: " Select *  From ActPay1 Where 1=1
        ' And acmYear = @paracmYear Order By 1".
        strSql &= "  Order By  "
        If Not parOrderTxt = Nothing Then
            strSql &= parOrderTxt
        Else
            strSql &= "  1  "
        End If

        Return strSql
    End Function
#End Region


#Region "SQL Opreation"
    ''' <summary>
    ''' 更新資料
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAcpPayYear1 As Integer = Nothing, Optional ByVal parAcpPayMonth As Integer = Nothing, Optional ByVal parAcpPayDay As Integer = Nothing, Optional ByVal parAcpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing, Optional ByVal parAcpMarkUnitSubNo As String = Nothing, Optional ByVal parAcpMarkUserNo As String = Nothing, Optional ByVal parAcpMoney As Double = Nothing, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpGroupNo As String = Nothing, Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing, Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing, Optional ByVal parAcpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassMoney As Double = Nothing, Optional ByVal parAcpPassMemo As String = Nothing, Optional ByVal parAcpPassBat As Integer = Nothing, Optional ByVal parAcmDate As String = Nothing, Optional ByVal parAcpUserModifyDTime As String = Nothing, Optional ByVal parAcpReadyFlag As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing, Optional ByVal parAcpUnitPassFlag As String = Nothing, Optional ByVal parAcpUnitPassDTime As String = Nothing, Optional ByVal parAcpUnitPassUser As String = Nothing, Optional ByVal parAcpUnitPassMoney As Double = Nothing, Optional ByVal parAcpUnitPassDate As String = Nothing, Optional ByVal parAcpUnitPassMemo As String = Nothing, Optional ByVal parAcpPayNoPrv As Integer = Nothing, Optional ByVal parOldAcmYear As Integer = Nothing, Optional ByVal parOldAcmNo As Integer = Nothing, Optional ByVal parOldAcpPayYear As Integer = Nothing, Optional ByVal parOldAcpPayNo As Integer = Nothing, Optional ByVal parOldAcpPayNo1 As Integer = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        ' blnSqlOpen keeps CheckConnection's answer and decides later whether this method commits,
        ' rolls back and releases the command and connection.
        Dim intAffectRow As Integer, blnSqlOpen As Boolean

        ' Collected parameters are handed to CheckConnection together with the SQL text.
        Dim prms As New MyDBTools.DBBaseTool.ParameterCollection

        Dim prm As SqlParameter
        'Where關鍵值
        prm = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0)
        ' IIf evaluates both branches before choosing and returns Object, so the nested form is a
        ' value fallback, not short-circuit logic, and prm.Value receives a boxed number or a
        ' SqlInt16.Null.
        prm.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null))
        prms.Add(prm)
        prm = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parOldAcmNo", SqlDbType.Int, 0)
        prm.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null))
        prms.Add(prm)
        prm = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        prm.Value = IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parOldAcpPayYear > 0, parOldAcpPayYear, IIf(parAcpPayYear > 0, parAcpPayYear, SqlInt16.Null))
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parOldAcpPayNo > 0, parOldAcpPayNo, IIf(parAcpPayNo > 0, parAcpPayNo, SqlInt16.Null))
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parOldAcpPayNo1", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parOldAcpPayNo1 > 0, parOldAcpPayNo1, IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlInt16.Null))
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlInt16.Null)
        prms.Add(prm)
        ' The non-key integer fields follow one rule. Only a positive value is stored; 0, which is
        ' also the default for an omitted argument, or a negative value becomes NULL, so this
        ' method can never write a zero. SmallInt parameters hold at most 32767, and larger values
        ' fail when the command runs.
        prm = New SqlParameter("@parAcpPayYear1", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayYear1 > 0, parAcpPayYear1, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayMonth", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayMonth > 0, parAcpPayMonth, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayDay", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayDay > 0, parAcpPayDay, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkDate", SqlDbType.DateTime, 0)
        ' A Nothing or empty string becomes DBNull, because VB's <> treats Nothing and "" as
        ' equal. An omitted argument therefore clears the column rather than keeping its current
        ' value. Date fields go as strings into DateTime parameters, so the text must be
        ' convertible to a date when the command executes.
        prm.Value = IIf(parAcpMarkDate <> Nothing, parAcpMarkDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpTeaCode", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpTeaCode <> Nothing, parAcpTeaCode, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkUnitNo", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpMarkUnitNo <> Nothing, parAcpMarkUnitNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkUnitSubNo", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpMarkUnitSubNo <> Nothing, parAcpMarkUnitSubNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkUserNo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpMarkUserNo <> Nothing, parAcpMarkUserNo, DBNull.Value)
        prms.Add(prm)
        ' Amounts of 0 or below become NULL, so a zero amount cannot be stored. The Double goes
        ' into a Money parameter, which keeps four decimal places.
        prm = New SqlParameter("@parAcpMoney", SqlDbType.Money, 0)
        prm.Value = IIf(parAcpMoney > 0, parAcpMoney, SqlMoney.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpMemo <> Nothing, parAcpMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpGroupNo", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpGroupNo <> Nothing, parAcpGroupNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpCreateDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpCreateDTime <> Nothing, parAcpCreateDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpCreateUser", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpCreateUser <> Nothing, parAcpCreateUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpModifyDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpModifyDTime <> Nothing, parAcpModifyDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpModifyUser", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpModifyUser <> Nothing, parAcpModifyUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassFlag", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpPassFlag <> Nothing, parAcpPassFlag, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassDate", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpPassDate <> Nothing, parAcpPassDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpPassDTime <> Nothing, parAcpPassDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassUser", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpPassUser <> Nothing, parAcpPassUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassMoney", SqlDbType.Money, 0)
        prm.Value = IIf(parAcpPassMoney > 0, parAcpPassMoney, SqlMoney.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpPassMemo <> Nothing, parAcpPassMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassBat", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPassBat > 0, parAcpPassBat, SqlInt16.Null)
        prms.Add(prm)
        ' acmDate uses a Char parameter rather than DateTime, so its string is sent as text
        ' without date conversion.
        prm = New SqlParameter("@parAcmDate", SqlDbType.Char, 0)
        prm.Value = IIf(parAcmDate <> Nothing, parAcmDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUserModifyDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpUserModifyDTime <> Nothing, parAcpUserModifyDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpReadyFlag", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpReadyFlag <> Nothing, parAcpReadyFlag, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpSubMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpSubMemo <> Nothing, parAcpSubMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassFlag", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpUnitPassFlag <> Nothing, parAcpUnitPassFlag, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpUnitPassDTime <> Nothing, parAcpUnitPassDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassUser", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpUnitPassUser <> Nothing, parAcpUnitPassUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassMoney", SqlDbType.Money, 0)
        prm.Value = IIf(parAcpUnitPassMoney > 0, parAcpUnitPassMoney, SqlMoney.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassDate", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpUnitPassDate <> Nothing, parAcpUnitPassDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpUnitPassMemo <> Nothing, parAcpUnitPassMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlInt16.Null)
        prms.Add(prm)

        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and the update text. A True result makes this method responsible for
        ' commit or rollback and for the disposal in Finally. On False no commit happens here, and
        ' the objects stay open for the caller.
        blnSqlOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, prms, GetEditSql)
        Try
            ' The result of GetDBVal is not examined, so "Y" comes back whenever no exception is
            ' raised, including when the Where matched no row.
            intAffectRow = MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            ' The commit happens only for a transaction this method owns. Inside a caller's
            ' transaction the change stays uncommitted until the caller ends that transaction.
            If blnSqlOpen Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' Rollback happens only when this method owns the transaction; with a caller's
            ' transaction, undoing the work is left to the caller. Both branches rethrow, so a
            ' failure never produces a return value other than "Y".
            If blnSqlOpen Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            ' Runs after commit, rollback or rethrow. Disposal is skipped when the caller supplied
            ' the objects, so a shared command and connection stay usable for later calls in the
            ' same transaction.
            If blnSqlOpen Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 新增資料
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAcpPayYear1 As Integer = Nothing, Optional ByVal parAcpPayMonth As Integer = Nothing, Optional ByVal parAcpPayDay As Integer = Nothing, Optional ByVal parAcpMarkDate As String = Nothing, Optional ByVal parAcpTeaCode As String = Nothing, Optional ByVal parAcpMarkUnitNo As String = Nothing, Optional ByVal parAcpMarkUnitSubNo As String = Nothing, Optional ByVal parAcpMarkUserNo As String = Nothing, Optional ByVal parAcpMoney As Double = Nothing, Optional ByVal parAcpMemo As String = Nothing, Optional ByVal parAcpGroupNo As String = Nothing, Optional ByVal parAcpCreateDTime As String = Nothing, Optional ByVal parAcpCreateUser As String = Nothing, Optional ByVal parAcpModifyDTime As String = Nothing, Optional ByVal parAcpModifyUser As String = Nothing, Optional ByVal parAcpPassFlag As String = Nothing, Optional ByVal parAcpPassDate As String = Nothing, Optional ByVal parAcpPassDTime As String = Nothing, Optional ByVal parAcpPassUser As String = Nothing, Optional ByVal parAcpPassMoney As Double = Nothing, Optional ByVal parAcpPassMemo As String = Nothing, Optional ByVal parAcpPassBat As Integer = Nothing, Optional ByVal parAcmDate As String = Nothing, Optional ByVal parAcpUserModifyDTime As String = Nothing, Optional ByVal parAcpReadyFlag As String = Nothing, Optional ByVal parAcpSubMemo As String = Nothing, Optional ByVal parAcpUnitPassFlag As String = Nothing, Optional ByVal parAcpUnitPassDTime As String = Nothing, Optional ByVal parAcpUnitPassUser As String = Nothing, Optional ByVal parAcpUnitPassMoney As Double = Nothing, Optional ByVal parAcpUnitPassDate As String = Nothing, Optional ByVal parAcpUnitPassMemo As String = Nothing, Optional ByVal parAcpPayNoPrv As Integer = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        ' Follows the same flow as UpdateData but without old-key parameters, because GetInsertSql
        ' has no Where.
        Dim intAffectRow As Integer, blnSqlOpen As Boolean

        Dim prms As New MyDBTools.DBBaseTool.ParameterCollection

        Dim prm As SqlParameter
        ' Key values of 0 or below are also sent as NULL. Whether the insert then succeeds depends
        ' on whether ActPay1 accepts NULL in those columns.
        prm = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        prm.Value = IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayYear1", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayYear1 > 0, parAcpPayYear1, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayMonth", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayMonth > 0, parAcpPayMonth, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayDay", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayDay > 0, parAcpPayDay, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkDate", SqlDbType.DateTime, 0)
        ' Same Nothing-or-empty to DBNull rule as UpdateData. Because GetInsertSql names every
        ' column, an omitted optional argument inserts an explicit NULL rather than letting a
        ' column default apply.
        prm.Value = IIf(parAcpMarkDate <> Nothing, parAcpMarkDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpTeaCode", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpTeaCode <> Nothing, parAcpTeaCode, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkUnitNo", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpMarkUnitNo <> Nothing, parAcpMarkUnitNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkUnitSubNo", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpMarkUnitSubNo <> Nothing, parAcpMarkUnitSubNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMarkUserNo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpMarkUserNo <> Nothing, parAcpMarkUserNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMoney", SqlDbType.Money, 0)
        prm.Value = IIf(parAcpMoney > 0, parAcpMoney, SqlMoney.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpMemo <> Nothing, parAcpMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpGroupNo", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpGroupNo <> Nothing, parAcpGroupNo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpCreateDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpCreateDTime <> Nothing, parAcpCreateDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpCreateUser", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpCreateUser <> Nothing, parAcpCreateUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpModifyDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpModifyDTime <> Nothing, parAcpModifyDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpModifyUser", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpModifyUser <> Nothing, parAcpModifyUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassFlag", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpPassFlag <> Nothing, parAcpPassFlag, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassDate", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpPassDate <> Nothing, parAcpPassDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpPassDTime <> Nothing, parAcpPassDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassUser", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpPassUser <> Nothing, parAcpPassUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassMoney", SqlDbType.Money, 0)
        prm.Value = IIf(parAcpPassMoney > 0, parAcpPassMoney, SqlMoney.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpPassMemo <> Nothing, parAcpPassMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPassBat", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPassBat > 0, parAcpPassBat, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcmDate", SqlDbType.Char, 0)
        prm.Value = IIf(parAcmDate <> Nothing, parAcmDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUserModifyDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpUserModifyDTime <> Nothing, parAcpUserModifyDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpReadyFlag", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpReadyFlag <> Nothing, parAcpReadyFlag, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpSubMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpSubMemo <> Nothing, parAcpSubMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassFlag", SqlDbType.VarChar, 0)
        prm.Value = IIf(parAcpUnitPassFlag <> Nothing, parAcpUnitPassFlag, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassDTime", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpUnitPassDTime <> Nothing, parAcpUnitPassDTime, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassUser", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpUnitPassUser <> Nothing, parAcpUnitPassUser, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassMoney", SqlDbType.Money, 0)
        prm.Value = IIf(parAcpUnitPassMoney > 0, parAcpUnitPassMoney, SqlMoney.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassDate", SqlDbType.DateTime, 0)
        prm.Value = IIf(parAcpUnitPassDate <> Nothing, parAcpUnitPassDate, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpUnitPassMemo", SqlDbType.NVarChar, 0)
        prm.Value = IIf(parAcpUnitPassMemo <> Nothing, parAcpUnitPassMemo, DBNull.Value)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNoPrv", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNoPrv > 0, parAcpPayNoPrv, SqlInt16.Null)
        prms.Add(prm)

        ' Same ownership rule as UpdateData: True from CheckConnection means this method commits
        ' or rolls back and then disposes the command and connection.
        blnSqlOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, prms, GetInsertSql)
        Try
            ' Any SQL error raised by the insert surfaces here as an exception and is handled by
            ' the Catch below.
            intAffectRow = MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If blnSqlOpen Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If blnSqlOpen Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If blnSqlOpen Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        ' Needs only the five key values, and all of them are required arguments, unlike the
        ' optional filters of the select methods.
        Dim intAffectRow As Integer, blnSqlOpen As Boolean

        Dim prms As New MyDBTools.DBBaseTool.ParameterCollection

        Dim prm As SqlParameter
        ' A key of 0 or below becomes NULL, and "= NULL" matches nothing under ANSI null
        ' comparison. A missing key therefore deletes no row instead of widening the Delete.
        prm = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
        prm.Value = IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayYear > 0, parAcpPayYear, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNo > 0, parAcpPayNo, SqlInt16.Null)
        prms.Add(prm)
        prm = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
        prm.Value = IIf(parAcpPayNo1 > 0, parAcpPayNo1, SqlInt16.Null)
        prms.Add(prm)

        ' Ownership follows CheckConnection's answer exactly as in UpdateData and InsertData.
        blnSqlOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, prms, GetDeleteSql)
        Try
            ' "Y" is returned even when no row matched and nothing was deleted.
            intAffectRow = MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If blnSqlOpen Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If blnSqlOpen Then
                parSqlTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If blnSqlOpen Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 取回資料
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parAcmNo As Integer = Nothing, Optional ByVal parAcpPayYear As Integer = Nothing, Optional ByVal parAcpPayNo As Integer = Nothing, Optional ByVal parAcpPayNo1 As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
        ' Captured before CreateSqlCommand can fill parSqlCn by reference, so it reflects only
        ' what the caller passed in. It is True when neither a connection nor a transaction came
        ' in, and then the connection is closed in Finally. A caller-supplied parSqlCm on its own
        ' does not count.
        Dim isOwnCn As Boolean = parSqlCn Is Nothing AndAlso parTrans Is Nothing
        Try
            Dim prms As New MyDBTools.DBBaseTool.ParameterCollection

            Dim prm As SqlParameter


            ' Each parameter is added under the same > 0 test GetSelectSql uses for its filter, so
            ' placeholders and parameters always match. A key of 0 drops the filter rather than
            ' searching for NULL. Example: only parAcpPayNo = 3 gives one filter and one
            ' parameter.
            If parAcmYear > 0 Then
                prm = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
                prm.Value = parAcmYear

                prms.Add(prm)
            End If

            If parAcmNo > 0 Then
                prm = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
                prm.Value = parAcmNo

                prms.Add(prm)
            End If

            If parAcpPayYear > 0 Then
                prm = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
                prm.Value = parAcpPayYear

                prms.Add(prm)
            End If

            If parAcpPayNo > 0 Then
                prm = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
                prm.Value = parAcpPayNo

                prms.Add(prm)
            End If

            If parAcpPayNo1 > 0 Then
                prm = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
                prm.Value = parAcpPayNo1

                prms.Add(prm)
            End If

            ' The optional arguments pass straight through to GetSelectSql. The caller's command,
            ' connection and transaction go to CreateSqlCommand by reference to set up the command
            ' that runs the query.
            Dim sqlCm As SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parSelectTxt, parWhereTxt, parOrderTxt), prms, parSqlCm, parSqlCn, parTrans)

            ' With no key filters and no parWhereTxt, every row of ActPay1 comes back, sorted by
            ' the first selected column unless parOrderTxt says otherwise.
            Return MyDBTools.DBSQLTool.GetDBTable(sqlCm)

        Catch ex As Exception
            Throw ex
        Finally
            ' Runs after both a return and an exception. When the caller brought a connection or
            ' transaction, the connection is left open for further use.
            If isOwnCn Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try

    End Function

#End Region

End Class
