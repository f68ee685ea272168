' Stands in for the outside library MyFileTools (FileTool), written from the parts' call sites.
Namespace MyFileTools
    Public NotInheritable Class FileTool
        ''' <summary>The whole text of the file (UTF-8 unless the file starts with another byte-order mark).</summary>
        Public Shared Function ReadFileToString(ByVal path As String) As String
            Return IO.File.ReadAllText(path)
        End Function
    End Class
End Namespace
