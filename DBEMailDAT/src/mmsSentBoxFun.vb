' Copies mail records among the sent-mail backup table, its attachment table and the outbox
' tables, and resends a backed-up mail. InsertData writes a new backup row from a mail helper
' object. UpdateReSentDateData and UpdateSentDateData duplicate an existing backup row by its
' mailSentNo with new sent IP, user and time, then copy its attachment rows under the identity
' that the first insert returned. ReSentMail reads a backup and its attachments, sends the message
' over SMTP, then records the resend through UpdateReSentDateData on the same connection and
' transaction. InsertSentBoxToOutBox puts a backup and its attachments back into the outbox
' tables.
Imports DB.EMail.DAT.DataModule.mmsSentBox
Imports DB.EMail.DAT.DataModule.mmsSentBoxAttachment


''' <summary>
''' Every member is Shared and there are no fields, so no state is kept between calls; data moves
''' only through the arguments, the session and web helpers, and the database.
''' </summary>
Public Class mmsSentBoxFun

    '以MailHelper為傳入參數的新增資料【無交易】
    Public Shared Sub InsertData(parMailMessage As MyEMailTools.MailHelper)
        ' Writes one mmsSentBox row from a MailHelper, its mailNo taken from the mmsOutBox
        ' counter of the session year. parMailMessage and each address object on it must not be
        ' Nothing, because their properties are read directly.
        Dim paras As New MyDBTools.DBBaseTool.ParameterCollection

        ' The timestamp is built once and reused for the sent, create and modify times, so all
        ' three columns of the row hold the same second.
        Dim DTNow As String = Format(Format(Now(), "yyyy/MM/dd HH:mm:ss"), "")

        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(CInt(MySessionTools.SessionManager.Default_Year)))
        ' The counter is fetched in its own call before the insert runs, and InsertData takes no
        ' connection or transaction, so the number and the row are not written as one unit.
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", CInt(MySessionTools.SessionManager.Default_Year), "mailNo", 1)))
        ' The sender is stored as the display name followed directly by the address in angle
        ' brackets, with no space between them.
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailFrom(parMailMessage.MailAddressFrom.DisplayName & "<" & parMailMessage.MailAddressFrom.Address & ">"))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailTo(MyEMailTools.MailFun.GetEMailAddr(parMailMessage.MailAddressTo)))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailCC(MyEMailTools.MailFun.GetEMailAddr(parMailMessage.MailAddressCC)))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailBCC(MyEMailTools.MailFun.GetEMailAddr(parMailMessage.MailAddressBCC)))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailSubject(parMailMessage.MailSubject))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailContent(parMailMessage.MailContent))

        ' When the reply address is empty the column gets an empty string rather than a display
        ' name followed by empty brackets.
        If parMailMessage.MailAddressReply.Address <> "" Then
            paras.Add(DataModule.mmsOutBox.TableDBParameter.mailAddrReply(parMailMessage.MailAddressReply.DisplayName & "<" & parMailMessage.MailAddressReply.Address & ">"))
        Else
            paras.Add(DataModule.mmsOutBox.TableDBParameter.mailAddrReply(""))
        End If

        ' CBool converts MailContentFormat to a Boolean first; BooleanToString then turns each
        ' flag into the text form that the column stores.
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailContentFormat(MyTools.BooleanTool.BooleanToString(CBool(parMailMessage.MailContentFormat)).ToString))
        ' Encodings and, below, the priority are saved through CStr, so the column holds their
        ' string form rather than an object.
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailContentEncoding(CStr(parMailMessage.MailContentEncoding)))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailSubjectEncoding(CStr(parMailMessage.MailSubjectEncoding)))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailReadNotification(MyTools.BooleanTool.BooleanToString(parMailMessage.MailReadNotification).ToString))

        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailPriority(CStr(parMailMessage.MailPriority)))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailDeliveryNotification(MyTools.BooleanTool.BooleanToString(CBool(parMailMessage.MailDeliveryNotification)).ToString))

        ' Sent IP and user come from the current request and session helpers rather than from
        ' parMailMessage, so this call needs a live web request with a logged-in user.
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailSentIP(MyWebTools.srvVariables.GetClientIP()))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailSentUser(MySessionTools.SessionManager.Login_UserName))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailSentDTime(DTNow))

        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateUser(MySessionTools.SessionManager.Login_UserName))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateDTime(DTNow))

        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyUser(MySessionTools.SessionManager.Login_UserName))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyDTime(DTNow))

        ' Attachment code is stored as Nothing; this method writes no attachment rows.
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailAttachmentCode(Nothing))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailGroupCode(parMailMessage.MailGroupNo))
        paras.Add(DataModule.mmsOutBox.TableDBParameter.mailDataSourCode(parMailMessage.MailDataSourCode))
        ' The output identity parameter starts at 0, and the value GetDBVal returns is not kept,
        ' so callers receive no new mailSentNo from InsertData.
        paras.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parNewmailSentNo", 0, SqlDbType.Int))
        MyDBTools.DBSQLTool.GetDBVal(DAL.MmsSentBox.GetInsertSql, paras)
    End Sub

    '補寄傳送資料【無交易】
    Public Shared Sub UpdateReSentDateData(parMailSentNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Makes a resend record. The backup row named by parMailSentNo is copied with the current
        ' client IP, login user and time as the sent values, and its attachments are then copied
        ' to the new row.
        Dim sbSql As New Text.StringBuilder
        Dim intNewSentNo As Integer = 0

        With sbSql
            .Append(" Insert Into mmsSentBox (  " & vbCrLf)
            .Append("       mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC  " & vbCrLf)
            .Append("       , mailSubject, mailContent, mailAddrReply, mailContentFormat " & vbCrLf)
            .Append("       , mailContentEncoding, mailSubjectEncoding, mailReadNotification " & vbCrLf)
            .Append("       ,  mailGroupCode, mailDataSourCode" & vbCrLf)
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("  )" & vbCrLf)
            .Append(" SELECT       " & vbCrLf)
            .Append("       mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC  " & vbCrLf)
            .Append("       , mailSubject, mailContent, mailAddrReply, mailContentFormat " & vbCrLf)
            .Append("       , mailContentEncoding, mailSubjectEncoding, mailReadNotification " & vbCrLf)
            .Append("       ,  mailGroupCode, mailDataSourCode" & vbCrLf)
            ' Only the three sent columns take parameters; every other column, mailYear and mailNo
            ' included, is copied unchanged, so the copy shares the year and number of its source.
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, @parmailSentIP " & vbCrLf)
            .Append("       , @parmailSentUser, @parmailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From mmsSentBox " & vbCrLf)
            ' mailSentNo is not in the column list, so the new row gets a fresh identity, which
            ' the trailing SCOPE_IDENTITY reads back.
            .Append("   Where 1=1 And mailSentNo = @parMailSentNo" & vbCrLf)
            .Append("   ; Select SCOPE_IDENTITY()  " & vbCrLf)
        End With
        '----------------------------------------------------------------------------------
        '取得欲新增之單筆資料資料
        '----------------------------------------------------------------------------------
        Dim paraSelect As New MyDBTools.DBBaseTool.ParameterCollection

        paraSelect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMailSentNo", parMailSentNo, SqlDbType.Int))
        paraSelect.Add(DataModule.mmsSentBox.TableDBParameter.mailSentIP(MyWebTools.srvVariables.GetClientIP()))
        paraSelect.Add(DataModule.mmsSentBox.TableDBParameter.mailSentUser(MySessionTools.SessionManager.Login_UserName))
        ' The sent time is a text timestamp in the form yyyy/MM/dd HH:mm:ss, not a DateTime
        ' parameter.
        paraSelect.Add(DataModule.mmsSentBox.TableDBParameter.mailSentDTime(Format(Now(), "yyyy/MM/dd HH:mm:ss")))

        ' intNewSentNo holds that new mailSentNo. The attachment copy below
        ' depends on it, so this insert must run first.
        intNewSentNo = CInt(MyDBTools.DBSQLTool.GetDBVal(sbSql.ToString, paraSelect, parSqlCn, parSqlTrans))

        ' Setting Length to 0 empties the builder so the attachment statement reuses it without
        ' leftover text.
        sbSql.Length = 0
        With sbSql
            .Append("" & vbCrLf)
            .Append(" Insert Into mmsSentBoxAttachment (" & vbCrLf)
            .Append("       mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("      ) " & vbCrLf)
            .Append(" SELECT " & vbCrLf)
            ' The new number is joined into the SQL as a literal, and being an Integer it renders
            ' as digits only. For example, resending 12 with a new identity of 40 copies every
            ' attachment row of 12 with mailSentNo 40 and the same attNo, mailYear and mailNo.
            .Append("       " & intNewSentNo & " As mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("FROM mmsSentBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And mailSentNo = @parMailSentNo" & vbCrLf)
        End With

        ' A fresh collection is built because the attachment statement needs only @parMailSentNo.
        paraSelect = New MyDBTools.DBBaseTool.ParameterCollection

        paraSelect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMailSentNo", parMailSentNo, SqlDbType.Int))
        ' Both statements share parSqlCn and parSqlTrans, so under a caller's transaction the row
        ' copy and the attachment copy commit or roll back together.
        MyDBTools.DBSQLTool.GetDBExec(sbSql.ToString, paraSelect, parSqlCn, parSqlTrans)

    End Sub

    '寄件備份的傳送時間【無交易】
    Public Shared Sub UpdateSentDateData(parMailSentNo As Integer, parSentUserIP As String, parSentUserName As String, parSentDTime As String, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Same two-step copy as UpdateReSentDateData, except the caller supplies the sent IP, user
        ' name and time instead of reading them from the request, session and clock.
        Dim sbSql As New Text.StringBuilder
        Dim intNewSentNo As Integer = 0

        With sbSql
            .Append(" Insert Into mmsSentBox (  " & vbCrLf)
            .Append("       mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC  " & vbCrLf)
            .Append("       , mailSubject, mailContent, mailAddrReply, mailContentFormat " & vbCrLf)
            .Append("       , mailContentEncoding, mailSubjectEncoding, mailReadNotification " & vbCrLf)
            .Append("       ,  mailGroupCode, mailDataSourCode" & vbCrLf)
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("  )" & vbCrLf)
            .Append(" SELECT       " & vbCrLf)
            .Append("       mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC  " & vbCrLf)
            .Append("       , mailSubject, mailContent, mailAddrReply, mailContentFormat " & vbCrLf)
            .Append("       , mailContentEncoding, mailSubjectEncoding, mailReadNotification " & vbCrLf)
            .Append("       ,  mailGroupCode, mailDataSourCode" & vbCrLf)
            ' The outbox parameter builders used below must produce the names @parmailSentIP,
            ' @parmailSentUser and @parmailSentDTime to match this SELECT list.
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, @parmailSentIP " & vbCrLf)
            .Append("       , @parmailSentUser, @parmailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From mmsSentBox " & vbCrLf)
            .Append("   Where 1=1 And mailSentNo = @parMailSentNo" & vbCrLf)
            .Append("   ; Select SCOPE_IDENTITY()  " & vbCrLf)
        End With
        '----------------------------------------------------------------------------------
        '取得欲新增之單筆資料資料
        '----------------------------------------------------------------------------------
        Dim paraSelect As New MyDBTools.DBBaseTool.ParameterCollection

        paraSelect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMailSentNo", parMailSentNo, SqlDbType.Int))
        paraSelect.Add(DataModule.mmsOutBox.TableDBParameter.mailSentIP(parSentUserIP))
        paraSelect.Add(DataModule.mmsOutBox.TableDBParameter.mailSentUser(parSentUserName))
        ' parSentDTime goes into the row as given, so the caller decides its text format.
        paraSelect.Add(DataModule.mmsOutBox.TableDBParameter.mailSentDTime(parSentDTime))

        intNewSentNo = CInt(MyDBTools.DBSQLTool.GetDBVal(sbSql.ToString, paraSelect, parSqlCn, parSqlTrans))

        sbSql.Length = 0
        With sbSql
            .Append("" & vbCrLf)
            .Append(" Insert Into mmsSentBoxAttachment (" & vbCrLf)
            .Append("       mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("      ) " & vbCrLf)
            .Append(" SELECT " & vbCrLf)
            ' Attachments of the source row are attached to the identity read back above; a source
            ' with no attachments just inserts nothing here.
            .Append("       " & intNewSentNo & " As mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("FROM mmsSentBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And mailSentNo = @parMailSentNo" & vbCrLf)
        End With

        paraSelect = New MyDBTools.DBBaseTool.ParameterCollection

        paraSelect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMailSentNo", parMailSentNo, SqlDbType.Int))
        MyDBTools.DBSQLTool.GetDBExec(sbSql.ToString, paraSelect, parSqlCn, parSqlTrans)

    End Sub
    '重新寄信
    Public Shared Sub ReSentMail(parMailSentNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' CheckConnection may replace parSqlCn and parSqlTrans locally; when it returns True this
        ' method owns that transaction and must commit or roll it back and close the connection
        ' itself.
        Dim blnNewTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)
        Dim dtSent As DataTable = Nothing
        Dim dtAttachment As DataTable = Nothing
        ' A failed read, or a number that finds no sent mail, closes the connection this call
        ' opened and reaches the caller.
        Try
            ' The empty arguments leave the other filters of GetSelectDT unset, so only the
            ' mailSentNo filter applies.
            dtSent = DB.EMail.DAT.DAL.MmsSentBox.GetSelectDT(parMailSentNo, , , , , , parSqlCn, parSqlTrans)
            If dtSent.Rows.Count <= 0 Then
                Throw New Exception("找不到指定郵件資料，請確認寄件備份系統號。")
            End If
            ' Attachments are read with the same connection and transaction, so both reads see the
            ' same data.
            dtAttachment = DB.EMail.DAT.DAL.mmsSentBoxAttachment.GetSelectDT(parMailSentNo, , , , , , , parSqlCn, parSqlTrans)
        Catch
            If blnNewTrans = True Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlTrans)
            End If
            Throw
        End Try
        Dim objMail As System.Net.Mail.MailMessage = Nothing
        Dim objSMTP As System.Net.Mail.SmtpClient
        Try

            ' The message is built from the first backup row and all of its attachment rows.
            objMail = EMailFun.CreateMail(dtSent.Rows(0), dtAttachment)
            objSMTP = MyEMailTools.SmtpServer.GetSmtpClient()

            ' Sending comes before the database write, so a failed send adds no resend row; a
            ' failed write after a successful send still leaves the mail delivered.
            MyEMailTools.MailTool.SendMail(objMail, objSMTP)
            ' The number passed here is read back from the row itself, which is the row
            ' GetSelectDT returned for parMailSentNo.
            UpdateReSentDateData(CInt(dtSent.Rows(0)("mailSentNo")), parSqlCn, parSqlTrans)
            If blnNewTrans = True Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            ' With its own transaction this method rolls back and shows the message instead of
            ' throwing; with a caller's transaction it rethrows so the caller decides.
            If blnNewTrans = True Then
                parSqlTrans.Rollback()
            Else
                Throw
            End If
            MyWebTools.WebMsgBox.Show(ex.Message)
        Finally
            ' Disposing the attachment collection releases the data each attachment holds; it is
            ' skipped when building the message failed first.
            If Not objMail Is Nothing Then
                objMail.Attachments.Dispose()
            End If
            objMail = Nothing
            objSMTP = Nothing
            ' The connection is closed here only when this method opened it, so a caller's
            ' connection stays open for its further work.
            If blnNewTrans = True Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlTrans)
            End If
        End Try
    End Sub
    '將寄件備份資料及附加檔案的資料，新增至寄件夾。
    Public Shared Sub InsertSentBoxToOutBox(parMailSentNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Returns a backup to the outbox: the backup row goes into mmsOutBox with the current
        ' client IP, login user and time as sent values, then its attachment rows go into
        ' mmsOutBoxAttachment.
        Dim sbSql As New Text.StringBuilder
        Dim intRowAffect As Integer = 0

        With sbSql
            .Append(" Insert Into mmsOutBox (  " & vbCrLf)
            .Append("       mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC  " & vbCrLf)
            .Append("       , mailSubject, mailContent, mailAddrReply, mailContentFormat " & vbCrLf)
            .Append("       , mailContentEncoding, mailSubjectEncoding, mailReadNotification " & vbCrLf)
            .Append("       ,  mailGroupCode, mailDataSourCode" & vbCrLf)
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("  )" & vbCrLf)
            .Append(" SELECT       " & vbCrLf)
            .Append("       mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC  " & vbCrLf)
            .Append("       , mailSubject, mailContent, mailAddrReply, mailContentFormat " & vbCrLf)
            .Append("       , mailContentEncoding, mailSubjectEncoding, mailReadNotification " & vbCrLf)
            .Append("       ,  mailGroupCode, mailDataSourCode" & vbCrLf)
            ' Every column apart from the three sent values, including mailYear and mailNo, is
            ' copied from the backup row.
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, @parmailSentIP " & vbCrLf)
            .Append("       , @parmailSentUser, @parmailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From  mmsSentBox " & vbCrLf)
            .Append("   Where 1=1 And mailSentNo = @parMailSentNo" & vbCrLf)
        End With
        '----------------------------------------------------------------------------------
        '取得欲新增之單筆資料資料
        '----------------------------------------------------------------------------------
        Dim paraSelect As New MyDBTools.DBBaseTool.ParameterCollection

        ' The timestamp uses the same yyyy/MM/dd HH:mm:ss text form as the other copy methods.
        paraSelect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMailSentNo", parMailSentNo, SqlDbType.Int))
        paraSelect.Add(DataModule.mmsSentBox.TableDBParameter.mailSentIP(MyWebTools.srvVariables.GetClientIP()))
        paraSelect.Add(DataModule.mmsSentBox.TableDBParameter.mailSentUser(MySessionTools.SessionManager.Login_UserName))
        paraSelect.Add(DataModule.mmsSentBox.TableDBParameter.mailSentDTime(Format(Now(), "yyyy/MM/dd HH:mm:ss")))

        intRowAffect = CInt(MyDBTools.DBSQLTool.GetDBVal(sbSql.ToString, paraSelect, parSqlCn, parSqlTrans))

        sbSql.Length = 0
        With sbSql
            .Append("" & vbCrLf)
            .Append(" Insert Into mmsOutBoxAttachment (" & vbCrLf)
            ' Outbox attachments have no mailSentNo column, so they link to the new outbox row
            ' only through the mailYear and mailNo copied above.
            .Append("       attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("      ) " & vbCrLf)
            .Append(" SELECT " & vbCrLf)
            .Append("       attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("FROM mmsSentBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And mailSentNo = @parMailSentNo" & vbCrLf)
        End With

        paraSelect = New MyDBTools.DBBaseTool.ParameterCollection

        paraSelect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMailSentNo", parMailSentNo, SqlDbType.Int))
        ' The attachment copy shares parSqlCn and parSqlTrans with the row copy, so under a
        ' caller's transaction both inserts stand or fall together.
        MyDBTools.DBSQLTool.GetDBExec(sbSql.ToString, paraSelect, parSqlCn, parSqlTrans)
    End Sub

End Class
