' Inserts one row into the actPayProd table as part of BasePayMDL, turning the many optional
' arguments of InsertActPayProdData into SQL parameters. Blank text, dates for which StrToDate
' returns an empty string, and amounts that are not positive are all written as database NULLs.
' Two Boolean arguments decide whether the check and case timestamps are stamped with the current
' time. The command, transaction and connection first pass through BaseFun.ChecMSDbCon, and its
' result tells the method whether it owns them. If it does, the method commits or rolls back,
' reports errors and closes the connection itself; if not, it leaves the transaction to the caller
' and rethrows failures.
Imports Tools
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDateFun
Imports MyDBTools
Imports ToolsFun.BaseFun
Imports System.Math
Imports System.Data.SqlClient

Partial Public Class BasePayMDL
    '主档.应付帐款 -单位欠款－
#Region "BasePayMDL.主档.应付帐款 "
    '-----------
#Region "insData  增加actPayProd 大陆施工案件科别"
    '-----------
    '------------------------------------------------------------------------
    ' Tabele:    [actPayProd]
    ' Name:      InsertActPayProdData
    ' Deactiption:  增加actPayProd大陆施工案件科别
    '------------------------------------------------------------------------
    Public Shared Function InsertActPayProdData( _
                ByVal parAcmYear As Integer, _
                ByVal parAcmNo As Integer, _
                Optional ByVal parAcmNo1 As Integer = 0, _
                Optional ByVal parAcmNo2 As Integer = 0, _
                Optional ByVal parAcpPayYear As Integer = 0, _
                Optional ByVal parAcpPayNo As Integer = 0, _
                Optional ByVal parAcpPayNo1 As Integer = 0, _
                Optional ByVal parAcmProdAssFlag As String = Nothing, _
                Optional ByVal parAcmProdAssDate As String = Nothing, _
                Optional ByVal parAcmProdAssDTime As String = Nothing, _
                Optional ByVal parAcmProdAssUser As String = Nothing, _
                Optional ByVal parAcmProdCaseKind As String = Nothing, _
                Optional ByVal parAcmProdChkFlag As String = Nothing, _
                Optional ByVal parAcmProdChkDTime As Boolean = Nothing, _
                Optional ByVal parAcmProdChkUser As String = Nothing, _
                Optional ByVal parAcmProdCaseFlag As String = Nothing, _
                Optional ByVal parAcmProdCaseDTime As Boolean = Nothing, _
                Optional ByVal parAcmProdCaseUser As String = Nothing, _
                Optional ByVal parAcmProdCaseNum As String = Nothing, _
                Optional ByVal parAcmProdCaseName As String = Nothing, _
                Optional ByVal parAcmProdCaseDate As String = Nothing, _
                Optional ByVal parAcmProdCaseVDate As String = Nothing, _
                Optional ByVal parAcmProdCaseSDate As String = Nothing, _
                Optional ByVal parAcmProdCaseEDate As String = Nothing, _
                Optional ByVal parAcmProdFactory As String = Nothing, _
                Optional ByVal parAcmProdFactory1 As String = Nothing, _
                Optional ByVal parAcmProdFactory2 As String = Nothing, _
                Optional ByVal parAcmProdFactory3 As String = Nothing, _
                Optional ByVal parAcmProdChkDate As String = Nothing, _
                Optional ByVal parAcmProdMoney As Double = Nothing, _
                Optional ByVal parAcmProdMemo As String = Nothing, _
                Optional ByVal parAcmProdMoney1 As Double = Nothing, _
                Optional ByVal parAcmProdMoney2 As Double = Nothing, _
                Optional ByVal parAcmProdMoney3 As Double = Nothing, _
                Optional ByVal parAcmProdQry As Double = Nothing, _
                Optional ByVal parAcmProdSubMemo As String = Nothing, _
                Optional ByVal parAcmProdMethod As String = Nothing, _
                Optional ByVal parAcmProdResult As String = Nothing, _
                Optional ByVal parAcmProdDate As String = Nothing, _
                Optional ByVal parAcmRequireDate As String = Nothing, _
                Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing, _
                Optional ByVal parCn As SqlClient.SqlConnection = Nothing _
            ) As String

        ' rtnValue becomes "Y" after a successful insert and "N" after a failure handled here. A
        ' failure in caller-owned mode is rethrown instead, so "N" is never returned in that case.
        Dim rtnValue As String
        Dim sql As String
        Dim Pro_Open As Boolean

        ' The column list and the VALUES placeholders are matched by position, so a new column
        ' must go at the same place in both lists and needs a matching parameter added below.
        sql = _
" Insert Into actPayProd ( " & vbCrLf & _
"   acmYear , acmNo , acmNo1, acmNo2, acpPayYear, acpPayNo, acpPayNo1  " & vbCrLf & _
" , acmProdAssFlag , acmProdAssDate , acmProdAssDTime " & vbCrLf & _
" , acmProdAssUser , acmProdCaseKind , acmProdChkFlag " & vbCrLf & _
" , acmProdChkDTime , acmProdChkUser , acmProdCaseFlag " & vbCrLf & _
" , acmProdCaseDTime , acmProdCaseUser , acmProdCaseNum " & vbCrLf & _
" , acmProdCaseName , acmProdCaseDate , acmProdCaseVDate " & vbCrLf & _
" , acmProdCaseSDate , acmProdCaseEDate , acmProdFactory " & vbCrLf & _
" , acmProdFactory1 , acmProdFactory2 , acmProdFactory3 " & vbCrLf & _
" , acmProdChkDate " & vbCrLf & _
" , acmProdMoney, acmProdMemo  " & vbCrLf & _
" , acmProdMoney1, acmProdMoney2, acmProdMoney3  " & vbCrLf & _
" , acmProdQry, acmProdSubMemo  " & vbCrLf & _
" , acmProdMethod, acmProdResult " & vbCrLf & _
" , acmProdDate, acmRequireDate " & vbCrLf & _
"        ) Values (" & vbCrLf & _
"   @paracmYear , @paracmNo , @paracmNo1, @paracmNo2, @parAcpPayYear, @parAcpPayNo, @parAcpPayNo1  " & vbCrLf & _
" , @paracmProdAssFlag , @paracmProdAssDate , @paracmProdAssDTime " & vbCrLf & _
" , @paracmProdAssUser , @paracmProdCaseKind , @paracmProdChkFlag " & vbCrLf & _
" , @paracmProdChkDTime , @paracmProdChkUser , @paracmProdCaseFlag " & vbCrLf & _
" , @paracmProdCaseDTime , @paracmProdCaseUser , @paracmProdCaseNum " & vbCrLf & _
" , @paracmProdCaseName , @paracmProdCaseDate , @paracmProdCaseVDate " & vbCrLf & _
" , @paracmProdCaseSDate , @paracmProdCaseEDate , @paracmProdFactory " & vbCrLf & _
" , @paracmProdFactory1 , @paracmProdFactory2 , @paracmProdFactory3 " & vbCrLf & _
" , @paracmProdChkDate " & vbCrLf & _
" , @paracmProdMoney, @paracmProdMemo  " & vbCrLf & _
" , @paracmProdMoney1, @paracmProdMoney2, @paracmProdMoney3  " & vbCrLf & _
" , @paracmProdQry, @paracmProdSubMemo  " & vbCrLf & _
" , @parAcmProdMethod, @parAcmProdResult " & vbCrLf & _
" , @parAcmProdDate, @parAcmRequireDate " & vbCrLf & _
" )"

        ' Pro_Open decides ownership for the rest of the method. When it is True, this call
        ' commits or rolls back parTrans and closes parCn in Finally; when it is False, the
        ' caller's transaction stays open and nothing is disposed here.
        Pro_Open = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)

        With parSqlCm
            .CommandText = sql
            With .Parameters
                ' The key columns are always sent as given, so an omitted optional key arrives as
                ' 0 and is stored as 0, not NULL.
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))

                ' Appending "" turns Nothing into an empty string, so both Nothing and "" become
                ' DBNull; every text column below uses the same test.
                .Add(New SqlParameter("@paracmProdAssFlag", IIf((parAcmProdAssFlag & "") = "", DBNull.Value, parAcmProdAssFlag)))
                ' The date text is passed through StrToDate, and an empty result from it is
                ' written as NULL rather than as an empty string.
                Dim tempparAcmProdAssDate As String = StrToDate(parAcmProdAssDate, 0)
                If tempparAcmProdAssDate <> "" Then
                    .Add(New SqlParameter("@paracmProdAssDate", tempparAcmProdAssDate))
                Else
                    .Add(New SqlParameter("@paracmProdAssDate", DBNull.Value))
                End If

                ' The assessment timestamp is only set when the flag is exactly "1". An empty
                ' parAcmProdAssDTime is stamped with DateTime.Now; otherwise the text is converted
                ' with CDate, which throws on text it cannot parse. Because that conversion runs
                ' before the Try block, such an exception reaches the caller with no rollback or
                ' message here. Any other flag, including Nothing, stores NULL even if a time was
                ' passed.
                If (parAcmProdAssFlag & "") = "1" Then
                    If (parAcmProdAssDTime & "") = "" Then
                        .Add(New SqlParameter("@paracmProdAssDTime", DateTime.Now))
                    Else
                        .Add(New SqlParameter("@paracmProdAssDTime", IIf((parAcmProdAssDTime & "") = "", DBNull.Value, CDate(parAcmProdAssDTime))))
                    End If
                Else
                    .Add(New SqlParameter("@paracmProdAssDTime", DBNull.Value))
                End If

                .Add(New SqlParameter("@paracmProdAssUser", IIf((parAcmProdAssUser & "") = "", DBNull.Value, parAcmProdAssUser)))
                .Add(New SqlParameter("@paracmProdCaseKind", IIf((parAcmProdCaseKind & "") = "", DBNull.Value, parAcmProdCaseKind)))

                .Add(New SqlParameter("@paracmProdChkFlag", IIf((parAcmProdChkFlag & "") = "", DBNull.Value, parAcmProdChkFlag)))
                ' These two timestamp columns take a Boolean rather than a time. True stamps
                ' DateTime.Now, while False, which is also what an omitted argument gives, stores
                ' NULL.
                .Add(New SqlParameter("@paracmProdChkDTime", IIf(parAcmProdChkDTime, DateTime.Now, DBNull.Value)))
                .Add(New SqlParameter("@paracmProdChkUser", IIf((parAcmProdChkUser & "") = "", DBNull.Value, parAcmProdChkUser)))
                .Add(New SqlParameter("@paracmProdCaseFlag", IIf((parAcmProdCaseFlag & "") = "", DBNull.Value, parAcmProdCaseFlag)))
                .Add(New SqlParameter("@paracmProdCaseDTime", IIf(parAcmProdCaseDTime, DateTime.Now, DBNull.Value)))
                .Add(New SqlParameter("@paracmProdCaseUser", IIf((parAcmProdCaseUser & "") = "", DBNull.Value, parAcmProdCaseUser)))
                .Add(New SqlParameter("@paracmProdCaseNum", IIf((parAcmProdCaseNum & "") = "", DBNull.Value, parAcmProdCaseNum)))
                .Add(New SqlParameter("@paracmProdCaseName", IIf((parAcmProdCaseName & "") = "", DBNull.Value, parAcmProdCaseName)))

                ' Each case date goes through StrToDate, and an empty result becomes NULL through
                ' the same concatenation test used for text.
                Dim tempparAcmProdCaseDate As String = StrToDate(parAcmProdCaseDate, 0)
                .Add(New SqlParameter("@paracmProdCaseDate", IIf((tempparAcmProdCaseDate & "") = "", DBNull.Value, tempparAcmProdCaseDate)))
                Dim tempparAcmProdCaseVDate As String = StrToDate(parAcmProdCaseVDate, 0)
                .Add(New SqlParameter("@paracmProdCaseVDate", IIf((tempparAcmProdCaseVDate & "") = "", DBNull.Value, tempparAcmProdCaseVDate)))
                Dim tempparAcmProdCaseSDate As String = StrToDate(parAcmProdCaseSDate, 0)
                .Add(New SqlParameter("@paracmProdCaseSDate", IIf((tempparAcmProdCaseSDate & "") = "", DBNull.Value, tempparAcmProdCaseSDate)))
                Dim tempparAcmProdCaseEDate As String = StrToDate(parAcmProdCaseEDate, 0)
                .Add(New SqlParameter("@paracmProdCaseEDate", IIf((tempparAcmProdCaseEDate & "") = "", DBNull.Value, tempparAcmProdCaseEDate)))

                .Add(New SqlParameter("@paracmProdFactory", IIf((parAcmProdFactory & "") = "", DBNull.Value, parAcmProdFactory)))
                .Add(New SqlParameter("@paracmProdFactory1", IIf((parAcmProdFactory1 & "") = "", DBNull.Value, parAcmProdFactory1)))
                .Add(New SqlParameter("@paracmProdFactory2", IIf((parAcmProdFactory2 & "") = "", DBNull.Value, parAcmProdFactory2)))
                .Add(New SqlParameter("@paracmProdFactory3", IIf((parAcmProdFactory3 & "") = "", DBNull.Value, parAcmProdFactory3)))
                Dim tempparAcmProdChkDate As String = StrToDate(parAcmProdChkDate, 0)
                .Add(New SqlParameter("@paracmProdChkDate", IIf((tempparAcmProdChkDate & "") = "", DBNull.Value, tempparAcmProdChkDate)))
                ' Amounts are tested through Val of their text form, so only positive values are
                ' stored. For example, 1500 is stored as 1500, while 0 (the default for an omitted
                ' argument) or -20 becomes SqlMoney.Null.
                .Add(New SqlParameter("@parAcmProdMoney", IIf(Val(parAcmProdMoney & "") > 0, parAcmProdMoney, SqlTypes.SqlMoney.Null)))
                .Add(New SqlParameter("@parAcmProdMemo", IIf((parAcmProdMemo & "") = "", DBNull.Value, parAcmProdMemo)))
                .Add(New SqlParameter("@parAcmProdMoney1", IIf(Val(parAcmProdMoney1 & "") > 0, parAcmProdMoney1, SqlTypes.SqlMoney.Null)))
                .Add(New SqlParameter("@parAcmProdMoney2", IIf(Val(parAcmProdMoney2 & "") > 0, parAcmProdMoney2, SqlTypes.SqlMoney.Null)))
                .Add(New SqlParameter("@parAcmProdMoney3", IIf(Val(parAcmProdMoney3 & "") > 0, parAcmProdMoney3, SqlTypes.SqlMoney.Null)))
                ' The quantity follows the same positive-only rule, but uses SqlDouble.Null for
                ' the empty case since the value is not a money amount.
                .Add(New SqlParameter("@parAcmProdQry", IIf(Val(parAcmProdQry & "") > 0, parAcmProdQry, SqlTypes.SqlDouble.Null)))
                .Add(New SqlParameter("@parAcmProdSubMemo", IIf((parAcmProdSubMemo & "") = "", DBNull.Value, parAcmProdSubMemo)))

                .Add(New SqlParameter("@parAcmProdMethod", IIf((parAcmProdMethod & "") = "", DBNull.Value, parAcmProdMethod)))
                .Add(New SqlParameter("@parAcmProdResult", IIf((parAcmProdResult & "") = "", DBNull.Value, parAcmProdResult)))

                ' These two dates use an explicit If instead of IIf, with the same outcome as the
                ' case dates: an empty StrToDate result gives NULL.
                Dim tempparAcmProdDate As String = StrToDate(parAcmProdDate, 0)
                If tempparAcmProdDate <> "" Then
                    .Add(New SqlParameter("@parAcmProdDate", tempparAcmProdDate))
                Else
                    .Add(New SqlParameter("@parAcmProdDate", DBNull.Value))
                End If
                Dim tempparAcmRequireDate As String = StrToDate(parAcmRequireDate, 0)
                If tempparAcmRequireDate <> "" Then
                    .Add(New SqlParameter("@parAcmRequireDate", tempparAcmRequireDate))
                Else
                    .Add(New SqlParameter("@parAcmRequireDate", DBNull.Value))
                End If

            End With
        End With

        Try
            parSqlCm.CommandText = sql
            ' Parameters are cleared right after a successful execute so that a caller-owned
            ' command can be reused for its next statement in the same transaction without
            ' duplicate parameter names.
            parSqlCm.ExecuteNonQuery()
            parSqlCm.Parameters.Clear()

            ' The method commits only when it owns the transaction; otherwise the inserted row
            ' stays pending until the caller commits or rolls back.
            If Pro_Open Then
                parTrans.Commit()
            End If
            rtnValue = "Y"
        Catch ex As Exception
            ' In owned mode the insert is rolled back, the error text is shown through
            ' WebMsgFun.Show, and "N" is returned. In caller mode the exception propagates, so the
            ' caller decides what happens to its own transaction.
            If Pro_Open Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            rtnValue = "N"
        Finally
            ' Disposal and closing happen only in owned mode, after either success or failure, so
            ' a connection supplied by the caller is never closed by this method.
            If Pro_Open Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
        Return rtnValue

    End Function
#End Region


#End Region


End Class
