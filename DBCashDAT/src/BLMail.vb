Imports System.Net.Mail
Imports MyEMailTools

Namespace Global.BL.Message.BIZ
    ''' <summary>
    ''' Sends one HTML mail straight away through the mail server the program is set up with.
    ''' </summary>
    Public Class BLMail

        Public Shared Sub SendMail(ByVal parTo As List(Of MailAddress), ByVal parSubject As String, ByVal parHtmlBody As String)
            Using mMailMessage As New MailMessage
                For Each mAddress As MailAddress In parTo
                    mMailMessage.To.Add(mAddress)
                Next
                mMailMessage.Subject = parSubject
                mMailMessage.Body = parHtmlBody
                mMailMessage.IsBodyHtml = True
                MailTool.SendMail(mMailMessage, SmtpServer.GetSmtpClient())
            End Using
        End Sub

    End Class
End Namespace
