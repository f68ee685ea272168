' Provides the "Old"-prefixed names that TableDBParameter's Old properties give to previous key
' values, so prior and new keys get distinct parameter names in one command.
Namespace DataModule.RelSubSidyMemo
    Public Class TablePKColNameOld

        '舊的鍵值
        '活動序號
        Public Shared ReadOnly Property OldActKeys() As String
            Get
                Return "OldActKeys"
            End Get
        End Property

        '呼叫計畫個案主鍵
        Public Shared ReadOnly Property OldPrjCaseKeys() As String
            Get
                Return "OldPrjCaseKeys"
            End Get
        End Property

        'Key識別碼
        Public Shared ReadOnly Property OldMemoKeys() As String
            Get
                Return "OldMemoKeys"
            End Get
        End Property

    End Class
End Namespace
