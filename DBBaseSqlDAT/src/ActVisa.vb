Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports MyDBTools
Imports ToolsFun


Public Class ActVisa

    ''' <summary> 获得 删除本期分配金额 的Sql字串 </summary>
    Public Shared Function GetDeleteSql(Optional ByVal parAcvNo As Integer = 0, Optional ByVal parTableName As String = "actVisa") As String
        '本段文本框内，由 CodeSmith 自动生成 GetDeleteSql 代码
        Dim SqlTxt As String = " Delete From " & parTableName & vbCrLf
        SqlTxt &= "               Where 1=1 " & vbCrLf
        SqlTxt &= "                   And acmYear = @parAcmYear" & vbCrLf
        SqlTxt &= "                   And acmNo = @parAcmNo" & vbCrLf
        If parAcvNo > 0 Then
            SqlTxt &= "                    And acvNo = @parAcvNo" & vbCrLf
        End If
        Return SqlTxt
        '本段文本框内，由 CodeSmith 自动生成 GetDeleteSql 代码
    End Function
    ''' <summary> 获得 修改本期分配金额 的Sql字串 </summary>
    Public Shared Function GetEditSql(Optional ByVal parTableName As String = "actVisa") As String
        '本段文本框内，由 CodeSmith 自动生成 GetEditSql 代码
        Dim SqlTxt As String = " Update " & parTableName & " Set " & vbCrLf
        SqlTxt &= "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf
        SqlTxt &= ", acvNo = @paracvNo, acvBgtYear = @paracvBgtYear " & vbCrLf
        SqlTxt &= ", acvBgtMonth = @paracvBgtMonth, acvPlanCode = @paracvPlanCode " & vbCrLf
        SqlTxt &= ", acvOutlayYear = @paracvOutlayYear, acvOutlayCode = @paracvOutlayCode " & vbCrLf
        SqlTxt &= ", acvBgtSourceCode = @paracvBgtSourceCode, acvAccKind = @paracvAccKind " & vbCrLf
        SqlTxt &= ", acvBizCode = @paracvBizCode, acvPrePayFlag = @paracvPrePayFlag " & vbCrLf
        SqlTxt &= ", acvMoney = @paracvMoney, acvMemo = @paracvMemo " & vbCrLf
        SqlTxt &= ", acmNoPrv = @paracmNoPrv, inspect = @parinspect " & vbCrLf
        SqlTxt &= ", acvPassAdjustMoney = @paracvPassAdjustMoney, acvNextYearFlag = @paracvNextYearFlag " & vbCrLf
        SqlTxt &= ", acvPassMoney = @paracvPassMoney, acvBgtKindSet = @paracvBgtKindSet " & vbCrLf
        SqlTxt &= ", acvBgtKind = @paracvBgtKind, acvBgtDepCode = @paracvBgtDepCode " & vbCrLf
        SqlTxt &= ", acvPlanCateCode = @paracvPlanCateCode, acvCostKind = @paracvCostKind " & vbCrLf
        SqlTxt &= "                    Where 1=1 " & vbCrLf
        SqlTxt &= "                And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbCrLf
        SqlTxt &= "                And acvNo = @parOldacvNo" & vbCrLf

        Return SqlTxt
        '本段文本框内，由 CodeSmith 自动生成 GetEditSql 代码
    End Function
    ''' <summary> 获得 插入本期分配金额 的Sql字串 </summary>
    Public Shared Function GetInsertSql(Optional ByVal parTableName As String = "actVisa") As String
        '本段文本框内，由 CodeSmith 自动生成 GetInsertSql 代码
        Dim SqlTxt As String = " Insert Into " & parTableName & " ( " & vbCrLf
        SqlTxt &= "acmYear , acmNo , acvNo" & vbCrLf
        SqlTxt &= " , acvBgtYear , acvBgtMonth , acvPlanCode" & vbCrLf
        SqlTxt &= " , acvOutlayYear , acvOutlayCode , acvBgtSourceCode" & vbCrLf
        SqlTxt &= " , acvAccKind , acvBizCode , acvPrePayFlag" & vbCrLf
        SqlTxt &= " , acvMoney , acvMemo , acmNoPrv" & vbCrLf
        SqlTxt &= " , inspect , acvPassAdjustMoney , acvNextYearFlag" & vbCrLf
        SqlTxt &= " , acvPassMoney , acvBgtKindSet , acvBgtKind" & vbCrLf
        SqlTxt &= " , acvBgtDepCode , acvPlanCateCode , acvCostKind" & vbCrLf
        SqlTxt &= "                                  ) Values (" & vbCrLf
        SqlTxt &= "@paracmYear , @paracmNo , @paracvNo" & vbCrLf
        SqlTxt &= " , @paracvBgtYear , @paracvBgtMonth , @paracvPlanCode" & vbCrLf
        SqlTxt &= " , @paracvOutlayYear , @paracvOutlayCode , @paracvBgtSourceCode" & vbCrLf
        SqlTxt &= " , @paracvAccKind , @paracvBizCode , @paracvPrePayFlag" & vbCrLf
        SqlTxt &= " , @paracvMoney , @paracvMemo , @paracmNoPrv" & vbCrLf
        SqlTxt &= " , @parinspect , @paracvPassAdjustMoney , @paracvNextYearFlag" & vbCrLf
        SqlTxt &= " , @paracvPassMoney , @paracvBgtKindSet , @paracvBgtKind" & vbCrLf
        SqlTxt &= " , @paracvBgtDepCode , @paracvPlanCateCode , @paracvCostKind" & vbCrLf
        SqlTxt &= "                            )"
        Return SqlTxt
        '本段文本框内，由 CodeSmith 自动生成 GetInsertSql 代码
    End Function
    ''' <summary> 获得 查询本期分配金额 的Sql字串 </summary>
    Public Shared Function GetSelectSql(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcvNo As Integer = 0 _
                    , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing _
                    , Optional ByVal parOulCode As String = Nothing, Optional ByVal parBgtSourceCode As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing _
                    , Optional ByVal parAccKindCode As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvMoney As Double = 0D _
                    , Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                    , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parTableName As String = "actVisa") As String
        Dim SqlTxt As String
        If parSelectTxt <> Nothing Then
            SqlTxt = parSelectTxt
        Else '如果没有指定字段信息，那么就用默认的字段信息生成这个Sql
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码

            SqlTxt = " Select  " & vbCrLf
            SqlTxt &= "                    V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode " & vbCrLf
            SqlTxt &= "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf
            SqlTxt &= "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf
            SqlTxt &= "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvBgtKindSet  " & vbCrLf
            SqlTxt &= "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
            SqlTxt &= "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf
            SqlTxt &= "                  ,  VisaMoneyLeft                   ,  TotalPayThisTime                    , V.acvBgtDepCode, BDV.dptName As acvBgtDepName  " & vbCrLf
            SqlTxt &= "                   , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, plnPlanCode) As plnAliasNo  " & vbCrLf
            SqlTxt &= "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        End If
        '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        SqlTxt &= "  From " & parTableName & " V " & vbCrLf
        SqlTxt &= "          Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf
        If SqlTxt.IndexOf("WD.") > 0 Then
            SqlTxt &= " LEFT OUTER JOIN codDepartName WD ON M.acmWorkUnitNo = WD.dptCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("BD.") > 0 Then
            SqlTxt &= " LEFT OUTER JOIN codDepartName BD On IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("BDV.") > 0 Then
            SqlTxt &= " LEFT OUTER JOIN codDepartName BDV On V.acvBgtDepCode = BDV.dptCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("O.") > 0 Then
            SqlTxt &= " Left Join codOutlayCode O On IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
        End If
        If SqlTxt.IndexOf("PN.") > 0 Then
            SqlTxt &= " Left Join codPlanCode PN On IsNull(V.acvPlanCode,'') = PN.plnPlanCode And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
        End If
        If SqlTxt.IndexOf("BO.") > 0 Then
            SqlTxt &= " Left Join codBgtOrigin BO On   IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("K.") > 0 Then
            SqlTxt &= " Left Join codAccKindName K On   IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
        End If
        If SqlTxt.IndexOf("BZ.") > 0 Then
            SqlTxt &= " Left Join codBizName BZ On  IsNull(V.acvBizCode,'') = BZ.BizCode And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
        End If
        If SqlTxt.IndexOf("PC.") > 0 Then
            SqlTxt &= " Left Join codPlanCategory PC On   PC.plnCateCode=IsNull(V.acvPlanCateCode,'')  " & vbCrLf
        End If
        If SqlTxt.IndexOf("CK.") > 0 Then
            SqlTxt &= " Left Join codCostKind CK On  CK.cskCode= V.acvCostKind " & vbCrLf
        End If
        SqlTxt &= "                                Where 1=1 " & vbCrLf
        If parAcmYear > 0 Then
            SqlTxt &= " And V.acmYear =  @paracmYear"
        End If
        If parAcmNo > 0 Then
            SqlTxt &= " And V.acmNo =  @paracmNo"
        End If
        If parAcvNo > 0 Then
            SqlTxt &= " And acvNo =  @paracvNo"
        End If
        '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        If parWhereTxt <> Nothing Then
            SqlTxt &= parWhereTxt
        End If
        SqlTxt &= "  Order By  "
        If parOrderTxt <> Nothing Then
            SqlTxt &= parOrderTxt '这个排序只用于自行定义的字段信息生成的Sql语句
        Else '如果没有传递排序合法参数
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
            SqlTxt &= "  1  "
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        End If
        Return SqlTxt
    End Function

    ''' <summary> 获得 查询本期分配金额 的Sql字串 </summary>
    Public Shared Function GetSelectSqlV1(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcvNo As Integer = 0 _
                    , Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing _
                    , Optional ByVal parOulCode As String = Nothing, Optional ByVal parBgtSourceCode As String = Nothing, Optional ByVal parAcvBizCode As String = Nothing _
                    , Optional ByVal parAccKindCode As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvMoney As Double = 0D _
                    , Optional ByVal parAcvPrePayFlag As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                    , Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parTableName As String = "actVisa") As String
        Dim SqlTxt As String
        If parSelectTxt <> Nothing Then
            SqlTxt = parSelectTxt
        Else '如果没有指定字段信息，那么就用默认的字段信息生成这个Sql
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码

            SqlTxt = " Select  " & vbCrLf
            SqlTxt &= "                    V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode " & vbCrLf
            SqlTxt &= "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf
            SqlTxt &= "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf
            SqlTxt &= "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvBgtKindSet  " & vbCrLf
            SqlTxt &= "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
            SqlTxt &= "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf
            SqlTxt &= "                  ,  VisaMoneyLeft                   ,  TotalPayThisTime                    , V.acvBgtDepCode, BDV.dptName As acvBgtDepName  " & vbCrLf
            SqlTxt &= "                   , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, plnPlanCode) As plnAliasNo  " & vbCrLf
            SqlTxt &= "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        End If
        SqlTxt &= " From ("
        '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        SqlTxt &= " Select  " & vbCrLf
        SqlTxt &= "                    V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear, V.acvBgtMonth, V.acvPlanCode " & vbCrLf
        SqlTxt &= "                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind " & vbCrLf
        SqlTxt &= "                  , V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo, V.acmNoPrv  " & vbCrLf
        SqlTxt &= "                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvBgtKindSet  " & vbCrLf
        SqlTxt &= "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
        SqlTxt &= "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf
        SqlTxt &= "                  , IsNull( V.acvMoney,0) - IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo), 0) As VisaMoneyLeft                   , IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1 V1D Where V1D.acmYear=V.acmYear And V1D.acmNo=V.acmNo And V1D.acmNo1=" & parAcmNo1 & "), 0)   As TotalPayThisTime                    , V.acvBgtDepCode, BDV.dptName As acvBgtDepName  " & vbCrLf
        SqlTxt &= "                   , V.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, plnPlanCode) As plnAliasNo  " & vbCrLf
        SqlTxt &= "                   , V.acvCostKind, CK.cskName As CostKindName  " & vbCrLf
        SqlTxt &= "       From actVisa V " & vbCrLf
        SqlTxt &= "          Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf
        SqlTxt &= " LEFT OUTER JOIN codDepartName BD On IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
        SqlTxt &= " LEFT OUTER JOIN codDepartName BDV On V.acvBgtDepCode = BDV.dptCode " & vbCrLf
        SqlTxt &= " Left Join codOutlayCode O On IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
        SqlTxt &= " Left Join codPlanCode PN On IsNull(V.acvPlanCode,'') = PN.plnPlanCode And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
        SqlTxt &= " Left Join codBgtOrigin BO On   IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
        SqlTxt &= " Left Join codAccKindName K On   IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
        SqlTxt &= " Left Join codBizName BZ On  IsNull(V.acvBizCode,'') = BZ.BizCode And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
        SqlTxt &= " Left Join codPlanCategory PC On   PC.plnCateCode=IsNull(V.acvPlanCateCode,'')  " & vbCrLf
        SqlTxt &= " Left Join codCostKind CK On  CK.cskCode= V.acvCostKind " & vbCrLf
        SqlTxt &= "       Where V.acmYear=" & parAcmYear & " And V.acmNo=" & parAcmNo & vbCrLf
        SqlTxt &= "   Union " & vbCrLf
        SqlTxt &= "       Select  " & vbCrLf
        SqlTxt &= "                    VM.acmYear, VM.acmNo, VM.acvNo, VM.acvBgtYear, VM.acvBgtMonth, VM.acvPlanCode " & vbCrLf
        SqlTxt &= "                  , VM.acvOutlayYear, VM.acvOutlayCode, VM.acvBgtSourceCode, VM.acvAccKind " & vbCrLf
        SqlTxt &= "                  , VM.acvBizCode, VM.acvPrePayFlag, VM.acvMoney, VM.acvMemo, VM.acmNoPrv  " & vbCrLf
        SqlTxt &= "                  , VM.inspect, VM.acvPassAdjustMoney, VM.acvNextYearFlag, VM.acvBgtKindSet  " & vbCrLf
        SqlTxt &= "                  , K.accKindName, BO.orgName, PN.plnPlanName As PlanName , O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName As BgtDepName " & vbCrLf
        SqlTxt &= "                  , M.acmBgtUnitNo, M.acmWorkUnitNo " & vbCrLf
        SqlTxt &= "                  , IsNull( VM.acvMoney,0) - IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1More V1MD Where V1MD.acmYear=VM.acmYear And V1MD.acmNo=VM.acmNo), 0) As VisaMoneyLeft                   , IsNull( (Select Sum(IsNull(acvMoney,0) + IsNull(acvAdjustMoney,0)) From actVisa1More V1MD Where V1MD.acmYear=VM.acmYear And V1MD.acmNo=VM.acmNo And V1MD.acmNo1=" & parAcmNo1 & "), 0)   As TotalPayThisTime                    , VM.acvBgtDepCode, BDV.dptName As acvBgtDepName  " & vbCrLf
        SqlTxt &= "                   , VM.acvPlanCateCode, PC.plnCateName, IsNull(PN.plnAliasNo, plnPlanCode) As plnAliasNo  " & vbCrLf
        SqlTxt &= "                   , VM.acvCostKind, CK.cskName As CostKindName  " & vbCrLf
        SqlTxt &= "  From actVisa VM " & vbCrLf
        SqlTxt &= "          Join actMain M On M.acmYear=VM.acmYear And M.acmNo=VM.acmNo " & vbCrLf
        SqlTxt &= " LEFT OUTER JOIN codDepartName BD On IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
        SqlTxt &= " LEFT OUTER JOIN codDepartName BDV On VM.acvBgtDepCode = BDV.dptCode " & vbCrLf
        SqlTxt &= " Left Join codOutlayCode O On IsNull(  VM.acvOutlayCode,'') = O.oulOutlayCode And IsNull(VM.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
        SqlTxt &= " Left Join codPlanCode PN On IsNull(VM.acvPlanCode,'') = PN.plnPlanCode And IsNull(VM.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
        SqlTxt &= " Left Join codBgtOrigin BO On   IsNull( VM.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
        SqlTxt &= " Left Join codAccKindName K On   IsNull( VM.acvAccKind,'') = K.accKind " & vbCrLf
        SqlTxt &= " Left Join codBizName BZ On  IsNull(VM.acvBizCode,'') = BZ.BizCode And IsNull(VM.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
        SqlTxt &= " Left Join codPlanCategory PC On   PC.plnCateCode=IsNull(VM.acvPlanCateCode,'')  " & vbCrLf
        SqlTxt &= " Left Join codCostKind CK On  CK.cskCode= VM.acvCostKind " & vbCrLf
        SqlTxt &= "       Where VM.acmYear=" & parAcmYear & " And VM.acmNo=" & parAcmNo & vbCrLf
        SqlTxt &= " ) V " & vbCrLf
        SqlTxt &= "          Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo " & vbCrLf
        If SqlTxt.IndexOf("WD.") > 0 Then
            SqlTxt &= " LEFT OUTER JOIN codDepartName WD ON M.acmWorkUnitNo = WD.dptCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("BD.") > 0 Then
            SqlTxt &= " LEFT OUTER JOIN codDepartName BD On IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)   = BD.dptCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("BDV.") > 0 Then
            SqlTxt &= " LEFT OUTER JOIN codDepartName BDV On V.acvBgtDepCode = BDV.dptCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("O.") > 0 Then
            SqlTxt &= " Left Join codOutlayCode O On IsNull(  V.acvOutlayCode,'') = O.oulOutlayCode And IsNull(V.acvOutlayYear,0) = O.codCodeVer  " & vbCrLf
        End If
        If SqlTxt.IndexOf("PN.") > 0 Then
            SqlTxt &= " Left Join codPlanCode PN On IsNull(V.acvPlanCode,'') = PN.plnPlanCode And IsNull(V.acvOutlayYear,0) = PN.codCodeVer " & vbCrLf
        End If
        If SqlTxt.IndexOf("BO.") > 0 Then
            SqlTxt &= " Left Join codBgtOrigin BO On   IsNull( V.acvBgtSourceCode,'') = BO.orgCode " & vbCrLf
        End If
        If SqlTxt.IndexOf("K.") > 0 Then
            SqlTxt &= " Left Join codAccKindName K On   IsNull( V.acvAccKind,'') = K.accKind " & vbCrLf
        End If
        If SqlTxt.IndexOf("BZ.") > 0 Then
            SqlTxt &= " Left Join codBizName BZ On  IsNull(V.acvBizCode,'') = BZ.BizCode And IsNull(V.acvOutlayYear,0) = BZ.codCodeVer " & vbCrLf
        End If
        If SqlTxt.IndexOf("PC.") > 0 Then
            SqlTxt &= " Left Join codPlanCategory PC On   PC.plnCateCode=IsNull(V.acvPlanCateCode,'')  " & vbCrLf
        End If
        If SqlTxt.IndexOf("CK.") > 0 Then
            SqlTxt &= " Left Join codCostKind CK On  CK.cskCode= V.acvCostKind " & vbCrLf
        End If
        SqlTxt &= "                                Where 1=1 " & vbCrLf
        If parAcmYear > 0 Then
            SqlTxt &= " And V.acmYear =  @paracmYear"
        End If
        If parAcmNo > 0 Then
            SqlTxt &= " And V.acmNo =  @paracmNo"
        End If
        If parAcvNo > 0 Then
            SqlTxt &= " And acvNo =  @paracvNo"
        End If
        '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        If parWhereTxt <> Nothing Then
            SqlTxt &= parWhereTxt
        End If
        SqlTxt &= "  Order By  "
        If parOrderTxt <> Nothing Then
            SqlTxt &= parOrderTxt '这个排序只用于自行定义的字段信息生成的Sql语句
        Else '如果没有传递排序合法参数
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
            SqlTxt &= "  1  "
            '本段文本框内，由 CodeSmith 自动生成 GetSelectSql 代码
        End If
        Return SqlTxt
    End Function

    ''' <summary>更新一条本期分配金额.</summary>
    ''' <returns>函数是否成功Y为成功,其余为错误原因</returns>
    Public Shared Function [UpdateData](ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer _
            , Optional ByVal parAcvBgtYear As Integer = 0 _
            , Optional ByVal parAcvBgtMonth As Integer = 0 _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = 0 _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvBgtSourceCode As String = Nothing _
            , Optional ByVal parAcvAccKind As String = Nothing _
            , Optional ByVal parAcvBizCode As String = Nothing _
            , Optional ByVal parAcvPrePayFlag As String = Nothing _
            , Optional ByVal parAcvMoney As Double = 0D _
            , Optional ByVal parAcvMemo As String = Nothing _
            , Optional ByVal parAcmNoPrv As Integer = 0 _
            , Optional ByVal parInspect As String = Nothing _
            , Optional ByVal parAcvPassAdjustMoney As Double = 0D _
            , Optional ByVal parAcvNextYearFlag As String = Nothing _
            , Optional ByVal parAcvPassMoney As Double = 0D _
            , Optional ByVal parAcvBgtKindSet As String = Nothing _
            , Optional ByVal parAcvBgtKind As String = Nothing _
            , Optional ByVal parAcvBgtDepCode As String = Nothing _
            , Optional ByVal parAcvPlanCateCode As String = Nothing _
            , Optional ByVal parAcvCostKind As String = Nothing _
            , Optional ByVal parTableName As String = "actVisa" _
            , Optional ByVal parOldAcmYear As Integer = 0 _
            , Optional ByVal parOldAcmNo As Integer = 0 _
            , Optional ByVal parOldAcvNo As Integer = 0 _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        Dim _Param As New DBBaseTool.ParameterCollection '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        Dim _Out As SqlParameter '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parOldAcmYear > 0, parOldAcmYear, IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null)) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parOldAcmNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parOldAcmNo > 0, parOldAcmNo, IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null)) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcmNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parOldAcvNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parOldAcvNo > 0, parOldAcvNo, IIf(parAcvNo > 0, parAcvNo, SqlInt32.Null)) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvNo > 0, parAcvNo, SqlInt32.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBgtYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBgtYear > 0, parAcvBgtYear, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBgtMonth", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBgtMonth > 0, parAcvBgtMonth, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvPlanCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvPlanCode <> Nothing, parAcvPlanCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvOutlayYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvOutlayYear > 0, parAcvOutlayYear, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvOutlayCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvOutlayCode <> Nothing, parAcvOutlayCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBgtSourceCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBgtSourceCode <> Nothing, parAcvBgtSourceCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvAccKind", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvAccKind <> Nothing, parAcvAccKind, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBizCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBizCode <> Nothing, parAcvBizCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvPrePayFlag", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvPrePayFlag <> Nothing, parAcvPrePayFlag, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvMoney", SqlDbType.Money, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvMoney > 0D, parAcvMoney, SqlMoney.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvMemo", SqlDbType.NVarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvMemo <> Nothing, parAcvMemo, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlInt32.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parInspect", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parInspect <> Nothing, parInspect, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvPassAdjustMoney", SqlDbType.Money, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvPassAdjustMoney <> 0D, parAcvPassAdjustMoney, SqlMoney.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvNextYearFlag", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvNextYearFlag <> Nothing, parAcvNextYearFlag, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvPassMoney", SqlDbType.Money, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvPassMoney > 0D, parAcvPassMoney, SqlMoney.Null) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBgtKindSet", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBgtKindSet <> Nothing, parAcvBgtKindSet, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBgtKind", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBgtKind <> Nothing, parAcvBgtKind, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvBgtDepCode <> Nothing, parAcvBgtDepCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvPlanCateCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvPlanCateCode <> Nothing, parAcvPlanCateCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out = New SqlParameter("@parAcvCostKind", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Out.Value = IIf(parAcvCostKind <> Nothing, parAcvCostKind, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 EditData 代码

        Dim _parCheck As Boolean '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        _parCheck = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, _Param, GetEditSql(parTableName)) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        Try '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            DBSQLTool.GetDBVal(parSqlCm) '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            If _parCheck = True Then parSqlTrans.Commit() '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            Return "Y" '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        Catch ex As Exception '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            If _parCheck = True Then '本段文本框内，由 CodeSmith 自动生成 EditData 代码
                parSqlTrans.Rollback() '本段文本框内，由 CodeSmith 自动生成 EditData 代码
                Throw ex '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            Else '本段文本框内，由 CodeSmith 自动生成 EditData 代码
                Throw ex '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            End If '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        Finally '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            If _parCheck = True Then '本段文本框内，由 CodeSmith 自动生成 EditData 代码
                parSqlCm.Dispose() '本段文本框内，由 CodeSmith 自动生成 EditData 代码
                parSqlCn.Close() '本段文本框内，由 CodeSmith 自动生成 EditData 代码
                parSqlCn.Dispose() '本段文本框内，由 CodeSmith 自动生成 EditData 代码
            End If '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        End Try '本段文本框内，由 CodeSmith 自动生成 EditData 代码
        '本段文本框内，由 CodeSmith 自动生成 EditData 代码
    End Function

    ''' <summary>插入一条本期分配金额.</summary>
    ''' <returns>函数是否成功Y为成功,其余为错误原因</returns>
    Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer _
            , Optional ByVal parAcvBgtYear As Integer = 0 _
            , Optional ByVal parAcvBgtMonth As Integer = 0 _
            , Optional ByVal parAcvPlanCode As String = Nothing _
            , Optional ByVal parAcvOutlayYear As Integer = 0 _
            , Optional ByVal parAcvOutlayCode As String = Nothing _
            , Optional ByVal parAcvBgtSourceCode As String = Nothing _
            , Optional ByVal parAcvAccKind As String = Nothing _
            , Optional ByVal parAcvBizCode As String = Nothing _
            , Optional ByVal parAcvPrePayFlag As String = Nothing _
            , Optional ByVal parAcvMoney As Double = 0D _
            , Optional ByVal parAcvMemo As String = Nothing _
            , Optional ByVal parAcmNoPrv As Integer = 0 _
            , Optional ByVal parInspect As String = Nothing _
            , Optional ByVal parAcvPassAdjustMoney As Double = 0D _
            , Optional ByVal parAcvNextYearFlag As String = Nothing _
            , Optional ByVal parAcvPassMoney As Double = 0D _
            , Optional ByVal parAcvBgtKindSet As String = Nothing _
            , Optional ByVal parAcvBgtKind As String = Nothing _
            , Optional ByVal parAcvBgtDepCode As String = Nothing _
            , Optional ByVal parAcvPlanCateCode As String = Nothing _
            , Optional ByVal parAcvCostKind As String = Nothing _
            , Optional ByVal parTableName As String = "actVisa" _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        Dim _Param As New DBBaseTool.ParameterCollection '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        Dim _Out As SqlParameter '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcmYear > 0, parAcmYear, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcmNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcmNo > 0, parAcmNo, SqlInt32.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvNo > 0, parAcvNo, SqlInt32.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBgtYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBgtYear > 0, parAcvBgtYear, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBgtMonth", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBgtMonth > 0, parAcvBgtMonth, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvPlanCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvPlanCode <> Nothing, parAcvPlanCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvOutlayYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvOutlayYear > 0, parAcvOutlayYear, SqlInt16.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvOutlayCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvOutlayCode <> Nothing, parAcvOutlayCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBgtSourceCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBgtSourceCode <> Nothing, parAcvBgtSourceCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvAccKind", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvAccKind <> Nothing, parAcvAccKind, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBizCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBizCode <> Nothing, parAcvBizCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvPrePayFlag", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvPrePayFlag <> Nothing, parAcvPrePayFlag, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvMoney", SqlDbType.Money, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvMoney > 0D, parAcvMoney, SqlMoney.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvMemo", SqlDbType.NVarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvMemo <> Nothing, parAcvMemo, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlInt32.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parInspect", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parInspect <> Nothing, parInspect, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvPassAdjustMoney", SqlDbType.Money, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvPassAdjustMoney <> 0D, parAcvPassAdjustMoney, SqlMoney.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvNextYearFlag", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvNextYearFlag <> Nothing, parAcvNextYearFlag, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvPassMoney", SqlDbType.Money, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvPassMoney > 0D, parAcvPassMoney, SqlMoney.Null) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBgtKindSet", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBgtKindSet <> Nothing, parAcvBgtKindSet, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBgtKind", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBgtKind <> Nothing, parAcvBgtKind, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvBgtDepCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvBgtDepCode <> Nothing, parAcvBgtDepCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvPlanCateCode", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvPlanCateCode <> Nothing, parAcvPlanCateCode, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out = New SqlParameter("@parAcvCostKind", SqlDbType.VarChar, 0) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Out.Value = IIf(parAcvCostKind <> Nothing, parAcvCostKind, DBNull.Value) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码

        Dim _parCheck As Boolean '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        _parCheck = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, _Param, GetInsertSql(parTableName)) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        Try '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            DBSQLTool.GetDBVal(parSqlCm) '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            If _parCheck = True Then parSqlTrans.Commit() '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            Return "Y" '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        Catch ex As Exception '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            If _parCheck = True Then '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
                parSqlTrans.Rollback() '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
                Throw ex '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            Else '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
                Throw ex '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            End If '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        Finally '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            If _parCheck = True Then '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
                parSqlCm.Dispose() '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
                parSqlCn.Close() '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
                parSqlCn.Dispose() '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
            End If '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        End Try '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
        '本段文本框内，由 CodeSmith 自动生成 InsertData 代码
    End Function

    ''' <summary>删除一条或多条本期分配金额.</summary>
    ''' <returns>函数是否成功Y为成功,其余为错误原因</returns>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
    , Optional ByVal parAcvNo As Integer = 0, Optional ByVal parTableName As String = "actVisa", Optional ByRef parSqlCm As SqlCommand = Nothing _
       , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String
        Dim _Param As New DBBaseTool.ParameterCollection '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        Dim _Out As SqlParameter '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _Out = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _Out.Value = parAcmYear '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _Out = New SqlParameter("@parAcmNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _Out.Value = parAcmNo '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        If parAcvNo > 0 Then
            _Out = New SqlParameter("@parAcvNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            _Out.Value = parAcvNo '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        End If
        Dim _parCheck As Boolean '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        _parCheck = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, _Param, GetDeleteSql(parAcvNo, parTableName)) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码

        Try '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            DBSQLTool.GetDBVal(parSqlCm) '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            parSqlCm.Parameters.Clear() '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            If _parCheck = True Then parSqlTrans.Commit() '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            Return "Y" '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        Catch ex As Exception '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            If _parCheck = True Then '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
                parSqlTrans.Rollback() '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
                Throw ex '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            Else '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
                Throw ex '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            End If '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        Finally '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            If _parCheck = True Then '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
                parSqlCm.Dispose() '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
                parSqlCn.Close() '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
                parSqlCn.Dispose() '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
            End If '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        End Try '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
        '本段文本框内，由 CodeSmith 自动生成 DeleteData 代码
    End Function

    ''' <summary>查询本期分配金额,返回DataTable.</summary>
    Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcvNo As Integer = 0 _
            , Optional ByVal parTableName As String = "actVisa" _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
            , Optional ByRef parSqlCm As SqlCommand = Nothing _
            , Optional ByRef parSqlCn As SqlConnection = Nothing _
            , Optional ByRef parTrans As SqlTransaction = Nothing _
     ) As DataTable
        Try
            Dim _Param As New DBBaseTool.ParameterCollection '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            Dim _Out As SqlParameter '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            If parAcmYear > 0 Then
                _Out = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
                _Out.Value = parAcmYear '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
                _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            End If
            If parAcmNo > 0 Then
                _Out = New SqlParameter("@parAcmNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
                _Out.Value = parAcmNo '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
                _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            End If
            If parAcvNo > 0 Then
                _Out = New SqlParameter("@parAcvNo", SqlDbType.Int, 0) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
                _Out.Value = parAcvNo '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
                _Param.Add(_Out) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            End If
            Dim _Sql As String '本段文本框内，由 CodeSmith 自动生成 SelectData 代码

            _Sql = GetSelectSql(parAcmYear, parAcmNo, parAcvNo, parSelectTxt:=parSelectTxt, parWhereTxt:=parWhereTxt, parOrderTxt:=parOrderTxt, parTableName:=parTableName) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(_Sql, _Param)) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
        Catch ex As Exception '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            Throw ex '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
        Finally '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
            DBSQLTool.CloseCn(parSqlCn) '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
        End Try '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
        '本段文本框内，由 CodeSmith 自动生成 SelectData 代码
    End Function

End Class
