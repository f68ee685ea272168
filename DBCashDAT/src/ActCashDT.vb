Imports System.Data.SqlClient
Imports MyLib

Imports ToolsFun
Imports MyDBTools

Imports BL.BaseClass.Tools.StrUtility
Imports BL.Act.BIZ
Imports BL.BaseClass.Tools.DateUtility


Imports DB.DetailTables
Imports DB.ActData

Imports BL.BaseClass.Tools
Imports BL.Emp.BIZ
Imports DB.ActReports.DAT
Imports BL.Message.BIZ

Imports ExcelHelper

Public Class ActCashDT

    '根據來源取會計傳票(使用標頭檔)
    Public Shared Function GetCashNoValDT(ByVal parCsmYear As Integer, ByVal parCashInFlag As String, Optional ByVal parTableName As String = "cashMain",
                                 Optional ByVal parCsmKind As String = "0", Optional ByVal parCreateUser As String = Nothing, Optional ByVal parcnPhase As String = "0",
                            Optional ByVal parCsCode As String = Nothing) As DataTable

        ' Builds a query that lists voucher batches for one year. CsmNoName labels each row with
        ' the order batch number, falling back to csmBatchNo and then csmNo, followed by a
        ' month/day range. For example, batch 12 running from June 3 to June 10 gives "12
        ' (6/3－6/10 )". CsmNoName1 uses the order batch number or the order number, so it is NULL
        ' when neither exists. The LEFT JOIN keeps header rows that have no cashOrderNo row for
        ' the given phase and kind, leaving the O columns NULL. A NULL csmInFlag is matched as
        ' '0'.
        Dim strSqlCmd As String = " Select 
        M.csmNo 
       -- 2014.06.11：Add：種類各自獨立批號(零用金、電子支付、合併作業) 
       , Convert(varchar(10), IsNull(ISNULL(O.cnOrderBatchNo, csmBatchNo), M.csmNo)) + 
       ' ('+ Convert(varchar(2),Month(csmSDate))+'/'+CONVERT (varchar(2),Day(csmSDate)) 
       +'－'+ 
       CONVERT (varchar(2),Month(csmEDate))+'/'+CONVERT (varchar(2),Day(csmEDate))+' )' As CsmNoName 
       , O.cnOrderNo,O.cnOrderBatchNo 
       , CONVERT(varchar(10),ISNULL(O.cnOrderBatchNo,O.cnOrderNo)) + 
       ' ('+ Convert(varchar(2),Month(csmSDate))+'/'+CONVERT (varchar(2),Day(csmSDate)) 
       +'－'+ 
       CONVERT (varchar(2),Month(csmEDate))+'/'+CONVERT (varchar(2),Day(csmEDate))+' )' As CsmNoName1, 
       M.csmBatchNo, O.cnOrderBatchNo  -- 2014.06.11：Add 
From " & parTableName & " M LEFT JOIN cashOrderNo O ON O.cnPhase=@parcnPhase AND O.cskKind=@parCsmKind AND M.csmNo=O.csmNo AND M.csmYear=O.cnYear
Where csmYear=@parCsmYear And IsNull(csmInFlag,'0')=@parCashInFlag     "

        ' The csmKind filter is applied only to cashMain1. The @parCsmKind parameter is still
        ' always added below, because the join condition uses it for every table.
        If parTableName = "cashMain1" Then
            strSqlCmd += " AND csmKind=@parCsmKind " & vbCrLf
        End If
        ' A VB string compared with Nothing treats Nothing and "" alike, so an empty code also
        ' skips this filter. The text goes into IN (...) exactly as given, so the caller must pass
        ' it already formatted as an SQL value list.
        If parCsCode <> Nothing Then
            strSqlCmd += " AND csCode IN (" & parCsCode & ") " & vbCrLf
        End If
        ' This condition must stay identical to the one that adds @parCreateUser below. If the two
        ' differ, the query either lacks the parameter or is given one it does not use.
        If parCreateUser <> Nothing Then
            strSqlCmd += " AND CreateUser=@parCreateUser" & vbCrLf
        End If
        ' Sorts by batch number, falling back to csmNo, with the highest first. The result
        ' therefore follows the same fallback as the first part of CsmNoName.
        strSqlCmd += "       Order By  IsNull(csmBatchNo, M.csmNo) Desc  "

        '2014.06.04：Alter Order by：以IsNull(csmBatchNo, M.csmNo)來排序，原本是O.cnOrderBatchNo


        Dim MyCom As New SqlCommand
        ' The command gets no connection here. Running it is left to MsDbFun.GetDbTable.
        MyCom.CommandText = strSqlCmd

        With MyCom.Parameters
            If .Count > 0 Then .Clear()

            .Add(New SqlParameter("@parCsmYear", SqlDbType.SmallInt))
            ' A year of 0 is replaced by WebDateFun.GetWorkCYear(Nothing). IIf evaluates both
            ' branches, so GetWorkCYear is called even when a year is supplied.
            MyCom.Parameters("@parCsmYear").Value = IIf(Val(parCsmYear) = 0, WebDateFun.GetWorkCYear(Nothing), parCsmYear)
            .Add(New SqlParameter("@parCashInFlag", SqlDbType.VarChar, 1))
            MyCom.Parameters("@parCashInFlag").Value = parCashInFlag
            ' A Nothing phase or kind is sent as an empty string, so the join then matches only
            ' cashOrderNo rows holding ''.
            .AddWithValue("@parcnPhase", If(parcnPhase, ""))
            .AddWithValue("@parCsmKind", If(parCsmKind, ""))
            ' This is added only when the CreateUser clause was appended above.
            If parCreateUser <> Nothing Then .AddWithValue("@parCreateUser", parCreateUser)
        End With

        ' The DataTable comes from MsDbFun.GetDbTable, which runs the parameterised command built
        ' above.
        Return MsDbFun.GetDbTable(MyCom)
    End Function


    ''' <summary>
    ''' The SQL text comes from ActCashSql.GetCashDtlSql, with every argument forwarded in
    ''' declaration order. The text is then run as a plain string with no command parameters, so any
    ''' filtering depends entirely on what that builder writes.
    ''' </summary>
    Public Shared Function GetCashDtlDT(ByVal parAcmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal parPassFlag As String = "1", Optional ByVal parCashTableName As String = "cashDtl", Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parUnitFilter As String = Nothing, Optional ByVal parUnitNo As String = Nothing, Optional ByVal parPaymentKind As String = Nothing, Optional ByVal parAcpPayMonth As Integer = 0, Optional ByVal parJoinCash1 As String = "0", Optional ByVal parCsCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSortFlag As Boolean = False, Optional ByVal parAcmKidNum As String = Nothing) As DataTable
        Dim StrCmd As String = ActCashSql.GetCashDtlSql(parAcmYear, parCsmNo, parStatus, parPassFlag, parCashTableName, parSelectTxt, parWhereTxt, _
                                              parOrderTxt, parUnitFilter, parUnitNo, parPaymentKind, parAcpPayMonth, parJoinCash1, parCsCode, parAcmWordNum, parSortFlag, parAcmKidNum)
        Return MsDbFun.GetDbTable(StrCmd)
    End Function


    ''' <summary>
    ''' parCsmNo defaults to Nothing, which for an Integer is 0. An omitted voucher number therefore
    ''' reaches ActCashSql.GetCashMainSql as 0.
    ''' </summary>
    Public Shared Function GetCashMainDT(ByVal parAcmYear As Integer, Optional ByVal parCsmNo As Integer = Nothing, Optional ByVal parDate As String = Nothing,
                  Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                   Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parUnitNo As String = Nothing,
                  Optional ByVal parCsCode As String = Nothing, Optional ByVal parCsmKind As String = Nothing) As DataTable

        Dim StrCmd As String = ActCashSql.GetCashMainSql(parAcmYear, parCsmNo, parDate, parSelectTxt, parWhereTxt, parOrderTxt, _
                                                                                     parCsmMonth, parCreateUser, parUnitNo, parCsCode, parCsmKind)
        Return MsDbFun.GetDbTable(StrCmd)

    End Function

    ''' <summary>
    ''' This is a pass-through to ActCashSql.GetCashDtl1Sql. Adding or reordering a parameter means
    ''' changing both signatures together, because the arguments are positional.
    ''' </summary>
    Public Shared Function GetCashDtl1DT(ByVal parAcmYear As Integer, Optional ByVal parCsmNo As Integer = Nothing, Optional ByVal parStatus As String = "1", Optional ByVal parPassFlag As String = "1", Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parModFlag As String = "2", Optional ByVal parCreateUser As String = Nothing, Optional ByVal parIsCash As String = "1", Optional ByVal tmpCreateUser As String = "0", Optional ByVal parCrCode As String = Nothing, Optional ByVal parDetailPass As Boolean = False, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSortFlag As Boolean = False, Optional ByVal parcnPhase As String = Nothing, Optional ByVal parcskKind As String = Nothing, Optional ByVal parcsCode As String = Nothing, Optional ByVal parLockCsCode As String = "1") As DataTable

        Dim StrCmd As String = ActCashSql.GetCashDtl1Sql(parAcmYear, parCsmNo, parStatus, parPassFlag, parSelectTxt, parWhereTxt, parOrderTxt, parModFlag, parCreateUser,
                                               parIsCash, tmpCreateUser, parCrCode, parDetailPass, parAcmWordNum, parSortFlag, parcnPhase, parcskKind, parcsCode, parLockCsCode)
        Return MsDbFun.GetDbTable(StrCmd)
    End Function

    ''' <summary>
    ''' parCsmKind defaults to "0" here. This matches the default kind used by GetCashNoValDT, so
    ''' both methods look at the same kind of batch when called without it.
    ''' </summary>
    Public Shared Function GetCashMain1DT(ByVal parAcmYear As Integer, Optional ByVal parCsmKind As String = "0", Optional ByVal parCsmNo As Integer = Nothing, Optional ByVal parSDate As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmUnitNo As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable

        Dim StrCmd As String = ActCashSql.GetCashMain1Sql(parAcmYear, parCsmKind, parCsmNo, parSDate, parEDate, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, _
                                               parCsmUnitNo, parCsmMonth, parCreateUser, parCsCode)
        Return MsDbFun.GetDbTable(StrCmd)
    End Function


    ''' <summary>
    ''' The Integer optionals parCinNo, parCsmYear and parCsmNo default to 0. Any string optional
    ''' left out arrives at ActCashSql.GetCashInSql as Nothing.
    ''' </summary>
    Public Shared Function GetCashInDT(ByVal parCinYear As Integer, Optional ByVal parCinNo As Integer = Nothing, Optional ByVal parCinDate As String = Nothing, Optional ByVal parCsmYear As Integer = Nothing, Optional ByVal parCsmNo As Integer = Nothing, Optional ByVal parStatus As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parSortMonth As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
        Dim StrCmd As String = ActCashSql.GetCashInSql(parCinYear, parCinNo, parCinDate, parCsmYear, parCsmNo, parStatus, parSelectTxt, parWhereTxt, parOrderTxt, parCreateUser, parSortMonth, parCsCode)
        Return MsDbFun.GetDbTable(StrCmd)
    End Function


    ''' <summary>
    ''' Always passes Nothing as the last argument to ActCashSql.GetShowCashSql, so callers cannot
    ''' set that value through this method.
    ''' </summary>
    Public Shared Function GetShowCashDT(ByVal parAcmYear As Integer, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parTableStatus As String = "0", Optional ByVal parCsCode As String = Nothing) As DataTable
        Dim StrCmd As String = ActCashSql.GetShowCashSql(parAcmYear, parCreateUser, parTableStatus, parCsCode, Nothing)
        Return MsDbFun.GetDbTable(StrCmd)
    End Function

End Class
