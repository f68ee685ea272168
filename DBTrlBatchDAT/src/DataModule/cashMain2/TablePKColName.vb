' Lists the column names for the records grouped under this namespace as fixed strings.
' TableColName covers every column, while TablePKColName and TableIdentityColName repeat the two
' key names csmYear and csmNo. TablePKColNameOld gives Old-prefixed names for the same two keys,
' so a prior key value can carry a name distinct from the current one. The class names match those
' in DataModule.cashDtl2, so code importing both namespaces has to qualify them to avoid an
' ambiguous reference.
Namespace DataModule.cashMain2
''' <summary>
'''main2表主键(旧)
''' </summary>
''' <remarks></remarks>
Public Class TablePKColNameOld

#Region "公有 属性定义"
    ''' <summary>
    ''' The two Old names here match the two key names below, whereas cashDtl2 adds a third,
    ''' OldcsdNo.
    ''' </summary>
    Public Shared ReadOnly Property OldcsmYear As String
        Get
           Return "OldcsmYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldcsmNo As String
        Get
           Return "OldcsmNo"
        End Get
    End Property
#End Region

End Class
''' <summary>
'''main2表主键
''' </summary>
''' <remarks></remarks>
Public Class TableIdentityColName

#Region "公有 属性定义"
    ''' <summary>
    ''' Returns the same strings as TablePKColName and TableColName, so renaming a key column means
    ''' changing every copy.
    ''' </summary>
    Public Shared ReadOnly Property csmYear As String
        Get
           Return "csmYear"
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As String
        Get
           Return "csmNo"
        End Get
    End Property
#End Region

End Class
Public Class TablePKColName

#Region "公有 属性定义"
    Public Shared ReadOnly Property csmYear As String
        Get
           Return "csmYear"
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As String
        Get
           Return "csmNo"
        End Get
    End Property
#End Region

End Class
Public Class TableColName

#Region "公有 属性定义"
    ''' <summary>
    ''' The same two strings appear among cashDtl2's columns, so both namespaces spell csmYear and
    ''' csmNo identically.
    ''' </summary>
    Public Shared ReadOnly Property csmYear As String
        Get
           Return "csmYear"
        End Get
    End Property
    Public Shared ReadOnly Property csmNo As String
        Get
           Return "csmNo"
        End Get
    End Property
    Public Shared ReadOnly Property csmSDate As String
        Get
           Return "csmSDate"
        End Get
    End Property
    Public Shared ReadOnly Property csmEDate As String
        Get
           Return "csmEDate"
        End Get
    End Property
    Public Shared ReadOnly Property csmMemo As String
        Get
           Return "csmMemo"
        End Get
    End Property
    Public Shared ReadOnly Property csmCnt As String
        Get
           Return "csmCnt"
        End Get
    End Property
    Public Shared ReadOnly Property csmMoney As String
        Get
           Return "csmMoney"
        End Get
    End Property
    Public Shared ReadOnly Property csmInFlag As String
        Get
           Return "csmInFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmInDate As String
        Get
           Return "csmInDate"
        End Get
    End Property
    Public Shared ReadOnly Property csmInMoney As String
        Get
           Return "csmInMoney"
        End Get
    End Property
    ''' <summary>
    ''' CreateDTime through ModifyUser, and the acv and acp names below, carry no csm prefix; each
    ''' string is returned exactly as written, case included.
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
    Public Shared ReadOnly Property acpGroupNo As String
        Get
           Return "acpGroupNo"
        End Get
    End Property
    Public Shared ReadOnly Property csmBatchNo As String
        Get
           Return "csmBatchNo"
        End Get
    End Property
    Public Shared ReadOnly Property csmKind As String
        Get
           Return "csmKind"
        End Get
    End Property
    ''' <summary>
    ''' The pass columns come in two parallel sets, csmPass and csmUnitPass, each with date,
    ''' date-time, flag, memo and user; of these, cashDtl2 carries only the two flag columns.
    ''' </summary>
    Public Shared ReadOnly Property csmPassDate As String
        Get
           Return "csmPassDate"
        End Get
    End Property
    Public Shared ReadOnly Property csmPassDTime As String
        Get
           Return "csmPassDTime"
        End Get
    End Property
    Public Shared ReadOnly Property csmPassFlag As String
        Get
           Return "csmPassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmPassMemo As String
        Get
           Return "csmPassMemo"
        End Get
    End Property
    Public Shared ReadOnly Property csmPassUser As String
        Get
           Return "csmPassUser"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassDate As String
        Get
           Return "csmUnitPassDate"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassDTime As String
        Get
           Return "csmUnitPassDTime"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassFlag As String
        Get
           Return "csmUnitPassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassMemo As String
        Get
           Return "csmUnitPassMemo"
        End Get
    End Property
    Public Shared ReadOnly Property csmUnitPassUser As String
        Get
           Return "csmUnitPassUser"
        End Get
    End Property
#End Region

End Class
End Namespace
