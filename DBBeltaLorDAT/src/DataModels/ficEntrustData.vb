' Carries one ficEntrustData row as a serializable object whose properties read and write private
' fields. Most values are strings passed through unchanged, prjYear and prjCaseNo are Integers
' that start at 0, and five money properties expose Double while keeping text in their fields,
' converting on every get and set. Nothing here computes, validates or cross-checks values:
' TotalMoney is not derived from the other amounts, and the paired and tripled choice fields can
' hold any mix. TableColName in DataModule.ficEntrustData has a column name for each property
' here, spelled the same.
Namespace DataModels

    ''' <summary>
    ''' 創建日期:2015年8月25日
    ''' 本程式為 ficEntrustData 資料表的欄位定義程式 
    ''' 整合則創日期:2015年8月25日
    ''' </summary>
    <Serializable()> _
    Public Class ficEntrustData
        ''' <summary>
        ''' prjYear and prjCaseNo are Integers, so a fresh instance reports 0 for both rather than
        ''' Nothing; TablePKColName names these same two columns as the key.
        ''' </summary>
        Private intAddPrjYear As Integer
        Private intAddPrjCaseNo As Integer
        ''' <summary>
        ''' prjCaseNum is a separate string; nothing derives it from prjYear and prjCaseNo or checks
        ''' that it agrees with them.
        ''' </summary>
        Private strAddPrjCaseNum As String
        Private strAddPayName As String
        Private strAddAcmMemo As String
        ''' <summary>
        ''' Backing text for the Double V2Money property; the conversion happens in the property,
        ''' not here.
        ''' </summary>
        Private strAddV2Money As String
        Private strAddContractDate As String
        Private strAddContractBDate As String
        Private strAddContractEDate As String
        Private strAddPlanName As String
        ''' <summary>
        ''' AcpPayMoney, VisaMoney, ReserveMoney and TotalMoney likewise keep text behind a Double
        ''' property, and TotalMoney is stored, not summed from the others.
        ''' </summary>
        Private strAddAcpPayMoney As String
        Private strAddVisaMoney As String
        Private strAddReserveMoney As String
        Private strAddTotalMoney As String
        ''' <summary>
        ''' Each _y/_n pair is two independent strings; setting one never clears or changes the
        ''' other, so both may be filled at once.
        ''' </summary>
        Private strAddGov_y As String
        Private strAddGov_n As String
        ''' <summary>
        ''' auth_a, auth_s and auth_o are three independent strings with no rule here limiting how
        ''' many are set.
        ''' </summary>
        Private strAddAuth_a As String
        Private strAddAuth_s As String
        Private strAddAuth_o As String
        Private strAddReport_y As String
        Private strAddReport_n As String
        Private strAddJudge_y As String
        Private strAddJudge_n As String
        ''' <summary>
        ''' proc_s, proc_p and proc_o follow the same pattern: three separate values, none tied to
        ''' the others.
        ''' </summary>
        Private strAddProc_s As String
        Private strAddProc_p As String
        Private strAddProc_o As String
        Private strAddCheck_y As String
        Private strAddCheck_n As String
        Private strAddMemo1 As String
        ''' <summary>
        ''' Audit and Pass values are plain strings; no time is stamped and no format is checked by
        ''' this class.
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
        ''' The four No...Flag fields sit beside V2Money, ContractDate, ContractBDate and
        ''' ContractEDate but are not linked to them: setting a flag leaves the matching value
        ''' untouched, and setting the value leaves the flag untouched.
        ''' </summary>
        Private strNoV2MoneyFlag As String
        Private strNoContractDateFlag As String
        Private strNoContractBDateFlag As String
        Private strNoContractEDateFlag As String

        ''' <summary>
        ''' Pass-through Integer property; reading it on a new instance gives 0, which cannot be
        ''' told apart from a stored 0.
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

        Public Property PayName() As String
            Get
                Return strAddPayName
            End Get
            Set(value As String)
                strAddPayName = value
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

        ''' <summary>
        ''' The setter turns the Double into text by implicit conversion and the getter parses that
        ''' text back, which compiles only with Option Strict Off. Setting 1500.5 stores its string
        ''' form and a get returns 1500.5; a never-set value returns 0, because converting a Nothing
        ''' string to Double gives 0. Both directions use the current culture's number format, so a
        ''' culture change between set and get can change what is read back.
        ''' </summary>
        Public Property V2Money() As Double
            Get
                Return strAddV2Money
            End Get
            Set(value As Double)
                strAddV2Money = value
            End Set
        End Property

        Public Property ContractDate() As String
            Get
                Return strAddContractDate
            End Get
            Set(value As String)
                strAddContractDate = value
            End Set
        End Property

        Public Property ContractBDate() As String
            Get
                Return strAddContractBDate
            End Get
            Set(value As String)
                strAddContractBDate = value
            End Set
        End Property

        Public Property ContractEDate() As String
            Get
                Return strAddContractEDate
            End Get
            Set(value As String)
                strAddContractEDate = value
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

        ''' <summary>
        ''' Same text-backed conversion as V2Money; an unset AcpPayMoney and a stored 0 both read as
        ''' 0.
        ''' </summary>
        Public Property AcpPayMoney() As Double
            Get
                Return strAddAcpPayMoney
            End Get
            Set(value As Double)
                strAddAcpPayMoney = value
            End Set
        End Property

        Public Property VisaMoney() As Double
            Get
                Return strAddVisaMoney
            End Get
            Set(value As Double)
                strAddVisaMoney = value
            End Set
        End Property

        Public Property ReserveMoney() As Double
            Get
                Return strAddReserveMoney
            End Get
            Set(value As Double)
                strAddReserveMoney = value
            End Set
        End Property

        ''' <summary>
        ''' Returns whatever was last stored; it does not add AcpPayMoney, VisaMoney or
        ''' ReserveMoney.
        ''' </summary>
        Public Property TotalMoney() As Double
            Get
                Return strAddTotalMoney
            End Get
            Set(value As Double)
                strAddTotalMoney = value
            End Set
        End Property

        ''' <summary>
        ''' Independent of gov_n; a caller reading both must decide what a filled pair means.
        ''' </summary>
        Public Property gov_y() As String
            Get
                Return strAddGov_y
            End Get
            Set(value As String)
                strAddGov_y = value
            End Set
        End Property

        Public Property gov_n() As String
            Get
                Return strAddGov_n
            End Get
            Set(value As String)
                strAddGov_n = value
            End Set
        End Property

        Public Property auth_a() As String
            Get
                Return strAddAuth_a
            End Get
            Set(value As String)
                strAddAuth_a = value
            End Set
        End Property

        Public Property auth_s() As String
            Get
                Return strAddAuth_s
            End Get
            Set(value As String)
                strAddAuth_s = value
            End Set
        End Property

        Public Property auth_o() As String
            Get
                Return strAddAuth_o
            End Get
            Set(value As String)
                strAddAuth_o = value
            End Set
        End Property

        Public Property report_y() As String
            Get
                Return strAddReport_y
            End Get
            Set(value As String)
                strAddReport_y = value
            End Set
        End Property

        Public Property report_n() As String
            Get
                Return strAddReport_n
            End Get
            Set(value As String)
                strAddReport_n = value
            End Set
        End Property

        Public Property judge_y() As String
            Get
                Return strAddJudge_y
            End Get
            Set(value As String)
                strAddJudge_y = value
            End Set
        End Property

        Public Property judge_n() As String
            Get
                Return strAddJudge_n
            End Get
            Set(value As String)
                strAddJudge_n = value
            End Set
        End Property

        Public Property proc_s() As String
            Get
                Return strAddProc_s
            End Get
            Set(value As String)
                strAddProc_s = value
            End Set
        End Property

        Public Property proc_p() As String
            Get
                Return strAddProc_p
            End Get
            Set(value As String)
                strAddProc_p = value
            End Set
        End Property

        Public Property proc_o() As String
            Get
                Return strAddProc_o
            End Get
            Set(value As String)
                strAddProc_o = value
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

        ''' <summary>
        ''' Read and written apart from V2Money; a caller that sets this flag and also sets V2Money
        ''' keeps both values.
        ''' </summary>
        Public Property NoV2MoneyFlag() As String
            Get
                Return strNoV2MoneyFlag
            End Get
            Set(value As String)
                strNoV2MoneyFlag = value
            End Set
        End Property

        Public Property NoContractDateFlag() As String
            Get
                Return strNoContractDateFlag
            End Get
            Set(value As String)
                strNoContractDateFlag = value
            End Set
        End Property

        Public Property NoContractBDateFlag() As String
            Get
                Return strNoContractBDateFlag
            End Get
            Set(value As String)
                strNoContractBDateFlag = value
            End Set
        End Property

        Public Property NoContractEDateFlag() As String
            Get
                Return strNoContractEDateFlag
            End Get
            Set(value As String)
                strNoContractEDateFlag = value
            End Set
        End Property
    End Class
End Namespace
