'ficEntrustData
Imports MyDBTools.SubClassTool
Imports DB.BeltaLor.DAT.DataModels


Namespace DataModule.ficEntrustData

    ''' <summary>
    ''' Column-name strings for the two key columns carrying an Old prefix; because of the prefix
    ''' they never equal any name in TableColName, so they can be used alongside the plain prjYear
    ''' and prjCaseNo names without clashing.
    ''' </summary>
    Public Class TablePKColNameOld
        ''' <summary>
        ''' Shared and read-only, so it is read as TablePKColNameOld.OldprjYear with no instance,
        ''' and every caller gets the same literal.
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
    ''' Names prjYear and prjCaseNo as identity columns; the strings are identical to those in
    ''' TablePKColName, and the two classes stay in agreement only while both are edited together.
    ''' </summary>
    Public Class TableIdentityColName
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
    ''' Names the key columns of ficEntrustData: the pair prjYear and prjCaseNo, which are the two
    ''' Integer properties of the model.
    ''' </summary>
    Public Class TablePKColName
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
    ''' Gives a name for each property of ficEntrustData, spelled exactly as the property, so one
    ''' string serves as both the column name and the property name; changing a string here without
    ''' renaming the matching property breaks that match.
    ''' </summary>
    Public Class TableColName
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
        ''' The name is text even though the model's V2Money property is Double and is backed by a
        ''' string field.
        ''' </summary>
        Public Shared ReadOnly Property V2Money As String
            Get
                Return "V2Money"
            End Get
        End Property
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
        ''' Each _y and _n column has its own name; nothing here groups a pair.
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
        ''' The audit and Pass column names use the same spelling as the matching properties in
        ''' every DataModels class that has them.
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
        ''' <summary>
        ''' The lower-case start matches ficEntrustData.attachFilesCode exactly; a case-sensitive
        ''' lookup with an upper-case first letter would not find it.
        ''' </summary>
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
        ''' The four No...Flag names are the last entries and correspond to the last four properties
        ''' of ficEntrustData.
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
    End Class

End Namespace
