' Serializable pair of strings holding project-case keys and memo keys.
Namespace DataModels
    <Serializable()> _
    Public Class RelEntrustMemoFinal
        Public Property PrjCaseKeys As String
        Public Property MemoKeys As String
    End Class
End Namespace
