' Writes budget visa detail rows and numbers outgoing documents for the BaseAct class through
' SqlClient commands. SQLMDLFun turns a collection of SqlParameters into an Insert, Update or
' Delete statement by deriving column names from the parameter names. InsertActVisa1Data and
' EditActVisa1Data bind fixed column lists and map zero numbers and empty strings to SQL Null. The
' three writers share one ownership pattern: BaseFun.ChecMSDbCon reports whether the command,
' transaction and connection belong to this call, and only then does the method commit or roll
' back, show the error through WebMsgFun and dispose them; otherwise errors are rethrown and the
' caller's transaction stays open. GetAcmWordNum and GetAcmWordNumSubNo compute the next document
' number and sub-number from actMain.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports ToolsFun
Imports MyDBTools.DbMsTools
Imports ToolsFun.MsDbFun
Imports System.Type
Imports System.Enum
Imports System.Web
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebCharFun
Imports ToolsFun.WebFileFun
Imports ToolsFun.WebControlFun
Partial Public Class BaseAct
#Region "  00.0、共用函式"
    '/*--- 00.0.1、共用函式-SQLMDLFun ---*/
    Public Shared Function SQLMDLFun(ByVal parParams As ToolsFun.DbClass.ParameterCollection, ByVal parTableName As String, _
                                     Optional ByVal parMDLMethod As MDLMethod = MDLMethod.Insert, _
                                     Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                     Optional ByVal parTrans As SqlTransaction = Nothing, _
                                     Optional ByVal parCn As SqlConnection = Nothing) As String
        '   input:  parparams、partablename；optional：mdlmethod、connection info
        '   output: 欄位新增成功與否
        Dim strSQLCMD As String = ""
        Dim isCmHere As Boolean
        ' True means this call owns the command, transaction and connection, so it commits or
        ' rolls back and disposes them below. False means they came from the caller, who keeps
        ' control of the transaction and receives any error rethrown.
        isCmHere = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim strColumns As String = ""
        Dim strValues As String = ""
        Dim strSetList As String = ""
        Dim strWhere As String = ""
        ' Clearing first lets a command shared across calls be reused, since the collection's
        ' parameters are then attached to this command.
        parSqlCm.Parameters.Clear()
        Select Case parMDLMethod
            Case MDLMethod.Insert
                For Each parParam As SqlParameter In parParams
                    If strColumns <> Nothing Then strColumns = strColumns & ", "
                    ' Each column name comes from its parameter name, lower-cased and stripped of
                    ' "@par", so "@parAcmYear" becomes column acmyear bound to @parAcmYear.
                    ' Columns and values are appended in the same order.
                    strColumns = strColumns & LCase(parParam.ParameterName).Replace("@par", "")
                    If strValues <> Nothing Then strValues = strValues & ", "
                    strValues = strValues & parParam.ParameterName
                    parSqlCm.Parameters.Add(parParam)
                Next
                ' For example, parameters @parAcmYear and @parAcmNo produce Insert Into t(acmyear,
                ' acmno) Values (@parAcmYear, @parAcmNo).
                strSQLCMD = " Insert Into " & parTableName & "(" & strColumns & ") Values (" & strValues & ")"
            Case MDLMethod.Update
                For Each parParam As SqlParameter In parParams
                    ' A name beginning with "@parOld" in any case marks a key value, so
                    ' "@parOldAcmNo" yields acmno=@parOldAcmNo in the Where clause, joined by And.
                    ' Continue For keeps it out of the Set list. If no parameter is a key,
                    ' strWhere stays empty and the statement ends in a bare Where.
                    If LCase(Microsoft.VisualBasic.Left(Trim(parParam.ParameterName), 7)) = "@parold" Then
                        If strWhere <> Nothing Then strWhere = strWhere & " And "
                        strWhere = strWhere & LCase(parParam.ParameterName).Replace("@parold", "") & "=" & parParam.ParameterName
                        parSqlCm.Parameters.Add(parParam)
                        Continue For
                    End If
                    If strSetList <> Nothing Then strSetList = strSetList & ", "
                    strSetList = strSetList & LCase(parParam.ParameterName).Replace("@par", "") & "=" & parParam.ParameterName
                    parSqlCm.Parameters.Add(parParam)
                Next
                strSQLCMD = " Update " & parTableName & " Set " & strSetList & " Where " & strWhere
            Case MDLMethod.Delete
                ' Only key parameters are attached. The other parameters in the collection are
                ' ignored, and a collection with no "@parOld" entry leaves the Where clause empty.
                For Each parParam As SqlParameter In parParams
                    If LCase(Microsoft.VisualBasic.Left(Trim(parParam.ParameterName), 7)) = "@parold" Then
                        If strWhere <> Nothing Then strWhere = strWhere & " And "
                        strWhere = strWhere & LCase(parParam.ParameterName).Replace("@parold", "") & "=" & parParam.ParameterName
                        parSqlCm.Parameters.Add(parParam)
                    End If
                Next
                strSQLCMD = " Delete From " & parTableName & " Where " & strWhere
        End Select
        Try
            With parSqlCm
                .CommandText = strSQLCMD
                ' Runs the built statement through MsDbFun.GetDbExec. Its result is not read, and
                ' success is marked only by reaching the return of "Y".
                MsDbFun.GetDbExec(parSqlCm)
                .Parameters.Clear()
            End With
            If isCmHere = True Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch objException As Exception
            ' With an owned transaction, the failure is rolled back, shown to the user and
            ' reported as "N". A caller-owned transaction is left for the caller to handle after
            ' the rethrow.
            If isCmHere = True Then
                parTrans.Rollback()
                Call ToolsFun.WebMsgFun.Show(objException.Message)
            Else
                Throw objException
            End If
            Return "N"
        Finally
            ' Runs on success and failure alike, and closes only what this call owns.
            If isCmHere = True Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the next document word number for a year, counting only rows whose acmBgtKind is
    ''' null or '0'. With year 112 and no such rows, the query returns "11200000", Val gives
    ''' 11200000 and the result is "11200001". If the stored maximum is "11200037", the result is
    ''' "11200038". Appending "" lets Val read a Nothing reply as 0.
    ''' </summary>
    Public Shared Function GetAcmWordNum(ByVal parAcmYear As Integer) As String
        Dim strSql As String = "SELECT ISNULL(MAX(acmWordNum), '" & parAcmYear & "00000') FROM actMain " & _
                   "WHERE (ISNULL(acmBgtKind, '0') = '0') AND (acmYear = " & parAcmYear & ")"   ''因應0705的去3為後,要使匯入的檔與新的作隔離
        Return Microsoft.VisualBasic.Format((Val(MsDbFun.GetDbVal(strSql) & "") + 1), "0" + "#######")
    End Function

    '-----發文字號次號(比如函文3,3-1, 3-2字號都是一樣,但次號不同 -----------
    Public Shared Function GetAcmWordNumSubNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                           ByVal parAcmWordNum As String, _
                                           Optional ByVal parAcmKidNum As String = Nothing, _
                                           Optional ByVal parTrans As SqlTransaction = Nothing, _
                                           Optional ByVal parCn As SqlConnection = Nothing) As String
        ' A year of zero or less is replaced by GetWorkCYear before querying.
        If parAcmYear <= 0 Then parAcmYear = GetWorkCYear(parAcmYear)
        ' Returns one more than the largest sub-number under the same year and word number, with
        ' null sub-numbers counted as -1. With no matching row the result is 0, so the first
        ' document under a word number gets 0 and later ones get 1, 2 and so on. Quotes in the
        ' word number are doubled because it is spliced into the text.
        Dim strSQLCMD As String = "SELECT ISNULL(MAX(ISNULL(acmWordNumSubNo,-1)),-1)+1 FROM actMain A WHERE acmYear=" & _
            parAcmYear & " AND acmWordNum='" & (parAcmWordNum & "").Replace("'", "''") & "'"
        ' A positive acmNo excludes that document itself, so editing a row does not count its own
        ' sub-number.
        If parAcmNo > 0 Then strSQLCMD = strSQLCMD & " AND acmNo<>" & parAcmNo
        ' An empty or Nothing kid number adds no filter, because VB compares Nothing as equal to
        ' an empty string.
        If parAcmKidNum <> Nothing Then strSQLCMD = strSQLCMD & " AND acmKidNum='" & (parAcmKidNum & "").Replace("'", "''") & "'"
        ' Passes the caller's connection and transaction to GetDbVal when given, so the read can
        ' share that transaction.
        Return MsDbFun.GetDbVal(strSQLCMD, , parCn, parTrans)
    End Function


#End Region
    ''' <summary>
    ''' Inserts one row into parTableName, which defaults to actVisa1, keyed by year, acmNo, acvNo,
    ''' acmNo1 and acvNo1, and returns "Y" or "N" under the same ownership rules as SQLMDLFun.
    ''' Optional numbers default to 0 and optional strings to Nothing, and the binding below turns
    ''' most of these defaults into SQL Null rather than storing 0 or an empty string.
    ''' </summary>
    Public Shared Function InsertActVisa1Data( _
        ByVal parAcmYear As Integer, _
        ByVal parAcmNo As Integer, _
        ByVal parAcvNo As Integer, _
        ByVal parAcmNo1 As Integer, _
        ByVal parAcvNo1 As Integer, _
        ByVal parAcvBgtYear As Integer, _
        ByVal parAcvBgtMonth As Integer, _
         Optional ByVal parAcvPlanCode As String = Nothing, _
         Optional ByVal parAcvOutlayYear As Integer = Nothing, _
         Optional ByVal parAcvOutlayCode As String = Nothing, _
        Optional ByVal parAcvBgtSourceCode As String = Nothing, _
        Optional ByVal parAcvAccKind As String = Nothing, _
         Optional ByVal parAcvBizCode As String = Nothing, _
        Optional ByVal parAcvPrePayFlag As String = Nothing, _
        Optional ByVal parAcvVisaMoney As Double = Nothing, _
         Optional ByVal parAcvMoney As Double = Nothing, _
        Optional ByVal parAcvMemo As String = Nothing, _
        Optional ByVal parAcvFinalKind As String = Nothing, _
        Optional ByVal parAcvFinalDate As String = Nothing, _
        Optional ByVal parAcvAdjustMoney As Double = Nothing, _
        Optional ByVal parAcmNoPrv As Integer = Nothing, _
        Optional ByVal parInspect As String = Nothing, _
        Optional ByVal parAcvPassAdjustMoney As Double = Nothing, _
        Optional ByVal parAcvPassMoney As Double = Nothing, _
        Optional ByVal parAcvBgtDepCode As String = Nothing, _
        Optional ByVal parAcvBgtKindSet As String = Nothing, _
        Optional ByVal parAcvCostKind As String = Nothing, _
        Optional ByVal parAcvNextYearFlag As String = Nothing, _
        Optional ByVal parAcvPlanCateCode As String = Nothing, _
        Optional ByVal parTableName As String = "actVisa1", _
       Optional ByVal parSqlCm As SqlCommand = Nothing, _
       Optional ByVal parTrans As SqlTransaction = Nothing, _
       Optional ByVal parCn As SqlConnection = Nothing) As String
        ' Parameters are appended without clearing first, so a caller-supplied command must arrive
        ' with no parameters left from earlier work.
        Dim isCmHere As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' Only the table name is spliced into the text, and every value travels as a parameter.
        ' When a column is added, the column list and the Values list must keep the same order.
        Dim strSQLCMD As String = _
                         " Insert Into " & parTableName & " (" & _
                         "                        acmYear, acmNo, acvNo, acmNo1, acvNo1 " & vbCrLf & _
                         "                       , acvBgtYear, acvBgtMonth " & vbCrLf & _
                         "                       , acvPlanCode, acvOutlayYear, acvOutlayCode " & vbCrLf & _
                         "                       , acvBgtSourceCode, acvAccKind, acvBizCode " & vbCrLf & _
                         "                       , acvPrePayFlag, acvVisaMoney, acvMoney " & vbCrLf & _
                         "                       , acvMemo, acvFinalKind, acvFinalDate " & vbCrLf & _
                         "                       , acvAdjustMoney, acmNoPrv, inspect " & vbCrLf & _
                         "                       , acvPassAdjustMoney, acvPassMoney " & vbCrLf & _
                         "                       , acvBgtDepCode, acvBgtKindSet " & vbCrLf & _
                         "                       , acvCostKind, acvNextYearFlag " & vbCrLf & _
                         "                       , acvPlanCateCode  "

        strSQLCMD = strSQLCMD & vbCrLf & _
                       "           ) Values (" & _
                       "                         @parAcmYear, @parAcmNo, @parAcvNo, @parAcmNo1, @parAcvNo1 " & vbCrLf & _
                       "                       , @parAcvBgtYear, @parAcvBgtMonth " & vbCrLf & _
                       "                       , @parAcvPlanCode, @parAcvOutlayYear, @parAcvOutlayCode " & vbCrLf & _
                       "                       , @parAcvBgtSourceCode, @parAcvAccKind, @parAcvBizCode " & vbCrLf & _
                       "                       , @parAcvPrePayFlag, @parAcvVisaMoney, @parAcvMoney " & vbCrLf & _
                       "                       , @parAcvMemo, @parAcvFinalKind, @parAcvFinalDate " & vbCrLf & _
                       "                       , @parAcvAdjustMoney, @parAcmNoPrv, @parInspect " & vbCrLf & _
                       "                       , @parAcvPassAdjustMoney, @parAcvPassMoney " & vbCrLf & _
                       "                       , @parAcvBgtDepCode, @parAcvBgtKindSet " & vbCrLf & _
                       "                       , @parAcvCostKind, @parAcvNextYearFlag " & vbCrLf & _
                        "                       , @parAcvPlanCateCode " & vbCrLf & _
        "   ) "
        With parSqlCm
            .CommandText = strSQLCMD
            With .Parameters
                ' Key parts are bound exactly as given, so 0 is stored as 0.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                ' A budget year or month of 0 becomes a typed SQL Null, and any other value is
                ' stored.
                .Add(New SqlParameter("@parAcvBgtYear", IIf(parAcvBgtYear = 0, SqlTypes.SqlInt16.Null, parAcvBgtYear)))
                .Add(New SqlParameter("@parAcvBgtMonth", IIf(parAcvBgtMonth = 0, SqlTypes.SqlInt16.Null, parAcvBgtMonth)))
                ' Strings follow the same rule: Nothing or "" becomes DBNull, because appending ""
                ' makes Nothing compare as an empty string.
                .Add(New SqlParameter("@parAcvPlanCode", IIf((parAcvPlanCode & "") = "", DBNull.Value, parAcvPlanCode)))
                .Add(New SqlParameter("@parAcvOutlayYear", IIf((Val(parAcvOutlayYear & "") = 0), DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlParameter("@parAcvOutlayCode", IIf((parAcvOutlayCode & "") = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlParameter("@parAcvBgtSourceCode", IIf((parAcvBgtSourceCode & "") = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlParameter("@parAcvAccKind", IIf((parAcvAccKind & "") = "", DBNull.Value, parAcvAccKind)))
                .Add(New SqlParameter("@parAcvBizCode", IIf((parAcvBizCode & "") = "", DBNull.Value, parAcvBizCode)))
                .Add(New SqlParameter("@paracvPrePayFlag", IIf((parAcvPrePayFlag & "") = "", DBNull.Value, parAcvPrePayFlag)))
                ' A money amount of 0 becomes SqlMoney Null, while an amount such as 1500.5 is
                ' stored as given.
                .Add(New SqlParameter("@parAcvVisaMoney", IIf((Val(parAcvVisaMoney & "") = 0), SqlTypes.SqlMoney.Null, parAcvVisaMoney)))
                ' acvMoney is bound without a null check, so an omitted amount is stored as 0.
                .Add(New SqlParameter("@parAcvMoney", parAcvMoney))
                .Add(New SqlParameter("@parAcvMemo", IIf((parAcvMemo & "") = "", DBNull.Value, parAcvMemo)))
                .Add(New SqlParameter("@parAcvFinalKind", IIf((parAcvFinalKind & "") = "", DBNull.Value, parAcvFinalKind)))
                Dim strAcvFinalDate As String = ""
                ' The given final date is passed through WebDateFun.StrToDate and is handled as
                ' text from here on, with a Nothing result becoming "".
                strAcvFinalDate = ToolsFun.WebDateFun.StrToDate(parAcvFinalDate) & ""
                ' A final kind with no usable date gets today's date. For example, kind "1" with
                ' an empty date stores today in yyyy/MM/dd form, a date with no kind is kept as
                ' given, and when neither is given Null is stored.
                If (parAcvFinalKind & "") <> "" Then
                    If strAcvFinalDate = "" Then
                        strAcvFinalDate = Microsoft.VisualBasic.Format(Date.Now.Date, "yyyy/MM/dd")
                    End If
                End If
                If (strAcvFinalDate & "") <> "" Then
                    .Add(New SqlParameter("@parAcvFinalDate", strAcvFinalDate))
                Else
                    .Add(New SqlParameter("@parAcvFinalDate", DBNull.Value))
                End If

                ' Adjust money, prior acmNo, pass adjust money and pass money follow the same
                ' zero-to-Null rule, using typed nulls.
                .Add(New SqlParameter("@parAcvAdjustMoney", IIf((Val(parAcvAdjustMoney & "") = 0), SqlTypes.SqlMoney.Null, parAcvAdjustMoney)))
                .Add(New SqlParameter("@parAcmNoPrv", IIf((Val(parAcmNoPrv & "") = 0), SqlTypes.SqlInt32.Null, parAcmNoPrv)))
                .Add(New SqlParameter("@parinspect", IIf((parInspect & "") = "", DBNull.Value, parInspect)))
                .Add(New SqlParameter("@parAcvPassAdjustMoney", IIf((Val(parAcvPassAdjustMoney & "") = 0), SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))
                .Add(New SqlParameter("@parAcvPassMoney", IIf((Val(parAcvPassMoney & "") = 0), SqlTypes.SqlMoney.Null, parAcvPassMoney)))
                .Add(New SqlParameter("@parAcvBgtKindSet", IIf((parAcvBgtKindSet & "") = "", DBNull.Value, parAcvBgtKindSet)))
                .Add(New SqlParameter("@parAcvBgtDepCode", IIf((parAcvBgtDepCode & "") = "", DBNull.Value, parAcvBgtDepCode)))
                .Add(New SqlParameter("@parAcvCostKind", IIf((parAcvCostKind & "") = "", DBNull.Value, parAcvCostKind)))
                .Add(New SqlParameter("@parAcvNextYearFlag", IIf((parAcvNextYearFlag & "") = "", DBNull.Value, parAcvNextYearFlag)))
                .Add(New SqlParameter("@parAcvPlanCateCode", IIf((parAcvPlanCateCode & "") = "", DBNull.Value, parAcvPlanCateCode)))
            End With      'With parSqlCm.Parameters
            ' Execution goes through MsDbFun.GetDbVal. Its return is ignored, and success is
            ' marked only by returning "Y".
            Try
                parSqlCm.CommandText = strSQLCMD
                MsDbFun.GetDbVal(parSqlCm)
                ' Clearing after success leaves a shared command ready for the next insert in the
                ' same transaction.
                parSqlCm.Parameters.Clear()
                If isCmHere = True Then
                    parTrans.Commit()
                End If
                Return "Y"
            Catch objException As Exception
                ' As in SQLMDLFun, an owned transaction rolls back and shows the message before
                ' returning "N", while a caller-owned one gets the exception rethrown.
                If isCmHere = True Then
                    parTrans.Rollback()
                    Call ToolsFun.WebMsgFun.Show(objException.Message)
                Else
                    Throw objException
                End If
                Return "N"
            Finally
                ' The command is disposed and the connection closed only when this call owns them.
                If isCmHere = True Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With    'With parSqlCm
    End Function

    ''' <summary>
    ''' Updates the non-key columns of one actVisa1 row, found by all five key parts, and returns
    ''' "Y" or "N" with the same ownership and error handling as InsertActVisa1Data. Columns such as
    ''' acvVisaMoney, acvFinalKind, acvFinalDate, acvAdjustMoney, acvPassMoney, acvBgtDepCode,
    ''' acvCostKind and acvPlanCateCode are not in the Set list, so they keep their stored values.
    ''' </summary>
    Public Shared Function EditActVisa1Data( _
        ByVal parAcmYear As Integer, _
        ByVal parAcmNo As Integer, _
        ByVal parAcvNo As Integer, _
        ByVal parAcmNo1 As Integer, _
                ByVal parAcvNo1 As Integer, _
        ByVal parAcvBgtYear As Integer, _
        ByVal parAcvBgtMonth As Integer, _
        Optional ByVal parAcvPlanCode As String = Nothing, _
         Optional ByVal parAcvOutlayYear As Integer = Nothing, _
         Optional ByVal parAcvOutlayCode As String = Nothing, _
        Optional ByVal parAcvBgtSourceCode As String = Nothing, _
        Optional ByVal parAcvAccKind As String = Nothing, _
         Optional ByVal parAcvBizCode As String = Nothing, _
        Optional ByVal parAcvPrePayFlag As String = Nothing, _
        Optional ByVal parAcvMoney As Double = Nothing, _
        Optional ByVal parAcvMemo As String = Nothing, _
        Optional ByVal parAcmNoPrv As Integer = Nothing, _
        Optional ByVal parInspect As String = Nothing, _
        Optional ByVal paracvPassAdjustMoney As Double = Nothing, _
        Optional ByVal parSqlCm As SqlCommand = Nothing, _
        Optional ByVal parTrans As SqlTransaction = Nothing, _
        Optional ByVal parCn As SqlConnection = Nothing) As String
        ' As in the insert, the command must arrive without leftover parameters.
        Dim isCmHere As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        ' Every Set column is overwritten on each call, so a caller changing one field must pass
        ' the current values of the others. An omitted optional argument writes Null.
        Dim strSQLCMD As String = _
                          " Update actVisa1 Set " & _
                          "                       acvBgtYear=@paracvBgtYear, acvBgtMonth=@paracvBgtMonth " & _
                          "                     , acvPlanCode=@paracvPlanCode, acvOutlayYear= @paracvOutlayYear, acvOutlayCode= @paracvOutlayCode " & _
                          "                     , acvBgtSourceCode=@paracvBgtSourceCode, acvAccKind=  @paracvAccKind, acvBizCode=@paracvBizCode " & _
                          "                     , acvPrePayFlag=@paracvPrePayFlag, acvMoney= @paracvMoney, acvMemo=@paracvMemo, acmNoPrv= @paracmNoPrv " & _
                          "                     , inspect=@parinspect, acvPassAdjustMoney=@paracvPassAdjustMoney  " & _
                          "      Where  " & _
                          " acmYear=@paracmYear And acmNo= @paracmNo And acvNo=@paracvNo  And acmNo1=@paracmNo1 And acvNo1=@paracvNo1  "
        With parSqlCm
            .CommandText = strSQLCMD
            With .Parameters
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracvNo", parAcvNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                .Add(New SqlParameter("@paracvNo1", parAcvNo1))
                ' Budget year and month are bound as given here, so 0 is written as 0 rather than
                ' Null.
                .Add(New SqlParameter("@paracvBgtYear", parAcvBgtYear))
                .Add(New SqlParameter("@paracvBgtMonth", parAcvBgtMonth))
                .Add(New SqlParameter("@paracvPlanCode", IIf((parAcvPlanCode & "") = "", DBNull.Value, parAcvPlanCode)))
                .Add(New SqlParameter("@paracvOutlayYear", IIf((Val(parAcvOutlayYear & "") = 0), DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlParameter("@paracvOutlayCode", IIf((parAcvOutlayCode & "") = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlParameter("@paracvBgtSourceCode", IIf((parAcvBgtSourceCode & "") = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlParameter("@paracvAccKind", IIf((parAcvAccKind & "") = "", DBNull.Value, parAcvAccKind)))
                .Add(New SqlParameter("@paracvBizCode", IIf((parAcvBizCode & "") = "", DBNull.Value, parAcvBizCode)))
                .Add(New SqlParameter("@paracvPrePayFlag", IIf((parAcvPrePayFlag & "") = "", DBNull.Value, parAcvPrePayFlag)))
                ' Unlike in the insert, an acvMoney of 0 is written as Null.
                .Add(New SqlParameter("@paracvMoney", IIf((Val(parAcvMoney & "") = 0), SqlTypes.SqlMoney.Null, parAcvMoney)))
                .Add(New SqlParameter("@paracvMemo", IIf((parAcvMemo & "") = "", DBNull.Value, parAcvMemo)))
                .Add(New SqlParameter("@paracmNoPrv", IIf((Val(parAcmNoPrv & "") = 0), SqlTypes.SqlInt32.Null, parAcmNoPrv)))
                .Add(New SqlParameter("@parinspect", IIf((parInspect & "") = "", DBNull.Value, parInspect)))
                .Add(New SqlParameter("@paracvPassAdjustMoney", IIf((Val(paracvPassAdjustMoney & "") = 0), SqlTypes.SqlMoney.Null, paracvPassAdjustMoney)))
            End With      'With parSqlCm.Parameters
            ' Execution, commit, rollback and disposal follow the same path as in
            ' InsertActVisa1Data.
            Try
                parSqlCm.CommandText = strSQLCMD
                MsDbFun.GetDbVal(parSqlCm)
                parSqlCm.Parameters.Clear()
                If isCmHere = True Then
                    parTrans.Commit()
                End If
                Return "Y"
            Catch objException As Exception
                If isCmHere = True Then
                    parTrans.Rollback()
                    Call ToolsFun.WebMsgFun.Show(objException.Message)
                Else
                    Throw objException
                End If
                Return "N"
            Finally
                If isCmHere = True Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With    'With parSqlCm
    End Function
End Class
