Imports ToolsFun.MsDbFun
Imports DB.BgtBasicData.DAT.BasicDataSql
Imports System.Data.SqlClient

''' <summary>
''' Each shared function here hands its arguments to the like-named builder imported from
''' BasicDataSql and returns the DataTable that GetDbTable produces from the SQL text it gets back.
''' None of them opens a connection or transaction itself. Only GetEbsAgentDT and GetBgtPlanDT let
''' the caller pass a connection through.
''' </summary>
Public Class BasicDataDT


    ''' <summary>
    ''' parCodeVer is the only required argument. Every optional one, including the ":" join flag
    ''' default, goes to GetCodBgtOriginSql in the order it is declared.
    ''' </summary>
    Public Shared Function GetCodBgtOriginDT(ByVal parCodeVer As Integer, Optional ByVal parField As String = Nothing, Optional ByVal parCode As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, Optional ByVal parDate As String = Nothing, _
                                           Optional ByVal parJoinFlag As String = ":", Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim sql As String = GetCodBgtOriginSql(parCodeVer, parField, parCode, parName, parDate, parJoinFlag, parWhereTxt, parOrderTxt)
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' This has the same shape as GetCodBgtOriginDT, but the SQL comes from GetCodBgtGroupSql.
    ''' </summary>
    Public Shared Function GetCodBgtGroupDT(ByVal parCodeVer As Integer, Optional ByVal parField As String = Nothing, Optional ByVal parCode As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, Optional ByVal parDate As String = Nothing, _
                                           Optional ByVal parJoinFlag As String = ":", Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim sql As String = GetCodBgtGroupSql(parCodeVer, parField, parCode, parName, parDate, parJoinFlag, parWhereTxt, parOrderTxt)
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' Unlike the two code lookups, this takes a required parAgentNo, an Integer level defaulting
    ''' to 0 and a Boolean full-name switch, and it has no join flag.
    ''' </summary>
    Public Shared Function GetDepDT(ByVal parAgentNo As String, Optional ByVal parField As String = Nothing, Optional ByVal parID As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal parLevel As Integer = 0, _
                                           Optional ByVal parFullName As Boolean = False, Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim sql As String = GetDepSql(parAgentNo, parField, parID, parName, parDate, parLevel, parFullName, parWhereTxt, parOrderTxt)
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' Every argument is optional, so a call with none passes Nothing for all six to
    ''' GetEbsDataSourceSql.
    ''' </summary>
    Public Shared Function GetEbsDataSourceDT(Optional ByVal parField As String = Nothing, Optional ByVal parID As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, Optional ByVal parDate As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim sql As String = GetEbsDataSourceSql(parField, parID, parName, parDate, parWhereTxt, parOrderTxt)
        Return GetDbTable(sql)
    End Function

    Public Shared Function GetEbsAgentDT(Optional ByVal parAgentNo As String = Nothing, Optional ByVal parAgentName As String = Nothing, _
                                         Optional ByVal parSelectField As String = Nothing, Optional ByVal parMarkName As String = Nothing, _
                                         Optional ByVal parSysKind As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        Dim sql As String = GetEbsAgentSql(parAgentNo, parAgentName, parSelectField, parMarkName, parSysKind, parWhereTxt, parOrderTxt)
        ' The second GetDbTable argument is left at its default and parCn fills the third. When
        ' the caller gives no connection, Nothing goes through.
        Return GetDbTable(sql, , parCn)
    End Function

    ''' <summary>
    ''' parTeamCode fills the slot that GetEstAccCodeDT uses for parDepCode, and the date is always
    ''' Nothing. Show type "2", full name "1" and plan table "codPlanCode" are fixed, which matches
    ''' the defaults of GetEstAccCodeDT.
    ''' </summary>
    Public Shared Function GetEstAccCodeDT1(ByVal parAgentNo As String, Optional ByVal parTeamCode As String = Nothing, _
                                          Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, _
                                          Optional ByVal parSelectField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                          Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim sql As String = GetEstAccCodeSql(parAgentNo, parTeamCode, parOulYear, parPlanCode, parOulCode, Nothing, parSelectField, "2", "1", parWhereTxt, parOrderTxt, "codPlanCode")
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' All twelve arguments go to GetEstAccCodeSql in declared order. Show type and full name are
    ''' strings here, "2" and "1" by default, and parPlanTableName is passed as given with
    ''' codPlanCode as its default.
    ''' </summary>
    Public Shared Function GetEstAccCodeDT(ByVal parAgentNo As String, Optional ByVal parDepCode As String = Nothing, _
                                               Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulCode As String = Nothing, _
                                               Optional ByVal parDate As String = Nothing, Optional ByVal parSelectField As String = Nothing, _
                                               Optional ByVal parShowType As String = "2", Optional ByVal parFullName As String = "1", _
                                               Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, _
                                               Optional ByVal parPlanTableName As String = "codPlanCode") As DataTable

        Dim sql As String = GetEstAccCodeSql(parAgentNo, parDepCode, parOulYear, parPlanCode, parOulCode, parDate, parSelectField, parShowType, parFullName, parWhereTxt, parOrderTxt, parPlanTableName)

        Return GetDbTable(sql)
    End Function

    Public Shared Function GetOulYearDT(Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' The third builder argument is fixed at "codPlanCode", the same default GetEstAccCodeDT
        ' uses for its plan table name.
        Dim sql As String = GetOulYearSql(parWhereTxt, parOrderTxt, "codPlanCode")
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' parAgentNo and parYear are required, and parKind defaults to the string "0". parSelectField
    ''' comes last and is passed on in the same last position to GetReportIndexSql.
    ''' </summary>
    Public Shared Function GetReportIndexDT(ByVal parAgentNo As String, ByVal parYear As Integer, Optional ByVal parKind As String = "0", _
                                            Optional ByVal parPageNo As String = Nothing, Optional ByVal parPageName As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                            Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSelectField As String = Nothing) As DataTable
        Dim sql As String = GetReportIndexSql(parAgentNo, parYear, parKind, parPageNo, parPageName, parWhereTxt, parOrderTxt, parSelectField)
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' Five optional filters go to GetebgAgentSql. When none is given, all five are Nothing.
    ''' </summary>
    Public Shared Function GetebgAgentDT(Optional ByVal parField As String = Nothing, Optional ByVal parAgentNo As String = Nothing, _
                                          Optional ByVal parDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                          Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim sql As String = GetebgAgentSql(parField, parAgentNo, parDate, parWhereTxt, parOrderTxt)
        Return GetDbTable(sql)
    End Function

    ''' <summary>
    ''' parField is required here, parLevel is a string defaulting to "2", and parJoinFlag defaults
    ''' to Nothing rather than the ":" used by the code lookups. Ten arguments go to GetBgtPlanSql,
    ''' while parCn is kept back for running the query.
    ''' </summary>
    Public Shared Function GetBgtPlanDT(ByVal parField As String, Optional ByVal parYear As Integer = 0, Optional ByVal parPlanID As String = Nothing, _
                                          Optional ByVal parPlanName As String = Nothing, Optional ByVal parLevel As String = "2", Optional ByVal parDate As String = Nothing, _
                                          Optional ByVal parJoinFlag As String = Nothing, Optional ByVal parFullName As Boolean = False, _
                                          Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim sql As String = GetBgtPlanSql(parField, parYear, parPlanID, parPlanName, parLevel, parDate, parJoinFlag, parFullName, parWhereTxt, parOrderTxt)

        ' As in GetEbsAgentDT, the caller's connection, or Nothing, goes in the third position of
        ' GetDbTable.
        Return GetDbTable(sql, , parCn)
    End Function

End Class
