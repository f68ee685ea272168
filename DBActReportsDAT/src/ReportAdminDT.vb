Imports System.Data.SqlClient
Imports DB.BaseSql.DAT
Imports ToolsFun.MsDbFun
Imports DB.AttItems.DAT

''' <summary>
''' Fetches the case execution status list as a DataTable. The SQL text comes from
''' ReportAdminSQL.GetActStatusSQL, which receives the same full argument list. Values are then
''' bound as parameters on a command that uses a connection from NewConn. The finished command goes
''' to GetDbTable, which returns the table.
''' </summary>
Public Class ReportAdminDT

#Region "業務專屬查詢"
    ''' <summary> 取得查詢-案件執行狀態清單 </summary>
    Public Shared Function GetActStatusDT(ByVal parAcmYear As Integer, _
                                          Optional ByVal parAcmNoPrv As Integer = 0, _
                                          Optional ByVal parAcmNo1 As Integer = -1, _
                                          Optional ByVal parBaseAcmKidNum As String = Nothing, _
                                          Optional ByVal parAcmKidNum As String = Nothing, _
                                          Optional ByVal parAcmWordNum As String = Nothing, _
                                          Optional ByVal parAcvAccKind As String = Nothing, _
                                          Optional ByVal parBgtSourceCode As String = Nothing, _
                                          Optional ByVal parBgtDepCode As String = Nothing, _
                                          Optional ByVal parWorkDepCode As String = Nothing, _
                                          Optional ByVal parPlanCode As String = Nothing, _
                                          Optional ByVal parOulYear As Integer = 0, _
                                          Optional ByVal parOulCode As String = Nothing, _
                                          Optional ByVal parAcvPrePayFlag As String = Nothing, _
                                          Optional ByVal parWorkUserNo As String = Nothing, _
                                          Optional ByVal parFinalKindStatus As String = Nothing, _
                                          Optional ByVal parAcmPassFlag As String = Nothing, _
                                          Optional ByVal parAcmUnitPassFlag As String = Nothing, _
                                          Optional ByVal parAcpPassFlag As String = Nothing, _
                                          Optional ByVal parSelectTxt As String = Nothing, _
                                          Optional ByVal parWhereTxt As String = Nothing, _
                                          Optional ByVal parOrderTxt As String = Nothing _
                                          ) As DataTable
        Dim sqlCmd As New SqlCommand
        sqlCmd.Connection = NewConn()
        With sqlCmd
            ' The conditions below decide which parameters get values, so they must stay in step
            ' with the text this call produces for the same arguments.
            .CommandText = ReportAdminSQL.GetActStatusSQL(parAcmYear, parAcmNoPrv, parAcmNo1, parBaseAcmKidNum, parAcmKidNum, parAcmWordNum, parAcvAccKind, parBgtSourceCode, parBgtDepCode, parWorkDepCode, parPlanCode, parOulYear, parOulCode, parAcvPrePayFlag, parWorkUserNo, parFinalKindStatus, parAcmPassFlag, parAcmUnitPassFlag, parAcpPassFlag, parSelectTxt, parWhereTxt, parOrderTxt)
            With .Parameters
                ' The year is the only parameter that is always bound.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                ' In Visual Basic, comparing a String with Nothing treats Nothing as an empty
                ' string, so both Nothing and "" count as not supplied here and below.
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parAcvAccKind <> Nothing Then .Add(New SqlParameter("@parAcvAccKind", parAcvAccKind))
                If parBgtSourceCode <> Nothing Then .Add(New SqlParameter("@parBgtSourceCode", parBgtSourceCode))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
                Dim parXPlanCode As String
                Dim parXOulCode As String
                Dim parTXT As String = parPlanCode
                If parPlanCode <> Nothing Then
                    ' A colon counts only after position 0. "112:A01" splits into year 112 and
                    ' code "A01". ":A01" has its colon at index 0, so the whole string is used as
                    ' the code.
                    If parPlanCode.IndexOf(":") > 0 Then
                        ' A year passed in explicitly wins over a year prefix. The string part is
                        ' converted implicitly to Integer.
                        If parOulYear = 0 Then parOulYear = parPlanCode.Split(":")(0)
                        parXPlanCode = parPlanCode.Split(":")(1)
                    Else
                        parXPlanCode = parPlanCode
                    End If
                End If
                parTXT = Nothing

                ' The plan code is parsed first. If it supplied a year, parOulYear is no longer 0,
                ' so a year prefix on this code is ignored.
                parTXT = parOulCode
                If parOulCode <> Nothing Then
                    If parOulCode.IndexOf(":") > 0 Then
                        If parOulYear = 0 Then parOulYear = parOulCode.Split(":")(0)
                        parXOulCode = parOulCode.Split(":")(1)
                    Else
                        parXOulCode = parOulCode
                    End If
                End If
                parTXT = Nothing


                ' A trailing % is appended to each code, so "A01" is sent as "A01%".
                If parXPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parXPlanCode & "%"))
                If parXOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parXOulCode & "%"))
                ' Bound only when positive, whether the year was passed in or taken from a code
                ' prefix. For example, "112:A01" with no year gives @parOulYear = 112.
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parAcvPrePayFlag <> Nothing Then .Add(New SqlParameter("@parAcvPrePayFlag", parAcvPrePayFlag))
            End With
        End With
        ' Hands the prepared command to GetDbTable, and its DataTable is returned unchanged.
        Return GetDbTable(sqlCmd)
    End Function

#End Region

End Class
