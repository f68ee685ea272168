' Writes pay-visa rows to the database: one shared method updates the plan, budget, money, memo,
' transfer and inspection columns of an actPayVisa row found by its eleven key columns, and
' another inserts a keyed row into actPayVisaGBA. Both methods first call BaseFun.ChecMSDbCon and
' use its flag to decide who owns the command, transaction and connection. When the flag is set,
' the method commits or rolls back, shows the error through WebMsgFun.Show and disposes
' everything. When it is clear, the caller's transaction is used and errors are rethrown. After
' writing the row, the update also calls BaseReport.UpdateInspect on the same command.
Option Strict Off
Option Explicit On 

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports ToolsFun

Partial Public Class BasePayMDL
#Region "ActPayVisa"

    ''' <summary>
    ''' Overwrites every listed column of one actPayVisa row. Only parAcvPlanCateCode and
    ''' parAcvShouldPayFlag are turned into NULL when they are empty, and every other string is
    ''' written as passed. The optional command, transaction and connection let a caller join this
    ''' update to a larger transaction.
    ''' </summary>
    Public Shared Sub EditActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer, _
    ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal paracvSubNo As Integer, _
    ByVal paracmNoPrv As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Integer, ByVal parAcvOutlayCode As String, _
    ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, _
    ByVal parAcvVisaMoney As Double, ByVal parAcvMoney As Double, ByVal parAcvDateMemo As String, ByVal parAcvMemo As String, _
    ByVal parAcvFinalKind As String, ByVal parAcvFinalDate As String, ByVal parAcvAdjustMoney As Double, ByVal parAcvTranID As String, _
    ByVal parAcvTranBNo As String, ByVal paracvTranDTime As String, ByVal parAcvTranUser As String, ByVal parAcvExchNo As String, _
    ByVal parAcvPassMoney As Double, ByVal parAcvPassAdjustMoney As Double, ByVal parInspect As String, _
    Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, _
Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parAcvPlanCateCode As String = Nothing, Optional ByVal parAcvShouldPayFlag As String = Nothing)
        ' A true flag means this method owns the transaction and connection. Only then does it
        ' commit, roll back or dispose them below.
        Dim LocCntFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim LocSql As String
        With parSqlCm
            ' The WHERE clause names all eleven key columns, so each key parameter must match the
            ' stored row exactly.
            LocSql = " Update actPayVisa Set " & vbCrLf & _
            "              acvPlanCode=@paracvPlanCode  " & vbCrLf & _
            "            , acvOutlayYear=@paracvOutlayYear, acvOutlayCode=@paracvOutlayCode  " & vbCrLf & _
            "            , acvBgtSourceCode=@paracvBgtSourceCode, acvAccKind=@paracvAccKind  " & vbCrLf & _
            "            , acvBizCode=@paracvBizCode, acvPrePayFlag=@paracvPrePayFlag, acvVisaMoney=@paracvVisaMoney  " & vbCrLf & _
            "            , acvMoney=@paracvMoney, acvDateMemo=@paracvDateMemo, acvMemo=@paracvMemo  " & vbCrLf & _
            "            , acvFinalKind=@paracvFinalKind, acvFinalDate=@paracvFinalDate, acvAdjustMoney=@paracvAdjustMoney  " & vbCrLf & _
            "            , acvTranID=@paracvTranID, acvTranBNo=@paracvTranBNo, acvTranDTime=@paracvTranDTime  " & vbCrLf & _
            "            , acvTranUser=@paracvTranUser, acvExchNo=@paracvExchNo, acvPassMoney=@paracvPassMoney  " & vbCrLf & _
            "            , acvPassAdjustMoney=@paracvPassAdjustMoney, inspect=@parinspect, acvPlanCateCode=@parAcvPlanCateCode    " & vbCrLf & _
            "               , acvShouldPayFlag=@parAcvShouldPayFlag " & vbCrLf & _
            " Where     acmYear=@paracmYear And  acmNo=@paracmNo And acpPayYear=@paracpPayYear  " & vbCrLf & _
            "             And acpPayNo=@paracpPayNo And  acvNo=@paracvNo And  acmNo1=@paracmNo1  " & vbCrLf & _
            "             And  acvNo1=@paracvNo1 And acmNo2=@paracmNo2 And  acvNo2=@paracvNo2  " & vbCrLf & _
            "             And  acvSubNo=@paracvSubNo And  acmNoPrv=@paracmNoPrv  " & vbCrLf
            .CommandText = LocSql
            With .Parameters
                ' The command may come from a caller that has already used it, so earlier
                ' parameters are removed before this statement's parameters are bound.
                If .Count > 0 Then .Clear()
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracvNo", parAcvNo))
                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                ' SQL Server parameter names are case-insensitive, so @parAcvNo1 binds to
                ' @paracvNo1 in the statement text; the same holds for @parAcvNo2 and @parInspect.
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@paracvSubNo", paracvSubNo))
                .Add(New SqlParameter("@paracvPlanCode", parAcvPlanCode))
                .Add(New SqlParameter("@paracvOutlayYear", parAcvOutlayYear))
                .Add(New SqlParameter("@paracvOutlayCode", parAcvOutlayCode))
                .Add(New SqlParameter("@paracvBgtSourceCode", parAcvBgtSourceCode))
                .Add(New SqlParameter("@paracvAccKind", parAcvAccKind))
                .Add(New SqlParameter("@paracvBizCode", parAcvBizCode))
                .Add(New SqlParameter("@paracvPrePayFlag", parAcvPrePayFlag))
                .Add(New SqlParameter("@paracvMoney", parAcvMoney))
                .Add(New SqlParameter("@paracvMemo", parAcvMemo))
                .Add(New SqlParameter("@paracvFinalKind", parAcvFinalKind))
                .Add(New SqlParameter("@paracvFinalDate", parAcvFinalDate))
                .Add(New SqlParameter("@paracvAdjustMoney", parAcvAdjustMoney))
                .Add(New SqlParameter("@parInspect", parInspect))
                .Add(New SqlParameter("@paracmNoPrv", paracmNoPrv))
                .Add(New SqlParameter("@paracvVisaMoney", parAcvVisaMoney))
                .Add(New SqlParameter("@paracvDateMemo", parAcvDateMemo))
                .Add(New SqlParameter("@paracvTranID", parAcvTranID))
                .Add(New SqlParameter("@paracvTranBNo", parAcvTranBNo))
                .Add(New SqlParameter("@paracvTranDTime", paracvTranDTime))
                .Add(New SqlParameter("@paracvTranUser", parAcvTranUser))
                .Add(New SqlParameter("@paracvExchNo", parAcvExchNo))
                .Add(New SqlParameter("@paracvPassMoney", parAcvPassMoney))
                .Add(New SqlParameter("@paracvPassAdjustMoney", parAcvPassAdjustMoney))
                ' In VB, concatenating Nothing with "" gives "", so both Nothing and "" become
                ' DBNull. For example, Nothing & "" = "" stores NULL, while "A1" is stored as
                ' "A1".
                .Add(New SqlParameter("@parAcvPlanCateCode", IIf(parAcvPlanCateCode & "" = "", DBNull.Value, parAcvPlanCateCode)))
                .Add(New SqlParameter("@parAcvShouldPayFlag", IIf(parAcvShouldPayFlag & "" = "", DBNull.Value, parAcvShouldPayFlag)))
            End With
            Try
                parSqlCm.CommandText = LocSql
                MsDbFun.GetDbVal(parSqlCm)
                ' Clearing the parameters here leaves the shared command empty before
                ' BaseReport.UpdateInspect uses it, so the update's names cannot collide with its
                ' own.
                parSqlCm.Parameters.Clear()
                ' The inspect flag is passed as True only for the exact string "1". Both "0" and
                ' an empty value become False. The two -1 arguments and Nothing are passed
                ' unchanged.
                Call BaseReport.UpdateInspect(IIf(parInspect & "" = "1", True, False), parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, paracvSubNo, -1, -1, parSqlCm, Nothing)
                ' The commit runs only after both the update and UpdateInspect succeed. If either
                ' one fails, the catch block rolls back both in the owned transaction.
                If LocCntFlag Then parTrans.Commit()
            Catch LocEx As Exception
                ' When this method owns the transaction, the error is shown and not raised. The
                ' caller then gets no exception and no sign that the update failed.
                If LocCntFlag Then
                    parTrans.Rollback()
                    WebMsgFun.Show(LocEx.Message)
                Else
                    ' Rethrowing lets a caller that supplied its own transaction decide whether to
                    ' roll back.
                    Throw LocEx
                End If
            Finally
                ' Only objects this method owns are disposed. A command and connection supplied by
                ' the caller stay open for further work.
                If LocCntFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With

    End Sub
#End Region

#Region "actPayVisaGBA"

    ''' <summary>
    ''' Inserts one actPayVisaGBA row and returns "Y" once the insert has run. It returns "N" only
    ''' when it owns the transaction and the insert failed. Unlike EditActPayVisaData, the command,
    ''' transaction and connection are passed ByVal.
    ''' </summary>
    Public Shared Function InsertPayVisaGBA(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer, _
                                           ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, _
                                           ByVal parAcvSubNo As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Integer, ByVal parAcvOutlayCode As String, _
                                           ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvPrePayFlag As String, ByVal parAcmNoPrv As Integer, _
                                           Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
                                           Optional ByVal parCn As SqlConnection = Nothing) As String
        ' As in the update method, the flag tells whether this method must commit, roll back and
        ' clean up.
        Dim LocCntFlag As Boolean = BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        Dim LocSql As String
        With parSqlCm
            LocSql = "Insert Into actPayVisaGBA ( acmYear, acmNo, acpPayYear, acpPayNo, acvNo " & _
            ", acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo  " & _
            ", acvPlanCode, acvOutlayYear, acvOutlayCode  " & _
            ", acvBgtSourceCode, acvAccKind, acvPrePayFlag " & _
            ", acmNoPrv  " & _
            ") " & _
            "Values ( @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracvNo " & _
            ", @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2, @paracvSubNo " & _
            ", @paracvPlanCode, @paracvOutlayYear, @paracvOutlayCode " & _
            ", @paracvBgtSourceCode, @paracvAccKind, @paracvPrePayFlag " & _
            ", @parAcmNoPrv  )"


            .CommandText = LocSql
            With .Parameters
                ' The parameters are cleared first so that a caller's reused command starts empty.
                If .Count > 0 Then .Clear()
                .Add(New SqlParameter("@paracmYear", parAcmYear))
                .Add(New SqlParameter("@paracmNo", parAcmNo))
                .Add(New SqlParameter("@paracpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@paracpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@paracvNo", parAcvNo))

                .Add(New SqlParameter("@paracmNo1", parAcmNo1))
                ' Because SQL Server ignores case in parameter names, @parAcvNo1 and @parAcvNo2
                ' bind to the lower-case names in the VALUES list.
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@paracmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@paracvSubNo", parAcvSubNo))

                ' Empty or Nothing strings are stored as NULL and not as "". Nothing & "" yields
                ' "", which selects DBNull.Value.
                .Add(New SqlParameter("@paracvPlanCode", IIf(parAcvPlanCode & "" = "", DBNull.Value, parAcvPlanCode)))
                ' The year goes through text and Val, so an outlay year of 0 is stored as NULL.
                ' For example, 0 gives Val("0") = 0, which becomes DBNull, while 112 is stored as
                ' 112.
                .Add(New SqlParameter("@paracvOutlayYear", IIf(Val(parAcvOutlayYear & "") = 0, DBNull.Value, parAcvOutlayYear)))
                .Add(New SqlParameter("@paracvOutlayCode", IIf(parAcvOutlayCode & "" = "", DBNull.Value, parAcvOutlayCode)))
                .Add(New SqlParameter("@paracvBgtSourceCode", IIf(parAcvBgtSourceCode & "" = "", DBNull.Value, parAcvBgtSourceCode)))
                .Add(New SqlParameter("@paracvAccKind", IIf(parAcvAccKind & "" = "", DBNull.Value, parAcvAccKind)))

                .Add(New SqlParameter("@paracvPrePayFlag", IIf(parAcvPrePayFlag & "" = "", DBNull.Value, parAcvPrePayFlag)))
                ' The VALUES list names @parAcmNoPrv, and this binds because parameter names are
                ' matched without regard to case.
                .Add(New SqlParameter("@paracmNoPrv", parAcmNoPrv))
            End With
            Try
                .ExecuteNonQuery()
                ' The return value is set after the commit, so "Y" means the row is committed when
                ' this method owns the transaction. With a caller's transaction, "Y" means only
                ' that the row was written inside it.
                If LocCntFlag Then parTrans.Commit()
                InsertPayVisaGBA = "Y"
            Catch LocEx As Exception
                ' When the method owns the transaction, it rolls back, shows the message and
                ' returns "N". With a caller's transaction, it rethrows, so "N" is never returned.
                If LocCntFlag Then
                    parTrans.Rollback()
                    WebMsgFun.Show(LocEx.Message)
                Else
                    Throw LocEx
                End If
                InsertPayVisaGBA = "N"
            Finally
                ' Cleanup runs whether or not the insert succeeded, but only for a command and
                ' connection that this method owns.
                If LocCntFlag Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End With
    End Function


#End Region

End Class
