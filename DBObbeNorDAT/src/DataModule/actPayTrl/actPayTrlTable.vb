' Supplies column-name strings for the actPayTrl data module through four classes of Shared
' ReadOnly properties. Each property returns a string literal equal to its own name.
' TablePKColName and TableIdentityColName name the same three columns, acmYear, acpTrlNo and
' acmTrlNo, and TableColName lists them again at the head of its full column set.
' TablePKColNameOld returns those three names with an Old prefix. Because the strings are
' literals, renaming a property leaves the text callers receive unchanged, while editing a literal
' changes that text wherever the property is read.
Namespace DataModule.actPayTrl

''' <summary>
''' The Old-prefixed strings differ from every name in TablePKColName, so earlier key values and
''' current key values can sit in the same name-keyed collection without clashing.
''' </summary>
Public Class TablePKColNameOld
    ''' <summary>
    ''' Each value is the matching TablePKColName string with Old in front; for example, acmYear
    ''' becomes OldacmYear.
    ''' </summary>
    Public Shared ReadOnly Property OldacmYear As String
        Get
            Return "OldacmYear"
        End Get
    End Property
    Public Shared ReadOnly Property OldacpTrlNo As String
        Get
            Return "OldacpTrlNo"
        End Get
    End Property
    Public Shared ReadOnly Property OldacmTrlNo As String
        Get
            Return "OldacmTrlNo"
        End Get
    End Property
End Class

''' <summary>
''' This class lists the same three names, in the same order, as TablePKColName. The two classes are
''' separate, so a change to one does not reach the other.
''' </summary>
Public Class TableIdentityColName
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlNo As String
        Get
            Return "acpTrlNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlNo As String
        Get
            Return "acmTrlNo"
        End Get
    End Property
End Class

''' <summary>
''' This class mirrors TablePKColNameOld name for name. Adding a key column here without adding an
''' Old counterpart leaves the two sets uneven.
''' </summary>
Public Class TablePKColName
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlNo As String
        Get
            Return "acpTrlNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlNo As String
        Get
            Return "acmTrlNo"
        End Get
    End Property
End Class

''' <summary>
''' This is the full column list, starting with the three key names. acmNo, acmNo1, acpPayYear,
''' acpPayNo and acpPayNoPrv also appear as properties of DataModule.actPayDtlTrl.TableDataType,
''' which gives their SqlDbType.
''' </summary>
Public Class TableColName
    Public Shared ReadOnly Property acmYear As String
        Get
            Return "acmYear"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlNo As String
        Get
            Return "acpTrlNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmTrlNo As String
        Get
            Return "acmTrlNo"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlMonth As String
        Get
            Return "acpTrlMonth"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlKind As String
        Get
            Return "acpTrlKind"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlType As String
        Get
            Return "acpTrlType"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlMemo As String
        Get
            Return "acpTrlMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlMoney As String
        Get
            Return "acpTrlMoney"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlCreateUser As String
        Get
            Return "acpTrlCreateUser"
        End Get
    End Property
    ''' <summary>
    ''' The create, pass and modify audit names are separate strings, and acpTrlPassDate and
    ''' acpTrlPassDTime are two distinct columns, not one.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlCreateDTime As String
        Get
            Return "acpTrlCreateDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassFlag As String
        Get
            Return "acpTrlPassFlag"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassUser As String
        Get
            Return "acpTrlPassUser"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassDate As String
        Get
            Return "acpTrlPassDate"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlPassDTime As String
        Get
            Return "acpTrlPassDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlModifyDTime As String
        Get
            Return "acpTrlModifyDTime"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlModifyUser As String
        Get
            Return "acpTrlModifyUser"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlAddr As String
        Get
            Return "acpTrlAddr"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlBillCnt As String
        Get
            Return "acpTrlBillCnt"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDateMemo As String
        Get
            Return "acpTrlDateMemo"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDateCount As String
        Get
            Return "acpTrlDateCount"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlOrderNo As String
        Get
            Return "acpTrlOrderNo"
        End Get
    End Property
    ''' <summary>
    ''' The stay start and end names form a pair, like acpTrlStartDate/acpTrlStartTime and
    ''' acpTrlBackDate/acpTrlBackTime further down, where date and time are held in separate
    ''' columns.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlStaySDate As String
        Get
            Return "acpTrlStaySDate"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlStayEDate As String
        Get
            Return "acpTrlStayEDate"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo As String
        Get
            Return "acmNo"
        End Get
    End Property
    Public Shared ReadOnly Property acmNo1 As String
        Get
            Return "acmNo1"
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
    ''' <summary>
    ''' acpPayNoPrv matches the acpPayNoPrv property in actPayDtlTrl.TableDataType, which types it
    ''' as SmallInt.
    ''' </summary>
    Public Shared ReadOnly Property acpPayNoPrv As String
        Get
            Return "acpPayNoPrv"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlStartDate As String
        Get
            Return "acpTrlStartDate"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlStartTime As String
        Get
            Return "acpTrlStartTime"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlBackDate As String
        Get
            Return "acpTrlBackDate"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlBackTime As String
        Get
            Return "acpTrlBackTime"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDepCode As String
        Get
            Return "acpTrlDepCode"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlDepName As String
        Get
            Return "acpTrlDepName"
        End Get
    End Property
    ''' <summary>
    ''' The rank code, rank name, rank level code and rank level name are four independent strings.
    ''' Nothing here links a code to its name.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlRankCode As String
        Get
            Return "acpTrlRankCode"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankName As String
        Get
            Return "acpTrlRankName"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankLevelCode As String
        Get
            Return "acpTrlRankLevelCode"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlRankLevelName As String
        Get
            Return "acpTrlRankLevelName"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlArmyRankCode As String
        Get
            Return "acpTrlArmyRankCode"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlEmpCode As String
        Get
            Return "acpTrlEmpCode"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlEmpName As String
        Get
            Return "acpTrlEmpName"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlEmpID As String
        Get
            Return "acpTrlEmpID"
        End Get
    End Property
    ''' <summary>
    ''' Unlike its neighbours, this name has no Trl after acp. The literal matches the property
    ''' exactly, so it must be used as spelled.
    ''' </summary>
    Public Shared ReadOnly Property acpTransportation As String
        Get
            Return "acpTransportation"
        End Get
    End Property
    ''' <summary>
    ''' acpTrlProxyName and acpTrlProxyExt end the list. A new column added after them also needs
    ''' its own literal equal to its property name.
    ''' </summary>
    Public Shared ReadOnly Property acpTrlProxyName As String
        Get
            Return "acpTrlProxyName"
        End Get
    End Property
    Public Shared ReadOnly Property acpTrlProxyExt As String
        Get
            Return "acpTrlProxyExt"
        End Get
    End Property
End Class

End Namespace
