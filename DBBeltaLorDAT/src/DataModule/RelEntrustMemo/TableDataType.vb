' Gives the SqlDbType for each RelEntrustMemo key. TableDBParameter reuses each entry for both the
' current and the Old parameter of that key, so all six parameters are VarChar.
Namespace DataModule.RelEntrustMemo
    Public Class TableDataType

        '活動序號
        Public Shared ReadOnly Property ActKeys() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        '呼叫計畫個案主鍵
        Public Shared ReadOnly Property PrjCaseKeys() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        'Key識別碼
        Public Shared ReadOnly Property MemoKeys() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

    End Class
End Namespace
