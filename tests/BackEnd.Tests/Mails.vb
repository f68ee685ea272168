Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The mails the MyEMailTools stand-in wrote to the MailPickupDirectory folder, for the checks a test makes.</summary>
Public NotInheritable Class Mails
    ''' <summary>
    ''' The mails whose text holds <paramref name="containing"/> (an address, or a header line),
    ''' removed from the folder: each as its headers followed by its base64 parts decoded.
    ''' </summary>
    Public Shared Function Take(ByVal containing As String) As List(Of String)
        Dim folder As String = Path.GetFullPath(Configuration.ConfigurationManager.AppSettings("MailPickupDirectory"))
        Dim taken As New List(Of String)
        If Not Directory.Exists(folder) Then Return taken
        For Each file As String In Directory.GetFiles(folder, "*.eml")
            Dim text As String = IO.File.ReadAllText(file)
            If Not text.Contains(containing) Then Continue For
            For Each m As Match In Regex.Matches(text, "content-transfer-encoding: base64\r\n(?:[\w-]+: [^\r\n]*\r\n)*\r\n([A-Za-z0-9+/=\r\n]+?)(?:\r\n\r\n|\s*$)", RegexOptions.IgnoreCase)
                text &= vbLf & System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value)).TrimStart(ChrW(&HFEFF))
            Next
            taken.Add(text)
            IO.File.Delete(file)
        Next
        Return taken
    End Function
End Class
