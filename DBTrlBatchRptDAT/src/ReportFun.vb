' Resolves a record's year and number into the key of its linked payee record, then hands that key
' to the payee report module to fetch employee and subject lists. Both list functions call
' GetActPayeeKeyVal first. It queries the payee main table for a row whose source code is the text
' "year:no" and returns that row's year and number through ByRef arguments.
Imports MyTool
Imports MyTool.ConvertTool
Imports MyDBTools
Imports MyDBTools.DBBaseTool.ParameterUtil
Imports MyDBTools.DBSQLTool

Public Class ReportFun
  Public Shared Function GetActPayeeEmpListDT(parCsmYear As Int32, parCsmNo As Int32) As Object
    Dim curAceYear, curAceNo As Int32
    ' When no payee row matches, the key comes back as 0 and 0, and that pair is still passed on.
    GetActPayeeKeyVal(parCsmYear, parCsmNo, curAceYear, curAceNo)
    Return ActPayeeRpt.DAT.ReportFun.GetActPayeeEmpListDT(curAceYear, curAceNo)
  End Function

  Public Shared Function GetActPayeeSubjectListDT(parCsmYear As Int32, parCsmNo As Int32) As Object
    Dim curAceYear, curAceNo As Int32
    GetActPayeeKeyVal(parCsmYear, parCsmNo, curAceYear, curAceNo)
    Return ActPayeeRpt.DAT.ReportFun.GetActPayeeSubjectListDT(curAceYear, curAceNo)
  End Function

  Public Shared Sub GetActPayeeKeyVal(parCsmYear As Int32, parCsmNo As Int32, _
                                      ByRef parAceYear As Int32, ByRef parAceNo As Int32)
    Dim strWHERE As String = ""
    ' The filter starts with " And " so that it reads as an extra condition after others, and the
    ' value is bound through a parameter rather than written into the text.
    strWHERE = " And aceDataSourCode = @parAceDataSourCode "
    Dim aceDT As DataTable
    Dim aceParameters As DBBaseTool.ParameterCollection
    aceParameters = New DBBaseTool.ParameterCollection
    ' For example, year 105 and number 7 give the source code "105:7".
    aceParameters.Add(GetSqlParameter("@parAceDataSourCode", parCsmYear & ":" & parCsmNo, SqlDbType.VarChar))
    aceDT = DB.ActPayee.DAT.DAL.ActPayeeMain.GetSelectDT(parCsmYear, _
                                                         0, _
                                                         Nothing, _
                                                         strWHERE, _
                                                         Nothing, _
                                                         aceParameters, _
                                                         Nothing, Nothing, Nothing)
    ' Only the first matching row is read. With no rows, both outputs are set to 0.
    If aceDT.Rows.Count > 0 Then
      parAceYear = CInt(aceDT.Rows(0)("aceYear"))
      parAceNo = CInt(aceDT.Rows(0)("aceNo"))
    Else
      parAceYear = 0
      parAceNo = 0
    End If
  End Sub

End Class
