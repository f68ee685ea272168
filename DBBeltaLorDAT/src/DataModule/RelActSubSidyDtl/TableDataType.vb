' Maps each RelActSubSidyDtl column to the SqlDbType that TableDBParameter attaches to its
' parameters. The old-key parameters reuse the ActKeys and PrjCaseKeys entries, so a change here
' alters both the current and the old key parameters. Every property returns a fixed enum value
' and holds no state.
Namespace DataModule.RelActSubSidyDtl
    Public Class TableDataType

        '活動序號
        Public Shared ReadOnly Property ActKeys() As SqlDbType
            Get
                ' VarChar here and for PrjCaseKeys; the Old key parameters in TableDBParameter
                ' take these same types.
                Return SqlDbType.VarChar
            End Get
        End Property

        '呼叫計畫個案主鍵
        Public Shared ReadOnly Property PrjCaseKeys() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        '建立日期時間
        Public Shared ReadOnly Property CreateDTime() As SqlDbType
            Get
                ' The four DateTime columns receive string values from TableDBParameter, so
                ' callers must supply text that converts to a date when the command runs.
                Return SqlDbType.DateTime
            End Get
        End Property

        '建立人員
        Public Shared ReadOnly Property CreateUser() As SqlDbType
            Get
                ' NVarChar, used for all three user columns, keeps Unicode text, while the flag
                ' and code columns use VarChar.
                Return SqlDbType.NVarChar
            End Get
        End Property

        '修改日期時間
        Public Shared ReadOnly Property ModifyDTime() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        '最後修改人員
        Public Shared ReadOnly Property ModifyUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        '是否通過
        Public Shared ReadOnly Property PassFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        '通過日期
        Public Shared ReadOnly Property PassDate() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        '通過日期時間
        Public Shared ReadOnly Property PassDTime() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        '通過人員
        Public Shared ReadOnly Property PassUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        '共用附件碼
        Public Shared ReadOnly Property attachFilesCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        '自動儲存註記
        Public Shared ReadOnly Property AutoSaveFlag() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

    End Class
End Namespace
