Imports MyDBTools.DBSQLTool
Imports MyDBTools
Imports ToolsFun.MsDbFun

''' <summary>
''' Recounts, for each codPlanCode row, how many rows in the same version have a plan code beginning
''' with its own.
''' </summary>
Public Class codPlanCodeDML
    Public Shared Sub UpdateChildCnt()
        Dim Str As String = " UPDATE codPlanCode SET " + vbCrLf
        Str += "       plnChildCnt=ISNULL((SELECT COUNT(*) FROM codPlanCode  Z  " & vbCrLf
        Str += "   WHERE(ISNULL(Z.codCodeVer, codPlanCode.codCodeVer) = ISNULL(codPlanCode.codCodeVer, Z.codCodeVer)) " & vbCrLf
        Str += "       AND  ISNULL(Z.plnPlanCode,'') LIKE ISNULL(codPlanCode.plnPlanCode,'')+'%'" & vbCrLf
        ' The count includes the row itself, so one is subtracted. For codes 01, 0101 and 0102,
        ' code 01 gets 2 and 0101 gets 0.
        Str += "   ),1)-1 "
        ToolsFun.MsDbFun.GetDbExec(Str)
    End Sub

End Class
