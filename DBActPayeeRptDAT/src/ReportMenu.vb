Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports DB.ActPayee.DAT

Public Class ReportMenu

	''' <summary>
	''' Looks up the main record by year and number and returns a table of its reports; when no row
	''' is found, the table keeps its three columns but has no rows.
	''' </summary>
	Public Shared Function GetReportMenu(ByVal parAceYear As Integer, ByVal parAceNo As Integer) As DataTable
		Dim iAceYear As Integer = parAceYear
		Dim iAceNo As Integer = parAceNo
		Dim rtnDT As DataTable
		Dim pageCode As String

		Dim params As ParameterCollection = Nothing
		Dim cmd As SqlCommand = Nothing
		Dim conn As SqlConnection = Nothing
		Dim trans As SqlTransaction = Nothing

		Dim dt As DataTable
		dt = ActPayee.DAT.DAL.ActPayeeMain.GetSelectDT(iAceYear, iAceNo, Nothing, Nothing, Nothing, _
						params, cmd, conn, trans)

		rtnDT = CreateRptDT()

		If dt.Rows.Count > 0 Then
			pageCode = "差旅"
			' Appending "" turns a DBNull aceKind into an empty string before comparing. Kind "2"
			' picks the overtime label, and any other value keeps the travel label.
			If dt.Rows(0)("aceKind") & "" = "2" Then
				pageCode = "加班"
			End If
			' Both titles are the chosen label followed by a fixed suffix.
			RptDTAddRow(rtnDT, "Bat01.xls", pageCode & "印領清冊")
			RptDTAddRow(rtnDT, "Bat02.xls", pageCode & "費清單")
		End If

		Return rtnDT
	End Function

	''' <summary>
	''' RptDTAddRow never sets rptFilePath, so that column stays DBNull in every row built here.
	''' </summary>
	Private Shared Function CreateRptDT() As DataTable
		Dim rtnDT As DataTable
		rtnDT = New DataTable()
		With rtnDT
			.Columns.Add("rptTitleName")
			.Columns.Add("rptFileName")
			.Columns.Add("rptFilePath")
		End With
		Return rtnDT
	End Function

	Private Shared Sub RptDTAddRow(ByRef parDT As DataTable, ByVal parVal As String, _
									ByVal parTxt As String)
		Dim dr As DataRow
		dr = parDT.NewRow
		dr("rptFileName") = parVal
		dr("rptTitleName") = parTxt
		parDT.Rows.Add(dr)
	End Sub
End Class
