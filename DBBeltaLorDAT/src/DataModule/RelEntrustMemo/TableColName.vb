' Supplies the RelEntrustMemo column names that TableDBParameter uses for the current-value
' parameters; each property returns a fixed string equal to its own name.
Namespace DataModule.RelEntrustMemo
    Public Class TableColName

        '活動序號
        Public Shared ReadOnly Property ActKeys() As String
            Get
                Return "ActKeys"
            End Get
        End Property

        '呼叫計畫個案主鍵
        Public Shared ReadOnly Property PrjCaseKeys() As String
            Get
                Return "PrjCaseKeys"
            End Get
        End Property

        'Key識別碼
        Public Shared ReadOnly Property MemoKeys() As String
            Get
                Return "MemoKeys"
            End Get
        End Property

    End Class
End Namespace
