Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool

Public Class codPlanCodeDT
    Public Shared Function GetProviesPlanDT() As DataTable
        ' The plan-code query text is built with ":" passed as its join flag.
        Dim tmpSQL As String = codPlanCodeSQL.GetPreviousPlanCodeSQL(JoinCodeFlag:=":")
        ' The qualified name runs the ToolsFun.MsDbFun reader, not the imported DBSQLTool one.
        Return ToolsFun.MsDbFun.GetDbTable(tmpSQL)
    End Function

End Class
