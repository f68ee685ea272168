' Manages the outgoing-mail table mmsOutBox: it queues a message as a row, sends queued rows over
' SMTP, and moves a row and its attachments into the sent box or the trash box. InsertData writes
' a new row from a MailHelper. SendMail reads the matching rows and their attachments, builds and
' sends each message, then calls UpdateSentDateData. UpdateSentDateData copies the row to
' mmsSentBox, copies its attachments keyed by the new sent-box identity, and deletes the outbox
' rows. MoveDataToTrashBox follows the same copy-then-delete order into mmsTrashBox. Every method
' accepts an optional connection and transaction and passes them to each database call, so a
' caller can group the steps into one unit.
Imports MyTools
Imports MyEMailTools

Imports MySessionTools
Imports MyWebTools.srvVariables

Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports ToolsFun.MsDbFun

Imports DB.EMail.DAT.DataModule.mmsOutBox


''' <summary>
''' All members are Shared and keep no state between calls; everything they share passes through
''' parameters and the database.
''' </summary>
Public Class mmsOutBoxFun

#Region "Insert"

    ''' <summary>
    ''' Queues one message as a new mmsOutBox row, stamping the current session user and client IP
    ''' as sender, creator and modifier.
    ''' </summary>
    Public Shared Sub InsertData(ByVal parMailMessage As MailHelper _
                                 , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim mParam As New ParameterCollection
        ' The timestamp is taken once, so the sent, create and modify times of the new row are
        ' identical, e.g. all "2024/01/05 09:30:00" in yyyy/MM/dd HH:mm:ss form.
        Dim mOperDTime As String = Format(Format(Now, "yyyy/MM/dd HH:mm:ss"), "")
        mParam.Add(TableDBParameter.mailYear(SessionManager.Default_Year))
        ' The row key is (mailYear, mailNo). mailNo comes from GetDbTableYearInc, scoped to table
        ' mmsOutBox, column mailYear and the session's default year. It is called without the
        ' caller's connection or transaction.
        mParam.Add(TableDBParameter.mailNo(GetDbTableYearInc("mmsOutBox", "mailYear", SessionManager.Default_Year _
                                                           , "mailNo", 1, False, Nothing, Nothing)))


        ' Each address field goes through MailFun.GetEMailAddr before storage, so the table holds
        ' its string form rather than the MailHelper's address objects.
        mParam.Add(TableDBParameter.mailFrom(MailFun.GetEMailAddr(parMailMessage.MailAddressFrom)))
        mParam.Add(TableDBParameter.mailTo(MailFun.GetEMailAddr(parMailMessage.MailAddressTo)))
        mParam.Add(TableDBParameter.mailCC(MailFun.GetEMailAddr(parMailMessage.MailAddressCC)))
        mParam.Add(TableDBParameter.mailBCC(MailFun.GetEMailAddr(parMailMessage.MailAddressBCC)))
        mParam.Add(TableDBParameter.mailSubject(parMailMessage.MailSubject))
        mParam.Add(TableDBParameter.mailContent(parMailMessage.MailContent))
        mParam.Add(TableDBParameter.mailAddrReply(MailFun.GetEMailAddr(parMailMessage.MailAddressReply)))
        ' Boolean flags are stored through BooleanTool.BooleanToString, while encodings and
        ' priority are stored with CStr. Code that reads these columns back must convert them the
        ' same way.
        mParam.Add(TableDBParameter.mailContentFormat(BooleanTool.BooleanToString(parMailMessage.MailContentFormat).ToString))
        mParam.Add(TableDBParameter.mailContentEncoding(CStr(parMailMessage.MailContentEncoding)))
        mParam.Add(TableDBParameter.mailSubjectEncoding(CStr(parMailMessage.MailSubjectEncoding)))
        mParam.Add(TableDBParameter.mailReadNotification(BooleanTool.BooleanToString(parMailMessage.MailReadNotification).ToString))
        mParam.Add(TableDBParameter.mailPriority(CStr(parMailMessage.MailPriority)))
        mParam.Add(TableDBParameter.mailDeliveryNotification(BooleanTool.BooleanToString(parMailMessage.MailDeliveryNotification).ToString))
        mParam.Add(TableDBParameter.mailGroupCode(parMailMessage.MailGroupNo))
        mParam.Add(TableDBParameter.mailDataSourCode(parMailMessage.MailDataSourCode))
        ' Attachment code and appointment time are always written as Nothing here; attachments
        ' live in mmsOutBoxAttachment, keyed by the same year and number.
        mParam.Add(TableDBParameter.mailAttachmentCode(Nothing))
        mParam.Add(TableDBParameter.mailAppointmentDTime(Nothing))

        ' The sent fields are filled at insert time too; UpdateSentDateData overwrites them with
        ' the actual send details.
        mParam.Add(TableDBParameter.mailSentIP(GetClientIP))
        mParam.Add(TableDBParameter.mailSentUser(SessionManager.Login_UserName))
        mParam.Add(TableDBParameter.mailSentDTime(mOperDTime))

        mParam.Add(TableDBParameter.mailCreateUser(SessionManager.Login_UserName))
        mParam.Add(TableDBParameter.mailCreateDTime(mOperDTime))
        mParam.Add(TableDBParameter.mailModifyUser(SessionManager.Login_UserName))
        mParam.Add(TableDBParameter.mailModifyDTime(mOperDTime))

        ' GetDBVal runs the insert; its return value is not used.
        MyDBTools.DBSQLTool.GetDBVal(DAL.MmsOutBox.GetInsertSql, mParam, parSqlCn, parSqlTrans)

    End Sub

#End Region

#Region "UpdateSentDateData"

    ''' <summary>
    ''' Moves one mail from the outbox to the sent box. It records who sent it and when, copies the
    ''' row and its attachments, and then deletes the outbox originals. The sender IP, user and time
    ''' come from the current request and session.
    ''' </summary>
    Public Shared Sub UpdateSentDateData(ByVal parMailYear As Integer, ByVal parMailNo As Integer _
                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim mSql As New Text.StringBuilder
        Dim mParam As ParameterCollection
        Dim mSentNo As Integer = 0
        ' The first batch updates the outbox row before copying it, so the mmsSentBox copy already
        ' carries the new mailSentIP, mailSentUser and mailSentDTime values.
        With mSql
            .Append(vbCrLf)
            .Append(" Update MmsOutBox Set " & vbCrLf)
            .Append("        mailSentIP = @parmailSentIP, mailSentUser = @parmailSentUser " & vbCrLf)
            .Append("       , mailSentDTime = @parmailSentDTime " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append(";" & vbCrLf)

            ' INSERT ... SELECT copies every listed column of the matching outbox row. The two
            ' column lists must stay in the same order, because values are matched by position.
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
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From mmsOutBox " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            ' The new mmsSentBox row's number is read back as SCOPE_IDENTITY, the identity
            ' value this insert made; GetDBVal returns it so the attachment copy below can be
            ' keyed to that row.
            .Append("   ; Select SCOPE_IDENTITY()  " & vbCrLf)

        End With


        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        mParam.Add(TableDBParameter.mailSentIP(GetClientIP))
        mParam.Add(TableDBParameter.mailSentUser(SessionManager.Login_UserName))
        ' The send time is formatted as text, e.g. "2024/01/05 09:30:00", the same layout
        ' InsertData uses.
        mParam.Add(TableDBParameter.mailSentDTime(Format(Now, "yyyy/MM/dd HH:mm:ss")))


        ' The last statement of the batch is the SCOPE_IDENTITY select, so its value is what
        ' GetDBVal returns.
        mSentNo = CInt(MyDBTools.DBSQLTool.GetDBVal(mSql.ToString, mParam, parSqlCn, parSqlTrans))

        ' Clearing Length reuses the builder for the next statement without allocating a new one.
        mSql.Length = 0
        mSql.Append(vbCrLf)
        mSql.Append(" Insert Into mmsSentBoxAttachment (" & vbCrLf)
        mSql.Append("       mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
        mSql.Append("       , attFileName, attExtension, attContent" & vbCrLf)
        mSql.Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
        mSql.Append("      ) " & vbCrLf)
        mSql.Append(" SELECT " & vbCrLf)
        ' The sent-box identity is inlined as a literal column value. Every copied attachment row
        ' gets the same mailSentNo, which links it to the mmsSentBox row created above.
        mSql.Append("       " & mSentNo & " As mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
        mSql.Append("       , attFileName, attExtension, attContent" & vbCrLf)
        mSql.Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
        mSql.Append("FROM mmsOutBoxAttachment " & vbCrLf)
        mSql.Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)

        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        ' Attachments are copied before anything is deleted, because this INSERT ... SELECT still
        ' reads from mmsOutBoxAttachment.
        MyDBTools.DBSQLTool.GetDBExec(mSql.ToString, mParam, parSqlCn, parSqlTrans)

        ' The originals are removed only after both copies have run. The attachment rows are
        ' deleted before the outbox row they belong to.
        With mSql
            .Length = 0
            .Append(vbCrLf)
            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsOutBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append(";" & vbCrLf)

            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsOutBox " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
        End With

        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        MyDBTools.DBSQLTool.GetDBExec(mSql.ToString, mParam, parSqlCn, parSqlTrans)

    End Sub

    ''' <summary>
    ''' Same move as the overload above, but the sender IP, user name and send time are supplied by
    ''' the caller instead of being read from the request, session and clock. parSentDTime is stored
    ''' exactly as the string passed in.
    ''' </summary>
    Public Shared Sub UpdateSentDateData(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parSentUserIP As String, ByVal parSentUserName As String, ByVal parSentDTime As String _
                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim mSql As New Text.StringBuilder
        Dim mParam As ParameterCollection
        Dim mSentNo As Integer = 0
        ' This batch matches the other overload statement for statement. A change to the column
        ' lists or to the delete order has to be made in both.
        With mSql
            .Append(vbCrLf)
            .Append(" Update MmsOutBox Set " & vbCrLf)
            .Append("        mailSentIP = @parmailSentIP, mailSentUser = @parmailSentUser " & vbCrLf)
            .Append("       , mailSentDTime = @parmailSentDTime " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append(";" & vbCrLf)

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
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From mmsOutBox " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append("   ; Select SCOPE_IDENTITY()  " & vbCrLf)

        End With


        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        mParam.Add(TableDBParameter.mailSentIP(parSentUserIP))
        mParam.Add(TableDBParameter.mailSentUser(parSentUserName))
        mParam.Add(TableDBParameter.mailSentDTime(parSentDTime))


        ' As in the other overload, the result of the trailing SCOPE_IDENTITY select becomes the
        ' mailSentNo used for the attachment copies.
        mSentNo = CInt(MyDBTools.DBSQLTool.GetDBVal(mSql.ToString, mParam, parSqlCn, parSqlTrans))

        mSql.Length = 0
        mSql.Append(vbCrLf)
        mSql.Append(" Insert Into mmsSentBoxAttachment (" & vbCrLf)
        mSql.Append("       mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
        mSql.Append("       , attFileName, attExtension, attContent" & vbCrLf)
        mSql.Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
        mSql.Append("      ) " & vbCrLf)
        mSql.Append(" SELECT " & vbCrLf)
        ' The identity is an Integer produced here, embedded as a literal so each copied
        ' attachment points at the new sent-box row.
        mSql.Append("       " & mSentNo & " As mailSentNo, attNo, mailYear, mailNo" & vbCrLf)
        mSql.Append("       , attFileName, attExtension, attContent" & vbCrLf)
        mSql.Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
        mSql.Append("FROM mmsOutBoxAttachment " & vbCrLf)
        mSql.Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)

        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        MyDBTools.DBSQLTool.GetDBExec(mSql.ToString, mParam, parSqlCn, parSqlTrans)

        ' The delete step is the same as in the other overload: attachments first, then the outbox
        ' row.
        With mSql
            .Length = 0
            .Append(vbCrLf)
            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsOutBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append(";" & vbCrLf)

            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsOutBox " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
        End With

        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        MyDBTools.DBSQLTool.GetDBExec(mSql.ToString, mParam, parSqlCn, parSqlTrans)

    End Sub

#End Region

#Region "MoveDataToTrashBox"

    ''' <summary>
    ''' Moves one outbox mail to mmsTrashBox, following the same update, copy row, copy attachments,
    ''' delete originals order as UpdateSentDateData. Here the stamp recorded is the modifier rather
    ''' than the sender.
    ''' </summary>
    Public Shared Sub MoveDataToTrashBox(ByVal parMailYear As Integer, ByVal parMailNo As Integer _
                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim mSql As New Text.StringBuilder
        Dim mParam As ParameterCollection
        Dim mTrashNo As Integer = 0
        With mSql
            .Append(vbCrLf)
            ' Running the update first means the trash copy carries the session user and time of
            ' the move as mailModifyUser and mailModifyDTime.
            .Append(" Update MmsOutBox Set " & vbCrLf)
            .Append("         mailModifyUser=@parMailModifyUser, mailModifyDTime=@parMailModifyDTime" & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append(";" & vbCrLf)

            .Append(" Insert Into mmsTrashBox (  " & vbCrLf)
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
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From mmsOutBox " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            ' SCOPE_IDENTITY yields the identity of the mmsTrashBox row inserted in this batch,
            ' which becomes the trashNo for the attachment copies.
            .Append("   ; Select SCOPE_IDENTITY()  " & vbCrLf)
        End With


        ' This batch's parameters are built with the mmsTrashBox parameter helpers; the later
        ' batches use the mmsOutBox helpers.
        mParam = New ParameterCollection
        mParam.Add(DataModule.mmsTrashBox.TableDBParameter.mailYear(parMailYear))
        mParam.Add(DataModule.mmsTrashBox.TableDBParameter.mailNo(parMailNo))
        mParam.Add(DataModule.mmsTrashBox.TableDBParameter.mailSentIP(GetClientIP))
        mParam.Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyUser(SessionManager.Login_UserName))
        mParam.Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyDTime(Format(Now, "yyyy/MM/dd HH:mm:ss")))

        ' The returned trash-box identity is converted to Integer so it can be embedded as a
        ' literal below.
        mTrashNo = CInt(MyDBTools.DBSQLTool.GetDBVal(mSql.ToString, mParam, parSqlCn, parSqlTrans))

        mSql.Length = 0
        mSql.Append(vbCrLf)
        mSql.Append(" Insert Into mmsTrashBoxAttachment (" & vbCrLf)
        mSql.Append("       trashNo, attNo, mailYear, mailNo" & vbCrLf)
        mSql.Append("       , attFileName, attExtension, attContent" & vbCrLf)
        mSql.Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
        mSql.Append("      ) " & vbCrLf)
        mSql.Append(" SELECT " & vbCrLf)
        ' Each copied attachment gets trashNo equal to the new trash row's identity, which keeps
        ' it tied to that row.
        mSql.Append("       " & mTrashNo & " As trashNo, attNo, mailYear, mailNo" & vbCrLf)
        mSql.Append("       , attFileName, attExtension, attContent" & vbCrLf)
        mSql.Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
        mSql.Append("FROM mmsOutBoxAttachment " & vbCrLf)
        mSql.Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)

        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        MyDBTools.DBSQLTool.GetDBExec(mSql.ToString, mParam, parSqlCn, parSqlTrans)

        ' The delete step is the same as in UpdateSentDateData: attachments first, then the outbox
        ' row, and only after both copies have succeeded.
        With mSql
            .Length = 0
            .Append(vbCrLf)
            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsOutBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
            .Append(";" & vbCrLf)

            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsOutBox " & vbCrLf)
            .Append("   Where 1=1 And mailYear = @parmailYear And mailNo = @parmailNo " & vbCrLf)
        End With

        mParam = New ParameterCollection
        mParam.Add(TableDBParameter.mailYear(parMailYear))
        mParam.Add(TableDBParameter.mailNo(parMailNo))
        MyDBTools.DBSQLTool.GetDBExec(mSql.ToString, mParam, parSqlCn, parSqlTrans)

    End Sub

#End Region

#Region "SendMail"

    ''' <summary>
    ''' Overload with no SMTP client; it passes Nothing, so the main overload creates its own
    ''' client.
    ''' </summary>
    Public Shared Sub SendMail(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parMailGroupCode As String _
                               , Optional ByVal parOnErrBreak As Boolean = False _
                               , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        SendMail(parMailYear, parMailNo, parMailGroupCode, Nothing, parOnErrBreak, parSqlCn, parSqlTrans)

    End Sub

    ''' <summary>
    ''' Sends every outbox row that matches the year, the number and an optional group code, moving
    ''' each sent row to the sent box. parOnErrBreak chooses between two modes. When True, the first
    ''' failure stops the run. When False, failures are collected and reported together at the end.
    ''' </summary>
    Public Shared Sub SendMail(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parMailGroupCode As String, ByRef parSmtpClient As System.Net.Mail.SmtpClient _
                    , Optional ByVal parOnErrBreak As Boolean = False _
                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' mCurrCn, from CheckConnection, decides whether this method commits, begins new
        ' transactions and closes the connection itself. When it is False, the caller's connection
        ' and transaction are left for the caller to finish.
        Dim mCurrCn As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Dim mSmtpClientFrom As Boolean
        Dim mWhere As String = ""
        Dim mParam As New ParameterCollection

        ' A VB string compared with Nothing treats Nothing as empty, so both Nothing and "" skip
        ' the filter. A code such as "A01" adds " And mailGroupCode=@parMailGroupCode" with a
        ' VarChar parameter.
        If parMailGroupCode <> Nothing Then
            mWhere = " And mailGroupCode=@parMailGroupCode "
            mParam.Add(GetSqlParameter("@parMailGroupCode", parMailGroupCode, SqlDbType.VarChar))
        End If

        Dim mDT As DataTable
        Try
            ' Loads the candidate outbox rows using the year, the number and the optional group
            ' filter.
            mDT = DAL.MmsOutBox.GetSelectDT(parMailYear, parMailNo, Nothing, mWhere _
                                                       , Nothing, mParam, Nothing, parSqlCn, parSqlTrans)
        Catch
            ' If the select fails, a connection this method manages is closed before the exception
            ' is rethrown.
            If mCurrCn Then CloseCn(parSqlCn, parSqlTrans)
            Throw
        End Try

        Dim mRtnMsg As String = ""
        mSmtpClientFrom = False
        ' If the caller gave no client, one is created here and mSmtpClientFrom records that, so
        ' the ByRef variable can be cleared at the end.
        If parSmtpClient Is Nothing Then
            parSmtpClient = SmtpServer.GetSmtpClient
            mSmtpClientFrom = True
        End If

        Dim mDTCount As Integer = mDT.Rows.Count
        Dim mDTIndex As Integer = 0
        Dim mErrMsg As String = ""
        Dim mMailMessage As System.Net.Mail.MailMessage = Nothing
        ' Each row is handled on its own: load its attachments, build and send the message, then
        ' move the row to the sent box.
        For Each dr As DataRow In mDT.Rows
            Try
                Dim mAttachmentDT As DataTable = DAL.mmsOutBoxAttachment.GetSelectDT(CInt(dr.Item("mailYear")), CInt(dr.Item("mailNo")) _
                                                                                            , 0, Nothing, Nothing, Nothing, Nothing, Nothing, parSqlCn, parSqlTrans)
                ' EMailFun.CreateMail builds the message from the outbox row and its attachment
                ' rows.
                mMailMessage = EMailFun.CreateMail(dr, mAttachmentDT)

                MailTool.SendMail(mMailMessage, parSmtpClient)

                ' The row is moved to mmsSentBox only after MailTool.SendMail returns. If sending
                ' throws, the row stays in the outbox.
                UpdateSentDateData(CInt(dr.Item("mailYear")), CInt(dr.Item("mailNo")), parSqlCn, parSqlTrans)

                ' In stop-on-error mode with a managed connection, each successful row is
                ' committed at once and a fresh transaction is started. A later failure then rolls
                ' back only the row in progress.
                If parOnErrBreak AndAlso mCurrCn Then
                    parSqlTrans.Commit()
                    parSqlTrans = parSqlCn.BeginTransaction()
                End If
            Catch ex As Exception
                ' In stop-on-error mode, a managed transaction is rolled back and closed, and the
                ' exception is rethrown, which ends the loop.
                If parOnErrBreak Then
                    If mCurrCn Then parSqlTrans.Rollback() : CloseCn(parSqlCn, parSqlTrans)
                    Throw ex
                Else
                    ' Otherwise the failure is recorded as a line with the recipient and the
                    ' exception message, and the loop continues with the next row.
                    mErrMsg &= dr.Item("mailTo") & "寄送失敗(" & ex.Message & ")" & vbCrLf
                End If
            Finally
                ' The attachment collection is disposed whether or not sending succeeded, which
                ' releases what the attachments hold.
                If mMailMessage IsNot Nothing Then mMailMessage.Attachments.Dispose()
            End Try
        Next

        ' A client created here is not handed back through the ByRef parameter; a client supplied
        ' by the caller is left as it was.
        If mSmtpClientFrom Then parSmtpClient = Nothing
        ' In collect-errors mode, all rows moved successfully are committed together, even when
        ' some other rows failed.
        If mCurrCn AndAlso Not parOnErrBreak Then parSqlTrans.Commit()
        If mCurrCn Then CloseCn(parSqlCn, parSqlTrans)
        ' The collected failures are raised as one exception, one line per failed recipient, after
        ' the successful rows have been committed.
        If mErrMsg <> Nothing Then Throw New Exception(mErrMsg)

    End Sub

    ''' <summary>
    ''' Overload taking a client but no group code; it passes "", which disables the group filter.
    ''' </summary>
    Public Shared Sub SendMail(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByRef parSmtpClient As System.Net.Mail.SmtpClient _
                    , Optional ByVal parOnErrBreak As Boolean = False _
                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        SendMail(parMailYear, parMailNo, "", parSmtpClient, parOnErrBreak, parSqlCn, parSqlTrans)

    End Sub

    ''' <summary>
    ''' Overload taking neither client nor group code; it passes "" and then goes through the
    ''' client-less overload, so a client is created per call.
    ''' </summary>
    Public Shared Sub SendMail(ByVal parMailYear As Integer, ByVal parMailNo As Integer, Optional ByVal parOnErrBreak As Boolean = False _
                    , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        SendMail(parMailYear, parMailNo, "", parOnErrBreak, parSqlCn, parSqlTrans)

    End Sub

    ''' <summary>
    ''' The delegate signature matches the main SendMail overload, which lets that overload run
    ''' through BeginInvoke.
    ''' </summary>
    Delegate Sub SendMailAsyncDelegate(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parMailGroupCode As String, ByRef parSmtpClient As System.Net.Mail.SmtpClient _
                               , ByVal parOnErrBreak As Boolean _
                               , ByVal parSqlCn As SqlClient.SqlConnection, ByVal parSqlTrans As SqlClient.SqlTransaction)

    ''' <summary>
    ''' Starts the main SendMail on a background thread and returns without waiting. The caller does
    ''' not see exceptions or the final SMTP client value.
    ''' </summary>
    Public Shared Sub SendMailAsync(ByVal parMailYear As Integer, ByVal parMailNo As Integer, ByVal parMailGroupCode As String, ByRef parSmtpClient As System.Net.Mail.SmtpClient _
                               , Optional ByVal parOnErrBreak As Boolean = False _
                               , Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim mHander As New SendMailAsyncDelegate(AddressOf SendMail)
        ' No completion callback is given, and the delegate itself is passed as the state object.
        mHander.BeginInvoke(parMailYear, parMailNo, parMailGroupCode, parSmtpClient, parOnErrBreak, parSqlCn, parSqlTrans, Nothing, mHander)

    End Sub

#End Region

End Class
