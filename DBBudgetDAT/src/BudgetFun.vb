Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

Public Class GetBudgetVal
    '取得預算單號
    Public Shared Function GetBudgetSetNo(ByVal parBgtYear As Integer, Optional ByVal parInitalVal As Integer = -1) As String
        ' The number comes from GetDbTableYearInc for table bgtBudgetSet with year column bgsYear
        ' and number column bgsNo. An omitted parInitalVal is passed on as -1.
        Return GetDbTableYearInc("bgtBudgetSet", "bgsYear", parBgtYear, "bgsNo", parInitalVal)
    End Function

    '取得預算筆次流水號
    Public Shared Function GetBgtBudgetNo(ByVal parBgtYear As Integer, Optional ByVal parInitalVal As Integer = -1) As String
        ' This is the same call as GetBudgetSetNo, made against bgtBudget with columns bgtYear and
        ' bgtNo.
        Return GetDbTableYearInc("bgtBudget", "bgtYear", parBgtYear, "bgtNo", parInitalVal)
    End Function


End Class

Public Class CheckOverBudget


End Class

Public Class FireAct
    Public Shared Function 代辦經費() As String

    End Function

    Public Shared Function GetBgtVal()

    End Function

End Class
