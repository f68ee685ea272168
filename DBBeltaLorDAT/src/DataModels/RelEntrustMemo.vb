' Links an ActKeys and PrjCaseKeys pair to a MemoKeys value through three pass-through string
' properties, without the audit and Pass columns that RelActEntrustDtl carries; unset values read
' as Nothing.
Namespace DataModels

    ''' <summary>
    ''' 創建日期:2015年8月25日
    ''' 本程式為 RelEntrustMemo 資料表的欄位定義程式 
    ''' 整合則創日期:2015年8月25日
    ''' </summary>
    <Serializable()> _
    Public Class RelEntrustMemo
        Private strAddActKeys As String
        Private strAddPrjCaseKeys As String
        ''' <summary>
        ''' MemoKeys is text, while ficEntrustMemo numbers memos with Integer memoYear and memoNo,
        ''' so any conversion between the two forms happens outside this class.
        ''' </summary>
        Private strAddMemoKeys As String

        Public Property ActKeys() As String
            Get
                Return strAddActKeys
            End Get
            Set(value As String)
                strAddActKeys = value
            End Set
        End Property

        Public Property PrjCaseKeys() As String
            Get
                Return strAddPrjCaseKeys
            End Get
            Set(value As String)
                strAddPrjCaseKeys = value
            End Set
        End Property

        Public Property MemoKeys() As String
            Get
                Return strAddMemoKeys
            End Get
            Set(value As String)
                strAddMemoKeys = value
            End Set
        End Property
    End Class
End Namespace
