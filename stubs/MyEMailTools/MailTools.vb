' Stands in for the outside library MyEMailTools (MailHelper, MailFun, MailTool, SmtpServer), written
' from the parts' call sites. Mail goes through System.Net.Mail to the pickup folder named in appSettings
' MailPickupDirectory.
Imports System.Configuration
Imports System.Net.Mail
Imports System.Text

Namespace MyEMailTools
    ''' <summary>The parts of one message, as the mail tables keep them.</summary>
    Public Class MailHelper
        Public Property MailAddressReply As MailAddress
        Public Property MailAddressFrom As MailAddress
        Public Property MailAddressTo As New MailAddressCollection
        Public Property MailAddressCC As New MailAddressCollection
        Public Property MailAddressBCC As New MailAddressCollection
        Public Property MailSubject As String
        Public Property MailContent As String
        ''' <summary>True for an HTML body.</summary>
        Public Property MailContentFormat As Boolean
        ''' <summary>The name of the body's encoding, e.g. utf-8.</summary>
        Public Property MailContentEncoding As String
        ''' <summary>The name of the subject's encoding.</summary>
        Public Property MailSubjectEncoding As String
        Public Property MailReadNotification As Boolean
        ''' <summary>Non-zero to ask for a delivery notification.</summary>
        Public Property MailDeliveryNotification As Integer
        Public Property MailPriority As MailPriority = MailPriority.Normal
        Public Property MailAttachment As New List(Of Attachment)
        Public Property MailGroupNo As String
        Public Property MailDataSourCode As String

        Public Function GetMailMessage() As MailMessage
            Dim m As New MailMessage
            If MailAddressFrom IsNot Nothing Then m.From = MailAddressFrom
            If MailAddressReply IsNot Nothing Then m.ReplyToList.Add(MailAddressReply)
            For Each a As MailAddress In MailAddressTo : m.To.Add(a) : Next
            For Each a As MailAddress In MailAddressCC : m.CC.Add(a) : Next
            For Each a As MailAddress In MailAddressBCC : m.Bcc.Add(a) : Next
            m.Subject = MailSubject
            m.Body = MailContent
            m.IsBodyHtml = MailContentFormat
            If MailContentEncoding <> "" Then m.BodyEncoding = Encoding.GetEncoding(MailContentEncoding)
            If MailSubjectEncoding <> "" Then m.SubjectEncoding = Encoding.GetEncoding(MailSubjectEncoding)
            If MailReadNotification AndAlso m.From IsNot Nothing Then m.Headers.Add("Disposition-Notification-To", m.From.Address)
            If MailDeliveryNotification <> 0 Then m.DeliveryNotificationOptions = DeliveryNotificationOptions.OnSuccess Or DeliveryNotificationOptions.OnFailure
            m.Priority = MailPriority
            For Each a As Attachment In MailAttachment : m.Attachments.Add(a) : Next
            Return m
        End Function
    End Class

    ''' <summary>Conversions between the mail tables' text columns and System.Net.Mail values.</summary>
    Public NotInheritable Class MailFun
        ''' <summary>"Name &lt;addr&gt;" or "addr" as an address; Nothing when blank.</summary>
        Public Shared Function GetEMailAddr(ByVal text As String) As MailAddress
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Return New MailAddress(text.Trim())
        End Function

        Public Shared Function GetEMailAddr(ByVal address As MailAddress) As String
            Return If(address Is Nothing, "", address.ToString())
        End Function

        ''' <summary>The addresses as text separated by commas.</summary>
        Public Shared Function GetEMailAddr(ByVal addresses As MailAddressCollection) As String
            Return If(addresses Is Nothing, "", addresses.ToString())
        End Function

        ''' <summary>Addresses separated by commas or semicolons.</summary>
        Public Shared Function GetEMailAddrs(ByVal text As String) As MailAddressCollection
            Dim list As New MailAddressCollection
            For Each part As String In (text & "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If part.Trim() <> "" Then list.Add(New MailAddress(part.Trim()))
            Next
            Return list
        End Function

        ''' <summary>True (HTML) for "1" or "True".</summary>
        Public Shared Function GetEMailContentFormat(ByVal value As Object) As Boolean
            Dim s As String = (If(IsDBNull(value), "", value) & "").Trim()
            Return s = "1" OrElse s.Equals("True", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The encoding name kept in the column, utf-8 when blank.</summary>
        Public Shared Function GetEMailContentEncoding(ByVal value As Object) As String
            Dim s As String = (If(IsDBNull(value), "", value) & "").Trim()
            Return If(s = "", "utf-8", s)
        End Function

        ''' <summary>The priority kept as its number or name; Normal when blank.</summary>
        Public Shared Function GetEMailPriority(ByVal value As Object) As MailPriority
            Dim p As MailPriority = MailPriority.Normal
            [Enum].TryParse((If(IsDBNull(value), "", value) & "").Trim(), True, p)
            Return p
        End Function

        ''' <summary>One attachment per row holding attContent (file name attFileName + attExtension, type attContentType).</summary>
        Public Shared Function GetEMailAttachments(ByVal rows As DataTable, ByVal inline As Boolean) As List(Of Attachment)
            Dim list As New List(Of Attachment)
            If rows Is Nothing Then Return list
            For Each r As DataRow In rows.Rows
                list.AddRange(GetEMailAttachments(r, inline))
            Next
            Return list
        End Function

        Public Shared Function GetEMailAttachments(ByVal row As DataRow, ByVal inline As Boolean) As List(Of Attachment)
            Dim list As New List(Of Attachment)
            If row Is Nothing OrElse Not row.Table.Columns.Contains("attContent") OrElse IsDBNull(row("attContent")) Then Return list
            Dim name As String = Field(row, "attFileName") & Field(row, "attExtension")
            Dim a As New Attachment(New IO.MemoryStream(CType(row("attContent"), Byte())), name)
            If Field(row, "attContentType") <> "" Then a.ContentType = New Net.Mime.ContentType(Field(row, "attContentType")) With {.Name = name}
            a.ContentDisposition.Inline = inline
            list.Add(a)
            Return list
        End Function

        Private Shared Function Field(ByVal row As DataRow, ByVal col As String) As String
            If Not row.Table.Columns.Contains(col) Then Return ""
            Return (If(IsDBNull(row(col)), "", row(col)) & "").Trim()
        End Function
    End Class

    Public NotInheritable Class MailTool
        Public Shared Sub SendMail(ByVal message As MailMessage, ByVal client As SmtpClient)
            client.Send(message)
        End Sub
    End Class

    Public NotInheritable Class SmtpServer
        ''' <summary>A client that drops each message as a file into the folder named in appSettings MailPickupDirectory.</summary>
        Public Shared Function GetSmtpClient() As SmtpClient
            Dim folder As String = ConfigurationManager.AppSettings("MailPickupDirectory")
            If String.IsNullOrEmpty(folder) Then Throw New ConfigurationErrorsException("appSettings MailPickupDirectory is not set")
            IO.Directory.CreateDirectory(folder)
            Return New SmtpClient With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = IO.Path.GetFullPath(folder)}
        End Function
    End Class
End Namespace
