Namespace DataModule.RelActTrlData
    ''' <summary>
    ''' The key of RelActTrlData is Absence_No, ActKeys, acvOutlayCode and acvPlanCode together, the
    ''' four columns the DAL matches in its delete and update.
    ''' </summary>
    Public Class TablePKColName
        Public Shared ReadOnly Property Absence_No() As String
            Get
                Return "Absence_No"
            End Get
        End Property

        Public Shared ReadOnly Property ActKeys() As String
            Get
                Return "ActKeys"
            End Get
        End Property

        Public Shared ReadOnly Property acvOutlayCode() As String
            Get
                Return "acvOutlayCode"
            End Get
        End Property

        Public Shared ReadOnly Property acvPlanCode() As String
            Get
                Return "acvPlanCode"
            End Get
        End Property
    End Class
End Namespace
