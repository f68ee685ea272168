' Describes one subsidy record as a flat serializable object, with eight Int32 fields, seven
' Double amounts, and strings for dates, flags and the y/n pairs. It shares many property names
' with ficEntrustDataFinal but has no base class or link to it, so a change to one type does not
' carry over to the other.
Namespace DataModels
    ''' <summary>
    ''' As in the entrust model, TotalMoney is stored rather than summed from PayMoney, KeepMoney
    ''' and the other amounts, and unset numbers read as 0.
    ''' </summary>
    <Serializable()> _
    Public Class ficSubsidyDataFinal

        Public Property prjYear As Int32
        Public Property prjCaseNo As Int32
        Public Property prjCaseNum As String
        Public Property OulName As String
        Public Property acmMemo As String
        Public Property PlanName As String
        ''' <summary>
        ''' The subsidy_, finish_, bgt_ and check_ pairs are independent strings, so nothing here
        ''' prevents both halves from being set.
        ''' </summary>
        Public Property subsidy_y As String
        Public Property subsidy_n As String
        Public Property PayMoney As Double
        Public Property KeepMoney As Double
        Public Property AcpRealPayMoney As Double
        Public Property AcpTempPayMoney As Double
        Public Property ReturnMoney As Double
        Public Property TotalMoney As Double
        Public Property finish_y As String
        Public Property finish_n As String
        Public Property bgt_y As String
        Public Property bgt_n As String
        Public Property unfinishmemo As String
        Public Property markdate As String
        Public Property check_y As String
        Public Property check_n As String
        Public Property memo1 As String
        Public Property subsidykind As String
        Public Property CreateDTime As String
        Public Property CreateUser As String
        Public Property ModifyDTime As String
        Public Property ModifyUser As String
        Public Property PassFlag As String
        Public Property PassDate As String
        Public Property PassDTime As String
        Public Property attachFilesCode As String
        Public Property AutoSaveFlag As String
        Public Property PassUser As String
        Public Property attachMemo As String
        Public Property acmWordNum As String
        Public Property acmWorkUnitNo As String
        Public Property acmWorkUserNo As String
        Public Property WorkDepName As String
        Public Property acvOutlayYear As Int32
        Public Property acvOutlayCode As String
        Public Property acvPlanCode As String
        Public Property actKeys As String
        Public Property acmWordNumFull As String
        Public Property PayName As String
        Public Property acmNo1 As Int32
        Public Property acmNo2 As Int32
        Public Property acpPayNo As Int32
        Public Property acmNo As Int32
        ''' <summary>
        ''' acpPayNo1 is an Int32 next to acpPayNo, and nothing in this type ties the two together.
        ''' </summary>
        Public Property acpPayNo1 As Int32
        Public Property acvAdjustMoney As Double
    End Class
End Namespace
