' Represents one memo row as a serializable object with the same fields and accessors as
' ficEntrustMemo: Integer memoYear, memoNo and memoAliasNo that read 0 until set, plus Memo and
' four flag strings that read Nothing until set. Every property only stores and returns its field,
' with no checks or conversions.
Namespace DataModels

    ''' <summary>
    ''' 創建日期:2015年8月25日
    ''' 本程式為 ficSubsidyMemo 資料表的欄位定義程式 
    ''' 整合則創日期:2015年8月25日
    ''' </summary>
    <Serializable()> _
    Public Class ficSubsidyMemo
        ''' <summary>
        ''' memoYear and memoNo are numbers, so formatting such as zero padding is lost and must be
        ''' reapplied wherever a text form is needed.
        ''' </summary>
        Private intAddMemoYear As Integer
        Private intAddMemoNo As Integer
        Private strAddMemo As String
        ''' <summary>
        ''' memoAliasNo stands apart from memoNo; no uniqueness or relation is kept here.
        ''' </summary>
        Private intAddMemoAliasNo As Integer
        ''' <summary>
        ''' The share, delete, edit and show flags are independent strings, settable in any
        ''' combination.
        ''' </summary>
        Private strAddMemoShareFlag As String
        Private strAddMemoDelFlag As String
        Private strAddMemoEditFlag As String
        Private strAddMemoShowFlag As String

        Public Property memoYear() As Integer
            Get
                Return intAddMemoYear
            End Get
            Set(value As Integer)
                intAddMemoYear = value
            End Set
        End Property

        Public Property memoNo() As Integer
            Get
                Return intAddMemoNo
            End Get
            Set(value As Integer)
                intAddMemoNo = value
            End Set
        End Property

        ''' <summary>
        ''' Memo text is stored whole, with no trimming or length check.
        ''' </summary>
        Public Property Memo() As String
            Get
                Return strAddMemo
            End Get
            Set(value As String)
                strAddMemo = value
            End Set
        End Property

        Public Property memoAliasNo() As Integer
            Get
                Return intAddMemoAliasNo
            End Get
            Set(value As Integer)
                intAddMemoAliasNo = value
            End Set
        End Property

        Public Property memoShareFlag() As String
            Get
                Return strAddMemoShareFlag
            End Get
            Set(value As String)
                strAddMemoShareFlag = value
            End Set
        End Property

        Public Property memoDelFlag() As String
            Get
                Return strAddMemoDelFlag
            End Get
            Set(value As String)
                strAddMemoDelFlag = value
            End Set
        End Property

        Public Property memoEditFlag() As String
            Get
                Return strAddMemoEditFlag
            End Get
            Set(value As String)
                strAddMemoEditFlag = value
            End Set
        End Property

        Public Property memoShowFlag() As String
            Get
                Return strAddMemoShowFlag
            End Get
            Set(value As String)
                strAddMemoShowFlag = value
            End Set
        End Property
    End Class
End Namespace
