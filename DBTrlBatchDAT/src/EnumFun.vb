''' <summary>
''' Holds enuGetDataFlag, numbering View, Add and Edit as 0 to 2.
''' </summary>
Public Class EnumFun

    Public Enum enuGetDataFlag
        View = 0
        Add = 1
        Edit = 2
    End Enum

End Class
