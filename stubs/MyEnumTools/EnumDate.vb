' Stands in for the outside library MyEnumTools (EnumDate), written from the parts' call sites.
Namespace MyEnumTools
    Public NotInheritable Class EnumDate
        ''' <summary>The separator written between year, month and day.</summary>
        Public Enum DateSplitSymbol
            未宣告
            None
            Slash
        End Enum
    End Class
End Namespace
