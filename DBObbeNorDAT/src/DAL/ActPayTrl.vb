Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyDataTableTool.DataColumnTool
Imports MyAutoUpdateDBData
Imports MyAutoUpdateDBData.EnumClass
Imports DB.ObbeNor.DAT.DataModule.actPayTrl

Namespace DAL


''' <summary>
''' Reads and writes rows of the ActPayTrl table, whose rows are identified by acmYear, acpTrlNo and
''' acmTrlNo. Insert, update and delete each collect one typed parameter per column from
''' TableDBParameter and pass them, with fixed SQL text from the matching Get...Sql method, to
''' CheckConnection. They commit, roll back and dispose only when CheckConnection returns True;
''' otherwise the caller's transaction is left for the caller to end. Every select method builds its
''' text through GetSelectSql, adds parameters only for nonzero keys, and runs the text through
''' CreateSqlCommand and GetDBTable. Empty-schema helpers, GetMaxPKCode and the
''' AutoUpdateDataToDBSrv overloads, which send whole DataTables or DataSets through
''' SqlDmlPreparation, complete the class.
''' </summary>
Public Class ActPayTrl
#Region "Public Property"
    ''' <summary>
    ''' Label given to every DataTable this class returns. The DataTable overload of
    ''' AutoUpdateDataToDBSrv reads parDT.TableName, so tables from these methods reach
    ''' SqlDmlPreparation already named for this table.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "actPayTrl"
        End Get
    End Property
    
#End Region

#Region "Insert Data"
    ''' <summary>
    ''' Inserts one row from the three required key values and the optional column values, and
    ''' returns "Y" when the statement completes without an exception. The last three ByRef
    ''' arguments let a caller enlist the insert in its own connection and transaction.
    ''' </summary>
    Public Shared Function InsertData( _ 
ByVal parAcmYear as Integer _ 
, ByVal parAcpTrlNo as Integer _ 
, ByVal parAcmTrlNo as Integer _ 
, Optional ByVal parAcpTrlMonth As Integer = 0  _ 
, Optional ByVal parAcpTrlKind As String = Nothing  _ 
, Optional ByVal parAcpTrlType As String = Nothing  _ 
, Optional ByVal parAcpTrlMemo As String = Nothing  _ 
, Optional ByVal parAcpTrlMoney As Double = 0  _ 
, Optional ByVal parAcpTrlCreateUser As String = Nothing  _ 
, Optional ByVal parAcpTrlCreateDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlPassFlag As String = Nothing  _ 
, Optional ByVal parAcpTrlPassUser As String = Nothing  _ 
, Optional ByVal parAcpTrlPassDate As String = Nothing  _ 
, Optional ByVal parAcpTrlPassDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlModifyDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlModifyUser As String = Nothing  _ 
, Optional ByVal parAcpTrlAddr As String = Nothing  _ 
, Optional ByVal parAcpTrlBillCnt As Integer = 0  _ 
, Optional ByVal parAcpTrlDateMemo As String = Nothing  _ 
, Optional ByVal parAcpTrlDateCount As Integer = 0  _ 
, Optional ByVal parAcpTrlOrderNo As String = Nothing  _ 
, Optional ByVal parAcpTrlStaySDate As String = Nothing  _ 
, Optional ByVal parAcpTrlStayEDate As String = Nothing  _ 
, Optional ByVal parAcmNo As Integer = 0  _ 
, Optional ByVal parAcmNo1 As Integer = 0  _ 
, Optional ByVal parAcpPayYear As Integer = 0  _ 
, Optional ByVal parAcpPayNo As Integer = 0  _ 
, Optional ByVal parAcpPayNoPrv As Integer = 0  _ 
, Optional ByVal parAcpTrlStartDate As String = Nothing  _ 
, Optional ByVal parAcpTrlStartTime As String = Nothing  _ 
, Optional ByVal parAcpTrlBackDate As String = Nothing  _ 
, Optional ByVal parAcpTrlBackTime As String = Nothing  _ 
, Optional ByVal parAcpTrlDepCode As String = Nothing  _ 
, Optional ByVal parAcpTrlDepName As String = Nothing  _ 
, Optional ByVal parAcpTrlRankCode As String = Nothing  _ 
, Optional ByVal parAcpTrlRankName As String = Nothing  _ 
, Optional ByVal parAcpTrlRankLevelCode As String = Nothing  _ 
, Optional ByVal parAcpTrlRankLevelName As String = Nothing  _ 
, Optional ByVal parAcpTrlArmyRankCode As String = Nothing  _ 
, Optional ByVal parAcpTrlEmpCode As String = Nothing  _ 
, Optional ByVal parAcpTrlEmpName As String = Nothing  _ 
, Optional ByVal parAcpTrlEmpID As String = Nothing  _ 
, Optional ByVal parAcpTransportation As String = Nothing  _ 
, Optional ByVal parAcpTrlProxyName As String = Nothing  _ 
, Optional ByVal parAcpTrlProxyExt As String = Nothing  _ 
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As String

        ' Every column gets a parameter, including those the caller omitted, so an omitted Integer
        ' or Double goes in as 0 rather than being left out of the row.
        Dim myParams As New ParameterCollection
        
        ' The three key parameters come first and are always supplied, because the key columns
        ' have no optional defaults in the signature.
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        myParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        myParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        myParams.Add(TableDBParameter.acpTrlMonth(parAcpTrlMonth))
        myParams.Add(TableDBParameter.acpTrlKind(parAcpTrlKind))
        myParams.Add(TableDBParameter.acpTrlType(parAcpTrlType))
        myParams.Add(TableDBParameter.acpTrlMemo(parAcpTrlMemo))
        ' The amount travels as a Double from here to the parameter. Keep that in mind when
        ' rounding matters for the stored money value.
        myParams.Add(TableDBParameter.acpTrlMoney(parAcpTrlMoney))
        myParams.Add(TableDBParameter.acpTrlCreateUser(parAcpTrlCreateUser))
        myParams.Add(TableDBParameter.acpTrlCreateDTime(parAcpTrlCreateDTime))
        myParams.Add(TableDBParameter.acpTrlPassFlag(parAcpTrlPassFlag))
        myParams.Add(TableDBParameter.acpTrlPassUser(parAcpTrlPassUser))
        myParams.Add(TableDBParameter.acpTrlPassDate(parAcpTrlPassDate))
        myParams.Add(TableDBParameter.acpTrlPassDTime(parAcpTrlPassDTime))
        myParams.Add(TableDBParameter.acpTrlModifyDTime(parAcpTrlModifyDTime))
        myParams.Add(TableDBParameter.acpTrlModifyUser(parAcpTrlModifyUser))
        myParams.Add(TableDBParameter.acpTrlAddr(parAcpTrlAddr))
        myParams.Add(TableDBParameter.acpTrlBillCnt(parAcpTrlBillCnt))
        myParams.Add(TableDBParameter.acpTrlDateMemo(parAcpTrlDateMemo))
        myParams.Add(TableDBParameter.acpTrlDateCount(parAcpTrlDateCount))
        myParams.Add(TableDBParameter.acpTrlOrderNo(parAcpTrlOrderNo))
        myParams.Add(TableDBParameter.acpTrlStaySDate(parAcpTrlStaySDate))
        myParams.Add(TableDBParameter.acpTrlStayEDate(parAcpTrlStayEDate))
        myParams.Add(TableDBParameter.acmNo(parAcmNo))
        myParams.Add(TableDBParameter.acmNo1(parAcmNo1))
        myParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        myParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        myParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        myParams.Add(TableDBParameter.acpTrlStartDate(parAcpTrlStartDate))
        myParams.Add(TableDBParameter.acpTrlStartTime(parAcpTrlStartTime))
        myParams.Add(TableDBParameter.acpTrlBackDate(parAcpTrlBackDate))
        myParams.Add(TableDBParameter.acpTrlBackTime(parAcpTrlBackTime))
        myParams.Add(TableDBParameter.acpTrlDepCode(parAcpTrlDepCode))
        myParams.Add(TableDBParameter.acpTrlDepName(parAcpTrlDepName))
        myParams.Add(TableDBParameter.acpTrlRankCode(parAcpTrlRankCode))
        myParams.Add(TableDBParameter.acpTrlRankName(parAcpTrlRankName))
        myParams.Add(TableDBParameter.acpTrlRankLevelCode(parAcpTrlRankLevelCode))
        myParams.Add(TableDBParameter.acpTrlRankLevelName(parAcpTrlRankLevelName))
        myParams.Add(TableDBParameter.acpTrlArmyRankCode(parAcpTrlArmyRankCode))
        myParams.Add(TableDBParameter.acpTrlEmpCode(parAcpTrlEmpCode))
        myParams.Add(TableDBParameter.acpTrlEmpName(parAcpTrlEmpName))
        myParams.Add(TableDBParameter.acpTrlEmpID(parAcpTrlEmpID))
        myParams.Add(TableDBParameter.acpTransportation(parAcpTransportation))
        myParams.Add(TableDBParameter.acpTrlProxyName(parAcpTrlProxyName))
        ' This list and the placeholders in GetInsertSql must stay in step. Adding a column means
        ' adding a parameter here and a column and placeholder pair there.
        myParams.Add(TableDBParameter.acpTrlProxyExt(parAcpTrlProxyExt))
        

        '建立SQL指令
        Dim isOpenConnection As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParams, GetInsertSql)
        ' From here on, isOpenConnection decides whether this call finishes the transaction itself
        ' or leaves it to the caller.
        Try
            ' After CheckConnection, parSqlCm is the command carrying the insert text and
            ' parameters. GetDBVal is the only call made with it, and the value it returns is not
            ' used.
            Dim myAns As Object = GetDBVal(parSqlCm)
            ' Committing only when CheckConnection reported True lets a caller group this insert
            ' with other writes in one transaction it commits later.
            If isOpenConnection Then
                parSqlTrans.Commit()
            End If

            ' "Y" is the only value returned. Every failure leaves through the exception path
            ' below rather than through a different return value.
            Return "Y"
        Catch ex As Exception
            ' The rollback covers only the transaction this call owns. With a caller's
            ' transaction, the exception is rethrown untouched, and the caller must decide whether
            ' to roll back.
            If isOpenConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' The command and connection are disposed only when this call owns them, so a
            ' caller-supplied connection stays open for later statements.
            If isOpenConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Columns and VALUES placeholders pair up by position. acpTrlRankLevelName sits last in both
    ''' lists rather than next to acpTrlRankLevelCode, so edits must keep the two lists in the same
    ''' order.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Return " Insert Into ActPayTrl ( " & vbCrLf & _
"acmYear , acpTrlNo , acmTrlNo" & vbCrLf & _
" , acpTrlMonth , acpTrlKind , acpTrlType" & vbCrLf & _
" , acpTrlMemo , acpTrlMoney , acpTrlCreateUser" & vbCrLf & _
" , acpTrlCreateDTime , acpTrlPassFlag , acpTrlPassUser" & vbCrLf & _
" , acpTrlPassDate , acpTrlPassDTime , acpTrlModifyDTime" & vbCrLf & _
" , acpTrlModifyUser , acpTrlAddr , acpTrlBillCnt" & vbCrLf & _
" , acpTrlDateMemo , acpTrlDateCount , acpTrlOrderNo" & vbCrLf & _
" , acpTrlStaySDate , acpTrlStayEDate , acmNo" & vbCrLf & _
" , acmNo1 , acpPayYear , acpPayNo" & vbCrLf & _
" , acpPayNoPrv , acpTrlStartDate , acpTrlStartTime" & vbCrLf & _
" , acpTrlBackDate , acpTrlBackTime , acpTrlDepCode" & vbCrLf & _
" , acpTrlDepName , acpTrlRankCode , acpTrlRankName" & vbCrLf & _
" , acpTrlRankLevelCode , acpTrlArmyRankCode , acpTrlEmpCode" & vbCrLf & _
" , acpTrlEmpName , acpTrlEmpID , acpTransportation" & vbCrLf & _
" , acpTrlProxyName , acpTrlProxyExt                       " & vbCrLf & _
" , acpTrlRankLevelName " & vbCrLf & _
"                                  ) Values (" & vbCrLf & _
"@paracmYear , @paracpTrlNo , @paracmTrlNo" & vbCrLf & _
" , @paracpTrlMonth , @paracpTrlKind , @paracpTrlType" & vbCrLf & _
" , @paracpTrlMemo , @paracpTrlMoney , @paracpTrlCreateUser" & vbCrLf & _
" , @paracpTrlCreateDTime , @paracpTrlPassFlag , @paracpTrlPassUser" & vbCrLf & _
" , @paracpTrlPassDate , @paracpTrlPassDTime , @paracpTrlModifyDTime" & vbCrLf & _
" , @paracpTrlModifyUser , @paracpTrlAddr , @paracpTrlBillCnt" & vbCrLf & _
" , @paracpTrlDateMemo , @paracpTrlDateCount , @paracpTrlOrderNo" & vbCrLf & _
" , @paracpTrlStaySDate , @paracpTrlStayEDate , @paracmNo" & vbCrLf & _
" , @paracmNo1 , @paracpPayYear , @paracpPayNo" & vbCrLf & _
" , @paracpPayNoPrv , @paracpTrlStartDate , @paracpTrlStartTime" & vbCrLf & _
" , @paracpTrlBackDate , @paracpTrlBackTime , @paracpTrlDepCode" & vbCrLf & _
" , @paracpTrlDepName , @paracpTrlRankCode , @paracpTrlRankName" & vbCrLf & _
" , @paracpTrlRankLevelCode , @paracpTrlArmyRankCode , @paracpTrlEmpCode" & vbCrLf & _
" , @paracpTrlEmpName , @paracpTrlEmpID , @paracpTransportation" & vbCrLf & _
" , @paracpTrlProxyName , @paracpTrlProxyExt                       " & vbCrLf & _
" , @paracpTrlRankLevelName " & vbCrLf & _
"                            )"
    End Function
#End Region

#Region "Update Data"
    ''' <summary>
    ''' Updates one row located by its old key and can also change the key itself. As with
    ''' InsertData, all columns are written, so omitted optional arguments overwrite stored values
    ''' with 0 or Nothing.
    ''' </summary>
    Public Shared Function UpdateData( _ 
ByVal parAcmYear as Integer _ 
, ByVal parAcpTrlNo as Integer _ 
, ByVal parAcmTrlNo as Integer _ 
, Optional ByVal parAcpTrlMonth As Integer = 0  _ 
, Optional ByVal parAcpTrlKind As String = Nothing  _ 
, Optional ByVal parAcpTrlType As String = Nothing  _ 
, Optional ByVal parAcpTrlMemo As String = Nothing  _ 
, Optional ByVal parAcpTrlMoney As Double = 0  _ 
, Optional ByVal parAcpTrlCreateUser As String = Nothing  _ 
, Optional ByVal parAcpTrlCreateDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlPassFlag As String = Nothing  _ 
, Optional ByVal parAcpTrlPassUser As String = Nothing  _ 
, Optional ByVal parAcpTrlPassDate As String = Nothing  _ 
, Optional ByVal parAcpTrlPassDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlModifyDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlModifyUser As String = Nothing  _ 
, Optional ByVal parAcpTrlAddr As String = Nothing  _ 
, Optional ByVal parAcpTrlBillCnt As Integer = 0  _ 
, Optional ByVal parAcpTrlDateMemo As String = Nothing  _ 
, Optional ByVal parAcpTrlDateCount As Integer = 0  _ 
, Optional ByVal parAcpTrlOrderNo As String = Nothing  _ 
, Optional ByVal parAcpTrlStaySDate As String = Nothing  _ 
, Optional ByVal parAcpTrlStayEDate As String = Nothing  _ 
, Optional ByVal parAcmNo As Integer = 0  _ 
, Optional ByVal parAcmNo1 As Integer = 0  _ 
, Optional ByVal parAcpPayYear As Integer = 0  _ 
, Optional ByVal parAcpPayNo As Integer = 0  _ 
, Optional ByVal parAcpPayNoPrv As Integer = 0  _ 
, Optional ByVal parAcpTrlStartDate As String = Nothing  _ 
, Optional ByVal parAcpTrlStartTime As String = Nothing  _ 
, Optional ByVal parAcpTrlBackDate As String = Nothing  _ 
, Optional ByVal parAcpTrlBackTime As String = Nothing  _ 
, Optional ByVal parAcpTrlDepCode As String = Nothing  _ 
, Optional ByVal parAcpTrlDepName As String = Nothing  _ 
, Optional ByVal parAcpTrlRankCode As String = Nothing  _ 
, Optional ByVal parAcpTrlRankName As String = Nothing  _ 
, Optional ByVal parAcpTrlRankLevelCode As String = Nothing  _ 
, Optional ByVal parAcpTrlRankLevelName As String = Nothing  _ 
, Optional ByVal parAcpTrlArmyRankCode As String = Nothing  _ 
, Optional ByVal parAcpTrlEmpCode As String = Nothing  _ 
, Optional ByVal parAcpTrlEmpName As String = Nothing  _ 
, Optional ByVal parAcpTrlEmpID As String = Nothing  _ 
, Optional ByVal parAcpTransportation As String = Nothing  _ 
, Optional ByVal parAcpTrlProxyName As String = Nothing  _ 
, Optional ByVal parAcpTrlProxyExt As String = Nothing  _ 
, Optional ByVal parOldAcmYear as Integer = 0  _ 
, Optional ByVal parOldAcpTrlNo as Integer = 0  _ 
, Optional ByVal parOldAcmTrlNo as Integer = 0  _ 
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As String

        ' Besides the new value of each column, the collection carries an Old value for each of
        ' the three keys. These Old values feed the WHERE clause in GetEditSql.
        Dim myParams As New ParameterCollection
        
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        ' A zero old key falls back to the new key. For example, parAcmYear 100 with parOldAcmYear
        ' 0 gives OldacmYear 100, so the statement targets the row it also writes to.
        myParams.Add(TableDBParameter.OldacmYear(IIf(parOldAcmYear<>0,parOldAcmYear,parAcmYear)))
        myParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        ' When an old number is given, the row is renumbered. For example, parOldAcpTrlNo 5 with
        ' parAcpTrlNo 7 finds the row with acpTrlNo 5 and sets it to 7.
        myParams.Add(TableDBParameter.OldacpTrlNo(IIf(parOldAcpTrlNo<>0,parOldAcpTrlNo,parAcpTrlNo)))
        myParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        ' Because 0 means "same as new", a row whose stored key is 0 cannot be addressed under a
        ' different new key through this method.
        myParams.Add(TableDBParameter.OldacmTrlNo(IIf(parOldAcmTrlNo<>0,parOldAcmTrlNo,parAcmTrlNo)))
        myParams.Add(TableDBParameter.acpTrlMonth(parAcpTrlMonth))
        myParams.Add(TableDBParameter.acpTrlKind(parAcpTrlKind))
        myParams.Add(TableDBParameter.acpTrlType(parAcpTrlType))
        myParams.Add(TableDBParameter.acpTrlMemo(parAcpTrlMemo))
        myParams.Add(TableDBParameter.acpTrlMoney(parAcpTrlMoney))
        myParams.Add(TableDBParameter.acpTrlCreateUser(parAcpTrlCreateUser))
        myParams.Add(TableDBParameter.acpTrlCreateDTime(parAcpTrlCreateDTime))
        myParams.Add(TableDBParameter.acpTrlPassFlag(parAcpTrlPassFlag))
        myParams.Add(TableDBParameter.acpTrlPassUser(parAcpTrlPassUser))
        myParams.Add(TableDBParameter.acpTrlPassDate(parAcpTrlPassDate))
        myParams.Add(TableDBParameter.acpTrlPassDTime(parAcpTrlPassDTime))
        myParams.Add(TableDBParameter.acpTrlModifyDTime(parAcpTrlModifyDTime))
        myParams.Add(TableDBParameter.acpTrlModifyUser(parAcpTrlModifyUser))
        myParams.Add(TableDBParameter.acpTrlAddr(parAcpTrlAddr))
        myParams.Add(TableDBParameter.acpTrlBillCnt(parAcpTrlBillCnt))
        myParams.Add(TableDBParameter.acpTrlDateMemo(parAcpTrlDateMemo))
        myParams.Add(TableDBParameter.acpTrlDateCount(parAcpTrlDateCount))
        myParams.Add(TableDBParameter.acpTrlOrderNo(parAcpTrlOrderNo))
        myParams.Add(TableDBParameter.acpTrlStaySDate(parAcpTrlStaySDate))
        myParams.Add(TableDBParameter.acpTrlStayEDate(parAcpTrlStayEDate))
        myParams.Add(TableDBParameter.acmNo(parAcmNo))
        myParams.Add(TableDBParameter.acmNo1(parAcmNo1))
        myParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        myParams.Add(TableDBParameter.acpPayNo(parAcpPayNo))
        myParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        myParams.Add(TableDBParameter.acpTrlStartDate(parAcpTrlStartDate))
        myParams.Add(TableDBParameter.acpTrlStartTime(parAcpTrlStartTime))
        myParams.Add(TableDBParameter.acpTrlBackDate(parAcpTrlBackDate))
        myParams.Add(TableDBParameter.acpTrlBackTime(parAcpTrlBackTime))
        myParams.Add(TableDBParameter.acpTrlDepCode(parAcpTrlDepCode))
        myParams.Add(TableDBParameter.acpTrlDepName(parAcpTrlDepName))
        myParams.Add(TableDBParameter.acpTrlRankCode(parAcpTrlRankCode))
        myParams.Add(TableDBParameter.acpTrlRankName(parAcpTrlRankName))
        myParams.Add(TableDBParameter.acpTrlRankLevelCode(parAcpTrlRankLevelCode))
        myParams.Add(TableDBParameter.acpTrlRankLevelName(parAcpTrlRankLevelName))
        myParams.Add(TableDBParameter.acpTrlArmyRankCode(parAcpTrlArmyRankCode))
        myParams.Add(TableDBParameter.acpTrlEmpCode(parAcpTrlEmpCode))
        myParams.Add(TableDBParameter.acpTrlEmpName(parAcpTrlEmpName))
        myParams.Add(TableDBParameter.acpTrlEmpID(parAcpTrlEmpID))
        myParams.Add(TableDBParameter.acpTransportation(parAcpTransportation))
        myParams.Add(TableDBParameter.acpTrlProxyName(parAcpTrlProxyName))
        myParams.Add(TableDBParameter.acpTrlProxyExt(parAcpTrlProxyExt))
        

        '建立SQL指令
        Dim isOpenConnection As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParams, GetEditSql)
        ' Commit, rollback and disposal below follow the same ownership rule as InsertData. Only a
        ' True result from CheckConnection makes this call end the transaction.
        Try
            ' The count of affected rows is not checked. An old key that matches nothing still
            ' reaches the "Y" return.
            Dim myAns As Object = GetDBVal(parSqlCm)
            If isOpenConnection Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If isOpenConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If isOpenConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    Public Shared Function GetEditSql() As String
        Return " Update ActPayTrl Set " & vbCrLf & _
"               acmYear = @paracmYear, acpTrlNo = @paracpTrlNo " & vbCrLf & _
", acmTrlNo = @paracmTrlNo, acpTrlMonth = @paracpTrlMonth " & vbCrLf & _
", acpTrlKind = @paracpTrlKind, acpTrlType = @paracpTrlType " & vbCrLf & _
", acpTrlMemo = @paracpTrlMemo, acpTrlMoney = @paracpTrlMoney " & vbCrLf & _
", acpTrlCreateUser = @paracpTrlCreateUser, acpTrlCreateDTime = @paracpTrlCreateDTime " & vbCrLf & _
", acpTrlPassFlag = @paracpTrlPassFlag, acpTrlPassUser = @paracpTrlPassUser " & vbCrLf & _
", acpTrlPassDate = @paracpTrlPassDate, acpTrlPassDTime = @paracpTrlPassDTime " & vbCrLf & _
", acpTrlModifyDTime = @paracpTrlModifyDTime, acpTrlModifyUser = @paracpTrlModifyUser " & vbCrLf & _
", acpTrlAddr = @paracpTrlAddr, acpTrlBillCnt = @paracpTrlBillCnt " & vbCrLf & _
", acpTrlDateMemo = @paracpTrlDateMemo, acpTrlDateCount = @paracpTrlDateCount " & vbCrLf & _
", acpTrlOrderNo = @paracpTrlOrderNo, acpTrlStaySDate = @paracpTrlStaySDate " & vbCrLf & _
", acpTrlStayEDate = @paracpTrlStayEDate, acmNo = @paracmNo " & vbCrLf & _
", acmNo1 = @paracmNo1, acpPayYear = @paracpPayYear " & vbCrLf & _
", acpPayNo = @paracpPayNo, acpPayNoPrv = @paracpPayNoPrv " & vbCrLf & _
", acpTrlStartDate = @paracpTrlStartDate, acpTrlStartTime = @paracpTrlStartTime " & vbCrLf & _
", acpTrlBackDate = @paracpTrlBackDate, acpTrlBackTime = @paracpTrlBackTime " & vbCrLf & _
", acpTrlDepCode = @paracpTrlDepCode, acpTrlDepName = @paracpTrlDepName " & vbCrLf & _
", acpTrlRankCode = @paracpTrlRankCode, acpTrlRankName = @paracpTrlRankName " & vbCrLf & _
", acpTrlRankLevelCode = @paracpTrlRankLevelCode, acpTrlRankLevelName = @paracpTrlRankLevelName " & vbCrLf & _
", acpTrlArmyRankCode = @paracpTrlArmyRankCode " & vbCrLf & _
", acpTrlEmpCode = @paracpTrlEmpCode, acpTrlEmpName = @paracpTrlEmpName " & vbCrLf & _
", acpTrlEmpID = @paracpTrlEmpID, acpTransportation = @paracpTransportation " & vbCrLf & _
", acpTrlProxyName = @paracpTrlProxyName, acpTrlProxyExt = @paracpTrlProxyExt " & vbCrLf & _
"                    Where 1=1 " & vbCrLf & _
"                And acmYear = @parOldacmYear" & vbCrLf & _
"                And acpTrlNo = @parOldacpTrlNo" & vbCrLf & _
"                And acmTrlNo = @parOldacmTrlNo" & vbCrLf 
    End Function
#End Region

#Region "Delete Data"
    ''' <summary>
    ''' Removes every row that matches the year, acmNo, acmNo1, pay year and acpPayNoPrv values.
    ''' These are not the primary key, so one call may delete several rows.
    ''' </summary>
    Public Shared Function DeleteData( _
    ByVal parAcmYear as Integer _ 
, ByVal parAcmNo as Integer _ 
, ByVal parAcmNo1 as Integer _ 
, ByVal parAcpPayYear as Integer _ 
, ByVal parAcpPayNoPrv as Integer _ 
, Optional ByVal parAcpTrlModifyDTime As String = Nothing  _ 
, Optional ByVal parAcpTrlModifyUser As String = Nothing  _ 
,Optional ByRef parSqlCm As SqlCommand = Nothing, _
    Optional ByRef parSqlCn As SqlConnection = Nothing, _
    Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim myParams As New ParameterCollection
        
        ' These five values are the only filter for both statements in GetDeleteSql. Passing 0 for
        ' any of them matches only rows whose stored value is 0.
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        myParams.Add(TableDBParameter.acmNo(parAcmNo))
        myParams.Add(TableDBParameter.acmNo1(parAcmNo1))
        myParams.Add(TableDBParameter.acpPayYear(parAcpPayYear))
        myParams.Add(TableDBParameter.acpPayNoPrv(parAcpPayNoPrv))
        ' The modify time and user are written to the matching rows just before they are deleted.
        myParams.Add(TableDBParameter.acpTrlModifyDTime(parAcpTrlModifyDTime))
        myParams.Add(TableDBParameter.acpTrlModifyUser(parAcpTrlModifyUser))
        

        '建立SQL指令
        Dim isOpenConnection As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myParams, GetDeleteSql)
        Try
            ' Both statements of GetDeleteSql run through this single command. Under an owned
            ' transaction, they are committed or rolled back together.
            Dim myAns As Object = GetDBVal(parSqlCm)
            If isOpenConnection Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If isOpenConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If isOpenConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Two statements separated by semicolons share one WHERE clause. The first stamps
    ''' acpTrlModifyDTime and acpTrlModifyUser, and the second deletes the same rows. Editing one
    ''' WHERE clause without the other would stamp and delete different sets.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Return " Update actPayTrl Set " & vbCrLf & _
"acpTrlModifyDTime = @paracpTrlModifyDTime" & vbCrLf & _
", acpTrlModifyUser = @paracpTrlModifyUser" & vbCrLf & _
" Where 1=1 " & vbCrLf & _
" And acmYear = @paracmYear" & vbCrLf & _
" And acmNo=@parAcmNo " & vbCrLf & _
" And acmNo1=@parAcmNo1 " & vbCrLf & _
" And acpPayYear=@parAcpPayYear " & vbCrLf & _
" And acpPayNoPrv =@parAcpPayNoPrv " & vbCrLf & _
"; " & vbCrLf & _
" Delete From  ActPayTrl" & vbCrLf & _
" Where 1=1 " & vbCrLf & _
" And acmYear = @paracmYear" & vbCrLf & _
" And acmNo=@parAcmNo " & vbCrLf & _
" And acmNo1=@parAcmNo1 " & vbCrLf & _
" And acpPayYear=@parAcpPayYear " & vbCrLf & _
" And acpPayNoPrv =@parAcpPayNoPrv " & vbCrLf & _
"; "
    End Function
#End Region

#Region "Select Data"
    ''' <summary>
    ''' Returns rows filtered by any nonzero key, optional extra text and ordering. parParams lets a
    ''' caller supply values for placeholders used in parWhereTxt or parSelectTxt.
    ''' </summary>
    Public Shared Function GetSelectData( _
    Optional ByVal parAcmYear As Integer = 0 _
, Optional ByVal parAcpTrlNo As Integer = 0 _
, Optional ByVal parAcmTrlNo As Integer = 0 _
, Optional ByVal parSelectTxt As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing _
, Optional ByRef parParams As ParameterCollection = Nothing _
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As DataTable
        Dim myParams As ParameterCollection = parParams
        ' The keys are added to the caller's own collection when one is given. That collection
        ' therefore still holds them after the call, and reusing it adds the key parameters again.
        If myParams Is Nothing Then myParams = New ParameterCollection
        
        ' A zero key gets no parameter, and GetSelectSql then writes no condition for it. A call
        ' with all keys 0 returns the whole table unless parWhereTxt narrows it.
        If parAcmYear <> 0 Then
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcpTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAcmTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If
        

        Try
            ' The same key values are passed to GetSelectSql so the conditions it appends line up
            ' with the parameters added above.
            Dim SqlTxt As String = GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' CreateSqlCommand joins the text and parameters with whatever command, connection or
            ' transaction the caller passed, or with what it prepares itself.
            Dim parSqlCommand As SqlCommand = CreateSqlCommand(SqlTxt, myParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim parDT As DataTable = GetDBTable(parSqlCommand)
            ' Naming the result keeps it recognisable when it is later passed to
            ' AutoUpdateDataToDBSrv or placed in a DataSet.
            parDT.TableName = TableName
            Return parDT
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed only when no transaction was given. A caller running inside
            ' a transaction keeps its connection open for later statements.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' 取得Select語法
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, Optional ByVal paracpTrlNo As Integer = 0, Optional ByVal paracmTrlNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        ' Builds SELECT text in three parts: the column list, a WHERE 1=1 with a clause added for
        ' each positive key, then the caller's extra conditions and an ORDER BY.
        Dim sql As String
        '傳入值參數
        If parSelectTxt <> Nothing Then
            ' VB compares a Nothing string as equal to "", so both Nothing and an empty
            ' parSelectTxt fall back to Select *. A supplied parSelectTxt must start with Select,
            ' because only the FROM part is appended after it.
            sql = parSelectTxt
        Else
            sql = " Select * "
        End If
        ' WHERE 1=1 lets every later condition begin with And, whether or not any key condition
        ' precedes it.
        sql = sql & "  From  ActPayTrl" & vbCrLf & _
"                                Where 1=1 " & vbCrLf
        ' The key conditions use > 0, while callers add parameters on <> 0. The two tests agree
        ' for all positive keys.
        If paracmYear > 0 Then
            sql = sql & " And acmYear =  @paracmYear"
        End If
        If paracpTrlNo > 0 Then
            sql = sql & " And acpTrlNo =  @paracpTrlNo"
        End If
        If paracmTrlNo > 0 Then
            sql = sql & " And acmTrlNo =  @paracmTrlNo"
        End If

        ' parWhereTxt is appended as is, right after the previous condition and with no separator.
        ' It must begin with a space and And, as in GetEmptyDT's " And 1=2 ". Any placeholders it
        ' uses must be in parParams.
        If parWhereTxt <> Nothing Then
            sql = sql & parWhereTxt
        End If
        ' ORDER BY is always emitted, so parOrderTxt holds only the column list, without the
        ' keywords.
        sql = sql & "  Order By  "
        If parOrderTxt <> Nothing Then
            sql = sql & parOrderTxt
        Else
            '主key 排序
            sql = sql & "  1  "
        End If
        ' Example: year 100, other keys 0, no extra text gives " Select *  From  ActPayTrl", then
        ' "Where 1=1", " And acmYear =  @paracmYear", and finally "  Order By    1  ", which
        ' orders by the first selected column.
        Return sql
    End Function

    ''' <summary>
    ''' Works like GetSelectData, except that the year is a required argument. Passing 0 still skips
    ''' the year filter.
    ''' </summary>
    Public Shared Function GetSelectDT(ByVal parAcmYear as Integer _
, Optional ByVal parAcpTrlNo As Integer = 0 _
, Optional ByVal parAcmTrlNo As Integer = 0 _
, Optional ByVal parSelectTxt As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing _
, Optional ByRef parParams As ParameterCollection = Nothing _
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As DataTable
        '方便傳入參數
        Dim myParams As ParameterCollection = parParams
        ' As in GetSelectData, a caller's collection is extended in place, so it keeps the added
        ' key parameters after the call returns.
        If myParams Is Nothing Then myParams = New ParameterCollection
        If parAcmYear <> 0 Then
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcpTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAcmTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If

        
        Try
            Dim SqlTxt As String = GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim parSqlCommand As SqlCommand = CreateSqlCommand(SqlTxt, myParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim parDT As DataTable = GetDBTable(parSqlCommand)
            ' The table name is set on every returned table, including empty ones, so GetEmptyDT
            ' inherits it.
            parDT.TableName = TableName
            Return parDT
        Catch ex As Exception
            Throw ex
        Finally
            ' The close follows the same rule as GetSelectData. With a transaction present, the
            ' connection belongs to the caller and is left open.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function
#End Region


#Region "Get Empty DT"
    ''' <summary>
    ''' Returns the table's real column schema with no rows, which gives binding or batch code a
    ''' typed template to fill.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable 
        ' Year 1 adds an acmYear filter, and " And 1=2 " makes the WHERE false for every row. The
        ' query therefore runs and returns columns but never any data.
        Return GetSelectDT(1 _
, Nothing _
, Nothing _
, Nothing _
, " And 1=2 ")
    End Function
    ''' <summary>
    ''' Builds an empty table in which every column is typed as string. Forms can hold raw text in
    ''' it before conversion.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim myDT As New DataTable
        
        myDT.Columns.Add(GetNewDataColumnObj("acmYear",DataColumnDataType.TypeString))
        ' Each key column is followed by an Old column, matching the parOld arguments of
        ' UpdateData, so a row can hold both the original and the edited key.
        myDT.Columns.Add(GetNewDataColumnObj("OldacmYear",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("OldacpTrlNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acmTrlNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("OldacmTrlNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlMonth",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlKind",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlType",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlMemo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlMoney",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlCreateUser",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlCreateDTime",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlPassFlag",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlPassUser",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlPassDate",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlPassDTime",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlModifyDTime",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlModifyUser",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlAddr",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlBillCnt",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlDateMemo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlDateCount",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlOrderNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlStaySDate",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlStayEDate",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acmNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acmNo1",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpPayYear",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpPayNo",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpPayNoPrv",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlStartDate",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlStartTime",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlBackDate",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlBackTime",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlDepCode",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlDepName",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlRankCode",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlRankName",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlRankLevelCode",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlRankLevelName",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlArmyRankCode",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlEmpCode",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlEmpName",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlEmpID",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTransportation",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlProxyName",DataColumnDataType.TypeString))
        myDT.Columns.Add(GetNewDataColumnObj("acpTrlProxyExt",DataColumnDataType.TypeString))
        

        ' The table is named like every other result, even though its columns are built here
        ' rather than read from the database.
        myDT.TableName = TableName

        Return myDT
    End Function
#End Region

#Region "Primary Key"
    ''' <summary>
    ''' 只建立Primary Key Select資料
    ''' </summary>
    ''' <param name="parAcmYear">收發函登錄年度</param>
    ''' <param name="parAcpTrlNo">旅費登錄序號</param>
    ''' <param name="parAcmTrlNo">收發函旅費序號</param>
    ''' <param name="parSelectTxt">欲搜尋欄位</param>
    ''' <param name="parWhereTxt">查詢條件增加欄位</param>
    ''' <param name="parOrderTxt">排序欄位</param>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = 0 _
, Optional ByVal parAcpTrlNo As Integer = 0 _
, Optional ByVal parAcmTrlNo As Integer = 0 _
, Optional ByVal parSelectTxt As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing _
, Optional ByRef parParams As ParameterCollection = Nothing _
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As DataTable
        '方便傳入參數
        Dim myParams As ParameterCollection = parParams
        ' Key parameters are added only for nonzero keys, matching the conditions GetSelectSql
        ' will write for positive keys.
        If myParams Is Nothing Then myParams = New ParameterCollection
        If parAcmYear <> 0 Then
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcpTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAcmTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If
        

        ' The caller's parSelectTxt is replaced by this fixed list, so the result always has
        ' exactly the three key columns.
        Dim mySelectTxt As String = " Select acmYear, acpTrlNo, acmTrlNo"
        

        Try
            ' Because the fixed list starts with acmYear, the default "Order By 1" sorts by year
            ' when no parOrderTxt is given.
            Dim SqlTxt As String = GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, mySelectTxt, parWhereTxt, parOrderTxt)
            Dim parSqlCommand As SqlCommand = CreateSqlCommand(SqlTxt, myParams, parSqlCm, parSqlCn, parSqlTrans)
            Dim parDT As DataTable = GetDBTable(parSqlCommand)
            parDT.TableName = TableName
            Return parDT
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds, without a database call, an empty table whose columns are the three keys typed as
    ''' Int32. Column names come from TablePKColName, so they follow that module's naming.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim myDT As New DataTable
        Dim myDC As DataColumn

        '建立主鍵欄位欄
        myDC = New DataColumn
        ' The column name is taken from the shared key-name constants so it matches tables read
        ' from the database.
        myDC.ColumnName = DB.ObbeNor.DAT.DataModule.actPayTrl.TablePKColName.acmYear
        ' Int32 matches the Integer parameters used for these keys throughout this class.
        myDC.DataType = Type.GetType("System.Int32")
        myDT.Columns.Add(myDC)
        myDC = New DataColumn
        myDC.ColumnName = DB.ObbeNor.DAT.DataModule.actPayTrl.TablePKColName.acpTrlNo
        myDC.DataType = Type.GetType("System.Int32")
        myDT.Columns.Add(myDC)
        myDC = New DataColumn
        myDC.ColumnName = DB.ObbeNor.DAT.DataModule.actPayTrl.TablePKColName.acmTrlNo
        myDC.DataType = Type.GetType("System.Int32")
        myDT.Columns.Add(myDC)
        

        Return myDT
    End Function

    ''' <summary>
    ''' Suggests the next number for whichever keys are passed as 0, scoped by the keys that are
    ''' nonzero. Example: year 100 with both numbers 0 looks for the largest numbers already used in
    ''' year 100.
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = 0 _
, Optional ByVal parAcpTrlNo As Integer = 0 _
, Optional ByVal parAcmTrlNo As Integer = 0 _
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As String
        '方便傳入參數
        Dim myParams As New ParameterCollection
        ' The fixed keys become both parameters and WHERE conditions, so the maximum is taken only
        ' within that group.
        If parAcmYear <> 0 Then
        myParams.Add(TableDBParameter.acmYear(parAcmYear))
        End If
        If parAcpTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acpTrlNo(parAcpTrlNo))
        End If
        If parAcmTrlNo <> 0 Then
        myParams.Add(TableDBParameter.acmTrlNo(parAcmTrlNo))
        End If
        

        ' mySelectTxt starts as Nothing, which compares equal to "", so the first Max term gets no
        ' leading comma and each later term gets one.
        Dim mySelectTxt As String
        ' Only zero keys are aggregated. Example: year 100 with numbers 0 yields "Max(acpTrlNo) As
        ' acpTrlNo, Max(acmTrlNo) As acmTrlNo".
        If parAcmYear = 0 Then
            If mySelectTxt <> Nothing Then
                mySelectTxt &= ", "
            End If
            mySelectTxt &= "Max(acmYear) As acmYear"
        End If
        If parAcpTrlNo = 0 Then
            If mySelectTxt <> Nothing Then
                mySelectTxt &= ", "
            End If
            mySelectTxt &= "Max(acpTrlNo) As acpTrlNo"
        End If
        If parAcmTrlNo = 0 Then
            If mySelectTxt <> Nothing Then
                mySelectTxt &= ", "
            End If
            mySelectTxt &= "Max(acmTrlNo) As acmTrlNo"
        End If
        
        ' The list is prefixed with Select here because GetSelectSql appends only FROM and WHERE
        ' to whatever it receives.
        mySelectTxt = " Select " & mySelectTxt

        Try
            '取得最大號
            Dim MySqlCommand As SqlCommand = CreateSqlCommand(GetSelectSql(parAcmYear, parAcpTrlNo, parAcmTrlNo, mySelectTxt), myParams, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a Nothing or DBNull result into "", which is how an empty group
            ' is recognised just below.
            Dim tmpCode As String = CStr(GetDBVal(MySqlCommand) & "")

            ' With no matching rows, the first number is "1".
            If tmpCode = "" Then
                tmpCode = "1"
            Else
                ' Otherwise the value is converted to a number and incremented, and VB turns it
                ' back into a String. For example, a stored maximum of 7 returns "8".
                If IsNumeric(tmpCode) Then
                    tmpCode = CDbl(tmpCode) + 1
                Else
                    tmpCode = CDbl(tmpCode) + 1
                End If
            End If
            ' The result is only a proposal read at call time. Callers still insert it through
            ' InsertData as a separate step.
            Return tmpCode

        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function
#End Region

#Region "For DDL Select Data"

    ''' <summary>
    ''' Returns only the three key columns, for lists such as drop-downs. Filtering, ordering and
    ''' connection handling are delegated to GetSelectDT.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL( _
Optional ByVal parAcmYear As Integer = 0 _
, Optional ByVal parAcpTrlNo As Integer = 0 _
, Optional ByVal parAcmTrlNo As Integer = 0 _
, Optional ByVal parSelectTxt As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing _
, Optional ByRef parParams As ParameterCollection = Nothing _
, Optional ByRef parSqlCm As SqlCommand = Nothing _
, Optional ByRef parSqlCn As SqlConnection = Nothing _
, Optional ByRef parSqlTrans As SqlTransaction = Nothing _
) As DataTable

        ' This fixed key list is what reaches GetSelectDT as its column list.
        Dim mySelectTxt As String = " Select acmYear, acpTrlNo, acmTrlNo"
        

        Try
            ' All connection and transaction arguments pass straight through, so the close rule of
            ' GetSelectDT applies here too.
            Return GetSelectDT(parAcmYear, parAcpTrlNo, parAcmTrlNo, mySelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Auto Update Data To DB_Srv"
    ''' <summary>
    ''' Auto Update Data To DB_Srv
    ''' </summary>
    ''' <remarks>
    ''' 1.如果parSqlDMLType = EnumClass.SqlDMLType.Update
    '''  ==> DB速度會快很多，因為是事先把資料準備到DT後再由DT每筆Row更新
    ''' 2.如果parSqlDMLType = EnumClass.SqlDMLType.Insert或為DEL則會逐筆更新到DB
    '''  ==> 1000筆的異動可能需要約10秒
    ''' </remarks>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType, _
     Optional ByRef parSqlCm As SqlCommand = Nothing, _
     Optional ByRef parSqlCn As SqlConnection = Nothing, _
     Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        ' This two-argument CheckConnection is given only the transaction and connection. Its True
        ' result makes this call responsible for commit, rollback and disposal.
        Dim isOpenConnection As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            '以SqlTrans啟始自動更新DB程序
            Dim tmpSqlDmlPreparation As New SqlDmlPreparation
            ' SqlDmlPreparation receives the rows, the connection, the transaction, the DML type
            ' and the target table, and UpdateData performs the writes.
            With tmpSqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table is whatever parDT is named. Tables from this class's select
                ' methods carry TableName, but a hand-built table must be named before the call.
                .TableName = parDT.TableName
                ' The whole DataTable is handled in this one call, inside the transaction set just
                ' above, so a failure midway reaches the rollback below.
                .UpdateData()
            End With
            ' The commit happens only when this call opened the connection. A caller's transaction
            ' still needs the caller's own commit.
            If isOpenConnection Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If isOpenConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If isOpenConnection Then
                ' Cleanup closes through CloseCn and then disposes the transaction, and only for a
                ' connection this call opened.
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Auto Update Data To DB_Srv
    ''' </summary>
    ''' <param name="parSqlDMLType">可為Insert, Update, Del</param>
    ''' <remarks>需注意當這TABLE為資料來源頂層TABLE時，參考KEY的處理機制 </remarks>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType, _
     Optional ByRef parSqlCm As SqlCommand = Nothing, _
     Optional ByRef parSqlCn As SqlConnection = Nothing, _
     Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        ' One ownership decision is made for the whole DataSet before any table is written.
        Dim isOpenConnection As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            '以SqlTrans啟始自動更新DB程序
            For Each parDT As DataTable In parDS.Tables
                ' Each table goes through the DataTable overload with the same connection and
                ' transaction objects, in the order of parDS.Tables. Parent tables must therefore
                ' come before child tables when inserting.
                AutoUpdateDataToDBSrv(parDT, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            ' A single commit for the whole set happens here only when this level opened the
            ' connection. Otherwise the caller commits.
            If isOpenConnection Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If isOpenConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Disposal mirrors the DataTable overload and happens only for a connection opened at
            ' this level.
            If isOpenConnection Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
#End Region

End Class
End Namespace
