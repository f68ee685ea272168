Imports MyDBTools
Imports MyDataTableTool
Imports DB.TrlBatch.DAT.DataModule.cashDtl2

Namespace DAL
Public Class CashDtl2

    '建立SQL的Delete指令
    Public Shared Function GetDeleteSql(Optional ByVal parCsdNo As Integer = 0) As String
        Dim sbSQL As String
        sbSQL = " Delete From CashDtl2
       Where 1=1 
           And csmYear = @parcsmYear
           And csmNo = @parcsmNo
"
        If parCsdNo > 0 Then
            sbSQL = sbSQL & "         And csdNo=@parCsdNo " & vbCrLf
        End If

        sbSQL = sbSQL & "; "

        GetDeleteSql = sbSQL
    End Function

    '建立SQL的Update指令
    Public Shared Function GetEditSql() As String
        Dim sbSQL As String
        sbSQL = " Update CashDtl2 Set 
               csmYear = @parcsmYear, csmNo = @parcsmNo 
, csdNo = @parcsdNo, csmOrderFlag = @parcsmOrderFlag 
, csmPassFlag = @parcsmPassFlag, csmUnitPassFlag = @parcsmUnitPassFlag 
, csmRejectCause = @parcsmRejectCause, csmUnitRejectCause = @parcsmUnitRejectCause 
, csmRejectFlag = @parcsmRejectFlag, csmUnitRejectFlag = @parcsmUnitRejectFlag, csmSourKeys = @parcsmSourKeys 
, csdMoney=@parCsdMoney 
                    Where 1=1 
                And csmYear = @parOldcsmYear
                And csmNo = @parOldcsmNo
                And csdNo = @parOldcsdNo
"
        GetEditSql = sbSQL
    End Function

    '建立SQL的Insert指令
    Public Shared Function GetInsertSql() As String
        Dim sbSQL As String
        sbSQL = " Insert Into CashDtl2 ( 
csmYear , csmNo , csdNo
 , csmOrderFlag , csmPassFlag , csmUnitPassFlag
 , csmRejectCause , csmUnitRejectCause , csmRejectFlag
 , csmUnitRejectFlag , csmSourKeys                       
, csdMoney 
                                  ) Values (
@parcsmYear , @parcsmNo , @parcsdNo
 , @parcsmOrderFlag , @parcsmPassFlag , @parcsmUnitPassFlag
 , @parcsmRejectCause , @parcsmUnitRejectCause , @parcsmRejectFlag
 , @parcsmUnitRejectFlag , @parcsmSourKeys                       
, @parCsdMoney 
                            )"
        GetInsertSql = sbSQL
    End Function


    Public Shared Function GetSelectSqlV1(Optional ByVal parcsmYear As Integer = 0, Optional ByVal parcsmNo As Integer = 0, Optional ByVal parcsdNo As String = Nothing,
                                        Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String
        Dim sbSQL As String '查詢語法字串

        If parSelectTxt <> Nothing Then '有選擇傳入字串?
            sbSQL = parSelectTxt
        Else '填入預設字藴
            sbSQL = " Select * "
        End If

        sbSQL = sbSQL & "  From  CashDtl2
  Where 1=1 
"

        sbSQL = sbSQL & " And csmYear =  @parcsmYear"

        If parcsmNo > 0 Then
            sbSQL = sbSQL & " And csmNo =  @parcsmNo"
        End If

        If parcsdNo <> Nothing Then
            sbSQL = sbSQL & " And csdNo =  @parcsdNo"
        End If

        If parWhereTxt <> Nothing Then
            sbSQL = sbSQL & parWhereTxt
        End If

        sbSQL = sbSQL & "  Order By  "

        If parOrderTxt <> Nothing Then
            sbSQL = sbSQL & parOrderTxt
        Else
            sbSQL = sbSQL & "  1  "
        End If

        Return sbSQL
    End Function
    '查詢用的SQL
    Public Shared Function GetSelectSql(Optional ByVal parcsmYear As Integer = 0, Optional ByVal parcsmNo As Integer = 0, Optional ByVal parcsdNo As String = Nothing,
                                Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                                Optional ByVal parDataType As EnumFun.enuGetDataFlag = EnumFun.enuGetDataFlag.View) As String

        Dim sbSQL As New System.Text.StringBuilder

        With sbSQL
            If Not parSelectTxt = Nothing Then '有選擇傳入字串?
                '有選擇傳入字串
                .Append(parSelectTxt + vbCrLf)
            Else '填入預設字藴
                .Append(" Select * " + vbCrLf)
            End If

            '2017/2/21 09:58 改SQL來源 關聯 
            .Append("FROM cashDtl2 C2" + vbCrLf)
            .Append(" Full JOIN " + vbCrLf)
            .Append("   (" + vbCrLf)
            .Append("       SELECT " + vbCrLf)
            .Append("       PT.acpTrlEmpID, PT.acpTrlEmpName" + vbCrLf)
            .Append("       , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode" + vbCrLf)
            .Append("       , ISNULL(PN.plnAliasNo, PN.plnPlanCode) +' ' + PN.plnPlanName AS PlanName" + vbCrLf)
            .Append("       , PV.acvOutlayCode +' ' + O.oulOutlayName AS OulName" + vbCrLf)
            .Append("       , M.acmWordNum, PV.acvMoney, ISNULL(PV.acvMemo, M.acmMemo) AS acvMemo" + vbCrLf)
            .Append("       , LTrim(IsNulL(PV.acmYear, 0)   ) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acmNo" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acvNo" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acmNo1" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acvNo1" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acmNo2" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acvNo2" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acpPayYear, 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acpPayNo" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acvSubNo" + vbTab + " , 0)) + ':' +" + vbCrLf)
            .Append("                                     " + "'0'" + " + ':' +" + vbCrLf)
            .Append("                                     " + "'0'" + " + ':' +" + vbCrLf)
            .Append("         --LTrim(IsNulL(PV.acpPayNo1 , 0)) + ':' +" + vbCrLf)
            .Append("         --LTrim(IsNulL(PV.acvSubNo1 , 0)) + ':' +" + vbCrLf)
            .Append("         LTrim(IsNulL(PV.acmNoPrv" + vbTab + " , 0))          " + vbCrLf)
            .Append("         AS ActKeys                               " + vbCrLf)
            .Append("       , PV.acmNo1, PV.acpPayNo, PV.acmYear " + vbCrLf)
            .Append("       , M.acmWorkUserNo, M.acmWorkUnitNo, PV.acvBgtDepCode " + vbCrLf)
            .Append("       , (SELECT MIN(PDT.acdTrlDate ) FROM actPayDtlTrl PDT  " + vbCrLf)
            .Append("                   WHERE PDT.acmYear = PT.acmYear And PDT.acmTrlNo = PT.acmTrlNo " + vbCrLf)
            .Append("                        AND PDT.acpTrlNo = PT.acpTrlNo" + vbCrLf)
            .Append("           ) AS acdTrlDate" + vbCrLf)
            .Append("       , (SELECT Max(PDT.acdTrlDate ) FROM actPayDtlTrl PDT  " + vbCrLf)
            .Append("                   WHERE PDT.acmYear= PT.acmYear AND PDT.acmTrlNo=PT.acmTrlNo" + vbCrLf)
            .Append("                       AND PDT.acpTrlNo = PT.acpTrlNo " + vbCrLf)
            .Append("           ) As acdTrlEDate" + vbCrLf)
            .Append("       FROM actPayVisa PV" + vbCrLf)
            .Append("       " + vbTab + "JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)" + vbCrLf)
            .Append("       " + vbTab + "AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" + vbCrLf) '2017/3/13 16:05 發現 actPayVisa的從屬在 actPay 年與號碼 所以 能取來判斷旅費傳票是不是要另外編 流水號
            .Append("       JOIN actMain M ON P.acmYear=M.acmYear AND M.acmNo=P.acmNo" + vbCrLf)

            .Append("       LEFT JOIN actPayTrl PT ON PT.acmYear=PV.acmYear AND PT.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)" + vbCrLf)  '雖然用外來鍵在當年度的 acpTrl都一定是對應到 但是 但不保證 這樣的話 可能會沒有資料 當 PT 所以採取 LEFT 以免資料遺失 欄位有可能會是NULL
            .Append("       AND PV.acpPayYear=PT.acpPayYear AND PV.acpPayNo=PT.acpPayNo" + vbCrLf)
            .Append("       LEFT JOIN codPlanCode PN ON PN.codCodeVer=PV.acvOutlayYear AND PN.plnPlanCode=PV.acvPlanCode" + vbCrLf)
            .Append("       LEFT JOIN codOutlayCode O ON O.codCodeVer=PV.acvOutlayYear AND O.oulOutlayCode=PV.acvOutlayCode" + vbCrLf)
            .Append("       LEFT JOIN basPayBank PB ON PT.acpTrlEmpCode= PB.payCode" + vbCrLf)
            .Append("       WHERE PV.acmYear=@parCsmYear " + vbCrLf) '2017/3/2 09:34 從actpayVisa 裡面查詢資料 故不用再取得 有一定表錯誤所取得的欄位資料
            .Append("           AND M.acmKidNum='Trl1' AND ISNULL(P.acpProdVisaKind, '0') = '0' " + vbCrLf)
            .Append("           AND IsNull(ISNULL(P.acpReadyFlag , P.acpPassFlag),'0') = '1'" + vbCrLf)
            .Append("  ) DS " + vbCrLf)
            .Append("  ON C2.csmSourKeys =DS.actKeys" + vbCrLf)
            .Append("   Where 1=1 " + vbCrLf)

            If parDataType = EnumFun.enuGetDataFlag.Add Then '2017/2/22 08:33 邏輯是 例如號稱編號 小於1 是代表 被用過了 可以再用的號碼少於 0 是代表它可以使用的號碼(視需求可以改為0)
                .Append("   AND ( C2.csmNo IS NULL " + vbCrLf)
                .Append("   " + vbTab + vbTab + "OR" + vbTab + "ISNULL((SELECT MIN(IsNull(csmRejectFlag,0)) " + vbCrLf)
                .Append("                   FROM cashDtl2 D2 WHERE D2.csmYear=C2.csmYear " + vbCrLf)
                .Append("                       AND D2.csmSourKeys=C2.csmSourKeys " + vbCrLf)
                .Append("                       ) ,'0')='1'" + vbCrLf)
                .Append("    )" + vbCrLf)
            ElseIf parDataType = EnumFun.enuGetDataFlag.Edit Then
                .Append("   And ((C2.csmYear=@parCsmYear And C2.csmNo=@parCsmNo) Or C2.csmNo IS Null " + vbCrLf)
                .Append("   " + vbTab + vbTab + "OR" + vbTab + "ISNULL((SELECT MIN(IsNull(csmRejectFlag,0)) " + vbCrLf)
                .Append("                   FROM cashDtl2 D2 WHERE D2.csmYear=C2.csmYear " + vbCrLf)
                .Append("                       AND D2.csmSourKeys=C2.csmSourKeys " + vbCrLf)
                .Append("                       ) ,'0')='1'" + vbCrLf)
                .Append("    )" + vbCrLf)
            Else
                '非新增
                '2016/12/23新加
                If Not parcsmNo = 0 Then
                    If Not parcsmYear = 0 Then .Append("   And C2.csmYear=@parCsmYear " + vbCrLf)
                    .Append("   And C2.csmNo=@parCsmNo " + vbCrLf)
                End If

                If Not parcsdNo = 0 Then
                    .Append("   And C2.csdNo=@parCsdNo " + vbCrLf)
                End If
            End If

            If Not parWhereTxt = Nothing Then
                .Append(parWhereTxt)
            End If

            .Append("   Order By ")
            If Not parOrderTxt = Nothing Then
                .Append(parOrderTxt)
            Else
                .Append("   1 ")
            End If
        End With

        Return sbSQL.ToString()
    End Function

    Public Shared ReadOnly Property TableName As String
        Get
            Return "cashDtl2"
        End Get
    End Property
#Region "更新一筆資料 UpdateData"
    ''' <summary>
    ''' 更新一筆資料
    ''' </summary>
    Public Shared Function UpdateData(ByVal parCsmYear As Integer,
                                      ByVal parCsmNo As Integer,
                                      ByVal parCsdNo As String,
                                      Optional ByVal parCsmOrderFlag As Integer = 0,
                                      Optional ByVal parCsmPassFlag As String = Nothing,
                                      Optional ByVal parCsmUnitPassFlag As String = Nothing,
                                      Optional ByVal parCsmRejectCause As String = Nothing,
                                      Optional ByVal parCsmUnitRejectCause As String = Nothing,
                                      Optional ByVal parCsmRejectFlag As String = Nothing,
                                      Optional ByVal parCsmUnitRejectFlag As String = Nothing,
                                      Optional ByVal parCsmSourKeys As String = Nothing,
                                      Optional ByVal parCsdMoney As Double = 0,
                                      Optional ByVal parOldCsmYear As Integer = 0,
                                      Optional ByVal parOldCsmNo As Integer = 0,
                                      Optional ByVal parOldCsdNo As String = Nothing,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim sbSQL As String = ""
        Dim selParams As New DBBaseTool.ParameterCollection
        Dim myTrans As Boolean

        selParams.Add(TableDBParameter.csmYear(parCsmYear))
        selParams.Add(TableDBParameter.OldcsmYear(IIf(parOldCsmYear <> Nothing And parOldCsmYear <> 0, parOldCsmYear, parCsmYear)))
        selParams.Add(TableDBParameter.csmNo(parCsmNo))
        selParams.Add(TableDBParameter.OldcsmNo(IIf(parOldCsmNo <> Nothing And parOldCsmNo <> 0, parOldCsmNo, parCsmNo)))

        selParams.Add(TableDBParameter.csdNo(parCsdNo))
        selParams.Add(TableDBParameter.OldcsdNo(IIf(parOldCsdNo <> Nothing, parOldCsdNo, parCsdNo)))

        selParams.Add(TableDBParameter.csmOrderFlag(parCsmOrderFlag))
        selParams.Add(TableDBParameter.csmPassFlag(parCsmPassFlag))
        selParams.Add(TableDBParameter.csmUnitPassFlag(parCsmUnitPassFlag))
        selParams.Add(TableDBParameter.csmRejectCause(parCsmRejectCause))
        selParams.Add(TableDBParameter.csmUnitRejectCause(parCsmUnitRejectCause))
        selParams.Add(TableDBParameter.csmRejectFlag(parCsmRejectFlag))
        selParams.Add(TableDBParameter.csmUnitRejectFlag(parCsmUnitRejectFlag))
        selParams.Add(TableDBParameter.csmSourKeys(parCsmSourKeys))
        selParams.Add(TableDBParameter.csdMoney(parCsdMoney))
        myTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, selParams, GetEditSql())

        Try
            DBSQLTool.GetDBVal(sqlCm:=parSqlCm)
            If myTrans Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If myTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If myTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function
#End Region

#Region "新增一筆資料 InsertData"
    ''' <summary>
    ''' 新增一筆資料
    ''' </summary>
    Public Shared Function InsertData(ByVal parCsmYear As Integer,
                                ByVal parCsmNo As Integer,
                                ByVal parCsdNo As String,
                                Optional ByVal parCsmOrderFlag As Integer = 0,
                                Optional ByVal parCsmPassFlag As String = Nothing,
                                      Optional ByVal parCsmUnitPassFlag As String = Nothing,
                                      Optional ByVal parCsmRejectCause As String = Nothing,
                                      Optional ByVal parCsmUnitRejectCause As String = Nothing,
                                      Optional ByVal parCsmRejectFlag As String = Nothing,
                                      Optional ByVal parCsmUnitRejectFlag As String = Nothing,
                                      Optional ByVal parCsmSourKeys As String = Nothing,
                                Optional ByVal parCsdMoney As Double = 0,
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim sbSQL As String = ""
        Dim insParams As New DBBaseTool.ParameterCollection
        Dim myTrans As Boolean

        insParams.Add(TableDBParameter.csmYear(parCsmYear))
        insParams.Add(TableDBParameter.csmNo(parCsmNo))
        insParams.Add(TableDBParameter.csdNo(parCsdNo))
        insParams.Add(TableDBParameter.csmOrderFlag(parCsmOrderFlag))
        insParams.Add(TableDBParameter.csmPassFlag(parCsmPassFlag))
        insParams.Add(TableDBParameter.csmUnitPassFlag(parCsmUnitPassFlag))
        insParams.Add(TableDBParameter.csmRejectCause(parCsmRejectCause))
        insParams.Add(TableDBParameter.csmUnitRejectCause(parCsmUnitRejectCause))
        insParams.Add(TableDBParameter.csmRejectFlag(parCsmRejectFlag))
        insParams.Add(TableDBParameter.csmUnitRejectFlag(parCsmUnitRejectFlag))
        insParams.Add(TableDBParameter.csmSourKeys(parCsmSourKeys))
        insParams.Add(TableDBParameter.csdMoney(parCsdMoney))

        myTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, insParams, GetInsertSql)

        Try
            DBSQLTool.GetDBVal(sqlCm:=parSqlCm)
            If myTrans Then parSqlTrans.Commit()

            Return "Y"
        Catch ex As Exception
            If myTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If myTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "刪除資料 DeleteData"
    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    Public Shared Function DeleteData(ByVal parCsmYear As Integer,
                                      ByVal parCsmNo As Integer,
                                      ByVal parCsdNo As String,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As Object
        Dim sbSQL As String = ""
        Dim delParams As New DBBaseTool.ParameterCollection
        Dim myTrans As Boolean

        delParams.Add(TableDBParameter.csmYear(parCsmYear))
        delParams.Add(TableDBParameter.csmNo(parCsmNo))
        If parCsdNo > 0 Then delParams.Add(TableDBParameter.csdNo(parCsdNo))

        myTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, delParams, GetDeleteSql(parCsdNo))
        Try
            DBSQLTool.GetDBVal(sqlCm:=parSqlCm)
            If myTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception

            If myTrans Then
                parSqlTrans.Rollback()
            End If
            Throw ex

        Finally
            If myTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "取得cashDtl2資料表資料 GetSelectDT"
    ''' <summary>
    ''' 取得cashDtl2資料表資料
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parCsmYear As Integer = 0,
                                       Optional ByVal parCsmNo As Integer = 0,
                                       Optional ByVal parCsdNo As String = Nothing,
                                       Optional ByVal parSelectTxt As String = Nothing,
                                       Optional ByVal parWhereTxt As String = Nothing,
                                       Optional ByVal parOrderTxt As String = Nothing,
                                       Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing,
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing,
                                       Optional ByVal parDataType As EnumFun.enuGetDataFlag = EnumFun.enuGetDataFlag.View) As DataTable

        Dim selParams As DBBaseTool.ParameterCollection = parParams

        If selParams Is Nothing Then
            selParams = New DBBaseTool.ParameterCollection
        End If

        selParams.Add(TableDBParameter.csmYear(parCsmYear))
        If parCsmNo <> 0 Then
            selParams.Add(TableDBParameter.csmNo(parCsmNo))
        End If
        If parCsdNo <> Nothing Then
            selParams.Add(TableDBParameter.csdNo(parCsdNo))
        End If

        Try
            Dim dtTab As DataTable
            dtTab = DBSQLTool.GetDBTable(sqlCm:=DBSQLTool.CreateSqlCommand(GetSelectSql(parCsmYear, parCsmNo, parCsdNo, parSelectTxt, parWhereTxt, parOrderTxt, parDataType),
                                                selParams, sqlCm:=parSqlCm, sqlCn:=parSqlCn, sqlTrans:=parSqlTrans))
            dtTab.TableName = TableName
            Return dtTab
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "取得空白的cashDtl2資料結構 GetEmptyDT"
    ''' <summary>
    ''' 取得空白的cashDtl2資料結構
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(parWhereTxt:=" And 1=2 ")
    End Function

    ''' <summary>
    ''' 取得空白的cashDtl2資料結構-欄位型別為String(不直接DataBinding場所使用)
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dtTab As New DataTable

        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmYear", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldcsmYear", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmNo", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldcsmNo", DataColumnTool.DataColumnDataType.TypeString))

        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csdNo", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("OldcsdNo", DataColumnTool.DataColumnDataType.TypeString))

        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmOrderFlag", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmPassFlag", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmUnitPassFlag", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmRejectCause", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmUnitRejectCause", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmRejectFlag", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmUnitRejectFlag", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csmSourKeys", DataColumnTool.DataColumnDataType.TypeString))
        dtTab.Columns.Add(DataColumnTool.GetNewDataColumnObj("csdMoney", DataColumnTool.DataColumnDataType.TypeString))

        dtTab.TableName = TableName
        Return dtTab
    End Function
#End Region


#Region "取得資料未含其他欄位只有Primary Key的資料 GetPrimaryKeyDataDT"
    ''' <summary>
    ''' 取得資料未含其他欄位只有Primary Key的資料
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parCsmYear As Integer = 0,
                                                Optional ByVal parCsmNo As Integer = 0,
                                                Optional ByVal parCsdNo As String = Nothing,
                                                Optional ByVal parSelectTxt As String = Nothing,
                                                Optional ByVal parWhereTxt As String = Nothing,
                                                Optional ByVal parOrderTxt As String = Nothing,
                                                Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing,
                                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Dim selParams As DBBaseTool.ParameterCollection = parParams
        Dim sbSelectTxt As String

        If selParams Is Nothing Then
            selParams = New DBBaseTool.ParameterCollection
        End If

        selParams.Add(TableDBParameter.csmYear(parCsmYear))
        If parCsmNo <> 0 Then
            selParams.Add(TableDBParameter.csmNo(parCsmNo))
        End If
        If parCsdNo <> Nothing Then
            selParams.Add(TableDBParameter.csdNo(parCsdNo))
        End If

        '設定只有Primary Key的欄位
        sbSelectTxt = " Select csmYear, csmNo, csdNo"
        Try
            Dim dtTab As DataTable
            dtTab = DBSQLTool.GetDBTable(sqlCm:=DBSQLTool.CreateSqlCommand(GetSelectSql(parCsmYear, parCsmNo, parCsdNo, sbSelectTxt, parWhereTxt, parOrderTxt),
                                                selParams, sqlCm:=parSqlCm, sqlCn:=parSqlCn, sqlTrans:=parSqlTrans))
            dtTab.TableName = TableName
            Return dtTab
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' 取得資料未含其他欄位只有Primary Key的空DataTable的資料結構
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim tmpDT As New DataTable
        Dim col As DataColumn

        col = New DataColumn
        col.ColumnName = TablePKColName.csmYear
        col.DataType = Type.GetType("System.Int32")
        tmpDT.Columns.Add(col)

        col = New DataColumn
        col.ColumnName = TablePKColName.csmNo
        col.DataType = Type.GetType("System.Int32")
        tmpDT.Columns.Add(col)

        col = New DataColumn
        col.ColumnName = TablePKColName.csdNo
        col.DataType = Type.GetType("System.String")
        tmpDT.Columns.Add(col)
        Return tmpDT
    End Function

#End Region

#Region "取得新的PK-計算Sequence值 GetMaxPKCode"
    ''' <summary>
    ''' 取得新的PK-計算Sequence值
    ''' </summary>
    Public Shared Function GetMaxPKCode(Optional ByVal parCsmYear As Integer = 0,
                                                Optional ByVal parCsmNo As Integer = 0,
                                                Optional ByVal parCsdNo As String = Nothing,
                                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim selParams As New DBBaseTool.ParameterCollection
        Dim sbSelectTxt As String
        Dim findMaxCode As String
        Dim findSQL As SqlClient.SqlCommand '目前所查詢到的SQL(組合好的)

        selParams.Add(TableDBParameter.csmYear(parCsmYear))
        If parCsmNo <> 0 Then
            selParams.Add(TableDBParameter.csmNo(parCsmNo))
        End If
        If parCsdNo <> Nothing Then
            selParams.Add(TableDBParameter.csdNo(parCsdNo))
        End If

        If parCsmYear = 0 Then
            If sbSelectTxt <> Nothing Then sbSelectTxt += ", "
            sbSelectTxt += "Max(csmYear) As " + TablePKColName.csmYear
        End If

        If parCsmNo = 0 Then
            If sbSelectTxt <> Nothing Then sbSelectTxt += ", "
            sbSelectTxt += "Max(csmNo) As " + TablePKColName.csmNo
        End If

        If parCsdNo = Nothing Then
            If sbSelectTxt <> Nothing Then sbSelectTxt += ", "
            sbSelectTxt += "Max(csdNo) As " + TablePKColName.csdNo
        End If

        sbSelectTxt = " Select " + sbSelectTxt   '設定只有Max的欄位

        Try
            findSQL = DBSQLTool.CreateSqlCommand(GetSelectSql(parCsmYear, parCsmNo, parCsdNo, sbSelectTxt, Nothing, Nothing), selParams, parSqlCm, parSqlCn, parSqlTrans)

            findMaxCode = DBSQLTool.GetDBVal(sqlCm:=findSQL) & ""

            If findMaxCode = "" Then
                findMaxCode = "1"
            Else
                If IsNumeric(findMaxCode) Then '假如原本是數值的話
                    findMaxCode = CDbl(findMaxCode) + 1
                Else '非數值
                    findMaxCode = CDbl(findMaxCode) + 1 '把值加一
                End If
            End If

            Return findMaxCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Web控制項-選單資料 GetSelectDdl"
    ''' <summary>
    ''' 取得選單式控制項所需資料
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional ByVal parCsmYear As Integer = 0,
                                               Optional ByVal parCsmNo As Integer = 0,
                                               Optional ByVal parCsdNo As String = Nothing,
                                                Optional ByVal parSelectTxt As String = Nothing,
                                                Optional ByVal parWhereTxt As String = Nothing,
                                                Optional ByVal parOrderTxt As String = Nothing,
                                                Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing,
                                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim sbSelectTxt As String

        sbSelectTxt = " Select csmYear, csmNo, csdNo"

        Try
            Return GetSelectDT(parCsmYear, parCsmNo, parCsdNo, sbSelectTxt, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "自動處理資料庫連線-單一資料表,僅適用於單一資料表-傳DT(不使用Transaction)"
    ''' <summary>
    ''' 自動處理資料庫連線-單一資料表,僅適用於單一資料表-傳DT(不使用Transaction)
    ''' </summary>
    ''' <param name="parDT">已被判斷過資料狀態并包含資料的DataTable</param>
    ''' <param name="parSqlDMLType">要執行的SQL動作型態</param>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType,
                                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                    Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim myTrans As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            With New MyAutoUpdateDBData.SqlDmlPreparation
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                .TableName = parDT.TableName
                .UpdateData()
            End With

            If myTrans Then parSqlTrans.Commit()  'Commit Transaction
        Catch ex As Exception
            If myTrans Then parSqlTrans.Rollback() 'RollBack Transaction
            Throw ex

        Finally
            If myTrans Then
                '依規定類型釋放資源
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' 自動處理資料庫連線-單一資料表(不使用Transaction)-傳DS
    ''' </summary>
    ''' <param name="parDS">已被判斷過資料狀態并包含資料的DataSet</param>
    ''' <param name="parSqlDMLType">要執行的SQL動作型態</param>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType,
                                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                    Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim myTrans As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)   '確保連線可以使用

        Try
            For Each myDT As DataTable In parDS.Tables
                '逐一處理每個DataTable的資料
                AutoUpdateDataToDBSrv(myDT, parSqlDMLType, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
            Next

            If myTrans Then parSqlTrans.Commit()  'Commit Transaction
        Catch ex As Exception
            If myTrans Then parSqlTrans.Rollback() 'RollBack Transaction
            Throw ex

        Finally
            If myTrans Then
                '依規定類型釋放資源
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

#End Region


End Class

End Namespace
