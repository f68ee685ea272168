' Stands in for the outside library MyTools (BooleanTool): flags kept as "1"/"0" text, written from the parts' call sites.
Namespace MyTools
    Public NotInheritable Class BooleanTool
        ''' <summary>True for "1", "Y" or "True" (any case); False for anything else, blank or NULL.</summary>
        Public Shared Function StringToBoolean(ByVal value As Object) As Boolean
            Dim s As String = (If(IsDBNull(value), "", value) & "").Trim()
            Return s = "1" OrElse s.Equals("Y", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("True", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>"1" for True, "0" for False.</summary>
        Public Shared Function BooleanToString(ByVal value As Boolean) As String
            Return If(value, "1", "0")
        End Function
    End Class
End Namespace
