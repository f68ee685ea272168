' Builds and runs a query that fetches the single newest reject row for a given key, counting only
' rejects logged no earlier than the latest user modification of the matching main-table row.
' GetRejectDataDT passes its arguments unchanged to GetRejectDataSql and hands the resulting text
' to GetDbTable, so both methods share one parameter list.
Imports MyDBTools
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

Public Class actRejectData

  Public Shared Function GetRejectDataSql(parStage As String, parAcmYear As Integer,
                                          parAcmNo As Integer, Optional parAcmNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0,
                                          Optional parAcpPayYear As Integer = 0, Optional parAcpPayNo As Integer = 0, Optional parAcpPayNo1 As Integer = 0) As String
    Dim strSql As String

    ' Optional key parts default to zero and are compared through IsNull(...,0), so a zero
    ' argument matches rows where that column is null or zero. The integers are concatenated
    ' directly into the query text.
    strSql = " Select  Top 1 * 
           From actRejectData R Where R.acmYear=" & parAcmYear & " And R.acmNo =" & parAcmNo & "
                   And IsNull(R.acmNo1,0)=" & parAcmNo1 & "
                   And IsNull(R.acmNo2,0)=" & parAcmNo2 & "
                   And IsNull(R.acpPayYear,0) =" & parAcpPayYear & " And IsNull(R.acpPayNo,0)=" & parAcpPayNo & " And IsNull(R.acpPayNo1,0)=" & parAcpPayNo1 & "
"
    ' Stage "1" checks actMain1 by year, number and acmNo1, and stage "2" checks actMain2, adding
    ' acmNo2. Stage "5" and every other stage check actMain by year and number. If no main row
    ' matches, the subquery yields null and no reject qualifies.
    Select Case parStage
      Case "1"
        strSql = strSql & " And actRejectDTime >= (Select Top 1 acmUserModifyDTime From actMain1 M1D Where M1D.acmYear= R.acmYear And M1D.acmNo=R.acmNo And M1D.acmNo1=R.acmNo1 Order By acmUserModifyDTime Desc ) "
      Case "2"
        strSql = strSql & " And actRejectDTime >= (Select Top 1 acmUserModifyDTime From actMain2 M2D Where M2D.acmYear= R.acmYear And M2D.acmNo=R.acmNo And M2D.acmNo1=R.acmNo1 And M2D.acmNo2=R.acmNo2  Order By acmUserModifyDTime Desc ) "
      Case "5"
        strSql = strSql & " And actRejectDTime >= (Select Top 1 acmUserModifyDTime From actMain MD Where MD.acmYear= R.acmYear And MD.acmNo=R.acmNo Order By acmUserModifyDTime Desc ) "
      Case Else
        strSql = strSql & " And actRejectDTime >= (Select Top 1 acmUserModifyDTime From actMain MD Where MD.acmYear= R.acmYear And MD.acmNo=R.acmNo Order By acmUserModifyDTime Desc ) "
    End Select
    ' Sorting newest first together with Top 1 returns only the latest qualifying reject.
    strSql = strSql & " Order By actRejectDTime Desc "
#If DEBUG Then
    Dim db As New MyDB
    db.DebugOutCmd("GetRejectDataSql", strSql)
#End If
    Return strSql
  End Function

  Public Shared Function GetRejectDataDT(parStage As String, parAcmYear As Integer,
                                         parAcmNo As Integer, Optional parAcmNo1 As Integer = 0, Optional parAcmNo2 As Integer = 0,
                                          Optional parAcpPayYear As Integer = 0, Optional parAcpPayNo As Integer = 0, Optional parAcpPayNo1 As Integer = 0) As DataTable
    Dim strSql As String = GetRejectDataSql(parStage, parAcmYear, parAcmNo, parAcmNo1, parAcmNo2, parAcpPayYear, parAcpPayNo, parAcpPayNo1)
    Return GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
  End Function
End Class
