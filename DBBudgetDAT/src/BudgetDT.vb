Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
''' <summary>
''' Each function here builds its SqlCommand through the matching BudgetData method, hands it to
''' GetDbTable and returns the resulting DataTable, so filters, defaults and ordering are all
''' decided in BudgetData.
''' </summary>
Public Class BudgetDT
    ''' <summary>
    ''' Integer arguments left out arrive as 0, which GetBudgetSetSql treats as no value: a zero
    ''' year becomes the working year and a zero parBgsNo adds no filter. parField, parWhereTxt and
    ''' parOrderTxt go into the SQL text exactly as given.
    ''' </summary>
    Public Shared Function GetBudgetSetDT(Optional ByVal parField As String = Nothing, _
                                          Optional ByVal parYear As Integer = Nothing, _
                                          Optional ByVal parBgsNo As Integer = Nothing, _
                                          Optional ByVal parOulYear As Integer = Nothing, _
                                          Optional ByVal parBudgetCode As String = Nothing, _
                                          Optional ByVal parDate As String = Nothing, _
                                          Optional ByVal parBgtKind As String = Nothing, _
                                          Optional ByVal parWhereTxt As String = Nothing, _
                                          Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim sqlCm As SqlCommand = BudgetData.GetBudgetSetSql(parField, parYear, parBgsNo, parOulYear, parBudgetCode, parDate, parBgtKind, parWhereTxt, _
                                                        parOrderTxt)
        Return GetDbTable(sqlCm)
    End Function
    '取得預算主檔
    Public Shared Function GetbgtBudgetDT(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                           Optional ByVal parYear As Integer = 0, _
                                           Optional ByVal parBgtNo As String = Nothing, _
                                           Optional ByVal parBgsNo As String = Nothing, _
                                           Optional ByVal parDepCode As String = Nothing, _
                                           Optional ByVal parBgtDepCode As String = Nothing, _
                                           Optional ByVal parPlanCode As String = Nothing, _
                                           Optional ByVal parOulYear As Integer = 0, _
                                           Optional ByVal parOulCode As String = Nothing, _
                                           Optional ByVal parWhereTxt As Array = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As DataTable
        ' A caller-supplied parSqlCm is reused: its parameters are cleared and its text replaced
        ' before it runs. parWhereTxt must be a two-dimensional array of column name and value
        ' pairs, because that is how GetbgtBudgetSql reads it.
        Dim sqlCm As SqlCommand = BudgetData.GetbgtBudgetSql(parSqlCm, parYear, parBgtNo, parBgsNo, parDepCode, parBgtDepCode, parPlanCode, parOulYear, parOulCode, _
                                                       parWhereTxt, parOrderTxt)
        Return GetDbTable(sqlCm)
    End Function

    Public Shared Function GetbgtMonthDT(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                                          Optional ByVal parYear As Integer = Nothing, _
                                          Optional ByVal parNo As String = Nothing, Optional ByVal parBgsNo As String = Nothing) As DataTable
        ' Unlike the other two functions, a zero parYear gets no default here, so leaving it out
        ' returns month rows for every year that match the other filters.
        Dim sqlCm As SqlCommand = BudgetData.GetbgtMonthSql(parSqlCm, parYear, parNo, parBgsNo)
        Return GetDbTable(sqlCm)


    End Function

End Class
