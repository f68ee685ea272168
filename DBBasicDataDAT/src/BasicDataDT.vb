Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun
Imports DB.BasicData

''' <summary>
''' Returns the basic lookup data (plans, outlays, departments, staff, business units and related
''' mappings) as DataTables. Most methods pass their filter arguments unchanged to a matching SQL
''' builder on BasicData and hand the resulting text to MsDbFun.GetDbTable, so columns, filters and
''' ordering are decided in the builders, not here. GetActPowerDepDT is different: it opens its own
''' connection and runs a parameterized query against a table-valued function. GetCtrlDepBizDT runs
''' a second query through GetBizNameDT when its own result is empty. The class holds no state, so
''' the shared functions need no order of calls.
''' </summary>
Public Class BasicDataDT
    ''' <summary>
    ''' 傳回 計畫代號檔
    ''' </summary>
    Public Shared Function GetPlanDT(ByVal parField As String, _
        Optional ByVal parYear As Integer = 0, _
        Optional ByVal parPlanID As String = Nothing, _
        Optional ByVal parPlanName As String = Nothing, _
        Optional ByVal parLevel As String = "2", _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parJoinFlag As String = Nothing, _
        Optional ByVal parFullName As Boolean = False, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing, _
        Optional ByVal parCn As SqlConnection = Nothing, _
        Optional ByVal parPlanTableName As String = "codPlanCode") As DataTable
        ' Every argument goes to GetPlanSql by position, so the parameter order here must stay in
        ' step with the builder's signature; parPlanTableName lets the same builder read a table
        ' other than codPlanCode.
        Dim SqlTxt As String
        SqlTxt = BasicData.GetPlanSql(parField, parYear, parPlanID, parPlanName, _
                                      parLevel, parDate, parJoinFlag, _
                                      parFullName, parWhereTxt, parOrderTxt, parPlanTableName)

        ' parCn goes in GetDbTable's third position with the second left at its default, so a
        ' caller can run the query on a connection it already holds; when parCn is Nothing, the
        ' connection is left to GetDbTable.
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt, , parCn)
    End Function

    ''' <summary>
    ''' 傳回 科目別
    ''' </summary>
    Public Shared Function GetOutlayDT(ByVal parField As String, _
        Optional ByVal parYear As Integer = 0, _
        Optional ByVal parOutlayID As String = Nothing, _
        Optional ByVal parOutlayName As String = Nothing, _
        Optional ByVal parLevel As String = "2", _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing, _
        Optional ByVal parTableName As String = "codOutlayCode") As DataTable
        Dim SqlTxt As String
        ' parTableName plays the same role as parPlanTableName in GetPlanDT, but this method has
        ' no connection argument, so the query always runs through GetDbTable's own connection
        ' handling.
        SqlTxt = BasicData.GetOutlaySql(parField, parYear, parOutlayID, parOutlayName, _
                                        parLevel, parDate, parWhereTxt, parOrderTxt, parTableName)

        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 科目別
    ''' </summary>
    Public Shared Function GetAccKindDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' The fourth argument of GetAccKindSql is not exposed by this method and always receives
        ' Nothing, so callers cannot set it from here.
        SqlTxt = BasicData.GetAccKindSql(parField, parID, parName, Nothing, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 經費來源
    ''' </summary>
    Public Shared Function GetBgtSourceDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parYear As String = Nothing, _
        Optional ByVal parCode As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parLevel As Integer = 1, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parJoinFlag As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parYear is a String and parLevel an Integer defaulting to 1 here, while GetPlanDT takes
        ' an Integer year and a String level defaulting to "2"; callers moving between these
        ' methods must convert accordingly.
        SqlTxt = BasicData.GetBgtSourceSql(parField, parYear, parCode, parName, _
                                        parLevel, parDate, parJoinFlag, _
                                        parWhereTxt, parOrderTxt)

        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 業務專案
    ''' </summary>
    Public Shared Function GetBizNameDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parYear As String = Nothing, _
        Optional ByVal parCode As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parJoinFlag As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        SqlTxt = BasicData.GetBizNameSql(parField, parYear, parCode, parName, _
                                        parDate, parJoinFlag, parWhereTxt, parOrderTxt)

        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    '''  取得使用者 於 特定權限 下可用部門
    ''' </summary>
    ''' <param name="parUsrNo"> 使用者編號</param>
    ''' <param name="parPowerNo"> 權限編號</param>
    Public Shared Function GetActPowerDepDT(Optional ByVal parUsrNo As Integer = 0, _
                                            Optional ByVal parPowerNo As Integer = 0, _
                                            Optional ByVal parDate As String = Nothing) As DataTable
        Dim SqlTxt As String
        Dim DT As DataTable
        Dim objCmd As New SqlCommand
        Dim Conn As SqlConnection
        ' The connection is created and opened here, not left to GetDbTable, so the command built
        ' below can carry it; CloseConn in the Finally releases it.
        Conn = ToolsFun.MsDbFun.NewConn()
        Conn.Open()
        Try
            ' An empty or Nothing parDate sends the SQL keyword default as the function's fourth
            ' argument, so the database function applies its own date; the third argument takes
            ' its default in both branches.
            If String.IsNullOrEmpty(parDate) Then
                SqlTxt = " SELECT * FROM fn_GetActPowerDepDT(@UsrNo,@PowerNo,default,default)"
            Else
                SqlTxt = " SELECT * FROM fn_GetActPowerDepDT(@UsrNo,@PowerNo,default,@Date)"
                ' @Date is added only in this branch so the parameter collection matches exactly
                ' the placeholders present in the command text.
                objCmd.Parameters.AddWithValue("@Date", parDate)
            End If
            ' Both values are always bound, even at their default of 0, so calling with no
            ' arguments queries user 0 with power 0 rather than dropping those filters.
            objCmd.Parameters.AddWithValue("@UsrNo", parUsrNo)
            objCmd.Parameters.AddWithValue("@PowerNo", parPowerNo)
            objCmd.Connection = Conn
            objCmd.CommandText = SqlTxt
            objCmd.CommandType = CommandType.Text
            ' This unqualified GetDbTable comes from the ToolsFun.MsDbFun import and takes the
            ' prepared SqlCommand, not SQL text as the other methods pass.
            DT = GetDbTable(objCmd)
        Finally
            ' The Finally disposes the command and closes the connection whether GetDbTable
            ' returns or throws; on an exception it propagates to the caller and no table is
            ' returned.
            objCmd.Dispose()
            ToolsFun.MsDbFun.CloseConn(Conn)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' 傳回 部門別
    ''' </summary>
    Public Shared Function GetDepDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parLevel As Integer = 0, _
        Optional ByVal parFullName As Boolean = False, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parLevel 0 and parFullName False are forwarded as they are; what those defaults select
        ' is decided by GetDepSql.
        SqlTxt = BasicData.GetDepSql(parField, parID, parName, parDate, _
                                     parLevel, parFullName, _
                                     parWhereTxt, parOrderTxt)

        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 M1適用部門別
    ''' </summary>
    Public Shared Function GetM1AssDepDT(ByVal parAcmYear As Integer, _
        Optional ByVal parAcmNo As Integer = 0, _
        Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parAcmYear is required and no field list is passed, so the returned columns are entirely
        ' chosen by GetAssDepSql.
        SqlTxt = BasicData.GetAssDepSql(parAcmYear, parAcmNo, parAcmWordNum, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 業務單位
    ''' </summary>
    Public Shared Function GetTeamDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' GetTeamDT, GetRankDT and GetStaffDT share the same shape: field list, code, name, date,
        ' extra WHERE text and ORDER text, forwarded in that order to their builders.
        SqlTxt = BasicData.GetTeamSql(parField, parID, parName, parDate, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 職務別
    ''' </summary>
    Public Shared Function GetRankDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' Any extra condition or ordering a caller needs goes through parWhereTxt and parOrderTxt,
        ' which are passed to GetRankSql untouched.
        SqlTxt = BasicData.GetRankSql(parField, parID, parName, parDate, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 員工代號檔
    ''' </summary>
    Public Shared Function GetStaffDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parDate is passed as a string; its format and how it limits staff rows are left to
        ' GetStaffSql.
        SqlTxt = BasicData.GetStaffSql(parField, parID, parName, parDate, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 崗位別
    ''' </summary>
    Public Shared Function GetStationDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parStationID As String = Nothing, _
        Optional ByVal parDepID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parDepID sits between the station code and the name, so positional callers must supply
        ' it second after the field list.
        SqlTxt = BasicData.GetStationSql(parField, parStationID, parDepID, parName, _
                                         parDate, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 業務員代號檔
    ''' </summary>
    Public Shared Function GetPhraseDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parSysUserNo As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parTeamCode As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing, _
        Optional ByVal parDepCode As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parDepCode comes last, after parOrderTxt, both in this signature and in the builder
        ' call, so positional callers must fill the WHERE and ORDER slots before reaching it.
        SqlTxt = BasicData.GetPhraseSql(parField, parID, parSysUserNo, parName, _
                                        parTeamCode, parWhereTxt, parOrderTxt, parDepCode)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 人事基本資料檔
    ''' </summary>
    Public Shared Function GetDepStaffDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parDepID As String = Nothing, _
        Optional ByVal parStationID As String = Nothing, _
        Optional ByVal parRankID As String = Nothing, _
        Optional ByVal parStaffID As String = Nothing, _
        Optional ByVal parSDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' The four codes narrow by department, station, rank and staff in that order; parSDate is
        ' the only date argument and is handed on as given.
        SqlTxt = BasicData.GetDepStaffSql(parField, parDepID, parStationID, _
                                        parRankID, parStaffID, parSDate, _
                                        parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 業務組織 (沿用 MIS 原始設定之檔案)
    ''' </summary>
    ''' <remarks>Memo 原 函式 GetWorkUnit </remarks>
    Public Shared Function GetWorkUnitDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parYear As Integer = 0, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parJoinFlag As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' parYear is an Integer here, defaulting to 0, while GetBizNameDT takes the year as a
        ' String.
        SqlTxt = BasicData.GetWorkUnitSql(parField, parYear, parID, parName, parDate, parJoinFlag, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 部門業務關聯
    ''' </summary>
    Public Shared Function GetDepBizDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parYear As Integer = 0, _
        Optional ByVal parDepCode As String = Nothing, _
        Optional ByVal parWorkUnitCode As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' GetDepBizDT and GetCtrlDepBizDT take identical arguments but call different builders,
        ' and only GetCtrlDepBizDT substitutes another query when nothing comes back.
        SqlTxt = BasicData.GetDepBizSql(parField, parYear, parDepCode, parWorkUnitCode, parDate, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 主計業務單位關聯
    ''' </summary>
    Public Shared Function GetCtrlDepBizDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parYear As Integer = 0, _
        Optional ByVal parDepCode As String = Nothing, _
        Optional ByVal parWorkUnitCode As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        SqlTxt = BasicData.GetCtrlDepBizSql(parField, parYear, parDepCode, parWorkUnitCode, parDate, parWhereTxt, parOrderTxt)
        Dim Dt As DataTable
        Dt = ToolsFun.MsDbFun.GetDbTable(SqlTxt)
        ' With Nothing or zero rows, the table is replaced by GetBizNameDT for the same year with
        ' ":" as its join flag; parField, parDepCode, parWorkUnitCode, parDate, parWhereTxt and
        ' parOrderTxt are all dropped, so the fallback's columns and rows can differ from the
        ' primary query's. The Integer year is converted to the String parameter, so the default 0
        ' is sent as "0" rather than Nothing.
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then
            Dt = GetBizNameDT(Nothing, parYear, Nothing, Nothing, Nothing, ":", Nothing, Nothing)
        End If
        Return Dt
    End Function

    ''' <summary>
    ''' 傳回 業務小組業務關聯檔
    ''' </summary>
    Public Shared Function GetTeamBizDT(Optional ByVal parField As String = Nothing, _
        Optional ByVal parYear As Integer = 0, _
        Optional ByVal parTeamCode As String = Nothing, _
        Optional ByVal parWorkUnitCode As String = Nothing, _
        Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' Unlike GetCtrlDepBizDT, an empty result is returned as is, with no substitute query.
        SqlTxt = BasicData.GetTeamBizSql(parField, parYear, parTeamCode, parWorkUnitCode, parDate, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

    ''' <summary>
    ''' 傳回 子表分類碼 Subsidiary Category (SubCat) DT
    ''' </summary>
    Public Shared Function GetSubCatDT(ByVal parOulYear As Integer, Optional ByVal parField As String = Nothing, _
    Optional ByVal parSubCatCode As String = Nothing, _
    Optional ByVal parSubCatName As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim SqlTxt As String
        ' The year is required and comes first, with parField second, unlike the other methods
        ' where the field list leads; positional callers must follow this order.
        SqlTxt = BasicData.GetSubCatSql(parOulYear, parField, parSubCatCode, parSubCatName, parWhereTxt, parOrderTxt)
        Return ToolsFun.MsDbFun.GetDbTable(SqlTxt)
    End Function

End Class
