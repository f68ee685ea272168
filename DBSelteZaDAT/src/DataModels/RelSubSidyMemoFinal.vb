' Same two-string shape as RelEntrustMemoFinal, kept as a separate serializable type.
Namespace DataModels
    <Serializable()> _
    Public Class RelSubSidyMemoFinal
        Public Property PrjCaseKeys As String
        Public Property MemoKeys As String
    End Class
End Namespace
