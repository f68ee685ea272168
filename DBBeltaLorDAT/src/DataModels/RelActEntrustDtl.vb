' Holds one RelActEntrustDtl row as a serializable object whose properties only return or
' overwrite private string fields, so nothing is parsed, checked or defaulted, and an unset value
' reads as Nothing. Because the class is marked Serializable, its private field names make up its
' serialized shape, and renaming a field changes that shape.
Namespace DataModels

    ''' <summary>
    ''' 創建日期:2015年8月25日
    ''' 本程式為 RelActEntrustDtl 資料表的欄位定義程式 
    ''' 整合則創日期:2015年8月25日
    ''' </summary>
    <Serializable()> _
    Public Class RelActEntrustDtl
        ''' <summary>
        ''' ActKeys and PrjCaseKeys are text and are stored exactly as the caller formats them, with
        ''' no trimming, padding or conversion; ficEntrustData, by contrast, keeps prjYear and
        ''' prjCaseNo as Integers.
        ''' </summary>
        Private strAddActKeys As String
        Private strAddPrjCaseKeys As String
        ''' <summary>
        ''' The date-time values are plain strings with no enforced format, so comparing or sorting
        ''' them as text gives time order only when every writer uses one fixed-width layout.
        ''' </summary>
        Private strAddCreateDTime As String
        Private strAddCreateUser As String
        Private strAddModifyDTime As String
        Private strAddModifyUser As String
        ''' <summary>
        ''' The four Pass fields are independent of each other; setting PassFlag alone leaves
        ''' PassDate, PassDTime and PassUser as they were.
        ''' </summary>
        Private strAddPassFlag As String
        Private strAddPassDate As String
        Private strAddPassDTime As String
        Private strAddPassUser As String
        Private strAddAttachFilesCode As String
        Private strAddAutoSaveFlag As String

        ''' <summary>
        ''' Each property here is a straight pass-through: the getter returns the field and the
        ''' setter overwrites it, so reading ActKeys before it is set yields Nothing, not an empty
        ''' string.
        ''' </summary>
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

        Public Property CreateDTime() As String
            Get
                Return strAddCreateDTime
            End Get
            Set(value As String)
                strAddCreateDTime = value
            End Set
        End Property

        Public Property CreateUser() As String
            Get
                Return strAddCreateUser
            End Get
            Set(value As String)
                strAddCreateUser = value
            End Set
        End Property

        Public Property ModifyDTime() As String
            Get
                Return strAddModifyDTime
            End Get
            Set(value As String)
                strAddModifyDTime = value
            End Set
        End Property

        Public Property ModifyUser() As String
            Get
                Return strAddModifyUser
            End Get
            Set(value As String)
                strAddModifyUser = value
            End Set
        End Property

        Public Property PassFlag() As String
            Get
                Return strAddPassFlag
            End Get
            Set(value As String)
                strAddPassFlag = value
            End Set
        End Property

        Public Property PassDate() As String
            Get
                Return strAddPassDate
            End Get
            Set(value As String)
                strAddPassDate = value
            End Set
        End Property

        Public Property PassDTime() As String
            Get
                Return strAddPassDTime
            End Get
            Set(value As String)
                strAddPassDTime = value
            End Set
        End Property

        Public Property PassUser() As String
            Get
                Return strAddPassUser
            End Get
            Set(value As String)
                strAddPassUser = value
            End Set
        End Property

        ''' <summary>
        ''' attachFilesCode starts lower-case; Visual Basic callers may write it in any case, but
        ''' name lookups by reflection are case-sensitive by default, so the exact spelling matters
        ''' there.
        ''' </summary>
        Public Property attachFilesCode() As String
            Get
                Return strAddAttachFilesCode
            End Get
            Set(value As String)
                strAddAttachFilesCode = value
            End Set
        End Property

        Public Property AutoSaveFlag() As String
            Get
                Return strAddAutoSaveFlag
            End Get
            Set(value As String)
                strAddAutoSaveFlag = value
            End Set
        End Property
    End Class
End Namespace
