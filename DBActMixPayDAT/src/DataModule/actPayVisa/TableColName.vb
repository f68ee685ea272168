' Supplies a fixed set of name strings for the actPayVisa namespace: every Shared ReadOnly
' property returns a string literal identical to its own identifier, so callers can write
' TableColName.acvMoney instead of typing "acvMoney" by hand and have the compiler catch a
' misspelled member. Nothing is stored and no property reads another, so there is no shared state
' and no required order of calls. The first ten members, acmYear through acvSubNo, repeat in the
' same order the ten names of TableIdentityColName and TablePKColName, and TablePKColNameOld
' carries those same ten with an "Old" prefix.
Namespace DataModule.actPayVisa
''' <summary>
''' The class declares no fields or instance members; its default constructor can still be called,
''' but the resulting object exposes nothing beyond the Shared properties.
''' </summary>
Public Class TableColName
    ''' <summary>
    ''' acmYear opens the block of ten names, ending at acvSubNo, that also appear in
    ''' TableIdentityColName and TablePKColName and, prefixed with Old, in TablePKColNameOld;
    ''' renaming any of these ten here means making the same change in all four classes.
    ''' </summary>
    Public Shared ReadOnly Property acmYear As String
        Get
            ' The literal must stay spelled and cased exactly like the property name, because a
            ' rename that touches only one of them makes the member return text that no longer
            ' matches its identifier.
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayYear As String
        Get
            Return "acpPayYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNo As String
        Get
            Return "acpPayNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo As String
        Get
            Return "acvNo"
        End Get
    End Property
    ''' <summary>
    ''' acmNo1 and acvNo1, and acmNo2 and acvNo2 below, reuse the acmNo and acvNo stems with a
    ''' numeric suffix; each is a separate property and returns only its own suffixed text.
    ''' </summary>
    Public Shared ReadOnly Property acmNo1 As String
        Get
            Return "acmNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo1 As String
        Get
            Return "acvNo1"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo2 As String
        Get
            Return "acmNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvNo2 As String
        Get
            Return "acvNo2"
        End Get
    End Property
    Public Shared ReadOnly Property acvSubNo As String
        Get
            Return "acvSubNo"
        End Get
    End Property
    ''' <summary>
    ''' From acmNoPrv onward the names appear only in this class and not in the key-name classes, so
    ''' changes past this point touch only this file.
    ''' </summary>
    Public Shared ReadOnly Property acmNoPrv As String
        Get
            Return "acmNoPrv"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCode As String
        Get
            Return "acvPlanCode"
        End Get
    End Property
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
    Public Shared ReadOnly Property acvBgtSourceCode As String
        Get
            Return "acvBgtSourceCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvAccKind As String
        Get
            Return "acvAccKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvBizCode As String
        Get
            Return "acvBizCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayFlag As String
        Get
            Return "acvPrePayFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acvVisaMoney As String
        Get
            Return "acvVisaMoney"
        End Get
    End Property
    ''' <summary>
    ''' Each getter runs on every access but only returns a literal; .NET interns identical string
    ''' literals, so repeated reads give the same string instance and allocate nothing.
    ''' </summary>
    Public Shared ReadOnly Property acvMoney As String
        Get
            Return "acvMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvDateMemo As String
        Get
            Return "acvDateMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acvMemo As String
        Get
            Return "acvMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acvFinalKind As String
        Get
            Return "acvFinalKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvFinalDate As String
        Get
            Return "acvFinalDate"
        End Get
    End Property
    Public Shared ReadOnly Property acvAdjustMoney As String
        Get
            Return "acvAdjustMoney"
        End Get
    End Property
    ''' <summary>
    ''' acvTranID, acvTranBNo, acvTranDTime, acvTranUser and acvExchNo are matched one for one by
    ''' the W-prefixed set that starts at acvWTranID; the two sets are distinct strings and must be
    ''' edited separately.
    ''' </summary>
    Public Shared ReadOnly Property acvTranID As String
        Get
            Return "acvTranID"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranBNo As String
        Get
            Return "acvTranBNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranDTime As String
        Get
            Return "acvTranDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acvTranUser As String
        Get
            Return "acvTranUser"
        End Get
    End Property
    Public Shared ReadOnly Property acvExchNo As String
        Get
            Return "acvExchNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvPassMoney As String
        Get
            Return "acvPassMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acvPassAdjustMoney As String
        Get
            Return "acvPassAdjustMoney"
        End Get
    End Property
    ''' <summary>
    ''' inspect breaks the acm/acp/acv prefix pattern used elsewhere, and FK_VisaNo and FK_DetailNo
    ''' below use an FK_ prefix instead, but each still returns exactly its own identifier.
    ''' </summary>
    Public Shared ReadOnly Property inspect As String
        Get
            Return "inspect"
        End Get
    End Property
    Public Shared ReadOnly Property FK_VisaNo As String
        Get
            Return "FK_VisaNo"
        End Get
    End Property
    Public Shared ReadOnly Property FK_DetailNo As String
        Get
            Return "FK_DetailNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtDepCode As String
        Get
            Return "acvBgtDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvAccPayFlag As String
        Get
            Return "acvAccPayFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acvAccPayDate As String
        Get
            Return "acvAccPayDate"
        End Get
    End Property
    Public Shared ReadOnly Property acvPlanCateCode As String
        Get
            Return "acvPlanCateCode"
        End Get
    End Property
    Public Shared ReadOnly Property acvCostKind As String
        Get
            Return "acvCostKind"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranID As String
        Get
            Return "acvWTranID"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranBNo As String
        Get
            Return "acvWTranBNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranDTime As String
        Get
            Return "acvWTranDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acvWTranUser As String
        Get
            Return "acvWTranUser"
        End Get
    End Property
    Public Shared ReadOnly Property acvWExchNo As String
        Get
            Return "acvWExchNo"
        End Get
    End Property
    Public Shared ReadOnly Property acvBgtKindSet As String
        Get
            Return "acvBgtKindSet"
        End Get
    End Property
    Public Shared ReadOnly Property acvAutoTRFlag As String
        Get
            Return "acvAutoTRFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acvDesc As String
        Get
            Return "acvDesc"
        End Get
    End Property
    ''' <summary>
    ''' acvPlanCodePN and acvOutlayCodePN add a PN suffix to acvPlanCode and acvOutlayCode; they
    ''' return different strings and are not aliases of the unsuffixed members.
    ''' </summary>
    Public Shared ReadOnly Property acvPlanCodePN As String
        Get
            Return "acvPlanCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acvOutlayCodePN As String
        Get
            Return "acvOutlayCodePN"
        End Get
    End Property
    Public Shared ReadOnly Property acpPayNoPrv As String
        Get
            Return "acpPayNoPrv"
        End Get
    End Property
    Public Shared ReadOnly Property acvNextYearFlag As String
        Get
            Return "acvNextYearFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acvPrePayKind As String
        Get
            Return "acvPrePayKind"
        End Get
    End Property
    ''' <summary>
    ''' acvMixPayGrpNo is the last member; a name added after it keeps the same form, a Shared
    ''' ReadOnly property whose getter returns its own identifier.
    ''' </summary>
    Public Shared ReadOnly Property acvMixPayGrpNo As String
        Get
            Return "acvMixPayGrpNo"
        End Get
    End Property
End Class
End Namespace
