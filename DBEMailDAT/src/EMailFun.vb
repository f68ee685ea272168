' Turns an outbox row into a System.Net.Mail.MailMessage. Its address, subject, body, encoding,
' notification and priority columns are copied into a MailHelper, which then builds the message.
' MailFun and MyTools.BooleanTool convert the raw column values. The two overloads differ only in
' where attachments come from: the mail row itself, or a separate attachment table. Any exception
' is thrown on to the caller.
Imports MyDBTools.DBBaseTool
Imports MyEMailTools
Imports DB.EMail.DAT.DataModule

Public Class EMailFun

#Region "CreateMail"
    ''' <summary>
    ''' Attachments are read through the mail row itself. Use the overload that takes a DataTable
    ''' when attachments are held in their own table.
    ''' </summary>
    Public Shared Function CreateMail(ByRef parDataRow As DataRow) As System.Net.Mail.MailMessage
        Dim wMailHelper As New MailHelper
        Try
            With wMailHelper
                .MailAddressReply = MailFun.GetEMailAddr(parDataRow(mmsOutBox.TableColName.mailAddrReply).ToString)
                .MailAddressFrom = MailFun.GetEMailAddr(parDataRow(mmsOutBox.TableColName.mailFrom).ToString)

                ' To, CC and BCC go through GetEMailAddrs, while reply and from use the
                ' single-address GetEMailAddr.
                .MailAddressTo = MailFun.GetEMailAddrs(parDataRow(mmsOutBox.TableColName.mailTo).ToString)
                .MailAddressCC = MailFun.GetEMailAddrs(parDataRow(mmsOutBox.TableColName.mailCC).ToString)
                .MailAddressBCC = MailFun.GetEMailAddrs(parDataRow(mmsOutBox.TableColName.mailBCC).ToString)

                .MailSubject = parDataRow(mmsOutBox.TableColName.mailSubject).ToString
                .MailContent = parDataRow(mmsOutBox.TableColName.mailContent).ToString

                ' These pass the raw column objects. The second overload passes ToString text to
                ' the same helpers for everything except content format.
                .MailContentFormat = MailFun.GetEMailContentFormat(parDataRow(mmsOutBox.TableColName.mailContentFormat))
                .MailContentEncoding = MailFun.GetEMailContentEncoding(parDataRow(mmsOutBox.TableColName.mailContentEncoding))
                .MailSubjectEncoding = MailFun.GetEMailContentEncoding(parDataRow(mmsOutBox.TableColName.mailSubjectEncoding))

                .MailReadNotification = MyTools.BooleanTool.StringToBoolean(parDataRow(mmsOutBox.TableColName.mailReadNotification))
                ' Appending "" and calling Val turns any text into a number. "2" gives 2, an empty
                ' or null column gives "" and so 0, and leading digits such as "3x" give 3. CInt
                ' then converts the result to Integer.
                .MailDeliveryNotification = CInt(Val(parDataRow(mmsOutBox.TableColName.mailDeliveryNotification).ToString & ""))
                .MailPriority = MailFun.GetEMailPriority(parDataRow(mmsOutBox.TableColName.mailPriority))

                .MailAttachment = MailFun.GetEMailAttachments(parDataRow, False)
            End With

            ' The message is built only after every property is set, so a conversion failure above
            ' stops before any message exists.
            Return wMailHelper.GetMailMessage
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Applies the same column mapping as the first overload, but takes attachments from
    ''' parDTAttachment instead of from the row.
    ''' </summary>
    Public Shared Function CreateMail(ByRef parDataRow As DataRow, ByVal parDTAttachment As DataTable) As System.Net.Mail.MailMessage
        Dim wMailHelper As New MailHelper
        Try
            With wMailHelper
                .MailAddressReply = MailFun.GetEMailAddr(parDataRow(mmsOutBox.TableColName.mailAddrReply).ToString)
                .MailAddressFrom = MailFun.GetEMailAddr(parDataRow(mmsOutBox.TableColName.mailFrom).ToString)

                .MailAddressTo = MailFun.GetEMailAddrs(parDataRow(mmsOutBox.TableColName.mailTo).ToString)
                .MailAddressCC = MailFun.GetEMailAddrs(parDataRow(mmsOutBox.TableColName.mailCC).ToString)
                .MailAddressBCC = MailFun.GetEMailAddrs(parDataRow(mmsOutBox.TableColName.mailBCC).ToString)

                .MailSubject = parDataRow(mmsOutBox.TableColName.mailSubject).ToString
                .MailContent = parDataRow(mmsOutBox.TableColName.mailContent).ToString

                .MailContentFormat = MailFun.GetEMailContentFormat(parDataRow(mmsOutBox.TableColName.mailContentFormat))
                .MailContentEncoding = MailFun.GetEMailContentEncoding(parDataRow(mmsOutBox.TableColName.mailContentEncoding).ToString)
                .MailSubjectEncoding = MailFun.GetEMailContentEncoding(parDataRow(mmsOutBox.TableColName.mailSubjectEncoding).ToString)

                .MailReadNotification = MyTools.BooleanTool.StringToBoolean(parDataRow(mmsOutBox.TableColName.mailReadNotification).ToString)
                .MailDeliveryNotification = CInt(Val(parDataRow(mmsOutBox.TableColName.mailDeliveryNotification).ToString & ""))
                .MailPriority = MailFun.GetEMailPriority(parDataRow(mmsOutBox.TableColName.mailPriority).ToString)

                ' False is passed here just as in the first overload, and the whole attachment
                ' table is handed over.
                .MailAttachment = MailFun.GetEMailAttachments(parDTAttachment, False)
            End With

            Return wMailHelper.GetMailMessage
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
