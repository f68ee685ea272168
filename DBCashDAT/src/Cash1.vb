' Builds and runs parameterized SQL for cash-related tables: one update of the pass, reject and
' return columns in cashDtl1, and several reads over account, kind-user, approver and user tables.
' Each read is split into a ...Sql function that builds the text and a matching ...DT function
' that fills the parameters and passes both to the shared DB helpers. The text functions start
' with WHERE 1=1 so that each optional filter can be appended as its own AND clause. Optional
' ByRef command, connection and transaction arguments let a caller run these calls inside its own
' transaction. When no transaction is passed, the reads close the connection once they finish.
Imports MyDBTools.DBBaseTool
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool

''' <summary>
''' Holds the cashDtl1 update, split into a text builder and an executor that shares one parameter
''' set across all of the builder's branches.
''' </summary>
Public Class Cash1

    ''' <summary>
    ''' Picks which column group to update from three flags. With the defaults ("2","0","1") the
    ''' second branch runs and only the csm columns change. ("2","1","0") takes the first branch and
    ''' updates the csm and csmUnit columns together. "5" updates only the csmUnit columns. Any
    ''' other parModFlag leaves the result as the empty string.
    ''' </summary>
    Public Shared Function updateCashDtl1Sql(Optional ByVal parModFlag As String = "2", Optional ByVal parAutoPassFlag As String = "0" _
                                             , Optional ByVal parUnitPassFlag As String = "1") As Object
        ' Sets the result to an empty string first, so an unmatched flag combination still returns
        ' a string rather than Nothing.
        updateCashDtl1Sql = ""

        '一般憑單(填寫 仿照之前  輸入者修改無法更新已附件)
        If parModFlag = "2" And parAutoPassFlag = "1" And parUnitPassFlag <> "1" Then   '4  自動通過並本單位放行
            updateCashDtl1Sql = "UPDATE cashDtl1 SET csmPassFlag=@parcsmPassFlag,csmUnitPassFlag=@parcsmUnitPassFlag " & vbCrLf
            updateCashDtl1Sql += "         ,csmRejectCause=@parcsmRejectCause,csmUnitRejectCause=@parcsmUnitRejectCause " & vbCrLf
            updateCashDtl1Sql += "         ,csmReturnFlag=@parcsmReturnFlag,csmUnitReturnFlag=@parcsmUnitReturnFlag " & vbCrLf
            ' Every branch uses the same thirteen-column key match, so one update touches only the
            ' detail rows that match every key value passed in.
            updateCashDtl1Sql += "WHERE csmYear=@parcsmYear AND csmNo=@parcsmNo AND acmYear=@paracmYear AND acmNo=@paracmNo " & vbCrLf
            updateCashDtl1Sql += "      AND acvNo=@paracvNo AND acmNo1=@paracmNo1 AND acvNo1=@paracvNo1 AND acmNo2=@paracmNo2 " & vbCrLf
            updateCashDtl1Sql += "      AND acvNo2=@paracvNo2 AND acpPayYear=@paracpPayYear AND acpPayNo=@paracpPayNo AND acvSubNo=@paracvSubNo " & vbCrLf
            updateCashDtl1Sql += "      AND acpPayNo1=@paracpPayNo1 "
            '自動通過
        ElseIf parModFlag = "2" Then    '0,3     '3 自動通過
            updateCashDtl1Sql = "UPDATE cashDtl1 SET csmPassFlag=@parcsmPassFlag " & vbCrLf
            updateCashDtl1Sql += "         ,csmRejectCause=@parcsmRejectCause " & vbCrLf
            updateCashDtl1Sql += "         ,csmReturnFlag=@parcsmReturnFlag " & vbCrLf
            updateCashDtl1Sql += "WHERE csmYear=@parcsmYear AND csmNo=@parcsmNo AND acmYear=@paracmYear AND acmNo=@paracmNo " & vbCrLf
            updateCashDtl1Sql += "      AND acvNo=@paracvNo AND acmNo1=@paracmNo1 AND acvNo1=@paracvNo1 AND acmNo2=@paracmNo2 " & vbCrLf
            updateCashDtl1Sql += "      AND acvNo2=@paracvNo2 AND acpPayYear=@paracpPayYear AND acpPayNo=@paracpPayNo AND acvSubNo=@paracvSubNo " & vbCrLf
            updateCashDtl1Sql += "      AND acpPayNo1=@paracpPayNo1 "
            '放行
        ElseIf parModFlag = "5" Then   '2
            updateCashDtl1Sql = "UPDATE cashDtl1 SET csmUnitPassFlag=@parcsmUnitPassFlag " & vbCrLf
            updateCashDtl1Sql += "         ,csmUnitRejectCause=@parcsmUnitRejectCause " & vbCrLf
            updateCashDtl1Sql += "         ,csmUnitReturnFlag=@parcsmUnitReturnFlag " & vbCrLf
            updateCashDtl1Sql += "WHERE csmYear=@parcsmYear AND csmNo=@parcsmNo AND acmYear=@paracmYear AND acmNo=@paracmNo " & vbCrLf
            updateCashDtl1Sql += "      AND acvNo=@paracvNo AND acmNo1=@paracmNo1 AND acvNo1=@paracvNo1 AND acmNo2=@paracmNo2 " & vbCrLf
            updateCashDtl1Sql += "      AND acvNo2=@paracvNo2 AND acpPayYear=@paracpPayYear AND acpPayNo=@paracpPayNo AND acvSubNo=@paracvSubNo " & vbCrLf
            updateCashDtl1Sql += "      AND acpPayNo1=@paracpPayNo1 "
        End If
    End Function

    ''' <summary>
    ''' Binds one parameter for every placeholder any branch of updateCashDtl1Sql can use, then runs
    ''' the chosen statement. Returns "Y" on success. On failure it returns "N" only when it owns
    ''' the connection; otherwise it rethrows. The flag and key defaults of "0" and 0 are bound as
    ''' real values, so an omitted key matches only rows whose column holds 0.
    ''' </summary>
    Public Shared Function GetUpdateData(Optional ByVal parcsmPassFlag As String = "0" _
                                         , Optional ByVal parcsmUnitPassFlag As String = "0" _
                                         , Optional ByVal parcsmReturnFlag As String = "0" _
                                         , Optional ByVal parcsmUnitReturnFlag As String = "0" _
                                         , Optional ByVal parcsmYear As Integer = 0 _
                                         , Optional ByVal parcsmNo As Integer = 0 _
                                         , Optional ByVal paracmYear As Integer = 0 _
                                         , Optional ByVal paracmNo As Integer = 0 _
                                         , Optional ByVal paracvNo As Integer = 0 _
                                         , Optional ByVal paracmNo1 As Integer = 0 _
                                         , Optional ByVal paracvNo1 As Integer = 0 _
                                         , Optional ByVal paracmNo2 As Integer = 0 _
                                         , Optional ByVal paracvNo2 As Integer = 0 _
                                         , Optional ByVal paracpPayYear As Integer = 0 _
                                         , Optional ByVal paracpPayNo As Integer = 0 _
                                         , Optional ByVal paracvSubNo As Integer = 0 _
                                         , Optional ByVal parcsmRejectCause As String = Nothing _
                                         , Optional ByVal parcsmUnitRejectCause As String = Nothing _
                                         , Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing _
                                         , Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing _
                                         , Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                                         , Optional ByVal parModFlag As String = "2", Optional ByVal parAutoPassFlag As String = "0" _
                                         , Optional ByVal parUnitPassFlag As String = "1" _
                                         , Optional ByVal paracpPayNo1 As Integer = 0 _
                                         , Optional ByVal paracvSubNo1 As Integer = 0) As Object

        '宣告參數集合
        Dim myparameters As New ParameterCollection
        Dim myparameter As SqlParameter

        myparameter = New SqlParameter("@parcsmPassFlag", SqlDbType.VarChar, 0)
        myparameter.Value = parcsmPassFlag
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@parcsmUnitPassFlag", SqlDbType.VarChar, 0)
        myparameter.Value = parcsmUnitPassFlag
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@parcsmRejectCause", SqlDbType.NVarChar, 0)
        ' Because VB compares a Nothing string as equal to "", both Nothing and an empty reject
        ' cause are stored as DBNull; any other text is stored as given.
        myparameter.Value = IIf(parcsmRejectCause <> Nothing, parcsmRejectCause, DBNull.Value)
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@parcsmUnitRejectCause", SqlDbType.NVarChar, 0)
        myparameter.Value = IIf(parcsmUnitRejectCause <> Nothing, parcsmUnitRejectCause, DBNull.Value)
        myparameters.Add(myparameter)

        ' Parameters are bound whether or not the chosen branch references them, so the same
        ' collection works for all three statement shapes.
        myparameter = New SqlParameter("@parcsmReturnFlag", SqlDbType.VarChar, 0)
        myparameter.Value = parcsmReturnFlag
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@parcsmUnitReturnFlag", SqlDbType.VarChar, 0)
        myparameter.Value = parcsmUnitReturnFlag
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@parcsmYear", SqlDbType.Int, 0)
        myparameter.Value = parcsmYear
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@parcsmNo", SqlDbType.Int, 0)
        myparameter.Value = parcsmNo
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracmYear", SqlDbType.Int, 0)
        myparameter.Value = paracmYear
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracmNo", SqlDbType.Int, 0)
        myparameter.Value = paracmNo
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracvNo", SqlDbType.Int, 0)
        myparameter.Value = paracvNo
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracmNo1", SqlDbType.Int, 0)
        myparameter.Value = paracmNo1
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracvNo1", SqlDbType.Int, 0)
        myparameter.Value = paracvNo1
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracmNo2", SqlDbType.Int, 0)
        myparameter.Value = paracmNo2
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracvNo2", SqlDbType.Int, 0)
        myparameter.Value = paracvNo2
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracpPayYear", SqlDbType.Int, 0)
        myparameter.Value = paracpPayYear
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracpPayNo", SqlDbType.Int, 0)
        myparameter.Value = paracpPayNo
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracvSubNo", SqlDbType.Int, 0)
        myparameter.Value = paracvSubNo
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracpPayNo1", SqlDbType.Int, 0)
        myparameter.Value = paracpPayNo1
        myparameters.Add(myparameter)
        myparameter = New SqlParameter("@paracvSubNo1", SqlDbType.Int, 0)
        myparameter.Value = paracvSubNo1
        myparameters.Add(myparameter)

        '檢查連線
        Dim boolIsNewCN As Boolean
        ' Passes the statement text chosen by the same three flags, so the flags given here and
        ' the bound parameters have to agree. The code then relies on CheckConnection having
        ' filled parSqlCm, and, when it returns True, parSqlTrans and parSqlCn through the ByRef
        ' arguments.
        boolIsNewCN = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myparameters, CStr(updateCashDtl1Sql(parModFlag, parAutoPassFlag, parUnitPassFlag)))

        Try
            GetDBVal(parSqlCm)
            ' Commits only a transaction this call owns. With a caller's transaction, committing
            ' is left to the caller, so several updates can succeed or fail together.
            If boolIsNewCN Then parSqlTrans.Commit()
            Return "Y"
        Catch Ex As Exception
            ' On an owned connection the error is rolled back and shown to the user, and "N" is
            ' returned. On a caller's connection the exception is rethrown so the caller can roll
            ' back its own transaction.
            If boolIsNewCN Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(Ex.Message)
            Else
                Throw Ex
            End If
            Return "N"
        Finally
            ' The Finally block runs after either Return and disposes the command and connection
            ' only when this call owns them. A caller's objects stay open for its later
            ' statements.
            If boolIsNewCN Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

End Class

''' <summary>
''' Reads cash account rows, filtered optionally by kind and by account number.
''' </summary>
Public Class cashAccNo

    ''' <summary>
    ''' Builds the account query. FullAccountName joins accountName with the Commoncode name, from
    ''' codekind 'NHI', whose code equals the first character of accNo, with '業務組' removed and the
    ''' result wrapped in parentheses. If no code row matches, the subquery yields NULL, and under
    ''' SQL Server's default null concatenation FullAccountName is then NULL.
    ''' </summary>
    Private Shared Function SelectCashAccNoSql(cskKind As String, accNo As String) As String
        SelectCashAccNoSql = "SELECT * " & vbCrLf
        SelectCashAccNoSql += "       ,accountName+'('+(SELECT REPLACE(codename,'業務組','') FROM Commoncode C WHERE C.code=SUBSTRING(cashAccNo.accNo,1,1) AND C.codekind='NHI')+')' AS FullAccountName " & vbCrLf
        SelectCashAccNoSql += "FROM cashAccNo " & vbCrLf
        SelectCashAccNoSql += "WHERE 1=1 " & vbCrLf
        ' Null and empty arguments both skip the filter. SelectCashAccNoDT uses the same
        ' String.IsNullOrEmpty tests, so every placeholder written here gets a parameter there.
        If Not String.IsNullOrEmpty(cskKind) Then
            SelectCashAccNoSql += " AND cskKind=@cskKind " & vbCrLf
        End If
        If Not String.IsNullOrEmpty(accNo) Then
            SelectCashAccNoSql += " AND accNo=@accNo " & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Runs the account query with only the parameters its text references. With both arguments
    ''' empty, every cashAccNo row is returned.
    ''' </summary>
    Public Shared Function SelectCashAccNoDT(cskKind As String, accNo As String) As DataTable
        Dim vDT As New DataTable
        Dim vSqlCm As New SqlCommand
        vSqlCm.CommandText = SelectCashAccNoSql(cskKind, accNo)
        Try
            If Not String.IsNullOrEmpty(cskKind) Then
                vSqlCm.Parameters.AddWithValue("@cskKind", cskKind)
            End If
            If Not String.IsNullOrEmpty(accNo) Then
                vSqlCm.Parameters.AddWithValue("@accNo", accNo)
            End If
            vDT = GetDBTable(vSqlCm)
            Return vDT
        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        End Try
    End Function

End Class

''' <summary>
''' Reads the kind-user, approver and kind-setting tables plus the user name list, each through a
''' text builder and a DT wrapper.
''' </summary>
Public Class CashKind

    ''' <summary>
    ''' Joins each kind user to its sort and to every roster-list entry of its roster, so one user
    ''' gives one row per list entry. Each non-empty argument adds an AND filter. A Nothing or ""
    ''' argument adds none, because VB treats both as equal to Nothing here.
    ''' </summary>
    Shared Function GetCashKindSql(parCsmKind As String, Optional ByVal parcsCode As String = Nothing, _
                                   Optional ByVal parcskUser As String = Nothing, _
                                   Optional ByVal parModFlag As String = Nothing) As String
        GetCashKindSql = "SELECT KU.cskKind,KU.cskUser,KU.csCode,KU.crCode " & vbCrLf
        ' This line is an SQL comment that ends at its vbCrLf, so the line break is what keeps the
        ' next select column live.
        GetCashKindSql += "      --,(SELECT csuPassUser FROM cashSortUser CSU WHERE CS.csCode=CSU.csCode AND CSU.csuKind=@parCsmKind) AS csuPassUser " & vbCrLf
        GetCashKindSql += "      ,R.crlInFlag,R.crlDeptCode,R.crlUserName " & vbCrLf
        GetCashKindSql += "      ,KU.cskStatus " & vbCrLf
        GetCashKindSql += "FROM cashKindUser KU INNER JOIN cashSort CS ON KU.csCode=CS.csCode " & vbCrLf
        GetCashKindSql += "                     INNER JOIN (SELECT CR.crCode,CR.crName,CRL.crlInFlag,CRL.crlDeptCode,CRL.crlUserName " & vbCrLf
        GetCashKindSql += "                                 FROM cashRoster CR INNER JOIN cashRosterList CRL ON CR.crCode=CRL.crCode)R " & vbCrLf
        GetCashKindSql += "                             ON KU.crCode=R.crCode " & vbCrLf
        GetCashKindSql += "WHERE 1=1 " & vbCrLf
        ' The cskUser clause has no trailing line break but the next clause begins with a space,
        ' so the two tokens stay apart.
        If parcskUser <> Nothing Then
            GetCashKindSql += " AND cskUser=@parcskUser "
        End If
        If parcsCode <> Nothing Then
            GetCashKindSql += " AND KU.csCode=@parcsCode " & vbCrLf
        End If
        If parCsmKind <> Nothing Then
            GetCashKindSql += " AND cskKind= @parCsmKind " & vbCrLf

        End If

    End Function

    ''' <summary>
    ''' Always binds all four parameters, with DBNull for empty values, whether or not the built
    ''' text uses them. The text builder gets the same arguments, so the filters and the bound
    ''' values follow the same empty test.
    ''' </summary>
    Shared Function GetCashKindDT(parCsmKind As String, Optional ByVal parcsCode As String = Nothing, _
                                  Optional ByVal parcskUser As String = Nothing, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing, _
                                  Optional ByVal parModFlag As String = Nothing) As DataTable
        Try
            Dim myparameters As New ParameterCollection '宣告參數集合
            Dim myparameter As SqlParameter
            myparameter = New SqlParameter("@parcskUser", SqlDbType.NVarChar, 0)
            myparameter.Value = IIf(parcskUser <> Nothing, parcskUser, DBNull.Value)
            myparameters.Add(myparameter)
            myparameter = New SqlParameter("@parModFlag", SqlDbType.VarChar, 0)
            myparameter.Value = IIf(parModFlag <> Nothing, parModFlag, DBNull.Value)
            myparameters.Add(myparameter)
            myparameter = New SqlParameter("@parCsmKind", SqlDbType.VarChar, 0)
            myparameter.Value = IIf(parCsmKind <> Nothing, parCsmKind, DBNull.Value)
            myparameters.Add(myparameter)
            myparameter = New SqlParameter("@parcsCode", SqlDbType.VarChar, 0)
            myparameter.Value = IIf(parcsCode <> Nothing, parcsCode, DBNull.Value)
            myparameters.Add(myparameter)

            ' Takes the SQL text from GetCashKindSql with the same arguments that chose the
            ' parameter values above.
            Dim mySql As String = GetCashKindSql(parCsmKind, parcsCode, parcskUser, parModFlag)
            Return GetDBTable(CreateSqlCommand(mySql, myparameters, parSqlCm, parSqlCn, parSqlTrans))
        Catch Ex As Exception
            Throw Ex
        Finally
            ' Closes the connection only when no transaction is present after the call. Inside a
            ' caller's transaction the connection stays open.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    Shared Function GetCashKindPassSql(Optional ByVal parcupPassUser As String = Nothing, Optional ByVal parModFlag As String = Nothing, Optional ByVal parCsmKind As String = Nothing) As String
        GetCashKindPassSql = "SELECT cupKind,cupCskUser,cupPassUser " & vbCrLf
        GetCashKindPassSql += "FROM cashKindUserPass " & vbCrLf
        GetCashKindPassSql += "WHERE 1=1 " & vbCrLf
        If parcupPassUser <> Nothing Then
            ' The literal ends with a quote and no trailing space; a clause added after it has to
            ' supply its own leading space.
            GetCashKindPassSql += " AND cupPassUser='" & Replace(parcupPassUser, "'", "''") & "'"
        Else
            GetCashKindPassSql += " AND cupPassUser=@parcupPassUser "
        End If
        If parCsmKind <> Nothing Then
            GetCashKindPassSql += "AND cupKind= '" & Replace(parCsmKind, "'", "''") & "'" & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Always calls the builder with Nothing for the pass user, so the placeholder branch is used
    ''' and the user value travels as a bound parameter. If parcupPassUser is empty, it binds
    ''' DBNull, and with default ANSI_NULLS the comparison then matches no rows.
    ''' </summary>
    Shared Function GetCashKindPassDT(parcupPassUser As String, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing, _
                                      Optional ByVal parModFlag As String = Nothing, _
                                      Optional ByVal parCsmKind As String = Nothing) As DataTable
        Try
            Dim myparameters As New ParameterCollection '宣告參數集合
            Dim myparameter As SqlParameter
            myparameter = New SqlParameter("@parcupPassUser", SqlDbType.NVarChar, 0)
            myparameter.Value = IIf(parcupPassUser <> Nothing, parcupPassUser, DBNull.Value)
            myparameters.Add(myparameter)

            ' parCsmKind is passed through, so the kind filter is written into the text instead of
            ' being bound.
            Dim mySql As String = GetCashKindPassSql(Nothing, parModFlag, parCsmKind)
            Return GetDBTable(CreateSqlCommand(mySql, myparameters, parSqlCm, parSqlCn, parSqlTrans))
        Catch Ex As Exception
            Throw Ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Lists kind users that have a cashKindUnit row, with readable names for the kind and the
    ''' unit-pass flag.
    ''' </summary>
    Shared Function GetCashKindSetSql(Optional ByVal parCsmKind As String = Nothing _
                                      , Optional ByVal parSelectTxt As String = Nothing _
                                      , Optional ByVal parWhereTxt As String = Nothing _
                                      , Optional ByVal parOrderTxt As String = Nothing) As String
        ' Maps the cskKind codes: 0 gives '零用金', 1 gives '電子支付', and any other value, NULL
        ' included, gives '支付廠商'.
        GetCashKindSetSql = "SELECT DISTINCT  KU.cskKind,(CASE WHEN KU.cskKind=0 THEN '零用金' WHEN KU.cskKind=1 THEN '電子支付' ELSE '支付廠商' END) AS cskKindName " & vbCrLf
        ' The text after -- is an SQL comment ending at vbCrLf, so the pass-user column is not
        ' selected.
        GetCashKindSetSql += "               , KU.cskUser--, ISNULL(UP.cupPassUser,'') AS cupPassUser " & vbCrLf
        ' A NULL unit-pass flag becomes 0, so cskUnitPassFlag is never NULL and cskUnitPass shows
        ' '否' for NULL or 0 and '是' for any other value.
        GetCashKindSetSql += "               ,ISNULL(KU.cskUnitPassFlag,0) AS cskUnitPassFlag " & vbCrLf
        GetCashKindSetSql += "               ,(CASE WHEN ISNULL(KU.cskUnitPassFlag,0)=0 THEN '否' ELSE '是' END ) AS cskUnitPass " & vbCrLf
        GetCashKindSetSql += "FROM cashKindUser KU INNER JOIN cashKindUnit U ON KU.cskKind=U.csuKind AND KU.cskUser=U.csuUser " & vbCrLf
        ' The LEFT JOIN can repeat a kind user once per approver row; since no approver column is
        ' selected, DISTINCT collapses those copies back to one row.
        GetCashKindSetSql += "                     LEFT JOIN cashKindUserPass UP ON KU.cskKind=UP.cupKind AND KU.cskUser=UP.cupCskUser " & vbCrLf
        GetCashKindSetSql += "WHERE 1=1 " & vbCrLf
        ' The placeholder is named @parcskKind, and GetCashKindSetDT binds a parameter with that
        ' name.
        If parCsmKind <> Nothing Then
            GetCashKindSetSql += " AND KU.cskKind=@parcskKind "
        End If

    End Function

    ''' <summary>
    ''' Binds the kind as NVarChar, or DBNull when empty; with no kind, the text has no kind filter
    ''' and every kind is listed.
    ''' </summary>
    Shared Function GetCashKindSetDT(ByVal parCsmKind As String _
                                  , Optional ByVal parSelectTxt As String = Nothing _
                                  , Optional ByVal parWhereTxt As String = Nothing _
                                  , Optional ByVal parOrderTxt As String = Nothing _
                                  , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                  , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Try
            Dim myparameters As New ParameterCollection '宣告參數集合
            Dim myparameter As SqlParameter
            myparameter = New SqlParameter("@parcskKind", SqlDbType.NVarChar, 0)
            myparameter.Value = IIf(parCsmKind <> Nothing, parCsmKind, DBNull.Value)
            myparameters.Add(myparameter)

            Dim mySql As String = GetCashKindSetSql(parCsmKind, parSelectTxt, parWhereTxt, parOrderTxt)
            Return GetDBTable(CreateSqlCommand(mySql, myparameters, parSqlCm, parSqlCn, parSqlTrans))
        Catch Ex As Exception
            Throw Ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Returns every usrName in sysBaseUser; no filter is ever appended after WHERE 1=1.
    ''' </summary>
    Shared Function GetPersonSql(Optional ByVal parSelectTxt As String = Nothing _
                                      , Optional ByVal parWhereTxt As String = Nothing _
                                      , Optional ByVal parOrderTxt As String = Nothing) As String
        GetPersonSql = "SELECT usrName FROM sysBaseUser " & vbCrLf
        GetPersonSql += "WHERE 1=1 " & vbCrLf

    End Function

    ''' <summary>
    ''' Runs the user name query with an empty parameter collection, because the text has no
    ''' placeholders.
    ''' </summary>
    Shared Function GetPersonDT(Optional ByVal parSelectTxt As String = Nothing _
                                  , Optional ByVal parWhereTxt As String = Nothing _
                                  , Optional ByVal parOrderTxt As String = Nothing _
                                  , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                  , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                  , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Try
            ' An empty collection is still passed, because CreateSqlCommand takes one in every
            ' call in this file.
            Dim myparameters As New ParameterCollection '宣告參數集合

            Dim mySql As String = GetPersonSql()
            Return GetDBTable(CreateSqlCommand(mySql, myparameters, parSqlCm, parSqlCn, parSqlTrans))
        Catch Ex As Exception
            Throw Ex
        Finally
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

End Class
