' Builds T-SQL text fragments for voucher and payment reports by string concatenation; none of it
' runs a query. actPV1JoinP1SQL builds a FROM source: a payment view joined to actPay1. The key
' functions form a chain: actPVKeySQL calls actV2KeySQL, which calls actV1KeySQL, which calls
' actVKeySQL, and each level adds the key columns of one deeper voucher table. actResKindSQL and
' GetBgtDtlBaseSQL emit conditions that refer to aliases the calling query must define.
Imports System.Data.SqlClient
Imports ToolsFun.VBFun
Imports DB.ActBaseSQL.DAT.ReportFun
''' <summary>
''' 报表 - 常用函数
''' </summary>
Partial  Public Class ReportFun

    ''' <summary>
    ''' 付款视图关联付款  2016.02.16
    ''' </summary>
    ''' <param name="actVisaTBSQL">使用的付款视图，默认为ActPayVisa1（无相关子表信息的付款）</param>
    ''' <param name="JoinSQL">连接的子表 eg:  JOIN ActPayDtl PD ON</param>
    ''' <param name="PV1">付款视图的别名--默认PV1</param>
    ''' <param name="P1">付款的别名--默认P1</param>
    ''' <param name="P1FilterSQL">连接付款的附加语句</param>
    Public Shared Function actPV1JoinP1SQL(Optional ByVal actVisaTBSQL As String = Nothing, Optional ByVal JoinSQL As String = Nothing, Optional ByVal PV1 As String = "PV1", Optional ByVal P1 As String = "P1", Optional ByVal P1FilterSQL As String = Nothing) As String
        ' An empty alias falls back to PV1, so the ON clause below always has a left side.
        If PV1 = "" Then PV1 = "PV1"
        Dim SQL As String = ""
        ' A Nothing string compares equal to "" in VB, so both select the default view; any other
        ' text is wrapped in parentheses as a derived table.
        If actVisaTBSQL = Nothing Then
            SQL &= "ActPayVisa1"
        Else
            SQL &= "(" & actVisaTBSQL & vbCrLf & ")"
        End If
        SQL &= " " & PV1 & vbCrLf

        If JoinSQL <> "" Then SQL &= JoinSQL & vbCrLf
        ' A filter with an empty P1 still gets the join under the default alias P1; with both
        ' empty, no join is added.
        If P1 = "" AndAlso P1FilterSQL <> "" Then P1 = "P1"
        If P1 <> "" Then
            SQL &= "JOIN actPay1 " & P1 & vbCrLf
            ' acmNo matches the view's acmNoPrv when that is not null, otherwise its own acmNo.
            SQL &= " ON " & P1 & ".acmYear=" & PV1 & ".acmYear AND " & P1 & ".acmNo=IsNull(" & PV1 _
                & ".acmNoPrv, " & PV1 & ".acmNo) And " & P1 & ".acpPayYear=" & PV1 & ".acpPayYear " & vbCrLf _
                & " And " & P1 & ".acpPayNo=" & PV1 & ".acpPayNo And " & P1 & ".acpPayNo1=" & PV1 & ".acpPayNo1" & vbCrLf

            ' Appended as is, so the text must itself continue the ON clause, for example starting
            ' with AND.
            SQL &= P1FilterSQL
        End If

        Return SQL
    End Function
    ''' <summary>
    ''' 凭证主表关键字  2016.05.20
    ''' </summary>
    ''' <param name="V1">凭证的别名--默认V1</param>
    ''' <param name="V">被连接的凭证的别名</param>
    Public Shared Function actVKeySQL(ByVal V1 As String, ByVal V As String) As String
        ' With no target alias there is nothing to compare, so callers get an empty string.
        If V = "" Then Return ""
        If V1 = "" Then V1 = "V1"
        Return " " & V1 & ".acmYear=" & V & ".acmYear AND " & V1 & ".acmNo=" & V & ".acmNo AND " & V1 & ".acvNo=" & V & ".acvNo " & vbCrLf
    End Function
    ''' <summary>
    ''' 凭证附表关键字  2016.05.20
    ''' </summary>
    ''' <param name="V2">凭证的别名--默认V2</param>
    ''' <param name="V1">附表的别名</param>
    ''' <param name="V">被连接的凭证的别名</param>
    Public Shared Function actV1KeySQL(ByVal V2 As String, ByVal V1 As String, Optional ByVal V As String = Nothing) As String
        If V2 = "" Then V2 = "V2"
        Dim SType As Integer
        ' An alias starting with a letter or underscore means compare with that table. Anything
        ' else, such as "0", clears the name and adds only zero tests.
        If V1 <> "" Then
            If Char.IsLetter(V1(0)) OrElse V1(0) = "_" Then
                SType = 1
            Else
                SType = 2
                V1 = ""
            End If
        Else
            SType = 0
        End If
        ' The main-key part compares against V when given, otherwise against V1. Example:
        ' actV1KeySQL("V2","V1") gives V2.acmYear=V1.acmYear AND V2.acmNo=V1.acmNo AND
        ' V2.acvNo=V1.acvNo, then the acmNo1/acvNo1 matches.
        Dim SQL As String = actVKeySQL(V2, IIf(V <> "", V, V1))

        If SType = 1 Then
            ' ISNULL(...,0) makes a null sub-number equal to 0, so rows lacking these numbers
            ' still match each other.
            SQL &= " AND ISNULL(" & V2 & ".acmNo1,0)=ISNULL(" & V1 & ".acmNo1,0) AND ISNULL(" & V2 & ".acvNo1,0)=ISNULL(" & V1 & ".acvNo1,0)" & vbCrLf
        ElseIf SType = 2 Then
            SQL &= " AND ISNULL(" & V2 & ".acmNo1,0)=0 AND ISNULL(" & V2 & ".acvNo1,0)=0" & vbCrLf
        End If
        Return SQL
    End Function
    ''' <summary>
    ''' 凭证附表关键字  2016.05.20
    ''' </summary>
    ''' <param name="PV">凭证的别名--默认PV</param>
    ''' <param name="V2">附表的别名</param>
    ''' <param name="V1">被连接的附表的别名</param>
    ''' <param name="V">被连接的主表的别名</param>
    Public Shared Function actV2KeySQL(ByVal PV As String, ByVal V2 As String, Optional ByVal V1 As String = Nothing, Optional ByVal V As String = Nothing) As String
        If PV = "" Then PV = "PV"
        Dim SType As Integer
        If V2 <> "" Then
            If Char.IsLetter(V2(0)) OrElse V2(0) = "_" Then
                SType = 1
            Else
                SType = 2
                V2 = ""
            End If
        Else
            SType = 0
        End If
        ' Passes V1 if given, else V2, one level down, so a single alias can stand for every
        ' level.
        Dim SQL As String = actV1KeySQL(PV, IIf(V1 <> "", V1, V2), V)

        If SType = 1 Then
            SQL &= " AND ISNULL(" & PV & ".acmNo2,0)=ISNULL(" & V2 & ".acmNo2,0) AND ISNULL(" & PV & ".acvNo2,0)=ISNULL(" & V2 & ".acvNo2,0)" & vbCrLf
        ElseIf SType = 2 Then
            SQL &= " AND ISNULL(" & PV & ".acmNo2,0)=0 AND ISNULL(" & PV & ".acvNo2,0)=0" & vbCrLf
        Else
            ' Unlike actV1KeySQL, an empty V2 returns nothing at all, not even the main keys.
            Return ""
        End If
        Return SQL
    End Function
    ''' <summary>
    ''' 凭证分录关键字  2016.05.20
    ''' </summary>
    ''' <param name="PV1">凭证分录的别名--默认PV1</param>
    ''' <param name="PV">被连接的凭证分录的别名</param>
    ''' <param name="V2">被连接的附表的别名</param>
    ''' <param name="V1">被连接的附表的别名</param>
    ''' <param name="V">被连接的主表的别名</param>
    Public Shared Function actPVKeySQL(ByVal PV1 As String, ByVal PV As String, Optional ByVal V2 As String = Nothing, Optional ByVal V1 As String = Nothing, Optional ByVal V As String = Nothing) As String
        If PV1 = "" Then PV1 = "PV1"
        Dim SType As Integer
        If PV <> "" Then
            If Char.IsLetter(PV(0)) OrElse PV(0) = "_" Then
                SType = 1
            Else
                SType = 2
                PV = ""
            End If
        Else
            SType = 0
        End If
        ' Example: actPVKeySQL("PV1","PV") passes PV down to actVKeySQL. The result compares PV1
        ' with PV on acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2 and acvNo2, then on the payment
        ' keys below.
        Dim SQL As String = actV2KeySQL(PV1, IIf(V2 <> "", V2, PV), V1, V)

        If SType = 1 Then
            SQL &= " AND " & PV1 & ".acpPayYear=" & PV & ".acpPayYear AND " & PV1 & ".acpPayNo=" & PV & ".acpPayNo AND " & PV1 & ".acvSubNo=" & PV & ".acvSubNo" & vbCrLf
        ElseIf SType = 2 Then
            ' No ISNULL is used here, so a null payment key does not satisfy =0.
            SQL &= " AND " & PV1 & ".acpPayYear=0 AND " & PV1 & ".acpPayNo=0 AND " & PV1 & ".acvSubNo=0" & vbCrLf
        Else
            Return ""
        End If
        Return SQL
    End Function
    ''' <summary>
    ''' 付款附表资金性质  2016.09.18
    ''' </summary>
    Public Shared Function actResKindSQL(Optional ByVal V As String = Nothing, Optional ByVal V1 As String = Nothing, Optional ByVal V2 As String = Nothing, Optional ByVal PV As String = Nothing) As String
        ' Each non-empty alias wraps the previous expression, so later parameters take precedence.
        ' With V="V" and PV="PV" this gives ISNULL(RPV.ResKind,ISNULL(RV.ResKind,'')).
        Dim ResKindSql As String = "''"
        If V <> "" Then ResKindSql = "ISNULL(R" & V & ".ResKind," & ResKindSql & ")"
        If V1 <> "" Then ResKindSql = "ISNULL(R" & V1 & ".ResKind," & ResKindSql & ")"
        If V2 <> "" Then ResKindSql = "ISNULL(R" & V2 & ".ResKind," & ResKindSql & ")"
        If PV <> "" Then ResKindSql = "ISNULL(R" & PV & ".ResKind," & ResKindSql & ")"
        ' If no alias was given the seed is unchanged, and no condition is returned.
        If ResKindSql = "''" Then Return ""
        Return " AND " & ResKindSql & "=''" & vbCrLf
    End Function
    ''' <summary>
    ''' 预算关联  2014.08.28
    ''' </summary>
    ''' <param name="EDate">日期范围</param>
    ''' <param name="SDate">日期范围</param> 
    ''' <param name="bgtKind">预算范围：1：基本支出 2：项目支出 null:不限制</param> 
    Public Shared Function GetBgtDtlBaseSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal bgtKind As String = Nothing) As String
        Dim SQL As String = ""
        ' The ON clause refers to M, PV1, PV and V, which the surrounding query must define.
        SQL &= " FULL OUTER JOIN bgtBudget B" & vbCrLf
        SQL &= "ON  B.bgtYear=M.acmYear" & vbCrLf
        SQL &= "AND B.bgtTeaCode=M.acmTeaCode" & vbCrLf
        ' Department and work unit fall back to each other when one is null.
        SQL &= "AND B.bgtDepCode=ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo)" & vbCrLf
        SQL &= "AND B.bgtWorkUnitNo=ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo)" & vbCrLf
        ' Each attribute takes the first non-null value in the order PV1, PV, V.
        SQL &= "AND B.bgtOutlayYear=ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V.acvOutlayYear)" & vbCrLf
        SQL &= "AND B.bgtPlanCode=ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V.acvPlanCode)" & vbCrLf
        SQL &= "AND B.bgtOutlayCode=ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V.acvOutlayCode)" & vbCrLf
        SQL &= "AND B.bgtBgtSourceCode=ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V.acvBgtSourceCode)" & vbCrLf
        SQL &= "AND B.bgtAccKind=ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V.acvAccKind)" & vbCrLf
        SQL &= "AND B.bgtBizCode=ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V.acvBizCode)" & vbCrLf
        ' Only placeholders are added; the caller must bind @SDate and @EDate as parameters.
        If SDate <> Nothing Then SQL &= "AND B.bgtDate>=@SDate " & vbCrLf
        If EDate <> Nothing Then SQL &= "AND B.bgtDate<=@EDate " & vbCrLf
        ' Drops budget rows that have neither a plan code nor an outlay code.
        SQL &= "AND (ISNULL(B.bgtPlanCode,'')<>'' OR ISNULL(B.bgtOutlayCode,'')<>'') "
        If bgtKind = Nothing Then
            ' No budget kind means no restriction.
        ElseIf Not IsNumeric(bgtKind) OrElse CBool(bgtKind) Then
            SQL &= "AND B.bgtKind IN ('" & bgtKind & "') " & vbCrLf
        Else
            ' For kind zero, rows match when their kind is null or anything other than 1 and 2.
            SQL &= "AND ISNULL(B.bgtKind,'0') NOT IN ('1','2')" & vbCrLf
        End If
        Return SQL
    End Function

End Class
