' Stands in for the workflow server's web service (UI.FlowWebService.Web.FlowWebService), a remote
' server that can't be had here. It answers the one call the parts make with the history table's
' columns and no sign-off rows: no case has passed through a workflow server.
Namespace UI.FlowWebService.Web
    Public Class FlowWebService
        ''' <summary>The sign-off history of a case: who signed as applicant, unit head, secretariat, accounting office and final approver.</summary>
        Public Function GetHistoryListData(ByVal acmYear As Integer, ByVal acmNo As Integer, ByVal acmNo1 As Integer) As DataTable
            Dim dt As New DataTable("HistoryList")
            For Each name As String In {"申請人", "單位主管", "秘書室", "主計室", "決行"}
                dt.Columns.Add(name, GetType(String))
            Next
            Return dt
        End Function
    End Class
End Namespace
