Imports MyTool.Util.DbFunStr
Imports System.Data.SqlClient
''' <summary>
''' prod支出DB
''' </summary>
Public Class ProdDT

    '取得支出主资料datatable
    Public Shared Function GetActMainProdDT(ByVal parAcmYear As Integer, _
    ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        ' Each public method here works in the same two steps: a ProdSql builder turns the
        ' arguments into query text, and ToolsFun.MsDbFun.GetDbTable runs that text and returns
        ' its DataTable to the caller unchanged.
        Dim dt As DataTable
        ' The optional arguments are passed to the builder exactly as received. The default of -1
        ' for parAcmNo1 and Nothing for the select, where and order texts therefore reach ProdSql
        ' as they are, and the rows each default selects are decided in the builder.
        Dim sql As String = ProdSql.GetActMainProdSql(parAcmYear, _
        parAcmNo, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt)
        ' The second argument is always Nothing and parCn is forwarded, so a caller that wants the
        ' query run on a connection it already holds must pass that connection as parCn.
        dt = ToolsFun.MsDbFun.GetDbTable(sql, Nothing, parCn)
        Return dt
    End Function

    '取得支出Prod包括主&明细的datatable
    Public Shared Function GetActDtlProdDT(ByVal parAcmYear As Integer, _
    ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, _
    Optional ByVal parAcdNo As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing _
    ) As DataTable

        ' This has the same shape as GetActMainProdDT, with parAcdNo added after parAcmNo1; its
        ' default of 0 is forwarded like the other defaults.
        Dim dt As DataTable
        Dim sql As String = ProdSql.GetActDtlProdSql(parAcmYear, _
        parAcmNo, parAcmNo1, parAcdNo, parSelectTxt, _
        parWhereTxt, parOrderTxt)
        ' As in the main-record query, parCn is the only caller value that reaches GetDbTable
        ' besides the SQL text.
        dt = ToolsFun.MsDbFun.GetDbTable(sql, Nothing, parCn)
        Return dt
    End Function

    '取得所有凭单资料的datatable(批次)
    Public Shared Function GetAllActVisaDT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, _
    Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
     Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo As Integer = 0, _
    Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, _
    Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, _
    Optional ByVal parAcvBgtYear As Integer = 0, Optional ByVal parAcvBgtMonth As Integer = 0, _
    Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, _
    Optional ByVal parSAcvMonth As Integer = 0, Optional ByVal parEAcvMonth As Integer = 0, _
    Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
    Optional ByVal parBgtUnitNo As String = Nothing, _
    Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parVisaStageFlag As String = "1", Optional ByVal parBaseAcmKidNum As String = Nothing, _
    Optional ByVal parAcmReadyFlag As String = Nothing) As DataTable

        ' All twenty-six arguments go to GetAllActVisaSqlV1 by position, in the order written in
        ' the call below. Adding, removing or reordering a parameter on either side must be
        ' matched on the other, or values will land in the wrong slot with no compiler error when
        ' the types agree.
        Dim dt As DataTable
        ' The defaults are not one sentinel. parAcmNo1, parAcmNo2 and parAcmPassFlag default to
        ' -1, while the visa, pay and month numbers default to 0. parVisaStageFlag defaults to "1"
        ' instead of Nothing, so a caller that omits it still sends a stage value to the builder.
        Dim sql As String = ProdSql.GetAllActVisaSqlV1(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, _
         parAcmNo2, parAcvNo, parAcvNo1, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvBgtYear, parAcvBgtMonth, parAcmWordNum, _
         parAcmPassFlag, parSAcvMonth, parEAcvMonth, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, _
         parAcmKidNum, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag, parBaseAcmKidNum, parAcmReadyFlag)

        ' No connection argument is given here, unlike the single-record queries. This batch query
        ' cannot be pointed at a caller's connection and relies on GetDbTable's own connection
        ' handling.
        dt = ToolsFun.MsDbFun.GetDbTable(sql)
        Return dt
    End Function

    '取得所有凭单资料的datatable(批次)
    Public Shared Function GetAllPayVisaDT(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, _
    Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
     Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, _
    Optional ByVal parAcvNo As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0, _
    Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parAcvBgtYear As Integer = 0, _
    Optional ByVal parAcvBgtMonth As Integer = 0, _
    Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmPassFlag As Integer = -1, _
    Optional ByVal parSAcvMonth As Integer = 0, Optional ByVal parEAcvMonth As Integer = 0, _
    Optional ByVal parMarkUnitNo As String = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, _
    Optional ByVal parBgtUnitNo As String = Nothing, _
    Optional ByVal parAcmKidNum As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parVisaStageFlag As String = "1") As DataTable

        ' The parameters are close to GetAllActVisaDT's but drop the base-kind number and ready
        ' flag and add parAcvSubNo. The pay year and pay number come before the visa numbers in
        ' this signature.
        Dim dt As DataTable
        ' The builder receives its arguments by position in the order written here, so this call
        ' must stay in step with GetAllPayVisaSql's parameter list whenever either side changes.
        Dim sql As String = ProdSql.GetAllPayVisaSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcmNo1, _
         parAcmNo2, parAcpPayYear, parAcpPayNo, parAcvNo1, parAcvNo2, parAcvSubNo, parAcvBgtYear, parAcvBgtMonth, parAcmWordNum, _
         parAcmPassFlag, parSAcvMonth, parEAcvMonth, parMarkUnitNo, parWorkUnitNo, parBgtUnitNo, _
         parAcmKidNum, parSelectTxt, parWhereTxt, parOrderTxt, parVisaStageFlag)

        ' As in GetAllActVisaDT, only the SQL text is passed, so the caller's connection is never
        ' used.
        dt = ToolsFun.MsDbFun.GetDbTable(sql)
        Return dt
    End Function
    '取得支出Payment包括主&明细&凭单的datatable
    Public Shared Function GetActPayDtlProdFrmVisaDT(ByVal parAcmYear As Integer, _
    ByVal parAcmNo As Integer, _
    ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
     Optional ByVal parAcpPayNo1 As Integer = 0, _
    Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcdNo As Integer = 0, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parStatus As String = Nothing, _
    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        ' This has the same parameter list as GetActPayDtlProdDT. The two differ only in which
        ' ProdSql builder produces the query, so keeping their signatures alike means a caller can
        ' switch between them without touching its arguments.
        Dim dt As DataTable
        ' parAcpPayNo1 defaults to 0 while parAcmNo1 defaults to -1. parStatus, default Nothing,
        ' is forwarded as the builder's last argument.
        Dim sql As String = ProdSql.GetActPayDtlProdFrmVisaSql(parAcmYear, _
                                parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo1, parAcdNo, parSelectTxt, _
                                parWhereTxt, parOrderTxt, parStatus)
        ' The caller's connection is forwarded through parCn, as in the other single-record
        ' queries.
        dt = ToolsFun.MsDbFun.GetDbTable(sql, Nothing, parCn)
        Return dt
    End Function

    '取得支出Payment包括主&明细&凭单的datatable
    Public Shared Function GetActPayDtlProdDT(ByVal parAcmYear As Integer, _
    ByVal parAcmNo As Integer, _
    ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
     Optional ByVal parAcpPayNo1 As Integer = 0, _
    Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcdNo As Integer = 0, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parStatus As String = Nothing, _
    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        Dim dt As DataTable
        ' Apart from the builder name, the arguments and their order are the same as in
        ' GetActPayDtlProdFrmVisaDT.
        Dim sql As String = ProdSql.GetActPayDtlProdSql(parAcmYear, _
                                parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo1, parAcdNo, parSelectTxt, _
                                parWhereTxt, parOrderTxt, parStatus)
        ' A Nothing parCn is passed along as it is, leaving the choice of connection to
        ' GetDbTable.
        dt = ToolsFun.MsDbFun.GetDbTable(sql, Nothing, parCn)
        Return dt
    End Function

    '取得支出ProdPay的datatable by:(acmyear,acmno,apypayyear,apypayno)
    Public Shared Function GetActPayProdDT(ByVal parAcmYear As Integer, _
    ByVal parAcmNo As Integer, _
    ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
     Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcmNo1 As Integer = -1, _
    Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        ' This variant takes no detail number. Instead it takes a second number, parAcmNo2
        ' (default -1), which is forwarded right after parAcmNo1.
        Dim dt As DataTable
        ' The free-text select, where and order pieces go last, after all the numeric keys,
        ' matching the order used by the other builders here.
        Dim sql As String = ProdSql.GetActPayProdSql(parAcmYear, _
                                parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, _
                                parAcmNo1, parAcmNo2, parSelectTxt, _
                                parWhereTxt, parOrderTxt)
        ' Only parCn reaches GetDbTable from the caller, besides the SQL text.
        dt = ToolsFun.MsDbFun.GetDbTable(sql, Nothing, parCn)
        Return dt
    End Function
End Class

''' <summary>
''' ProdVal declares no members, so it offers nothing beyond what every object inherits.
''' </summary>
Public Class ProdVal

End Class
