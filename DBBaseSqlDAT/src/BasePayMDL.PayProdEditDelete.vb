' Updates and deletes rows of the actPayProd table on SQL Server through two shared functions.
' Both follow the same path: build a parameterised statement, pass the command, transaction and
' connection to BaseFun.ChecMSDbCon, fill the command's parameters, execute, then clear them. The
' Boolean that ChecMSDbCon returns decides ownership. When it is True, the function commits or
' rolls back the transaction itself, disposes the command and closes the connection. When it is
' False, all three are left to the caller and any error is rethrown. Each function returns "Y" on
' success and "N" when an owned transaction was rolled back.
Imports System.Data.OleDb     '存取ACCESS資料庫的奧步連結
Imports System.Data.SqlClient '存取 SQL Server 資料庫的連結
Imports ToolsFun

Partial Public Class BasePayMDL

#Region "actPayProd 代撥款請購庫主檔資料" '=======================================================

    ''' <summary>
    ''' (複選)取得actPayProd 代撥款請購庫主檔資料
    ''' </summary>
    ''' <param name="parAcmYear">傳票年度</param>
    ''' <param name="parAcmNo">傳票字號</param>
    ''' <param name="parAcmNo1">變更序號(未變更時為null,變更後以0001,0002,0100)</param>
    ''' <param name="parAcmNo2">進度別0010-訊息,0020-立案,0040-計畫(文到),0051-進行中,0053-驗收,0090-報銷,0099-決行</param>
    ''' <param name="parAcpPayYear">核撥年度</param>
    ''' <param name="parAcpPayNo">核撥文號</param>
    ''' <param name="parAcpPayNo1">核撥文號1</param>
    ''' <param name="parAcmProdAssFlag">初審註記</param>
    ''' <param name="parAcmProdAssDate">初審日期</param>
    ''' <param name="parAcmProdAssDTime">初審時間</param>
    ''' <param name="parAcmProdAssUser">初審人員</param>
    ''' <param name="parAcmProdCaseKind">採購案件字號類別</param>
    ''' <param name="parAcmProdChkFlag">複核註記</param>
    ''' <param name="parAcmProdChkDTime">複核時間</param>
    ''' <param name="parAcmProdChkUser">複核人員</param>
    ''' <param name="parAcmProdCaseFlag">行政組註記</param>
    ''' <param name="parAcmProdCaseDTime">行政組註記時間</param>
    ''' <param name="parAcmProdCaseUser">行政組註記人員</param>
    ''' <param name="parAcmProdCaseNum">採購案件編號</param>
    ''' <param name="parAcmProdCaseName">採購案件名稱</param>
    ''' <param name="parAcmProdCaseDate">採購案件開標日期</param>
    ''' <param name="parAcmProdCaseVDate">採購案件決標日期的時間</param>
    ''' <param name="parAcmProdCaseSDate">採購案件履約起日期</param>
    ''' <param name="parAcmProdCaseEDate">採購案件履約迄日期</param>
    ''' <param name="parAcmProdFactory">主要流標事由</param>
    ''' <param name="parAcmProdFactory1">次要流標事由1</param>
    ''' <param name="parAcmProdFactory2">次要流標事由2</param>
    ''' <param name="parAcmProdFactory3">次要流標事由3</param>
    ''' <param name="parAcmProdChkDate">業務組複核日期</param>
    ''' <param name="parAcmProdMoney">決標金額</param>
    ''' <param name="parAcmProdMemo">備註</param>
    ''' <param name="parAcmProdMoney1">計畫經費現額</param>
    ''' <param name="parAcmProdMoney2">已採購撥款小計</param>
    ''' <param name="parAcmProdMoney3">計畫經費餘額</param>
    ''' <param name="parAcmProdQry">流標次數</param>
    ''' <param name="parAcmProdSubMemo">備註說明</param>
    ''' <returns>string</returns>
    ''' <remarks>修改紀錄</remarks>
    Public Overloads Shared Function EditActPayProdData(ByVal parAcmYear As Integer _
                                                      , ByVal parAcmNo As Integer _
                                                      , Optional ByVal parAcmNo1 As Integer = 0 _
                                                      , Optional ByVal parAcmNo2 As Integer = 0 _
                                                      , Optional ByVal parAcpPayYear As Integer = 0 _
                                                      , Optional ByVal parAcpPayNo As Integer = 0 _
                                                      , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                                      , Optional ByVal parAcmProdAssFlag As String = Nothing _
                                                      , Optional ByVal parAcmProdAssDate As String = Nothing _
                                                      , Optional ByVal parAcmProdAssDTime As Boolean = Nothing _
                                                      , Optional ByVal parAcmProdAssUser As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseKind As String = Nothing _
                                                      , Optional ByVal parAcmProdChkFlag As String = Nothing _
                                                      , Optional ByVal parAcmProdChkDTime As Boolean = Nothing _
                                                      , Optional ByVal parAcmProdChkUser As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseFlag As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseDTime As Boolean = Nothing _
                                                      , Optional ByVal parAcmProdCaseUser As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseNum As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseName As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseDate As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseVDate As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseSDate As String = Nothing _
                                                      , Optional ByVal parAcmProdCaseEDate As String = Nothing _
                                                      , Optional ByVal parAcmProdFactory As String = Nothing _
                                                      , Optional ByVal parAcmProdFactory1 As String = Nothing _
                                                      , Optional ByVal parAcmProdFactory2 As String = Nothing _
                                                      , Optional ByVal parAcmProdFactory3 As String = Nothing _
                                                      , Optional ByVal parAcmProdChkDate As String = Nothing _
                                                      , Optional ByVal parAcmProdMoney As Double = Nothing _
                                                      , Optional ByVal parAcmProdMemo As String = Nothing _
                                                      , Optional ByVal parAcmProdMoney1 As Double = Nothing _
                                                      , Optional ByVal parAcmProdMoney2 As Double = Nothing _
                                                      , Optional ByVal parAcmProdMoney3 As Double = Nothing _
                                                      , Optional ByVal parAcmProdQry As Double = Nothing _
                                                      , Optional ByVal parAcmProdSubMemo As String = Nothing _
                                                      , Optional ByVal parAcmProdMethod As String = Nothing _
                                                      , Optional ByVal parAcmProdResult As String = Nothing _
                                                      , Optional ByVal parAcmProdDate As String = Nothing _
                                                      , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                                      , Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
                                                      , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        ' One parameterised statement is built for the whole update, so values reach SQL Server
        ' only through the parameters added below. Each parameter name used in this text must have
        ' a matching Add call, or execution fails with an undeclared variable error.
        Dim strSql As String = Nothing

        ' Every column in this SET list is written on each call, so an argument left out, or
        ' passed as Nothing or "", stores NULL over the current value; callers must pass back
        ' every value they want to keep. The money, quantity, memo and sub-memo columns are the
        ' exception: when their argument is left out they keep their stored value. The row is
        ' matched on the four voucher keys alone, so every row sharing them is changed, and a
        ' row whose key column holds NULL is never matched by "=".
        strSql = " Update actPayProd Set " & vbCrLf _
               & "  acmProdAssFlag = @paracmProdAssFlag " & vbCrLf _
               & " , acmProdAssDate = @paracmProdAssDate , acmProdAssDTime = @paracmProdAssDTime " & vbCrLf _
               & " , acmProdAssUser = @paracmProdAssUser , acmProdCaseKind = @paracmProdCaseKind " & vbCrLf _
               & " , acmProdChkFlag = @paracmProdChkFlag , acmProdChkDTime = @paracmProdChkDTime " & vbCrLf _
               & " , acmProdChkUser = @paracmProdChkUser , acmProdCaseFlag = @paracmProdCaseFlag " & vbCrLf _
               & " , acmProdCaseDTime = @paracmProdCaseDTime , acmProdCaseUser = @paracmProdCaseUser " & vbCrLf _
               & " , acmProdCaseNum = @paracmProdCaseNum , acmProdCaseName = @paracmProdCaseName " & vbCrLf _
               & " , acmProdCaseDate = @paracmProdCaseDate , acmProdCaseVDate = @paracmProdCaseVDate " & vbCrLf _
               & " , acmProdCaseSDate = @paracmProdCaseSDate , acmProdCaseEDate = @paracmProdCaseEDate " & vbCrLf _
               & " , acmProdFactory = @paracmProdFactory , acmProdFactory1 = @paracmProdFactory1 " & vbCrLf _
               & " , acmProdFactory2 = @paracmProdFactory2 , acmProdFactory3 = @paracmProdFactory3 " & vbCrLf _
               & " , acmProdChkDate = @paracmProdChkDate " & vbCrLf _
               & " , acmProdMoney = COALESCE(@parAcmProdMoney, acmProdMoney) , acmProdMemo = COALESCE(@parAcmProdMemo, acmProdMemo) " & vbCrLf _
               & " , acmProdMoney1 = COALESCE(@parAcmProdMoney1, acmProdMoney1) , acmProdMoney2 = COALESCE(@parAcmProdMoney2, acmProdMoney2) " & vbCrLf _
               & " , acmProdMoney3 = COALESCE(@parAcmProdMoney3, acmProdMoney3) , acmProdQry = COALESCE(@parAcmProdQry, acmProdQry) " & vbCrLf _
               & " , acmProdSubMemo = COALESCE(@parAcmProdSubMemo, acmProdSubMemo) " & vbCrLf _
               & "  , acmProdMethod=@parAcmProdMethod , acmProdResult=@parAcmProdResult " & vbCrLf _
               & " , acmProdDate =@parAcmProdDate " & vbCrLf _
               & " Where 1=1 " & vbCrLf _
               & " And acmYear = @paracmYear And acmNo = @paracmNo " & vbCrLf _
               & " And acmNo1 = @paracmNo1 And acmNo2=@parAcmNo2 "

        ' The result is kept for the rest of the method and decides who owns the transaction. True
        ' means this method must commit, roll back and release the command and connection. False
        ' means the caller supplied them and finishes the transaction itself.
        Dim IsCommited As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' Conventions for the parameters below: a string compares equal to "" in VB also when it
        ' is Nothing, so both are sent as DBNull. A DTime flag of True stamps Date.Now, while
        ' False (the value an omitted Boolean gets) stores NULL over any earlier timestamp. Dates
        ' pass through WebDateFun.StrToDate and become NULL when it returns "".
        With parSqlCm
            .CommandText = strSql
            With .Parameters

                ' Scratch holder reused for each date conversion. Every use reassigns it just
                ' before its Add call, so no value carries over from one date field to the next.
                Dim TxtValData As String = Nothing

                ''傳票年度
                .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                ''傳票字號
                .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                ''傳票字號1
                .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                ''傳票字號2
                .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))

                '初審註記
                .Add(New SqlClient.SqlParameter("@paracmProdAssFlag", IIf(parAcmProdAssFlag = "", DBNull.Value, parAcmProdAssFlag)))
                '初審日期
                TxtValData = WebDateFun.StrToDate(parAcmProdAssDate, 0)
                ' An empty conversion result (for example from an omitted date argument) is sent
                ' as DBNull. Because this column is set directly rather than through COALESCE,
                ' that clears the stored date.
                .Add(New SqlClient.SqlParameter("@paracmProdAssDate", IIf(TxtValData = "", DBNull.Value, TxtValData)))
                '初審時間
                .Add(New SqlClient.SqlParameter("@paracmProdAssDTime", IIf(parAcmProdAssDTime = True, Date.Now, DBNull.Value)))
                '初審人員
                .Add(New SqlClient.SqlParameter("@paracmProdAssUser", IIf(parAcmProdAssUser = "", DBNull.Value, parAcmProdAssUser)))
                '採購案件字號類別
                .Add(New SqlClient.SqlParameter("@paracmProdCaseKind", IIf(parAcmProdCaseKind = "", DBNull.Value, parAcmProdCaseKind)))

                '複核註記
                .Add(New SqlClient.SqlParameter("@paracmProdChkFlag", IIf(parAcmProdChkFlag = "", DBNull.Value, parAcmProdChkFlag)))
                '複核時間
                .Add(New SqlClient.SqlParameter("@paracmProdChkDTime", IIf(parAcmProdChkDTime = True, Date.Now, DBNull.Value)))
                '複核人員
                .Add(New SqlClient.SqlParameter("@paracmProdChkUser", IIf(parAcmProdChkUser = "", DBNull.Value, parAcmProdChkUser)))

                '行政組註記
                .Add(New SqlClient.SqlParameter("@paracmProdCaseFlag", IIf(parAcmProdCaseFlag = "", DBNull.Value, parAcmProdCaseFlag)))
                '行政組註記時間
                .Add(New SqlClient.SqlParameter("@paracmProdCaseDTime", IIf(parAcmProdCaseDTime = True, Date.Now, DBNull.Value)))
                '行政組註記人員
                .Add(New SqlClient.SqlParameter("@paracmProdCaseUser", IIf(parAcmProdCaseUser = "", DBNull.Value, parAcmProdCaseUser)))

                '採購案件編號
                .Add(New SqlClient.SqlParameter("@paracmProdCaseNum", IIf(parAcmProdCaseNum = "", DBNull.Value, parAcmProdCaseNum)))
                '採購案件名稱
                .Add(New SqlClient.SqlParameter("@paracmProdCaseName", IIf(parAcmProdCaseName = "", DBNull.Value, parAcmProdCaseName)))
                '採購案件開標日期
                TxtValData = WebDateFun.StrToDate(parAcmProdCaseDate, 0)
                ' Same conversion rule as the review date. An opening date that converts to ""
                ' clears the stored value.
                .Add(New SqlClient.SqlParameter("@paracmProdCaseDate", IIf(TxtValData = "", DBNull.Value, TxtValData)))
                '採購案件決標日期的時間
                TxtValData = WebDateFun.StrToDate(parAcmProdCaseVDate, 0)
                ' The award date follows the same rule: an empty result from StrToDate writes NULL
                ' into acmProdCaseVDate.
                .Add(New SqlClient.SqlParameter("@paracmProdCaseVDate", IIf(TxtValData = "", DBNull.Value, TxtValData)))
                '採購案件履約起日期
                TxtValData = WebDateFun.StrToDate(parAcmProdCaseSDate, 0)
                ' The contract start date is converted the same way. A blank input clears
                ' acmProdCaseSDate.
                .Add(New SqlClient.SqlParameter("@paracmProdCaseSDate", IIf(TxtValData = "", DBNull.Value, TxtValData)))
                '採購案件履約迄日期
                TxtValData = WebDateFun.StrToDate(parAcmProdCaseEDate, 0)
                ' The contract end date is handled like the start date, so passing only a start
                ' date still sets the end date to NULL.
                .Add(New SqlClient.SqlParameter("@paracmProdCaseEDate", IIf(TxtValData = "", DBNull.Value, TxtValData)))

                '主要流標事由
                .Add(New SqlClient.SqlParameter("@paracmProdFactory", IIf(parAcmProdFactory = "", DBNull.Value, parAcmProdFactory)))
                '次要流標事由1
                .Add(New SqlClient.SqlParameter("@paracmProdFactory1", IIf(parAcmProdFactory1 = "", DBNull.Value, parAcmProdFactory1)))
                '次要流標事由2
                .Add(New SqlClient.SqlParameter("@paracmProdFactory2", IIf(parAcmProdFactory2 = "", DBNull.Value, parAcmProdFactory2)))
                '次要流標事由3
                .Add(New SqlClient.SqlParameter("@paracmProdFactory3", IIf(parAcmProdFactory3 = "", DBNull.Value, parAcmProdFactory3)))

                '業務組複核日期
                TxtValData = WebDateFun.StrToDate(parAcmProdChkDate, 0)
                ' This is the last date handled this way. The money and count parameters that
                ' follow send a typed null (SqlMoney.Null or SqlDouble.Null) for any value not
                ' above zero. The SQL wraps those columns in COALESCE, so 1500.5 is stored, while
                ' 0 or -200 leaves the current value unchanged. A zero can therefore never be
                ' written to them here. An empty memo or sub-memo likewise keeps its stored text.
                .Add(New SqlClient.SqlParameter("@paracmProdChkDate", IIf(TxtValData = "", DBNull.Value, TxtValData)))

                '決標金額
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney", IIf(Val(CStr(parAcmProdMoney)) > 0, parAcmProdMoney, SqlTypes.SqlMoney.Null)))
                '備註
                .Add(New SqlClient.SqlParameter("@parAcmProdMemo", IIf(parAcmProdMemo = "", DBNull.Value, parAcmProdMemo)))
                '計畫經費現額
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney1", IIf(Val(CStr(parAcmProdMoney1)) > 0, parAcmProdMoney1, SqlTypes.SqlMoney.Null)))
                '已採購撥款小計
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney2", IIf(Val(CStr(parAcmProdMoney2)) > 0, parAcmProdMoney2, SqlTypes.SqlMoney.Null)))
                '計畫經費餘額
                .Add(New SqlClient.SqlParameter("@parAcmProdMoney3", IIf(Val(CStr(parAcmProdMoney3)) > 0, parAcmProdMoney3, SqlTypes.SqlMoney.Null)))
                '流標次數
                .Add(New SqlClient.SqlParameter("@parAcmProdQry", IIf(Val(CStr(parAcmProdQry)) > 0, parAcmProdQry, SqlTypes.SqlDouble.Null)))
                '備註說明
                .Add(New SqlClient.SqlParameter("@parAcmProdSubMemo", IIf(parAcmProdSubMemo = "", DBNull.Value, parAcmProdSubMemo)))
                ' Method and result are set directly, without COALESCE, so "" or an omitted
                ' argument overwrites the stored text with NULL.
                .Add(New SqlClient.SqlParameter("@parAcmProdMethod", IIf(parAcmProdMethod = "", DBNull.Value, parAcmProdMethod)))
                ' The result text follows the same direct-overwrite rule as the method text.
                .Add(New SqlClient.SqlParameter("@parAcmProdResult", IIf(parAcmProdResult = "", DBNull.Value, parAcmProdResult)))
                ' This date uses an explicit If instead of IIf, but the outcome matches the other
                ' dates: a converted string is stored, and "" becomes NULL.
                TxtValData = WebDateFun.StrToDate(parAcmProdDate, 0)
                ' A non-empty conversion result is passed as a string, leaving SQL Server to
                ' convert it to the column's type when the update runs.
                If TxtValData <> "" Then
                    .Add(New SqlClient.SqlParameter("@parAcmProdDate", TxtValData))
                Else
                    ' An empty result sends DBNull, clearing acmProdDate because this column is
                    ' not protected by COALESCE.
                    .Add(New SqlClient.SqlParameter("@parAcmProdDate", DBNull.Value))
                End If
            End With
        End With

        ' The statement runs inside Try so that, on an owned transaction, a failure can be rolled
        ' back and reported instead of escaping to the caller.
        Try
            With parSqlCm
                ' The command text is the same statement assigned before the parameters were
                ' added. Setting it again does not touch the parameter collection.
                .CommandText = strSql
                ' The returned count of affected rows is ignored, so "Y" is returned even when no
                ' row matched the keys.
                .ExecuteNonQuery()
                ' Clearing the parameters lets a caller-supplied command be reused for the next
                ' call. Otherwise the next round of Add calls would stack duplicate parameter
                ' names onto it.
                .Parameters.Clear()
                If IsCommited = True Then
                    ' Commits only a transaction this method owns. A caller's transaction stays
                    ' open so the caller can group this update with other work.
                    parTrans.Commit()
                End If
            End With
            ' "Y" signals that the statement executed, and that the commit also succeeded when the
            ' transaction is owned.
            Return "Y"
        Catch e As Exception
            ' The error handling splits on ownership. An owned transaction is rolled back and the
            ' message shown, while a caller's transaction is left intact and the exception is
            ' rethrown for the caller to roll back.
            If IsCommited = True Then
                ' WebMsgFun.Show receives the exception text, so the caller only learns of the
                ' failure through the "N" result.
                parTrans.Rollback() : WebMsgFun.Show(e.Message)
            Else : Throw e
            End If
            ' Reached only after an owned rollback, because the other branch has already thrown.
            Return "N"
        Finally
            ' Runs after success and after failure. It releases the command and connection only
            ' when they belong to this method, so a caller's open connection and transaction
            ' survive.
            If IsCommited = True Then
                ' The command is disposed before its connection is closed. Neither object may be
                ' used again after an owned call.
                With parSqlCm : .Dispose() : End With
                ' Close and Dispose both run so the connection goes back to the pool even if the
                ' caller still holds a reference.
                parCn.Close() : parCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' (複選)刪除actPayProd 代撥款請購庫資料
    ''' </summary>
    ''' <param name="parAcmYear">傳票年度</param>
    ''' <param name="parAcmNo">傳票字號</param>
    ''' <param name="parAcmNo1">變更序號(未變更時為null,變更後以0001,0002,0100)</param>
    ''' <param name="parAcmNo2">進度別0010-訊息,0020-立案,0040-計畫(文到),0051-進行中,0053-驗收,0090-報銷,0099-決行</param>
    ''' <param name="parAcpPayYear">核撥年度</param>
    ''' <param name="parAcpPayNo">核撥文號</param>
    ''' <param name="parAcpPayNo1">核撥文號1</param>
    ''' <returns>string</returns>
    ''' <remarks>修改紀錄</remarks>
    Public Overloads Shared Function DeleteActPayProdData(ByVal parAcmYear As Integer _
                                           , ByVal parAcmNo As Integer _
                                           , Optional ByVal parAcmNo1 As Integer = 0 _
                                           , Optional ByVal parAcmNo2 As Integer = 0 _
                                           , Optional ByVal parAcpPayYear As Integer = 0 _
                                           , Optional ByVal parAcpPayNo As Integer = 0 _
                                           , Optional ByVal parAcpPayNo1 As Integer = 0 _
                                           , Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing _
                                           , Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing _
                                           , Optional ByVal parCn As SqlClient.SqlConnection = Nothing) As String

        ' Unlike the update, the delete matches all seven key columns, adding the three payment
        ' keys to the four voucher keys. Omitted optional keys are sent as 0, so they only match
        ' rows whose column holds 0, and a NULL key column never matches "=". Every row that
        ' matches all seven values is removed.
        Dim strSql As String = " Delete From  actPayProd    " & vbCrLf _
                             & "       Where 1=1 " & vbCrLf _
                             & "           And acmYear = @paracmYear And acmNo = @paracmNo " & vbCrLf _
                             & "           And acmNo1 = @paracmNo1 " & vbCrLf _
                             & "           And acmNo2=@parAcmNo2 " & vbCrLf _
                             & "           And acpPayYear =@parAcpPayYear  " & vbCrLf _
                             & "           And acpPayNo=@parAcpPayNo  " & vbCrLf _
                             & "           And acpPayNo1=@parAcpPayNo1 " & vbCrLf

        ' Same ownership check as in the update. True makes this method responsible for
        ' committing, rolling back and closing.
        Dim IsCommited As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' Parameters are added to the command before the Try block, so an error while adding them
        ' is not caught by the rollback handling below.
        With parSqlCm
            ' The command text is set before the parameters are added, and set again before
            ' execution.
            .CommandText = strSql
            ' Each of the seven key values is bound by name. The integers are passed as they are,
            ' with no conversion of 0 to NULL.
            With .Parameters
                '傳票年度
                .Add(New SqlClient.SqlParameter("@paracmYear", parAcmYear))
                '傳票字號
                .Add(New SqlClient.SqlParameter("@paracmNo", parAcmNo))
                '傳票字號1
                .Add(New SqlClient.SqlParameter("@paracmNo1", parAcmNo1))
                '傳票字號2
                .Add(New SqlClient.SqlParameter("@paracmNo2", parAcmNo2))
                '核撥年度
                .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                '核撥文號
                .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                '核撥文號1
                .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
            End With
        End With

        ' Execution and commit share one Try, so a failed commit on an owned transaction is also
        ' rolled back and reported.
        Try
            With parSqlCm
                ' Reassigning the same text keeps the parameter collection filled above.
                .CommandText = strSql
                ' The affected-row count is not checked, so deleting a key that does not exist
                ' still returns "Y".
                .ExecuteNonQuery()
                ' Clearing the parameters leaves a caller's shared command empty for its next
                ' statement.
                .Parameters.Clear()
                If IsCommited = True Then
                    ' The delete becomes permanent here only when this method owns the
                    ' transaction. Otherwise it waits for the caller's commit.
                    parTrans.Commit()
                End If
            End With
            ' Success value, mirroring the update function.
            Return "Y"
        Catch e As Exception
            ' On an owned transaction the deletion is undone. Otherwise the exception goes back to
            ' the caller, whose transaction still contains the failed statement.
            If IsCommited = True Then
                ' The error is shown through WebMsgFun and swallowed, leaving "N" as the only
                ' signal to the caller.
                parTrans.Rollback() : WebMsgFun.Show(e.Message)
            Else : Throw e
            End If
            ' Reached only after the rollback branch, because the other branch rethrows.
            Return "N"
        Finally
            ' Owned resources are released whether the delete succeeded or failed. Caller-owned
            ' ones are left open.
            If IsCommited = True Then
                ' Disposing the command here means a command created for an owned call cannot be
                ' reused afterwards.
                With parSqlCm : .Dispose() : End With
                ' The owned connection is closed and disposed last, after the transaction has
                ' already been committed or rolled back.
                parCn.Close() : parCn.Dispose()
            End If
        End Try

    End Function
#End Region

End Class
