' Builds the table of reports offered for a record. It looks up the linked payee row by the same
' "year:no" source code as ReportFun. If a row exists, it adds two rows naming a spreadsheet file
' and its title. When nothing matches, the table is returned with its columns but no rows.
Imports MyTool
Imports MyTool.ConvertTool
Imports MyDBTools
Imports MyDBTools.DBBaseTool.ParameterUtil
Imports MyDBTools.DBSQLTool

Public Class ReportMenu
  Public Shared Function GetReportMenu(parCsmYear As Int32, parCsmNo As Int32) As DataTable
    Dim strWHERE As String = ""
    Dim aceDT, dt As DataTable
    Dim parameters As DBBaseTool.ParameterCollection

    strWHERE = " And aceDataSourCode = @parAceDataSourCode "
    parameters = New DBBaseTool.ParameterCollection
    parameters.Add(GetSqlParameter("@parAceDataSourCode", parCsmYear & ":" & parCsmNo, SqlDbType.VarChar))
    aceDT = DB.ActPayee.DAT.DAL.ActPayeeMain.GetSelectDT(parCsmYear, _
                                                         0, _
                                                         Nothing, _
                                                         strWHERE, _
                                                         Nothing, _
                                                         parameters, _
                                                         Nothing, Nothing, Nothing)
    dt = CreateRptDT()
    If aceDT.Rows.Count > 0 Then
      Dim kd As String = "差旅"
      ' Appending "" turns a DBNull aceKind into an empty string so the comparison cannot fail.
      ' Only "2" switches the title prefix; any other value keeps the default.
      If aceDT.Rows(0)("aceKind") & "" = "2" Then kd = "加班"
      RptDTAddRow(dt, "Bat01.xls", kd & "印領清冊")
      RptDTAddRow(dt, "Bat02.xls", kd & "費清單")
    End If

    Return dt
  End Function

#Region "CreateRPTDT"
  ''' <summary>
  ''' Defines the columns for title, file name and path. No code here fills rptFilePath, so it stays
  ''' empty in every row.
  ''' </summary>
  Private Shared Function CreateRptDT() As DataTable
    Dim rtnDT As New DataTable

    With rtnDT
      .Columns.Add("rptTitleName")
      .Columns.Add("rptFileName")
      .Columns.Add("rptFilePath")
    End With

    Return rtnDT
  End Function
  ''' <summary>
  ''' The parVal argument goes into the file name column and parTxt into the title column.
  ''' </summary>
  Private Shared Sub RptDTAddRow(ByRef parDT As DataTable, _
                                 parVal As String, parTxt As String)
    Dim dr As DataRow = parDT.NewRow
    dr("rptFileName") = parVal
    dr("rptTitleName") = parTxt
    parDT.Rows.Add(dr)
  End Sub

#End Region

End Class
