' Describes one entrust record as a flat serializable object, and in a second namespace supplies
' the table column names used to address its fields as strings. ficEntrustDataFinal holds the
' values: Int32 for eight fields, Double for the eight amounts whose names end in Money, and
' String for the rest, including dates and flags. TableColName returns one string per model
' property, equal to that property's name. TablePKColName picks out prjYear and prjCaseNo as the
' key pair, and TablePKColNameOld returns the same pair with an Old prefix. Nothing here reads or
' writes data, so the model and the name classes have to be kept in step by hand.
Namespace DataModels
    ''' <summary>
    ''' Serializable lets the runtime's serializers copy an instance whole, and every property is an
    ''' auto-property of Int32, Double or String. A new instance starts with 0 for numbers and
    ''' Nothing for strings, so an unset date or flag reads as Nothing.
    ''' </summary>
    <Serializable>
    Public Class ficEntrustDataFinal
        ''' <summary>
        ''' prjYear and prjCaseNo together are the key pair named in TablePKColName, while
        ''' prjCaseNum is a separate String and not part of that key.
        ''' </summary>
        Public Property prjYear As Int32
        Public Property prjCaseNo As Int32
        Public Property prjCaseNum As String
        Public Property PayName As String
        Public Property acmMemo As String
        ''' <summary>
        ''' V2Money through TotalMoney are Double, so sums carry binary rounding; for example 0.1 +
        ''' 0.2 gives 0.30000000000000004 rather than an exact decimal.
        ''' </summary>
        Public Property V2Money As Double
        ''' <summary>
        ''' The contract dates are plain strings with no parsing or format check here, so any text,
        ''' or Nothing, is accepted.
        ''' </summary>
        Public Property ContractDate As String
        Public Property ContractBDate As String
        Public Property ContractEDate As String
        Public Property ContractEDateMemo As String
        Public Property PlanName As String
        Public Property AcpPayMoney As Double
        Public Property AcpTempPayMoney As Double
        Public Property VisaMoney As Double
        Public Property ReserveMoney As Double
        ''' <summary>
        ''' TotalMoney is stored, not computed from the amounts above, so nothing in this type keeps
        ''' it equal to their sum.
        ''' </summary>
        Public Property TotalMoney As Double
        ''' <summary>
        ''' gov_y through check_n mostly come in _y/_n pairs, with auth_ and proc_ in sets of three;
        ''' each is an independent String, so nothing stops both halves of a pair from being set at
        ''' once.
        ''' </summary>
        Public Property gov_y As String
        Public Property gov_n As String
        Public Property auth_a As String
        Public Property auth_s As String
        Public Property auth_o As String
        Public Property report_y As String
        Public Property report_n As String
        Public Property judge_y As String
        Public Property judge_n As String
        Public Property proc_s As String
        Public Property proc_p As String
        Public Property proc_o As String
        Public Property check_y As String
        Public Property check_n As String
        Public Property memo1 As String
        ''' <summary>
        ''' The create, modify and pass times are strings rather than DateTime, so sorting or
        ''' comparing them compares text, not time.
        ''' </summary>
        Public Property CreateDTime As String
        Public Property CreateUser As String
        Public Property ModifyDTime As String
        Public Property ModifyUser As String
        Public Property PassFlag As String
        Public Property PassDate As String
        Public Property PassDTime As String
        Public Property PassUser As String
        Public Property attachFilesCode As String
        ''' <summary>
        ''' AutoSaveFlag and the four No...Flag properties are strings, not Boolean, and the model
        ''' does not tie NoV2MoneyFlag to V2Money or the NoContract flags to the date fields.
        ''' </summary>
        Public Property AutoSaveFlag As String
        Public Property NoV2MoneyFlag As String
        Public Property NoContractDateFlag As String
        Public Property NoContractBDateFlag As String
        Public Property NoContractEDateFlag As String
        Public Property attachMemo As String
        Public Property acmWordNum As String
        Public Property acmWorkUnitNo As String
        Public Property acmWorkUserNo As String
        Public Property WorkDepName As String
        ''' <summary>
        ''' acvOutlayYear and acmBgtYear are Int32, so an unset year reads as 0 and can't be told
        ''' apart from an explicit 0.
        ''' </summary>
        Public Property acvOutlayYear As Int32
        Public Property acvOutlayCode As String
        Public Property acvPlanCode As String
        Public Property actKeys As String
        Public Property acmBgtYear As Int32
        Public Property acmNo1 As Int32
        Public Property acmNo2 As Int32
        Public Property acpPayNo As Int32
        Public Property acmNo As Int32
        Public Property acvAdjustMoney As Double
        Public Property acmProdCaseVDate As String
        Public Property acmProdCaseEDate As String
        ''' <summary>
        ''' VisaMoneyLeft is held as its own Double and is not derived from VisaMoney here.
        ''' </summary>
        Public Property VisaMoneyLeft As Double
        Public Property acmWordNumFull As String
        Public Property acpMarkDate As String

    End Class

End Namespace
Namespace DataModule.ficEntrustDataFinal
    ''' <summary>
    ''' These classes live in DataModule.ficEntrustDataFinal, a namespace named after the model
    ''' class but under a different root, so code that imports only DataModels does not see them.
    ''' TablePKColNameOld returns the two key names with an Old prefix, and those strings never
    ''' equal TablePKColName's, so both sets can be used together without clashing.
    ''' </summary>
    Public Class TablePKColNameOld
        ''' <summary>
        ''' Each Shared ReadOnly property returns a fixed literal, so no instance is needed and
        ''' repeated calls give the same string.
        ''' </summary>
        Public Shared ReadOnly Property OldprjYear As String
            Get
                Return "OldprjYear"
            End Get
        End Property
        Public Shared ReadOnly Property OldprjCaseNo As String
            Get
                Return "OldprjCaseNo"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' TableIdentityColName declares no members, so no column of this model is named here as an
    ''' identity column.
    ''' </summary>
    Public Class TableIdentityColName

    End Class

    ''' <summary>
    ''' TablePKColName names the key in the order prjYear, then prjCaseNo, and both map to Int32
    ''' properties of the model.
    ''' </summary>
    Public Class TablePKColName
        ''' <summary>
        ''' This string is the same as TableColName.prjYear, but the two are separate literals, so
        ''' renaming the column means editing both.
        ''' </summary>
        Public Shared ReadOnly Property prjYear As String
            Get
                Return "prjYear"
            End Get
        End Property
        Public Shared ReadOnly Property prjCaseNo As String
            Get
                Return "prjCaseNo"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' TableColName has one property for each of the 65 model properties, in the same order. Each
    ''' returns its own name as a typed literal rather than through NameOf, so renaming a model
    ''' property leaves the matching string unchanged until it is edited by hand.
    ''' </summary>
    Public Class TableColName
        ''' <summary>
        ''' This name, prjCaseNo and later acvOutlayYear, acmBgtYear, acmNo1, acmNo2, acpPayNo and
        ''' acmNo map to Int32 properties. The string carries no type, so a value read under it must
        ''' be converted back to Int32.
        ''' </summary>
        Public Shared ReadOnly Property prjYear As String
            Get
                Return "prjYear"
            End Get
        End Property
        Public Shared ReadOnly Property prjCaseNo As String
            Get
                Return "prjCaseNo"
            End Get
        End Property
        Public Shared ReadOnly Property prjCaseNum As String
            Get
                Return "prjCaseNum"
            End Get
        End Property
        Public Shared ReadOnly Property PayName As String
            Get
                Return "PayName"
            End Get
        End Property
        Public Shared ReadOnly Property acmMemo As String
            Get
                Return "acmMemo"
            End Get
        End Property
        ''' <summary>
        ''' V2Money and the other names ending in Money map to Double properties, so a value read
        ''' under them must be converted to Double before it is assigned to the model.
        ''' </summary>
        Public Shared ReadOnly Property V2Money As String
            Get
                Return "V2Money"
            End Get
        End Property
        ''' <summary>
        ''' The date names map to String properties, so values passed under them keep whatever text
        ''' format their source used.
        ''' </summary>
        Public Shared ReadOnly Property ContractDate As String
            Get
                Return "ContractDate"
            End Get
        End Property
        Public Shared ReadOnly Property ContractBDate As String
            Get
                Return "ContractBDate"
            End Get
        End Property
        Public Shared ReadOnly Property ContractEDate As String
            Get
                Return "ContractEDate"
            End Get
        End Property
        Public Shared ReadOnly Property ContractEDateMemo As String
            Get
                Return "ContractEDateMemo"
            End Get
        End Property
        Public Shared ReadOnly Property PlanName As String
            Get
                Return "PlanName"
            End Get
        End Property
        Public Shared ReadOnly Property AcpPayMoney As String
            Get
                Return "AcpPayMoney"
            End Get
        End Property
        Public Shared ReadOnly Property AcpTempPayMoney As String
            Get
                Return "AcpTempPayMoney"
            End Get
        End Property
        Public Shared ReadOnly Property VisaMoney As String
            Get
                Return "VisaMoney"
            End Get
        End Property
        Public Shared ReadOnly Property ReserveMoney As String
            Get
                Return "ReserveMoney"
            End Get
        End Property
        Public Shared ReadOnly Property TotalMoney As String
            Get
                Return "TotalMoney"
            End Get
        End Property
        ''' <summary>
        ''' Each half of a _y/_n pair has its own name, so code that sets one half must look up the
        ''' other name separately.
        ''' </summary>
        Public Shared ReadOnly Property gov_y As String
            Get
                Return "gov_y"
            End Get
        End Property
        Public Shared ReadOnly Property gov_n As String
            Get
                Return "gov_n"
            End Get
        End Property
        Public Shared ReadOnly Property auth_a As String
            Get
                Return "auth_a"
            End Get
        End Property
        Public Shared ReadOnly Property auth_s As String
            Get
                Return "auth_s"
            End Get
        End Property
        Public Shared ReadOnly Property auth_o As String
            Get
                Return "auth_o"
            End Get
        End Property
        Public Shared ReadOnly Property report_y As String
            Get
                Return "report_y"
            End Get
        End Property
        Public Shared ReadOnly Property report_n As String
            Get
                Return "report_n"
            End Get
        End Property
        Public Shared ReadOnly Property judge_y As String
            Get
                Return "judge_y"
            End Get
        End Property
        Public Shared ReadOnly Property judge_n As String
            Get
                Return "judge_n"
            End Get
        End Property
        Public Shared ReadOnly Property proc_s As String
            Get
                Return "proc_s"
            End Get
        End Property
        Public Shared ReadOnly Property proc_p As String
            Get
                Return "proc_p"
            End Get
        End Property
        Public Shared ReadOnly Property proc_o As String
            Get
                Return "proc_o"
            End Get
        End Property
        Public Shared ReadOnly Property check_y As String
            Get
                Return "check_y"
            End Get
        End Property
        Public Shared ReadOnly Property check_n As String
            Get
                Return "check_n"
            End Get
        End Property
        Public Shared ReadOnly Property memo1 As String
            Get
                Return "memo1"
            End Get
        End Property
        ''' <summary>
        ''' The create, modify and pass names, including the DTime ones, all map to String
        ''' properties.
        ''' </summary>
        Public Shared ReadOnly Property CreateDTime As String
            Get
                Return "CreateDTime"
            End Get
        End Property
        Public Shared ReadOnly Property CreateUser As String
            Get
                Return "CreateUser"
            End Get
        End Property
        Public Shared ReadOnly Property ModifyDTime As String
            Get
                Return "ModifyDTime"
            End Get
        End Property
        Public Shared ReadOnly Property ModifyUser As String
            Get
                Return "ModifyUser"
            End Get
        End Property
        Public Shared ReadOnly Property PassFlag As String
            Get
                Return "PassFlag"
            End Get
        End Property
        Public Shared ReadOnly Property PassDate As String
            Get
                Return "PassDate"
            End Get
        End Property
        Public Shared ReadOnly Property PassDTime As String
            Get
                Return "PassDTime"
            End Get
        End Property
        Public Shared ReadOnly Property PassUser As String
            Get
                Return "PassUser"
            End Get
        End Property
        Public Shared ReadOnly Property attachFilesCode As String
            Get
                Return "attachFilesCode"
            End Get
        End Property
        Public Shared ReadOnly Property AutoSaveFlag As String
            Get
                Return "AutoSaveFlag"
            End Get
        End Property
        ''' <summary>
        ''' The flag names map to String properties, not Boolean ones.
        ''' </summary>
        Public Shared ReadOnly Property NoV2MoneyFlag As String
            Get
                Return "NoV2MoneyFlag"
            End Get
        End Property
        Public Shared ReadOnly Property NoContractDateFlag As String
            Get
                Return "NoContractDateFlag"
            End Get
        End Property
        Public Shared ReadOnly Property NoContractBDateFlag As String
            Get
                Return "NoContractBDateFlag"
            End Get
        End Property
        Public Shared ReadOnly Property NoContractEDateFlag As String
            Get
                Return "NoContractEDateFlag"
            End Get
        End Property
        Public Shared ReadOnly Property attachMemo As String
            Get
                Return "attachMemo"
            End Get
        End Property
        Public Shared ReadOnly Property acmWordNum As String
            Get
                Return "acmWordNum"
            End Get
        End Property
        Public Shared ReadOnly Property acmWorkUnitNo As String
            Get
                Return "acmWorkUnitNo"
            End Get
        End Property
        Public Shared ReadOnly Property acmWorkUserNo As String
            Get
                Return "acmWorkUserNo"
            End Get
        End Property
        Public Shared ReadOnly Property WorkDepName As String
            Get
                Return "WorkDepName"
            End Get
        End Property
        ''' <summary>
        ''' acvOutlayYear and acvOutlayCode share a prefix but map to different types, Int32 and
        ''' String.
        ''' </summary>
        Public Shared ReadOnly Property acvOutlayYear As String
            Get
                Return "acvOutlayYear"
            End Get
        End Property
        Public Shared ReadOnly Property acvOutlayCode As String
            Get
                Return "acvOutlayCode"
            End Get
        End Property
        Public Shared ReadOnly Property acvPlanCode As String
            Get
                Return "acvPlanCode"
            End Get
        End Property
        Public Shared ReadOnly Property actKeys As String
            Get
                Return "actKeys"
            End Get
        End Property
        Public Shared ReadOnly Property acmBgtYear As String
            Get
                Return "acmBgtYear"
            End Get
        End Property
        Public Shared ReadOnly Property acmNo1 As String
            Get
                Return "acmNo1"
            End Get
        End Property
        Public Shared ReadOnly Property acmNo2 As String
            Get
                Return "acmNo2"
            End Get
        End Property
        Public Shared ReadOnly Property acpPayNo As String
            Get
                Return "acpPayNo"
            End Get
        End Property
        Public Shared ReadOnly Property acmNo As String
            Get
                Return "acmNo"
            End Get
        End Property
        ''' <summary>
        ''' acvAdjustMoney and VisaMoneyLeft are the last two names in the list that map to Double.
        ''' </summary>
        Public Shared ReadOnly Property acvAdjustMoney As String
            Get
                Return "acvAdjustMoney"
            End Get
        End Property
        Public Shared ReadOnly Property acmProdCaseVDate As String
            Get
                Return "acmProdCaseVDate"
            End Get
        End Property
        Public Shared ReadOnly Property acmProdCaseEDate As String
            Get
                Return "acmProdCaseEDate"
            End Get
        End Property
        Public Shared ReadOnly Property VisaMoneyLeft As String
            Get
                Return "VisaMoneyLeft"
            End Get
        End Property
        Public Shared ReadOnly Property acmWordNumFull As String
            Get
                Return "acmWordNumFull"
            End Get
        End Property
        ''' <summary>
        ''' acpMarkDate is the last name and matches the last model property; a property added to
        ''' the model needs a new entry here to be addressable by name.
        ''' </summary>
        Public Shared ReadOnly Property acpMarkDate As String
            Get
                Return "acpMarkDate"
            End Get
        End Property
    End Class

End Namespace
