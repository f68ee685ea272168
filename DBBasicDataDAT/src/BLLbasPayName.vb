' Writes and reads rows of the pay-item master data, using SQL text that DALbasPayName supplies.
' Each write method turns its optional arguments into typed SqlParameters, and the read method
' returns a DataTable. InsertData, UpdateData and DeleteData share one path: build a
' ParameterCollection, hand it with the SQL and the caller's ByRef command, transaction and
' connection to CheckConnection, run the command through GetDBVal, and commit and release those
' objects only when CheckConnection returned True. GetSelectData builds its command through
' DBSQLTool and reads the instance fields only in its cleanup step. The fields objCn, objTrans and
' objCm are set by one of the two constructors and released together by Dispose.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool

''' <summary>
''' BasPayName
''' </summary>
''' <remarks>給付項目資料檔</remarks>
Public Class BLLbasPayName

    ''' <summary>
    ''' SqlConnection
    ''' </summary>
    Private objCn As SqlConnection

    ''' <summary>
    ''' SqlTransaction
    ''' </summary>
    Private objTrans As SqlTransaction

    ''' <summary>
    ''' SqlCommand
    ''' </summary>
    Private objCm As SqlCommand

    ''' <summary>
    ''' 建構函式
    ''' </summary>
    Public Sub New()
        ' 建立連線
        objCn = DBSQLTool.NewCn
    End Sub

    ''' <summary>
    ''' 建構函式
    ''' </summary>
    ''' <param name="parCn">連線資訊</param>
    ''' <param name="parTrans">Transaction資訊</param>
    ''' <param name="parCm">指令</param>
    Public Sub New(ByVal parCn As SqlConnection, _
                   Optional ByVal parTrans As SqlTransaction = Nothing, _
                   Optional ByVal parCm As SqlCommand = Nothing)

        ' Keeps the caller's objects as given, without opening or checking them. Dispose releases
        ' all three fields, so an instance built this way closes the caller's connection and
        ' disposes its transaction and command when it is disposed.
        objCn = parCn
        objTrans = parTrans
        objCm = parCm

    End Sub

    ''' <summary>
    ''' Public entry of the dispose pattern: passing True runs the release steps, and
    ''' SuppressFinalize tells the runtime this object needs no finalization afterwards.
    ''' </summary>
    Public Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' 釋放資源
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' With disposing False nothing is released, so the fields are freed only through the
        ' public Dispose call or an override that passes True.
        If Not disposing Then
            Return
        End If

        ' The connection goes back through DBSQLTool.CloseCn first, then the transaction and
        ' command are disposed. Each step checks for Nothing because the default constructor sets
        ' only objCn.
        If objCn IsNot Nothing Then
            DBSQLTool.CloseCn(objCn)
        End If

        If objTrans IsNot Nothing Then
            objTrans.Dispose()
        End If

        If objCm IsNot Nothing Then
            objCm.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' 編輯資料
    ''' </summary>
    ''' <param name="parPayCode">給付項目代碼</param>
    ''' <param name="parPayKind">給付項目類型: 1.活期  2.定期 </param>
    ''' <param name="parPayID">帳號/卡號</param>
    ''' <param name="parPayName">給付項目名稱</param>
    ''' <param name="parPayAliasNo">給付項目簡稱</param>
    ''' <param name="parPayTalk1">主聯絡人</param>
    ''' <param name="parPayTel1">聯絡電話1</param>
    ''' <param name="parPayTalk2">聯絡人2</param>
    ''' <param name="parPayTel2">聯絡電話2</param>
    ''' <param name="parPayEMail">電子郵件</param>
    ''' <param name="parPayZipCode">郵遞區號</param>
    ''' <param name="parPayAddress">地址</param>
    ''' <param name="parPayShareKind">分享類型: 0.不分享 , 1.同中心分享 2.同院所分享</param>
    ''' <param name="parPayEditKind">可以編輯: 0.可以編輯 1.不可編輯</param>
    ''' <param name="parPayDelKind">刪除類型: 0.未刪除 1.已刪除</param>
    ''' <param name="parPayCreateUserNo">建立人員ID</param>
    ''' <param name="parPayCreateDTime">建立日期時間</param>
    ''' <param name="parPayCreateUser">建立人員</param>
    ''' <param name="parPayModifyDTime">異動日期時間</param>
    ''' <param name="parPayModifyUser">異動人員</param>
    ''' <param name="parPayGroup">給付項目地區群組代號</param>
    ''' <param name="parDepCode">承辦人單位-大</param>
    ''' <param name="parDepWorkCode">承辦人單位-小</param>
    ''' <param name="parRankCode">職務代號</param>
    ''' <param name="parOldPayCode">舊的給付項目代碼</param>
    ''' <param name="parSqlCm">指令</param>
    ''' <param name="parSqlCn">連線資訊</param>
    ''' <param name="parSqlTrans">Transaction資訊</param>
    ''' <returns>回傳狀態值</returns>
    Public Function UpdateData(ByVal parPayCode As String, _
            Optional ByVal parPayKind As Integer = -1, _
            Optional ByVal parPayID As String = Nothing, _
            Optional ByVal parPayName As String = Nothing, _
            Optional ByVal parPayAliasNo As String = Nothing, _
            Optional ByVal parPayTalk1 As String = Nothing, _
            Optional ByVal parPayTel1 As String = Nothing, _
            Optional ByVal parPayTalk2 As String = Nothing, _
            Optional ByVal parPayTel2 As String = Nothing, _
            Optional ByVal parPayEMail As String = Nothing, _
            Optional ByVal parPayZipCode As String = Nothing, _
            Optional ByVal parPayAddress As String = Nothing, _
            Optional ByVal parPayShareKind As String = Nothing, _
            Optional ByVal parPayEditKind As String = Nothing, _
            Optional ByVal parPayDelKind As String = Nothing, _
            Optional ByVal parPayCreateUserNo As Integer = Nothing, _
            Optional ByVal parPayCreateDTime As String = Nothing, _
            Optional ByVal parPayCreateUser As String = Nothing, _
            Optional ByVal parPayModifyDTime As String = Nothing, _
            Optional ByVal parPayModifyUser As String = Nothing, _
            Optional ByVal parPayGroup As String = Nothing, _
            Optional ByVal parDepCode As String = Nothing, _
            Optional ByVal parDepWorkCode As String = Nothing, _
            Optional ByVal parRankCode As String = Nothing, _
            Optional ByVal parOldPayCode As String = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        '取回參數值
        Dim sqlParams As ParameterCollection = New ParameterCollection

        '設定參數
        Dim sqlPar As SqlParameter

        '給付項目代碼
        sqlPar = New SqlParameter("@parOldPayCode", SqlDbType.VarChar, 0)
        ' The old code picks the row to change and falls back to parPayCode, so an update without
        ' a rename keys on the code itself. For example, old Nothing and new "A01" gives "A01". If
        ' both are empty the value is "" rather than DBNull. In VB a Nothing string compares equal
        ' to "", so an empty string counts as missing here.
        sqlPar.Value = IIf(parOldPayCode <> Nothing, parOldPayCode, IIf(parPayCode <> Nothing, parPayCode, ""))
        sqlParams.Add(sqlPar)


        '給付項目代碼
        sqlPar = New SqlParameter("@parPayCode", SqlDbType.VarChar, 0)
        ' Every string field follows this rule: Nothing or "" becomes DBNull.Value, and any other
        ' text is sent unchanged. IIf evaluates both branches and returns Object, which lets
        ' DBNull and a String share one result.
        sqlPar.Value = IIf(parPayCode <> Nothing, parPayCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目類型: 1.活期  2.定期
        sqlPar = New SqlParameter("@parPayKind", SqlDbType.SmallInt, 0)
        ' The default -1 marks a missing kind, so 0 and above are sent and -1 or less become
        ' SqlInt16.Null. For example, 2 is sent as 2, while the default leaves the column NULL.
        sqlPar.Value = IIf(parPayKind > -1, parPayKind, SqlInt16.Null)
        sqlParams.Add(sqlPar)

        '帳號/卡號
        sqlPar = New SqlParameter("@parPayID", SqlDbType.VarChar, 0)
        ' As with every VarChar and NVarChar parameter here, a size of 0 lets SqlClient take the
        ' size from the value it holds.
        sqlPar.Value = IIf(parPayID <> Nothing, parPayID, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目名稱
        sqlPar = New SqlParameter("@parPayName", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayName <> Nothing, parPayName, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目簡稱
        sqlPar = New SqlParameter("@parPayAliasNo", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayAliasNo <> Nothing, parPayAliasNo, DBNull.Value)
        sqlParams.Add(sqlPar)

        '主聯絡人
        sqlPar = New SqlParameter("@parPayTalk1", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayTalk1 <> Nothing, parPayTalk1, DBNull.Value)
        sqlParams.Add(sqlPar)

        '聯絡電話1
        sqlPar = New SqlParameter("@parPayTel1", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayTel1 <> Nothing, parPayTel1, DBNull.Value)
        sqlParams.Add(sqlPar)

        '聯絡人2
        sqlPar = New SqlParameter("@parPayTalk2", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayTalk2 <> Nothing, parPayTalk2, DBNull.Value)
        sqlParams.Add(sqlPar)

        '聯絡電話2
        sqlPar = New SqlParameter("@parPayTel2", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayTel2 <> Nothing, parPayTel2, DBNull.Value)
        sqlParams.Add(sqlPar)

        '電子郵件
        sqlPar = New SqlParameter("@parPayEMail", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayEMail <> Nothing, parPayEMail, DBNull.Value)
        sqlParams.Add(sqlPar)

        '郵遞區號
        sqlPar = New SqlParameter("@parPayZipCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayZipCode <> Nothing, parPayZipCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '地址
        sqlPar = New SqlParameter("@parPayAddress", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayAddress <> Nothing, parPayAddress, DBNull.Value)
        sqlParams.Add(sqlPar)

        '分享類型: 0.不分享 , 1.同中心分享 2.同院所分享
        sqlPar = New SqlParameter("@parPayShareKind", SqlDbType.VarChar, 0)
        ' Flag values are strings, so "0" counts as present and is sent as "0". Only Nothing or ""
        ' leaves the column NULL.
        sqlPar.Value = IIf(parPayShareKind <> Nothing, parPayShareKind, DBNull.Value)
        sqlParams.Add(sqlPar)

        '可以編輯: 0.可以編輯 1.不可編輯 
        sqlPar = New SqlParameter("@parPayEditKind", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayEditKind <> Nothing, parPayEditKind, DBNull.Value)
        sqlParams.Add(sqlPar)

        '刪除類型: 0.未刪除 1.已刪除
        sqlPar = New SqlParameter("@parPayDelKind", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayDelKind <> Nothing, parPayDelKind, DBNull.Value)
        sqlParams.Add(sqlPar)

        '建立人員ID
        sqlPar = New SqlParameter("@parPayCreateUserNo", SqlDbType.SmallInt, 0)
        ' The Integer default Nothing is 0, so only positive numbers are sent, and 0 or a negative
        ' number becomes SqlInt16.Null. A value above 32767 does not fit SmallInt and makes the
        ' command fail when it runs.
        sqlPar.Value = IIf(parPayCreateUserNo > 0, parPayCreateUserNo, SqlInt16.Null)
        sqlParams.Add(sqlPar)

        '建立日期時間
        sqlPar = New SqlParameter("@parPayCreateDTime", SqlDbType.DateTime, 0)
        ' The date arrives as a String while the parameter is DateTime, so SqlClient converts it
        ' when the command executes. Text that does not parse as a date raises an exception at
        ' that point, inside the Try below.
        sqlPar.Value = IIf(parPayCreateDTime <> Nothing, parPayCreateDTime, DBNull.Value)
        sqlParams.Add(sqlPar)

        '建立人員
        sqlPar = New SqlParameter("@parPayCreateUser", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayCreateUser <> Nothing, parPayCreateUser, DBNull.Value)
        sqlParams.Add(sqlPar)

        '異動日期時間
        sqlPar = New SqlParameter("@parPayModifyDTime", SqlDbType.DateTime, 0)
        sqlPar.Value = IIf(parPayModifyDTime <> Nothing, parPayModifyDTime, DBNull.Value)
        sqlParams.Add(sqlPar)

        '異動人員
        sqlPar = New SqlParameter("@parPayModifyUser", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayModifyUser <> Nothing, parPayModifyUser, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目地區群組代號
        sqlPar = New SqlParameter("@parPayGroup", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayGroup <> Nothing, parPayGroup, DBNull.Value)
        sqlParams.Add(sqlPar)

        '承辦人單位-大
        sqlPar = New SqlParameter("@parDptCode", SqlDbType.VarChar, 0)
        ' SqlClient binds parameters by name to placeholders in the SQL text, so these three keep
        ' the spellings @parDptCode, @parDptWCode and @parRanCode, although the arguments are
        ' named parDepCode, parDepWorkCode and parRankCode.
        sqlPar.Value = IIf(parDepCode <> Nothing, parDepCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '承辦人單位-小
        sqlPar = New SqlParameter("@parDptWCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parDepWorkCode <> Nothing, parDepWorkCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '職務代號
        sqlPar = New SqlParameter("@parRanCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parRankCode <> Nothing, parRankCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '檢查連線係指
        Dim ok As Boolean = CheckConnection(parSqlCm, _
                                            parSqlTrans, parSqlCn, _
                                            sqlParams, DALbasPayName.GetEditSql())

        ' The result ok decides who owns the ByRef command, connection and transaction. When it is
        ' True, this method commits or rolls back and then releases them. When it is False, this
        ' method neither commits nor closes anything, leaving that to the caller. CheckConnection
        ' runs before the Try, so an exception from it reaches the caller with no rollback or
        ' cleanup here.
        Try
            ' GetDBVal runs the prepared parSqlCm. Its return value is not used, so success is
            ' judged only by the absence of an exception.
            GetDBVal(parSqlCm)

            If ok Then
                ' The commit comes only after GetDBVal finished without throwing, so a failed
                ' statement never reaches it.
                parSqlTrans.Commit()
            End If

            ' "Y" is the only normal result. The Finally block still runs after this Return, and
            ' every failure leaves as an exception rather than a status value.
            Return "Y"

        Catch ex As Exception
            ' The rollback comes before the rethrow, so an owned transaction is not left open
            ' after a failed write. With ok False the caller's transaction is untouched, and
            ' rolling it back is up to the caller.
            If ok Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Only owned objects are released. A connection whose ok was False stays open and
            ' usable by the caller after this method returns.
            If ok Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 編輯資料
    ''' </summary>
    ''' <param name="parPayCode">給付項目代碼</param>
    ''' <param name="parPayKind">給付項目類型: 1.活期  2.定期 </param>
    ''' <param name="parPayID">帳號/卡號</param>
    ''' <param name="parPayName">給付項目名稱</param>
    ''' <param name="parPayAliasNo">給付項目簡稱</param>
    ''' <param name="parPayTalk1">主聯絡人</param>
    ''' <param name="parPayTel1">聯絡電話1</param>
    ''' <param name="parPayTalk2">聯絡人2</param>
    ''' <param name="parPayTel2">聯絡電話2</param>
    ''' <param name="parPayEMail">電子郵件</param>
    ''' <param name="parPayZipCode">郵遞區號</param>
    ''' <param name="parPayAddress">地址</param>
    ''' <param name="parPayShareKind">分享類型: 0.不分享 , 1.同中心分享 2.同院所分享</param>
    ''' <param name="parPayEditKind">可以編輯: 0.可以編輯 1.不可編輯</param>
    ''' <param name="parPayDelKind">刪除類型: 0.未刪除 1.已刪除</param>
    ''' <param name="parPayCreateUserNo">建立人員ID</param>
    ''' <param name="parPayCreateDTime">建立日期時間</param>
    ''' <param name="parPayCreateUser">建立人員</param>
    ''' <param name="parPayModifyDTime">異動日期時間</param>
    ''' <param name="parPayModifyUser">異動人員</param>
    ''' <param name="parPayGroup">給付項目地區群組代號</param>
    ''' <param name="parDepCode">承辦人單位-大</param>
    ''' <param name="parDepWorkCode">承辦人單位-小</param>
    ''' <param name="parRankCode">職務代號</param>
    ''' <param name="parSqlCm">指令</param>
    ''' <param name="parSqlCn">連線資訊</param>
    ''' <param name="parSqlTrans">Transaction資訊</param>
    ''' <returns>回傳狀態值</returns>
    Public Function InsertData(ByVal parPayCode As String, _
            Optional ByVal parPayKind As Integer = -1, _
            Optional ByVal parPayID As String = Nothing, _
            Optional ByVal parPayName As String = Nothing, _
            Optional ByVal parPayAliasNo As String = Nothing, _
            Optional ByVal parPayTalk1 As String = Nothing, _
            Optional ByVal parPayTel1 As String = Nothing, _
            Optional ByVal parPayTalk2 As String = Nothing, _
            Optional ByVal parPayTel2 As String = Nothing, _
            Optional ByVal parPayEMail As String = Nothing, _
            Optional ByVal parPayZipCode As String = Nothing, _
            Optional ByVal parPayAddress As String = Nothing, _
            Optional ByVal parPayShareKind As String = Nothing, _
            Optional ByVal parPayEditKind As String = Nothing, _
            Optional ByVal parPayDelKind As String = Nothing, _
            Optional ByVal parPayCreateUserNo As Integer = Nothing, _
            Optional ByVal parPayCreateDTime As String = Nothing, _
            Optional ByVal parPayCreateUser As String = Nothing, _
            Optional ByVal parPayModifyDTime As String = Nothing, _
            Optional ByVal parPayModifyUser As String = Nothing, _
            Optional ByVal parPayGroup As String = Nothing, _
            Optional ByVal parDepCode As String = Nothing, _
            Optional ByVal parDepWorkCode As String = Nothing, _
            Optional ByVal parRankCode As String = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        '取回參數值
        Dim sqlParams As ParameterCollection = New ParameterCollection

        '設定參數
        Dim sqlPar As SqlParameter

        '給付項目代碼
        sqlPar = New SqlParameter("@parPayCode", SqlDbType.VarChar, 0)
        ' Same parameter mapping as UpdateData, minus @parOldPayCode, because a new row has no
        ' previous key. The same missing markers apply: empty strings become DBNull, PayKind below
        ' 0 and CreateUserNo of 0 or less become SqlInt16.Null.
        sqlPar.Value = IIf(parPayCode <> Nothing, parPayCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目類型: 1.活期  2.定期
        sqlPar = New SqlParameter("@parPayKind", SqlDbType.SmallInt, 0)
        sqlPar.Value = IIf(parPayKind > -1, parPayKind, SqlInt16.Null)
        sqlParams.Add(sqlPar)

        '帳號/卡號
        sqlPar = New SqlParameter("@parPayID", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayID <> Nothing, parPayID, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目名稱
        sqlPar = New SqlParameter("@parPayName", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayName <> Nothing, parPayName, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目簡稱
        sqlPar = New SqlParameter("@parPayAliasNo", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayAliasNo <> Nothing, parPayAliasNo, DBNull.Value)
        sqlParams.Add(sqlPar)

        '主聯絡人
        sqlPar = New SqlParameter("@parPayTalk1", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayTalk1 <> Nothing, parPayTalk1, DBNull.Value)
        sqlParams.Add(sqlPar)

        '聯絡電話1
        sqlPar = New SqlParameter("@parPayTel1", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayTel1 <> Nothing, parPayTel1, DBNull.Value)
        sqlParams.Add(sqlPar)

        '聯絡人2
        sqlPar = New SqlParameter("@parPayTalk2", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayTalk2 <> Nothing, parPayTalk2, DBNull.Value)
        sqlParams.Add(sqlPar)

        '聯絡電話2
        sqlPar = New SqlParameter("@parPayTel2", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayTel2 <> Nothing, parPayTel2, DBNull.Value)
        sqlParams.Add(sqlPar)

        '電子郵件
        sqlPar = New SqlParameter("@parPayEMail", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayEMail <> Nothing, parPayEMail, DBNull.Value)
        sqlParams.Add(sqlPar)

        '郵遞區號
        sqlPar = New SqlParameter("@parPayZipCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayZipCode <> Nothing, parPayZipCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '地址
        sqlPar = New SqlParameter("@parPayAddress", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayAddress <> Nothing, parPayAddress, DBNull.Value)
        sqlParams.Add(sqlPar)

        '分享類型: 0.不分享 , 1.同中心分享 2.同院所分享
        sqlPar = New SqlParameter("@parPayShareKind", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayShareKind <> Nothing, parPayShareKind, DBNull.Value)
        sqlParams.Add(sqlPar)

        '可以編輯: 0.可以編輯 1.不可編輯 
        sqlPar = New SqlParameter("@parPayEditKind", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayEditKind <> Nothing, parPayEditKind, DBNull.Value)
        sqlParams.Add(sqlPar)

        '刪除類型: 0.未刪除 1.已刪除
        sqlPar = New SqlParameter("@parPayDelKind", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayDelKind <> Nothing, parPayDelKind, DBNull.Value)
        sqlParams.Add(sqlPar)

        '建立人員ID
        sqlPar = New SqlParameter("@parPayCreateUserNo", SqlDbType.SmallInt, 0)
        sqlPar.Value = IIf(parPayCreateUserNo > 0, parPayCreateUserNo, SqlInt16.Null)
        sqlParams.Add(sqlPar)

        '建立日期時間
        sqlPar = New SqlParameter("@parPayCreateDTime", SqlDbType.DateTime, 0)
        sqlPar.Value = IIf(parPayCreateDTime <> Nothing, parPayCreateDTime, DBNull.Value)
        sqlParams.Add(sqlPar)

        '建立人員
        sqlPar = New SqlParameter("@parPayCreateUser", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayCreateUser <> Nothing, parPayCreateUser, DBNull.Value)
        sqlParams.Add(sqlPar)

        '異動日期時間
        sqlPar = New SqlParameter("@parPayModifyDTime", SqlDbType.DateTime, 0)
        sqlPar.Value = IIf(parPayModifyDTime <> Nothing, parPayModifyDTime, DBNull.Value)
        sqlParams.Add(sqlPar)

        '異動人員
        sqlPar = New SqlParameter("@parPayModifyUser", SqlDbType.NVarChar, 0)
        sqlPar.Value = IIf(parPayModifyUser <> Nothing, parPayModifyUser, DBNull.Value)
        sqlParams.Add(sqlPar)

        '給付項目地區群組代號
        sqlPar = New SqlParameter("@parPayGroup", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parPayGroup <> Nothing, parPayGroup, DBNull.Value)
        sqlParams.Add(sqlPar)

        '承辦人單位-大
        sqlPar = New SqlParameter("@parDptCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parDepCode <> Nothing, parDepCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '承辦人單位-小
        sqlPar = New SqlParameter("@parDptWCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parDepWorkCode <> Nothing, parDepWorkCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '職務代號
        sqlPar = New SqlParameter("@parRanCode", SqlDbType.VarChar, 0)
        sqlPar.Value = IIf(parRankCode <> Nothing, parRankCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        '檢查連線係指
        Dim ok As Boolean = CheckConnection(parSqlCm, _
                                            parSqlTrans, parSqlCn, _
                                            sqlParams, DALbasPayName.GetInsertSql())

        ' Same ownership rule as UpdateData, with the insert SQL. When ok is False this method
        ' does not commit, so the new row becomes permanent only when the caller commits.
        Try

            GetDBVal(parSqlCm)

            If ok Then
                parSqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            If ok Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If ok Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    ''' <param name="parPayCode">給付項目代碼</param>
    ''' <param name="parSqlCm">指令</param>
    ''' <param name="parSqlCn">連線資訊</param>
    ''' <param name="parSqlTrans">Transaction資訊</param>
    ''' <returns>回傳狀態值</returns>
    Public Function DeleteData(ByVal parPayCode As String, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, _
                               Optional ByRef parSqlCn As SqlConnection = Nothing, _
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        '取回參數值
        Dim sqlParams As ParameterCollection = New ParameterCollection

        '設定參數
        Dim sqlPar As SqlParameter

        '給付項目代碼
        sqlPar = New SqlParameter("@parPayCode", SqlDbType.VarChar, 0)
        ' Nothing and "" are both sent as DBNull.Value for this parameter, the only one the delete
        ' SQL receives.
        sqlPar.Value = IIf(parPayCode <> Nothing, parPayCode, DBNull.Value)
        sqlParams.Add(sqlPar)

        ' Ownership of the command, connection and transaction follows ok exactly as in InsertData
        ' and UpdateData.
        Dim ok As Boolean = CheckConnection(parSqlCm, _
                                            parSqlTrans, parSqlCn, _
                                            sqlParams, DALbasPayName.GetDeleteSql())
        Try

            GetDBVal(parSqlCm)

            If ok Then
                parSqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            ' Both branches rethrow the same exception; only the owned case rolls back first.
            If ok Then
                parSqlTrans.Rollback()
                Throw ex '回傳錯誤訊息
            Else
                Throw ex '回傳錯誤訊息                    
            End If

        Finally

            ' Cleanup mirrors the write methods: the command and connection are released only when
            ' ok was True.
            If ok Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' 取得資料表資料
    ''' </summary>
    ''' <param name="parPayCode">給付項目代碼</param>
    ''' <param name="parSelectTxt">查詢結果欄位</param>
    ''' <param name="parWhereTxt">篩選資料的條件</param>
    ''' <param name="parOrderTxt">排序欄位</param>
    ''' <param name="parSqlCm">指令</param>
    ''' <param name="parCn">連線資訊</param>
    ''' <param name="parTrans">Transaction資訊</param>
    ''' <returns>PayName & Bank 資料表資料</returns>
    Public Function GetSelectData(Optional ByVal parPayCode As String = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing, _
                                  Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                  Optional ByRef parCn As SqlConnection = Nothing, _
                                  Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable

        Try

            Dim sqlParams As ParameterCollection
            Dim sqlPar As SqlParameter

            sqlParams = New ParameterCollection

            ' @parPayCode is added only for a non-empty code, and the same value goes to
            ' GetSelectSql, which builds the SQL text. With Nothing or "", the collection stays
            ' empty, so any @parPayCode in that text would have no value to bind.
            If parPayCode <> Nothing Then
                sqlPar = New SqlParameter("@parPayCode", SqlDbType.VarChar, 0)
                sqlPar.Value = parPayCode
                sqlParams.Add(sqlPar)
            End If

            ' The select list, filter and order texts reach GetSelectSql as plain strings inside
            ' the SQL, and the two Nothing arguments fill its middle positions. Only the pay code
            ' travels as a parameter.
            Dim usrSql As String = DALbasPayName.GetSelectSql(parPayCode, _
                                                              Nothing, _
                                                              Nothing, _
                                                              parSelectTxt, _
                                                              parWhereTxt, _
                                                              parOrderTxt)

            ' DBSQLTool.CreateSqlCommand pairs the SQL text with the parameters, and GetDBTable
            ' reads the result into the DataTable returned to the caller.
            Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(usrSql, sqlParams))

        Catch ex As Exception
            ' The exception is passed on to the caller, and the Finally step still runs before it
            ' leaves the method.
            Throw ex
        Finally
            ' The instance connection is closed after every query, success or failure,
            ' but not one holding the caller's transaction: the caller still needs it.
            If objTrans Is Nothing Then CloseCn(objCn)
        End Try

    End Function

End Class
