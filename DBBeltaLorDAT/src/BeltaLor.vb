Option Strict On
Option Explicit On

Imports MyDBTools.DBBaseTool.ParameterCollection
Imports ToolsFun.FunFileString
Imports ToolsFun.FunFileCryptography
Imports ToolsFun.FunSystemIO
Imports ToolsFun.TempData
Imports ToolsFun.EnumData
Imports ToolsFun.DataType

Imports MyDBTools.DBSQLTool
Imports DB.Base.BIZ.CommUtil
Imports DB.Base.DAT
Imports DB.BasicData.DAT
Imports DB.IxreVio.DAT
Imports DB.VelneMex.DAT


Imports ToolsFun.FunDataType 'Gen_ADODate
Imports System.Text
Imports MyDBTools
Imports MyDataTableTool.DBClass
Imports System.Data.SqlClient

Public Class BeltaLor

    ''' <summary> 取得支用、轉入、轉列管、轉支付的活動紀錄作業鍵值 </summary>
    Public Shared Function GetActKeys(ByRef parNVCParams As Specialized.NameValueCollection) As String
        Dim myReturn As String = ""
        myReturn = "" _
            & parNVCParams("acmYear") _
            & ":" & parNVCParams("acmNo") _
            & ":" & parNVCParams("acvNo") _
            & ":" & Val(Convert.ToString(parNVCParams("acmNo1")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acvNo1")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acmNo2")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acvNo2")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acpPayYear")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acpPayNo")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acvSubNo")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acpPayNo1")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acvSubNo1")) + "") _
            & ":" & Val(Convert.ToString(parNVCParams("acmNoPrv")) + "")
        Return myReturn
    End Function

    ''' <summary> 取得委託單資料 </summary>
    Public Shared Function GetFicEntrustData() As DataTable
        Dim myReturn As DataTable
        Dim mySB As New StringBuilder
        With mySB
            .Append(" Select " & vbCrLf)

        End With
        Return myReturn
    End Function

    ''' <summary> 將布林值轉成報表需要的值 </summary>
    Public Shared Function ConvetBoolenToRptString(ByVal parVal As String) As String
        If parVal = "1" _
                OrElse parVal = "True" Then
            Return "V"
        Else
            Return ""
        End If
    End Function

    ''' <summary> 將報表值轉成布林值  </summary>
    Public Shared Function ConvetRptStringToBoolen(parVal As String) As Boolean
        If parVal = "V" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary> 取得活動定義檔資料：包含四張 SQL Where 限制條件都採用變數 </summary>
    Public Shared Function GetActDefData(ByRef parNVCParams As Specialized.NameValueCollection, _
                                         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
        Dim mySQL As String = ""
        Dim mySB As New StringBuilder
        Dim myParams As DBBaseTool.ParameterCollection
        With mySB
            myParams = New DBBaseTool.ParameterCollection
            myParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", Val(Convert.ToString(parNVCParams("acmYear")) + ""), SqlDbType.SmallInt))
            myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo", Val(Convert.ToString(parNVCParams("acmNo")) + ""), SqlDbType.Int))
            myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNoPrv", Val(Convert.ToString(parNVCParams("acmNoPrv")) + ""), SqlDbType.Int))
            myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo", Val(Convert.ToString(parNVCParams("acvNo")) + ""), SqlDbType.Int))
            If Val(Convert.ToString(parNVCParams("acpPayNo1")) + "") > 0 Then   '-- 請款細項主檔/請款細項會辦資料--------------------------------------------------'
                mySQL = " Select Distinct  " & vbCrLf _
                    & "       acpPayName As PayName, acpMemo As Memo  " & vbCrLf _
                    & "       , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode " & vbCrLf _
                    & "   From actPay1 P1 " & vbCrLf _
                    & "       Join actPayVisa1 PV1 On P1.acmYear=PV1.acmYear And P1.acmNo =IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf _
                    & "           And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1  " & vbCrLf _
                    & "       Left Join actPayVisa PV On PV.acmYear=PV1.acmYear And PV.acmNo=PV1.acmNo And PV.acvNo=PV1.acvNo " & vbCrLf _
                    & "           And PV.acmNo1=PV1.acmNo1 And PV.acvNo1=PV1.acvNo1 " & vbCrLf _
                    & "           And PV.acmNo2=PV1.acmNo2 And PV.acvNo2=PV1.acvNo2 " & vbCrLf _
                    & "           And PV.acpPayYear=PV1.acpPayYear And PV.acpPayNo=PV1.acpPayNo And PV.acvSubNo=PV1.acvSubNo " & vbCrLf _
                    & "   Where PV1.acmYear=@parAcmYear And IsNull(PV1.acmNoPrv, PV1.acmNo)=@parAcmNo And PV1.acvNo=@parAcvNo " & vbCrLf _
                    & "           And PV1.acmNo1=@parAcmNo1 And PV1.acvNo1=@parAcvNo1 " & vbCrLf _
                    & "           And PV1.acmNo2=@parAcmNo2 And PV1.acvNo2=@parAcvNo2 " & vbCrLf _
                    & "           And PV1.acpPayYear=@parAcpPayYear And PV1.acpPayNo=@parAcpPayNo And PV1.acvSubNo=@parAcvSubNo " & vbCrLf _
                    & "           And PV1.acpPayNo1=@parAcpPayNo1 And PV1.acvSubNo1=@parAcvSubNo1 " & vbCrLf
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo1", Val(Convert.ToString(parNVCParams("acpPayNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo1", Val(Convert.ToString(parNVCParams("acvSubNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", Val(Convert.ToString(parNVCParams("acpPayYear")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", Val(Convert.ToString(parNVCParams("acpPayNo")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo", Val(Convert.ToString(parNVCParams("acvSubNo")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", Val(Convert.ToString(parNVCParams("acmNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo1", Val(Convert.ToString(parNVCParams("acvNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo2", Val(Convert.ToString(parNVCParams("acmNo2")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo2", Val(Convert.ToString(parNVCParams("acvNo2")) + ""), SqlDbType.Int))
            ElseIf Val(Convert.ToString(parNVCParams("acpPayNo")) + "") > 0 Then   '-- 請款單資料-------------------------------------------------------------'
                mySQL = " Select acpPayName As PayName, acpMemo As Memo From actPay Where acmYear=@parAcmYear And acmNo=@parAcmNo " & vbCrLf _
                & "   And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo  " & vbCrLf
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", Val(Convert.ToString(parNVCParams("acpPayYear")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", Val(Convert.ToString(parNVCParams("acpPayNo")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo", Val(Convert.ToString(parNVCParams("acpPayNo")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", Val(Convert.ToString(parNVCParams("acmNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo1", Val(Convert.ToString(parNVCParams("acvNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo2", Val(Convert.ToString(parNVCParams("acmNo2")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo2", Val(Convert.ToString(parNVCParams("acvNo2")) + ""), SqlDbType.Int))
            ElseIf Val(Convert.ToString(parNVCParams("acmNo2")) + "") > 0 Then   '-- 轉入案件主檔資料-------------------------------------------------------'
                mySQL = " Select acmPayName As PayName, acmMemo As Memo From actMain2 Where acmYear=@parAcmYear And acmNo=@parAcmNo " & vbCrLf _
                 & "   And acmNo1=@parAcmNo1 And acmNo2=@parAcmNo2  " & vbCrLf
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", Val(Convert.ToString(parNVCParams("acmNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo1", Val(Convert.ToString(parNVCParams("acvNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo2", Val(Convert.ToString(parNVCParams("acmNo2")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo2", Val(Convert.ToString(parNVCParams("acvNo2")) + ""), SqlDbType.Int))
            ElseIf Val(Convert.ToString(parNVCParams("acmNo1")) + "") > 0 Then   '-- 支出傳票主檔／會辦資料------------------------------------------------------'
                With mySB
                    .Append("Select Distinct " & vbCrLf)
                    .Append("       acmPayName As PayName, acmMemo As Memo, IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf)
                    .Append("   From actMain1 M1 " & vbCrLf)
                    .Append("       Left Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 " & vbCrLf)
                    .Append("       Left Join actVisa V On V.acmYear=V1.acmYear And V.acmNo= V1.acmNo And V.acvNo=V1.acvNo " & vbCrLf)
                    .Append("   Where V1.acmYear=@parAcmYear And IsNull(V1.acmNoPrv, V1.acmNo)=@parAcmNoPrv And V1.acvNo=@parAcvNo And V1.acmNo1=@parAcmNo1 And V1.acvNo1=@parAcvNo1 " & vbCrLf)
                End With
                mySQL = mySB.ToString()
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", Val(Convert.ToString(parNVCParams("acmNo1")) + ""), SqlDbType.Int))
                myParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo1", Val(Convert.ToString(parNVCParams("acvNo1")) + ""), SqlDbType.Int))
            Else
                mySQL = " Select acmPayName As PayName, acmMemo As Memo, acvOutlayCode From actMain M Join actVisa V On V.acmYear=M.acmYear And V.acmNo=M.acmNo Where M.acmYear=@parAcmYear And M.acmNo=@parAcmNo And V.acvNo=@parAcvNo " & vbCrLf
            End If
        End With
        Return DBSQLTool.GetDBTable(mySQL, myParams, parSqlCn)
    End Function

    ''' <summary> 施政計畫執行列管明細表或業務費用執行訂管明細表：將 "通過" 的資料自動寫入 報表資料檔（施政計畫執行列管明細表）Report6  </summary>
    Public Shared Sub AutoSavePassDataToReport6(parActKeys As String, parPrjCaseKeys As String, _
                                                Optional parSqlCn As SqlClient.SqlConnection = Nothing, Optional parSqlTran As SqlClient.SqlTransaction = Nothing)
        Dim mySQL As String
        Dim mySB As New System.Text.StringBuilder
        With mySB
            .Append("SELECT * INTO #MyTeable FROM dbo.fn_slip_str(@parActKeys, ':')" & vbCrLf)
            .Append("Delete From Report6 Where ActKeys=@parActKeys And prjCaseKeys =@parPrjCaseKeys;" & vbCrLf)
            .Append("Insert Into Report6 (" & vbCrLf)
            .Append("       acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            .Append("       , acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv" & vbCrLf)
            .Append("       , PayName, acmMemo, V2Money, ContractDate, ContractBDate, ContractEDate " & vbCrLf)
            .Append("       , PlanName, AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney, gov_y, gov_n " & vbCrLf)
            .Append("       , auth_a, auth_s, auth_o, report_y, report_n, judge_y, judge_n " & vbCrLf)
            .Append("       , proc_s, proc_p, proc_o, check_y, check_n, memo1 " & vbCrLf)
            .Append("       , CreateUser, LoginUser, ActKeys, PrjCaseKeys, AutoSaveFlag " & vbCrLf)
            .Append("       ) " & vbCrLf)
            .Append("   Select Distinct" & vbCrLf)
            .Append("       (SELECT DATA FROM #MyTeable WHERE sno=1 ) AS acmYear" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=2 ) AS acmNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=3 ) AS acvNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=4 ) AS acmNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=5 ) AS acvNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=6 ) AS acmNo2" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=7 ) AS acvNo2" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=8 ) AS acpPayYear" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=9 ) AS acpPayNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=10 ) AS acvSubNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=11 ) AS acpPayNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=12 ) AS acvSubNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=13 ) AS acmNoPrv" & vbCrLf)
            .Append("       , PayName, acmMemo, V2Money, ContractDate, ContractBDate, ContractEDate " & vbCrLf)
            .Append("       , PlanName, AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney, gov_y, gov_n " & vbCrLf)
            .Append("       , auth_a, auth_s, auth_o, report_y, report_n, judge_y, judge_n " & vbCrLf)
            .Append("       , proc_s, proc_p, proc_o, check_y, check_n, memo1 " & vbCrLf)
            .Append("       , ED.CreateUser, null As LoginUser, ActKeys, PrjCaseKeys, '1' " & vbCrLf)
            .Append("   From  RelActEntrustDtl ED Join ficEntrustData E On LTrim(E.prjYear)+ ':'+ LTrim(E.prjCaseNo) = ED.prjCaseKeys " & vbCrLf)
            .Append("   Where ED.ActKeys=@parActKeys And ED.prjCaseKeys =@parPrjCaseKeys And IsNull(ED.PassFlag, '0')='1' ;" & vbCrLf)
        End With
        Dim myParams = New DBBaseTool.ParameterCollection
        myParams.Add(DBSQLTool.GetSqlParameter("@parActKeys", parActKeys, SqlDbType.VarChar))
        myParams.Add(DBSQLTool.GetSqlParameter("@parPrjCaseKeys", parPrjCaseKeys, SqlDbType.VarChar))
        DBSQLTool.GetDBExec(mySB.ToString(), myParams, parSqlCn, parSqlTran)
    End Sub

    ''' <summary> 關聯活動檔：業務費用工作計畫檢討表 或 施政績效檢討：將 "通過" 的資料自動寫入 報表資料檔（業務費用工作計畫檢討表）Report7  </summary>
    Public Shared Sub AutoSavePassDataToReport7(parActKeys As String, parPrjCaseKeys As String, _
                                               Optional parSqlCn As SqlClient.SqlConnection = Nothing, Optional parSqlTran As SqlClient.SqlTransaction = Nothing)
        Dim mySQL As String
        Dim mySB As New System.Text.StringBuilder
        With mySB
            .Append("SELECT * INTO #MyTeable FROM dbo.fn_slip_str(@parActKeys, ':')" & vbCrLf)
            .Append("Delete From Report7 Where ActKeys=@parActKeys And prjCaseKeys =@parPrjCaseKeys;" & vbCrLf)
            .Append("Insert Into Report7 (" & vbCrLf)
            .Append("       acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            .Append("       , acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv" & vbCrLf)
            .Append("       , OulName, acmMemo, PlanName, subsidy_y, subsidy_n" & vbCrLf)
            .Append("       , PayMoney, KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n" & vbCrLf)
            .Append("       , unfinishmemo, ReturnMoney, markdate, check_y, check_n " & vbCrLf)
            .Append("       , memo1, subsidykind, ActKeys, PrjCaseKeys, AutoSaveFlag" & vbCrLf)
            .Append("       ) " & vbCrLf)
            .Append("   Select Distinct" & vbCrLf)
            .Append("       (SELECT DATA FROM #MyTeable WHERE sno=1 ) AS acmYear" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=2 ) AS acmNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=3 ) AS acvNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=4 ) AS acmNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=5 ) AS acvNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=6 ) AS acmNo2" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=7 ) AS acvNo2" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=8 ) AS acpPayYear" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=9 ) AS acpPayNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=10 ) AS acvSubNo" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=11 ) AS acpPayNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=12 ) AS acvSubNo1" & vbCrLf)
            .Append("       , (SELECT DATA FROM #MyTeable WHERE sno=13 ) AS acmNoPrv" & vbCrLf)
            .Append("       , OulName, acmMemo, PlanName, subsidy_y, subsidy_n" & vbCrLf)
            .Append("       , PayMoney, KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n" & vbCrLf)
            .Append("       , unfinishmemo, ReturnMoney, markdate, check_y, check_n " & vbCrLf)
            .Append("       , memo1, subsidykind, ActKeys, PrjCaseKeys, '1'" & vbCrLf)
            .Append("   From  RelActSubSidyDtl SD Join ficSubsidyData S On LTrim(S.prjYear)+ ':'+ LTrim(S.prjCaseNo) = SD.prjCaseKeys " & vbCrLf)
            .Append("   Where SD.ActKeys=@parActKeys And SD.prjCaseKeys =@parPrjCaseKeys And IsNull(SD.PassFlag, '0')='1' ;" & vbCrLf)
        End With
        Dim myParams = New DBBaseTool.ParameterCollection
        myParams.Add(DBSQLTool.GetSqlParameter("@parActKeys", parActKeys, SqlDbType.VarChar))
        myParams.Add(DBSQLTool.GetSqlParameter("@parPrjCaseKeys", parPrjCaseKeys, SqlDbType.VarChar))
        DBSQLTool.GetDBExec(mySB.ToString(), myParams, parSqlCn, parSqlTran)
    End Sub

    ''' <summary> 施政計畫執行列管明細表或業務費用執行訂管明細表：將關聯檔資料自動 刪除 報表資料檔（施政計畫執行列管明細表）Report6  </summary>
    Public Shared Sub AutoDelReport6Data(parActKeys As String, parPrjCaseKeys As String, _
                                         Optional parSqlCn As SqlClient.SqlConnection = Nothing, Optional parSqlTran As SqlClient.SqlTransaction = Nothing)
        Dim mySQL As String
        Dim mySB As New System.Text.StringBuilder
        With mySB
            .Append("Delete From Report6 Where ActKeys=@parActKeys And prjCaseKeys =@parPrjCaseKeys;" & vbCrLf)
        End With
        Dim myParams = New DBBaseTool.ParameterCollection
        myParams.Add(DBSQLTool.GetSqlParameter("@parActKeys", parActKeys, SqlDbType.VarChar))
        myParams.Add(DBSQLTool.GetSqlParameter("@parPrjCaseKeys", parPrjCaseKeys, SqlDbType.VarChar))
        DBSQLTool.GetDBExec(mySB.ToString(), myParams, parSqlCn, parSqlTran)
    End Sub

    ''' <summary>  關聯活動檔：業務費用工作計畫檢討表 或 施政績效檢討：將關聯檔資料自動 刪除 報表資料檔（業務費用工作計畫檢討表）Report7 </summary>
    Public Shared Sub AutoDelReport7Data(parActKeys As String, parPrjCaseKeys As String, _
                                         Optional parSqlCn As SqlClient.SqlConnection = Nothing, Optional parSqlTran As SqlClient.SqlTransaction = Nothing)
        Dim mySQL As String
        Dim mySB As New System.Text.StringBuilder
        With mySB
            .Append("Delete From Report7 Where ActKeys=@parActKeys And prjCaseKeys =@parPrjCaseKeys;" & vbCrLf)
        End With
        Dim myParams = New DBBaseTool.ParameterCollection
        myParams.Add(DBSQLTool.GetSqlParameter("@parActKeys", parActKeys, SqlDbType.VarChar))
        myParams.Add(DBSQLTool.GetSqlParameter("@parPrjCaseKeys", parPrjCaseKeys, SqlDbType.VarChar))
        DBSQLTool.GetDBExec(mySB.ToString(), myParams, parSqlCn, parSqlTran)
    End Sub


End Class
