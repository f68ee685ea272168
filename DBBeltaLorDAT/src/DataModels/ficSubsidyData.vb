' Carries one ficSubsidyData row as a serializable object of pass-through properties. prjYear and
' prjCaseNo are Integers that start at 0; PayMoney, KeepMoney, TotalMoney and ReturnMoney expose
' Double while keeping text in their fields, converting on every get and set; the rest are strings
' that start as Nothing. No value is derived from another: TotalMoney is stored, not summed, and
' each _y/_n pair can hold any combination.
Namespace DataModels

    ''' <summary>
    ''' 創建日期:2015年8月25日
    ''' 本程式為 ficSubsidyData 資料表的欄位定義程式 
    ''' 整合則創日期:2015年8月25日
    ''' </summary>
    <Serializable()> _
    Public Class ficSubsidyData
        ''' <summary>
        ''' Integer key parts default to 0, so an instance whose key was never set still reports
        ''' prjYear 0 and prjCaseNo 0.
        ''' </summary>
        Private intAddPrjYear As Integer
        Private intAddPrjCaseNo As Integer
        ''' <summary>
        ''' prjCaseNum is stored apart from prjYear and prjCaseNo and is never built from them here.
        ''' </summary>
        Private strAddPrjCaseNum As String
        Private strAddOulName As String
        Private strAddAcmMemo As String
        Private strAddPlanName As String
        ''' <summary>
        ''' subsidy_y and subsidy_n are two strings with no rule between them; the same holds for
        ''' finish, bgt and check pairs below.
        ''' </summary>
        Private strAddSubsidy_y As String
        Private strAddSubsidy_n As String
        ''' <summary>
        ''' Text storage behind the Double PayMoney, KeepMoney and TotalMoney properties; the
        ''' conversion happens in the properties.
        ''' </summary>
        Private strAddPayMoney As String
        Private strAddKeepMoney As String
        Private strAddTotalMoney As String
        Private strAddFinish_y As String
        Private strAddFinish_n As String
        Private strAddBgt_y As String
        Private strAddBgt_n As String
        ''' <summary>
        ''' unfinishmemo is free text with no length limit or link to finish_y or finish_n.
        ''' </summary>
        Private strAddUnfinishmemo As String
        ''' <summary>
        ''' Text storage behind the Double ReturnMoney property.
        ''' </summary>
        Private strAddReturnMoney As String
        ''' <summary>
        ''' markdate is a plain string; no date format is checked.
        ''' </summary>
        Private strAddMarkdate As String
        Private strAddCheck_y As String
        Private strAddCheck_n As String
        Private strAddMemo1 As String
        ''' <summary>
        ''' subsidykind accepts any string; no list of allowed values is enforced here.
        ''' </summary>
        Private strAddSubsidykind As String
        ''' <summary>
        ''' Audit and Pass values are strings that the class never fills on its own.
        ''' </summary>
        Private strAddCreateDTime As String
        Private strAddCreateUser As String
        Private strAddModifyDTime As String
        Private strAddModifyUser As String
        Private strAddPassFlag As String
        Private strAddPassDate As String
        Private strAddPassDTime As String
        Private strAddPassUser As String
        Private strAddAttachFilesCode As String
        Private strAddAutoSaveFlag As String

        ''' <summary>
        ''' Pass-through Integer; reading it before any set gives 0.
        ''' </summary>
        Public Property prjYear() As Integer
            Get
                Return intAddPrjYear
            End Get
            Set(value As Integer)
                intAddPrjYear = value
            End Set
        End Property

        Public Property prjCaseNo() As Integer
            Get
                Return intAddPrjCaseNo
            End Get
            Set(value As Integer)
                intAddPrjCaseNo = value
            End Set
        End Property

        Public Property prjCaseNum() As String
            Get
                Return strAddPrjCaseNum
            End Get
            Set(value As String)
                strAddPrjCaseNum = value
            End Set
        End Property

        Public Property OulName() As String
            Get
                Return strAddOulName
            End Get
            Set(value As String)
                strAddOulName = value
            End Set
        End Property

        Public Property acmMemo() As String
            Get
                Return strAddAcmMemo
            End Get
            Set(value As String)
                strAddAcmMemo = value
            End Set
        End Property

        Public Property PlanName() As String
            Get
                Return strAddPlanName
            End Get
            Set(value As String)
                strAddPlanName = value
            End Set
        End Property

        Public Property subsidy_y() As String
            Get
                Return strAddSubsidy_y
            End Get
            Set(value As String)
                strAddSubsidy_y = value
            End Set
        End Property

        Public Property subsidy_n() As String
            Get
                Return strAddSubsidy_n
            End Get
            Set(value As String)
                strAddSubsidy_n = value
            End Set
        End Property

        ''' <summary>
        ''' Setting PayMoney to 250 stores the text form of 250 and a later get parses it back to
        ''' 250; a never-set value converts from Nothing and returns 0. The implicit String–Double
        ''' conversions need Option Strict Off and follow the current culture's number format.
        ''' </summary>
        Public Property PayMoney() As Double
            Get
                Return strAddPayMoney
            End Get
            Set(value As Double)
                strAddPayMoney = value
            End Set
        End Property

        Public Property KeepMoney() As Double
            Get
                Return strAddKeepMoney
            End Get
            Set(value As Double)
                strAddKeepMoney = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored amount as is; it is not recomputed from PayMoney or KeepMoney.
        ''' </summary>
        Public Property TotalMoney() As Double
            Get
                Return strAddTotalMoney
            End Get
            Set(value As Double)
                strAddTotalMoney = value
            End Set
        End Property

        Public Property finish_y() As String
            Get
                Return strAddFinish_y
            End Get
            Set(value As String)
                strAddFinish_y = value
            End Set
        End Property

        Public Property finish_n() As String
            Get
                Return strAddFinish_n
            End Get
            Set(value As String)
                strAddFinish_n = value
            End Set
        End Property

        Public Property bgt_y() As String
            Get
                Return strAddBgt_y
            End Get
            Set(value As String)
                strAddBgt_y = value
            End Set
        End Property

        Public Property bgt_n() As String
            Get
                Return strAddBgt_n
            End Get
            Set(value As String)
                strAddBgt_n = value
            End Set
        End Property

        Public Property unfinishmemo() As String
            Get
                Return strAddUnfinishmemo
            End Get
            Set(value As String)
                strAddUnfinishmemo = value
            End Set
        End Property

        ''' <summary>
        ''' An unset ReturnMoney and a stored 0 both read as 0, so callers cannot tell them apart
        ''' from this property alone.
        ''' </summary>
        Public Property ReturnMoney() As Double
            Get
                Return strAddReturnMoney
            End Get
            Set(value As Double)
                strAddReturnMoney = value
            End Set
        End Property

        ''' <summary>
        ''' markdate is passed through unchanged, Nothing included.
        ''' </summary>
        Public Property markdate() As String
            Get
                Return strAddMarkdate
            End Get
            Set(value As String)
                strAddMarkdate = value
            End Set
        End Property

        Public Property check_y() As String
            Get
                Return strAddCheck_y
            End Get
            Set(value As String)
                strAddCheck_y = value
            End Set
        End Property

        Public Property check_n() As String
            Get
                Return strAddCheck_n
            End Get
            Set(value As String)
                strAddCheck_n = value
            End Set
        End Property

        Public Property memo1() As String
            Get
                Return strAddMemo1
            End Get
            Set(value As String)
                strAddMemo1 = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as given; the class does not tie subsidykind to subsidy_y or subsidy_n.
        ''' </summary>
        Public Property subsidykind() As String
            Get
                Return strAddSubsidykind
            End Get
            Set(value As String)
                strAddSubsidykind = value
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
