Imports System.IO
Imports System.Net.Mail
Imports DB.EMail.DAT
Imports MyEMailTools
Imports OutBox = DB.EMail.DAT.DAL.MmsOutBox
Imports OutAtt = DB.EMail.DAT.DAL.mmsOutBoxAttachment

''' <summary>
''' Part 036 (mail boxes): outbox keys mailNo 36001 to 36999 (mail years 113, 114 and 115), template
''' numbers 36001 to 36999. Sent, trash and draft numbers come from the tables' identities.
''' </summary>
<Collection("Database")>
Public Class mmsOutBoxFunTests
    ''' <summary>
    ''' Tests for the mail-box data layer (outbox, sent, trash and drafts boxes, their attachments
    ''' and message templates) and for the functions that queue, send, resend and move mails between
    ''' those boxes. Each test seeds rows under its own mail numbers in mail year 113 by default,
    ''' calls the layer, checks the result through the layer or through raw SQL in Rows, and then
    ''' deletes what it created. SignIn opens a web context whose year and user name the send and
    ''' move functions read and stamp on rows. Sent mails are read back from the pickup folder with
    ''' TakeMails, which also removes them.
    ''' </summary>
    Private Const Year As Integer = 113

    ''' <summary>
    ''' The session's Default_Year decides which year a queued mail is numbered in, which is why
    ''' later tests pass 114 and 115. Login_UserName is the value later stamped into mailSentUser
    ''' and mailModifyUser.
    ''' </summary>
    Private Shared Sub SignIn(Optional ByVal workYear As Integer = Year)
        WebContext.Open(New Dictionary(Of String, Object) From {{"Default_Year", workYear}, {"Login_UserName", "測試員"}})
    End Sub

    ''' <summary>An outbox row as the mail pages queue it, with one text attachment when attText is given.</summary>
    Private Shared Sub AddOutbox(ByVal no As Integer, ByVal subject As String, Optional ByVal group As String = Nothing,
                                 Optional ByVal mailTo As String = "lin@example.org", Optional ByVal attText As String = Nothing)
        ' Positional values fill the outbox columns in the layer's order. The BCC is passed as
        ' Nothing, and so is the group unless one is given; both are stored as NULL.
        OutBox.InsertData(Year, no, "Office <office@example.org>", mailTo, "cc@example.org", Nothing, subject, "本文 " & subject, "reply@example.org",
                          "0", "utf-8", "utf-8", "0", Nothing, "High", "0", group, "BGT", parMailCreateUser:="建檔者", parMailCreateDTime:="2024/05/01 08:00:00")
        ' attLength is given as the character count, which matches the UTF-8 byte count only for
        ' ASCII text such as "hello".
        If attText IsNot Nothing Then OutAtt.InsertData(Year, no, 1, "note", ".txt", attText, "text/plain", attText.Length)
    End Sub

    Private Shared Function Rows(ByVal sql As String, ParamArray ByVal values As Object()) As DataRow()
        Using cn As SqlConnection = Db.Connection(), cm As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cm.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Dim dt As New DataTable
            dt.Load(cm.ExecuteReader())
            Return dt.Rows.Cast(Of DataRow).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Rows come back ordered by sent number, oldest first, so Last() is the most recent copy of a
    ''' mail.
    ''' </summary>
    Private Shared Function Sent(ByVal no As Integer) As DataRow()
        Return Rows("Select * From mmsSentBox Where mailYear = @p0 And mailNo = @p1 Order By mailSentNo", Year, no)
    End Function

    ''' <summary>The mails with this subject that the MyEMailTools stand-in wrote, removed from the pickup folder.</summary>
    Private Shared Function TakeMails(ByVal subject As String) As List(Of String)
        ' The match is on the whole Subject header line between CRLFs, so "send 36005" does not
        ' pick up a mail whose subject merely starts with it. Taken mails are removed, so a call
        ' made before sending clears leftovers and a later call sees only the new mail.
        Return Mails.Take(vbCrLf & "Subject: " & subject & vbCrLf)
    End Function

    <Fact>
    Public Sub OutboxRowsAndAttachmentsAreInsertedReadEditedAndDeleted()
        AddOutbox(36001, "crud")
        ' Single() fails the test if the insert produced no row or more than one.
        Dim row As DataRow = OutBox.GetSelectDT(Year, 36001).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Office <office@example.org>", "lin@example.org", "crud", "本文 crud", "High", "BGT", "建檔者"},
                     {row("mailFrom"), row("mailTo"), row("mailSubject"), row("mailContent"), row("mailPriority"), row("mailDataSourCode"), row("mailCreateUser")})
        ' The create time given as text is read back as a date.
        Assert.Equal(#2024-05-01 08:00:00#, CDate(row("mailCreateDTime")))
        Assert.True(IsDBNull(row("mailBCC")) AndAlso IsDBNull(row("mailGroupCode")))

        ' The old key moves the row to 36002; every column is written, so those left out become NULL.
        Assert.Equal("Y", OutBox.UpdateData(Year, 36002, "Office <office@example.org>", "wang@example.org", parMailSubject:="crud edited",
                                            parOldMailYear:=Year, parOldMailNo:=36001))
        ' After the key change, nothing is left under the old number.
        Assert.Equal(0, OutBox.GetSelectDT(Year, 36001).Rows.Count)
        row = OutBox.GetSelectDT(Year, 36002).Rows(0)
        Assert.Equal({"wang@example.org", "crud edited"}, {row("mailTo"), row("mailSubject")})
        Assert.True(IsDBNull(row("mailCC")) AndAlso IsDBNull(row("mailCreateUser")))

        ' The attachment's text is kept as its UTF-8 bytes.
        Assert.Equal("Y", OutAtt.InsertData(Year, 36002, 1, "說明", ".txt", "內容", "text/plain", 6))
        Dim att As DataRow = OutAtt.GetSelectDT(Year, 36002, 1).Rows(0)
        Assert.Equal({"說明", ".txt", "text/plain"}, {att("attFileName"), att("attExtension"), att("attContentType")})
        ' "內容" is two characters of three UTF-8 bytes each, which is why 6 is passed as the
        ' length.
        Assert.Equal(Text.Encoding.UTF8.GetBytes("內容"), CType(att("attContent"), Byte()))
        Assert.Equal("Y", OutAtt.UpdateData(Year, 36002, 1, "清單", ".csv", "a,b", "text/csv", 3))
        ' With only year and number, the read returns every attachment of the mail.
        att = OutAtt.GetSelectDT(Year, 36002).Rows(0)
        ' attLength is compared as text so the check does not depend on the column's numeric type.
        Assert.Equal({"清單", ".csv", "3"}, {att("attFileName"), att("attExtension"), CStr(att("attLength"))})
        Assert.Equal(Text.Encoding.UTF8.GetBytes("a,b"), CType(att("attContent"), Byte()))

        Assert.Equal("Y", OutAtt.DeleteData(Year, 36002, 1))
        Assert.Equal(0, OutAtt.GetSelectDT(Year, 36002).Rows.Count)
        Assert.Equal("Y", OutBox.DeleteData(Year, 36002, "刪除者", "2024/05/02 09:00:00"))
        Assert.Equal(0, OutBox.GetSelectDT(Year, 36002).Rows.Count)
    End Sub

    <Fact>
    Public Sub SentTrashAndDraftRowsTakeTheirNumberFromTheTable()
        ' A sent number of 0 lets the table's identity assign the number; InsertData only returns
        ' "Y".
        Assert.Equal("Y", DAL.MmsSentBox.InsertData(0, Year, 36003, "office@example.org", "lin@example.org", parMailSubject:="sent row"))
        Assert.Equal("Y", DAL.MmsSentBox.InsertData(0, Year, 36003, "office@example.org", "lin@example.org", parMailSubject:="sent row 2"))
        Dim sentNos As Integer() = Sent(36003).Select(Function(r) CInt(r("mailSentNo"))).ToArray()
        ' The two identity numbers are consecutive because tests in the Database collection do not
        ' run in parallel with one another.
        Assert.Equal(sentNos(0) + 1, sentNos(1))
        Assert.Equal("Y", DAL.MmsSentBox.UpdateData(sentNos(1), Year, 36003, parMailSubject:="sent edited"))
        Assert.Equal("sent edited", DAL.MmsSentBox.GetSelectDT(sentNos(1)).Rows(0)("mailSubject"))

        Assert.Equal("Y", DAL.MmsTrashBox.InsertData(0, Year, 36003, "office@example.org", "lin@example.org", parMailSubject:="trash row"))
        ' The trash number is not returned by InsertData, so it is looked up by year and mail
        ' number.
        Dim trashNo As Integer = CInt(Rows("Select trashNo From mmsTrashBox Where mailYear = @p0 And mailNo = 36003", Year).Single()(0))
        Assert.Equal("trash row", DAL.MmsTrashBox.GetSelectDT(trashNo).Rows(0)("mailSubject"))

        ' Drafts carry no mail year or number, so a unique subject is the only way to find the row
        ' again.
        Assert.Equal("Y", DAL.MmsDraftsBox.InsertData(0, "office@example.org", "lin@example.org", parMailSubject:="draft 36003"))
        Dim draftsNo As Integer = CInt(Rows("Select draftsNo From mmsDraftsBox Where mailSubject = 'draft 36003'").Single()(0))
        Assert.Equal("Y", DAL.MmsDraftsBox.UpdateData(draftsNo, "office@example.org", "chen@example.org", parMailSubject:="draft 36003"))
        Assert.Equal("chen@example.org", DAL.MmsDraftsBox.GetSelectDT(draftsNo).Rows(0)("mailTo"))

        For Each no As Integer In sentNos
            DAL.MmsSentBox.DeleteData(no)
        Next
        DAL.MmsTrashBox.DeleteData(trashNo)
        DAL.MmsDraftsBox.DeleteData(draftsNo)
        Assert.Empty(Sent(36003))
        ' The sum is zero only if both the trash row and the draft row are gone.
        Assert.Equal(0, DAL.MmsTrashBox.GetSelectDT(trashNo).Rows.Count + DAL.MmsDraftsBox.GetSelectDT(draftsNo).Rows.Count)
    End Sub

    <Fact>
    Public Sub CreateMailBuildsTheMessageFromAnOutboxRow()
        AddOutbox(36004, "create mail", mailTo:="lin@example.org; Chen <chen@example.org>", attText:="hello")
        ' This update rewrites the row with the content-format flag and the final flag set to "1",
        ' which the checks below show as an HTML body and as notification on both success and
        ' failure.
        OutBox.UpdateData(Year, 36004, "Office <office@example.org>", "lin@example.org; Chen <chen@example.org>", "cc@example.org", Nothing, "create mail",
                          "<p>本文</p>", "reply@example.org", "1", "utf-8", "utf-8", "0", Nothing, "High", "1")

        ' The two-argument form takes the attachments from a separate table. The sender's display
        ' name is parsed from "Office <address>".
        Dim m As MailMessage = EMailFun.CreateMail(OutBox.GetSelectDT(Year, 36004).Rows(0), OutAtt.GetSelectDT(Year, 36004))
        Assert.Equal("Office", m.From.DisplayName)
        ' The recipient text is split at ";", giving one plain address and one with a display
        ' name, in their original order.
        Assert.Equal({"lin@example.org", "chen@example.org"}, m.To.Select(Function(a) a.Address))
        Assert.Equal({"cc@example.org", "reply@example.org"}, {m.CC(0).Address, m.ReplyToList(0).Address})
        Assert.Equal({"create mail", "<p>本文</p>"}, {m.Subject, m.Body})
        Assert.True(m.IsBodyHtml)
        Assert.Equal(MailPriority.High, m.Priority)
        Assert.Equal(DeliveryNotificationOptions.OnSuccess Or DeliveryNotificationOptions.OnFailure, m.DeliveryNotificationOptions)
        ' The attachment name is the stored file name followed by its extension.
        Assert.Equal("note.txt", m.Attachments.Single().Name)

        ' The one-argument form takes the attachment from the row itself.
        Dim joined As DataRow = Rows("Select o.*, a.attFileName, a.attExtension, a.attContent, a.attContentType From mmsOutBox o" &
                                     " Join mmsOutBoxAttachment a On a.mailYear = o.mailYear And a.mailNo = o.mailNo Where o.mailYear = @p0 And o.mailNo = 36004", Year).Single()
        m = EMailFun.CreateMail(joined)
        Assert.Equal({"create mail", "note.txt"}, {m.Subject, m.Attachments.Single().Name})
        ' The attachment stream holds the stored bytes, which read back as the original text.
        Assert.Equal("hello", New StreamReader(m.Attachments(0).ContentStream).ReadToEnd())

        OutAtt.DeleteData(Year, 36004, 1)
        OutBox.DeleteData(Year, 36004)
    End Sub

    <Fact>
    Public Sub QueuedMailTakesTheNextNumberOfTheSessionYear()
        SignIn(114)
        ' The seed puts 36100 in year 114, so the queued mail is expected one above it, at 36101.
        OutBox.InsertData(114, 36100, parMailSubject:="seed")
        Dim helper As New MailHelper With {.MailAddressFrom = New MailAddress("office@example.org", "Office"), .MailSubject = "queued", .MailContent = "請核示",
                                           .MailContentFormat = True, .MailContentEncoding = "utf-8", .MailPriority = MailPriority.High, .MailGroupNo = "G36", .MailDataSourCode = "BGT",
                                           .MailAddressReply = New MailAddress("reply@example.org")}
        helper.MailAddressTo.Add("lin@example.org")
        helper.MailAddressTo.Add("chen@example.org")
        ' The helper has no year or number of its own; InsertData numbers the row from the session
        ' year set by SignIn(114).
        mmsOutBoxFun.InsertData(helper)

        Dim row As DataRow = OutBox.GetSelectDT(114, 36101).Rows.Cast(Of DataRow).Single()
        ' The sender is written with its display name in quotes, and the recipients are joined
        ' with ", ".
        Assert.Equal({"""Office"" <office@example.org>", "lin@example.org, chen@example.org", "queued", "請核示", "reply@example.org"},
                     {row("mailFrom"), row("mailTo"), row("mailSubject"), row("mailContent"), row("mailAddrReply")})
        ' MailContentFormat True is stored as "1". The read-receipt and delivery flags, left
        ' unset, are stored as "0".
        Assert.Equal({"1", "0", "0", "utf-8", "G36", "BGT"},
                     {row("mailContentFormat"), row("mailReadNotification"), row("mailDeliveryNotification"), row("mailContentEncoding"), row("mailGroupCode"), row("mailDataSourCode")})
        ' The stored priority is converted back with GetEMailPriority rather than compared as raw
        ' text.
        Assert.Equal(MailPriority.High, MailFun.GetEMailPriority(row("mailPriority")))
        ' The session user is written as both the creator and the sender.
        Assert.Equal({"測試員", "測試員"}, {row("mailCreateUser"), row("mailSentUser")})
        ' The create time is the moment of insertion, and five minutes allow for a slow run.
        Assert.True(Math.Abs((CDate(row("mailCreateDTime")) - Now).TotalMinutes) < 5)

        OutBox.DeleteData(114, 36101)
        OutBox.DeleteData(114, 36100)
    End Sub

    <Fact>
    Public Sub SendingWritesTheMailAndMovesTheRowToTheSentBox()
        SignIn()
        AddOutbox(36005, "send 36005", attText:="hello")
        ' Clears any mail with this subject left over from an earlier run.
        TakeMails("send 36005")

        ' A year and a number select exactly one queued row.
        mmsOutBoxFun.SendMail(Year, 36005)

        Dim mail As String = TakeMails("send 36005").Single()
        Assert.Contains(vbCrLf & "To: lin@example.org" & vbCrLf, mail)
        Assert.Contains("本文 send 36005", mail)
        Assert.Contains("filename=note.txt", mail)
        ' Sending removes both the outbox row and its attachments.
        Assert.Equal(0, OutBox.GetSelectDT(Year, 36005).Rows.Count + OutAtt.GetSelectDT(Year, 36005).Rows.Count)
        Dim row As DataRow = Sent(36005).Single()
        ' The sent row keeps the original creator and records the session user as the sender.
        Assert.Equal({"send 36005", "lin@example.org", "測試員", "建檔者"}, {row("mailSubject"), row("mailTo"), row("mailSentUser"), row("mailCreateUser")})
        Assert.True(Math.Abs((CDate(row("mailSentDTime")) - Now).TotalMinutes) < 5)
        ' The attachment is copied under the new sent number with the same bytes.
        Dim att As DataRow = DAL.mmsSentBoxAttachment.GetSelectDT(CInt(row("mailSentNo"))).Rows.Cast(Of DataRow).Single()
        Assert.Equal(Text.Encoding.UTF8.GetBytes("hello"), CType(att("attContent"), Byte()))

        ' Attachments are deleted before their mail rows.
        Db.Exec("Delete From mmsSentBoxAttachment Where mailYear = @p0 And mailNo = 36005", Year)
        Db.Exec("Delete From mmsSentBox Where mailYear = @p0 And mailNo = 36005", Year)
    End Sub

    <Fact>
    Public Sub GroupSendingFiltersByGroupAndStopsOrCollectsOnAFailure()
        SignIn()
        AddOutbox(36006, "group 36006", group:="G36B")
        AddOutbox(36007, "group 36007", group:="G36B")
        AddOutbox(36008, "group 36008", group:="G36C")
        ' Year and number 0 select every row of the group; with parOnErrBreak each sent row is committed on its own.
        mmsOutBoxFun.SendMail(0, 0, "G36B", True)
        ' The row in group G36C is neither sent nor moved.
        Assert.Equal({1, 1, 0}, {TakeMails("group 36006").Count, TakeMails("group 36007").Count, TakeMails("group 36008").Count})
        Assert.Equal({1, 1, 0}, {Sent(36006).Length, Sent(36007).Length, Sent(36008).Length})
        ' The row outside the group is still queued.
        Assert.Equal(1, OutBox.GetSelectDT(Year, 36008).Rows.Count)

        ' A recipient that is no address: the run either stops with the error or lists it, and the row stays queued.
        AddOutbox(36009, "bad 36009", mailTo:="not an address")
        ' With the extra True argument the address's FormatException comes out as it is; without
        ' it, the failure arrives as a general Exception.
        Assert.Throws(Of FormatException)(Sub() mmsOutBoxFun.SendMail(Year, 36009, True))
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() mmsOutBoxFun.SendMail(Year, 36009))
        ' The message begins with the bad recipient text.
        Assert.StartsWith("not an address寄送失敗(", ex.Message)
        ' A failed send leaves the row queued and writes no sent row.
        Assert.Equal(1, OutBox.GetSelectDT(Year, 36009).Rows.Count)
        Assert.Empty(Sent(36009))

        For Each no As Integer In {36008, 36009}
            OutBox.DeleteData(Year, no)
        Next
        ' Rows 36006 and 36007 already left the outbox when they were sent, so only their sent
        ' rows remain to delete.
        Db.Exec("Delete From mmsSentBox Where mailYear = @p0 And mailNo In (36006, 36007)", Year)
    End Sub

    <Fact>
    Public Sub MovingToTheTrashBoxTakesTheAttachmentsAlong()
        SignIn()
        AddOutbox(36010, "trash 36010", attText:="hello")
        ' Moving a mail needs SignIn, because the session user is stamped on the trash row.
        mmsOutBoxFun.MoveDataToTrashBox(Year, 36010)

        ' Both the outbox row and its attachments are gone after the move.
        Assert.Equal(0, OutBox.GetSelectDT(Year, 36010).Rows.Count + OutAtt.GetSelectDT(Year, 36010).Rows.Count)
        Dim row As DataRow = Rows("Select * From mmsTrashBox Where mailYear = @p0 And mailNo = 36010", Year).Single()
        ' The session user goes into mailModifyUser, and the original creator is kept.
        Assert.Equal({"trash 36010", "lin@example.org", "測試員", "建檔者"}, {row("mailSubject"), row("mailTo"), row("mailModifyUser"), row("mailCreateUser")})
        ' Trash attachments are keyed by trash number but keep the mail number of their source.
        Dim att As DataRow = DAL.mmsTrashBoxAttachment.GetSelectDT(CInt(row("trashNo"))).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"note", "36010"}, {att("attFileName"), CStr(att("mailNo"))})

        Db.Exec("Delete From mmsTrashBoxAttachment Where mailYear = @p0 And mailNo = 36010", Year)
        Db.Exec("Delete From mmsTrashBox Where mailYear = @p0 And mailNo = 36010", Year)
    End Sub

    <Fact>
    Public Sub ResendingASentMailSendsItAgainAndKeepsACopy()
        SignIn()
        AddOutbox(36011, "resend 36011", attText:="hello")
        mmsOutBoxFun.SendMail(Year, 36011)
        ' Clears the first send's mail so the resend below is the only one with this subject.
        TakeMails("resend 36011")
        Dim first As Integer = CInt(Sent(36011).Single()("mailSentNo"))

        ' A resend is looked up by sent number, sent again, and recorded as a new sent row with
        ' its own attachment; the original row stays.
        mmsSentBoxFun.ReSentMail(first)
        Dim mail As String = TakeMails("resend 36011").Single()
        Assert.Contains("本文 resend 36011", mail)
        Assert.Contains("filename=note.txt", mail)
        Dim copy As DataRow = Sent(36011).Last()
        Assert.NotEqual(first, CInt(copy("mailSentNo")))
        Assert.Equal({"resend 36011", "測試員"}, {copy("mailSubject"), copy("mailSentUser")})
        Assert.Single(DAL.mmsSentBoxAttachment.GetSelectDT(CInt(copy("mailSentNo"))).Rows)

        ' A copy stamped with the sender the caller names, and a copy back into the outbox.
        mmsSentBoxFun.UpdateSentDateData(first, "10.0.0.36", "補登者", "2024/05/03 10:00:00")
        Dim stamped As DataRow = Sent(36011).Last()
        Assert.Equal({"10.0.0.36", "補登者", "resend 36011"}, {stamped("mailSentIP"), stamped("mailSentUser"), stamped("mailSubject")})
        Assert.Equal(#2024-05-03 10:00:00#, CDate(stamped("mailSentDTime")))
        Assert.Single(DAL.mmsSentBoxAttachment.GetSelectDT(CInt(stamped("mailSentNo"))).Rows)
        ' The sent mail is copied back into the outbox under its original year and number,
        ' together with attachment 1.
        mmsSentBoxFun.InsertSentBoxToOutBox(first)
        Assert.Equal("resend 36011", OutBox.GetSelectDT(Year, 36011).Rows(0)("mailSubject"))
        Assert.Equal("note", OutAtt.GetSelectDT(Year, 36011, 1).Rows(0)("attFileName"))
        ' There are three sent rows: the first send, the resend and the stamped copy. The copy
        ' into the outbox adds none.
        Assert.Equal(3, Sent(36011).Length)

        ' An unknown number is refused.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() mmsSentBoxFun.ReSentMail(999999))
        ' An unknown sent number raises a plain Exception with this fixed message.
        Assert.Equal("找不到指定郵件資料，請確認寄件備份系統號。", ex.Message)

        OutAtt.DeleteData(Year, 36011, 1)
        OutBox.DeleteData(Year, 36011)
        Db.Exec("Delete From mmsSentBoxAttachment Where mailYear = @p0 And mailNo = 36011", Year)
        Db.Exec("Delete From mmsSentBox Where mailYear = @p0 And mailNo = 36011", Year)
    End Sub

    <Fact>
    Public Sub TrashBackToOutboxRestoresTheRowAndItsAttachments()
        SignIn()
        AddOutbox(36012, "restore 36012", attText:="hello")
        ' The trash row must exist before its number can be read.
        mmsOutBoxFun.MoveDataToTrashBox(Year, 36012)
        Dim trashNo As Integer = CInt(Rows("Select trashNo From mmsTrashBox Where mailYear = @p0 And mailNo = 36012", Year).Single()(0))

        ' Restoring from the trash is done by trash number alone.
        mmsTrashBoxFun.MoveDataToOutBox(trashNo)

        Dim row As DataRow = OutBox.GetSelectDT(Year, 36012).Rows.Cast(Of DataRow).Single()
        ' The restored row records the session user as its modifier.
        Assert.Equal({"restore 36012", "lin@example.org", "測試員"}, {row("mailSubject"), row("mailTo"), row("mailModifyUser")})
        Assert.Equal(Text.Encoding.UTF8.GetBytes("hello"), CType(OutAtt.GetSelectDT(Year, 36012, 1).Rows(0)("attContent"), Byte()))
        ' The trash row and its attachment are both removed by the restore.
        Assert.Equal(0, DAL.MmsTrashBox.GetSelectDT(trashNo).Rows.Count + DAL.mmsTrashBoxAttachment.GetSelectDT(trashNo).Rows.Count)

        OutAtt.DeleteData(Year, 36012, 1)
        OutBox.DeleteData(Year, 36012)
    End Sub

    <Fact>
    Public Sub TemplatesFillTheRowsColumnsIntoTheContent()
        ' Placeholders of the form {@column} in the template are filled from the row's columns of
        ' the same name. The template is looked up by its alias, T36001.
        Assert.Equal("Y", DAL.MmsMsgTemplate.InsertData(36001, "通知", "{@mailTo} 您好：{@mailSubject} 已核定。", "A", "1", parMmtAliasName:="T36001"))
        Dim data As New DataTable
        data.Columns.Add("mailTo")
        data.Columns.Add("mailSubject")
        Dim row As DataRow = data.Rows.Add("林先生", "出差申請")

        Assert.Equal("林先生 您好：出差申請 已核定。", mmsMsgTemplateFun.GetEMailContent(row, "T36001"))
        ' An alias with no template, or no alias at all, gives an empty string rather than an
        ' error.
        Assert.Equal("", mmsMsgTemplateFun.GetEMailContent(row, "T36999"))
        Assert.Equal("", mmsMsgTemplateFun.GetEMailContent(row, Nothing))

        ' After the update, the new content is used at the next lookup.
        Assert.Equal("Y", DAL.MmsMsgTemplate.UpdateData(36001, "通知", "{@mailSubject} 退回", parMmtAliasName:="T36001"))
        Assert.Equal("出差申請 退回", mmsMsgTemplateFun.GetEMailContent(row, "T36001"))
        DAL.MmsMsgTemplate.DeleteData(36001)
        ' After the delete, a lookup by the alias finds no rows.
        Assert.Equal(0, mmsMsgTemplateFun.GetSelectDTByMmtAliasName("T36001").Rows.Count)
    End Sub

    ''' <summary>The caller's own parameter for a where text " And column = @parText".</summary>
    Private Shared Function TextParam() As MyDBTools.DBBaseTool.ParameterCollection
        ' A fresh collection is built for each read, so no parameter object is shared between
        ' reads.
        Return New MyDBTools.DBBaseTool.ParameterCollection From {MyDBTools.DBSQLTool.GetSqlParameter("@parText", "keys 36013", SqlDbType.NVarChar)}
    End Function

    <Fact>
    Public Sub KeyAndListReadsRunInsideTheCallersTransactionWithItsParameters()
        ' Both where texts begin with " And" because they are appended to the layer's own filters.
        Const Subject As String = " And mailSubject = @parText", FileName As String = " And attFileName = @parText"
        ' This trash attachment is written outside the transaction under number 36013, and it is
        ' the one the trash attachment reads below find.
        DAL.mmsTrashBoxAttachment.InsertData(36013, 1, Year, 36013, "keys 36013")
        ' As a page does in one unit of work: write, read the keys on its transaction with its own where parameter, then commit.
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            OutBox.InsertData(Year, 36013, parMailSubject:="keys 36013", parSqlCn:=cn, parSqlTrans:=trans)
            OutAtt.InsertData(Year, 36013, 1, "keys 36013", ".txt", "x", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.MmsSentBox.InsertData(0, Year, 36013, parMailSubject:="keys 36013", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.MmsTrashBox.InsertData(0, Year, 36013, parMailSubject:="keys 36013", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.MmsDraftsBox.InsertData(0, parMailSubject:="keys 36013", parSqlCn:=cn, parSqlTrans:=trans)
            DAL.MmsMsgTemplate.InsertData(36013, "keys", parMmtAliasName:="keys 36013", parSqlCn:=cn, parSqlTrans:=trans)
            ' The identity numbers are read on the same transaction, which sees its own rows that
            ' are not yet committed.
            Dim sentNo As Integer = CInt(DAL.MmsSentBox.GetPrimaryKeyDataDT(parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0))
            Dim trashNo As Integer = CInt(DAL.MmsTrashBox.GetPrimaryKeyDataDT(parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0))
            Dim draftsNo As Integer = CInt(DAL.MmsDraftsBox.GetPrimaryKeyDataDT(parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0))
            DAL.mmsSentBoxAttachment.InsertData(sentNo, 1, Year, 36013, "keys 36013", parSqlCn:=cn, parSqlTrans:=trans)
            ' Drafts attachments take a byte array for their content.
            DAL.MmsDraftsBoxAttachment.InsertData(draftsNo, 1, "keys 36013", ".txt", {120}, parSqlCn:=cn, parSqlTrans:=trans)

            ' Each of the six key and list reads finds the row written above, on the caller's
            ' connection and transaction.
            Assert.Equal({36013, 36013, sentNo, trashNo, draftsNo, 36013},
                         {CInt(OutBox.GetPrimaryKeyDataDT(Year, parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("mailNo")),
                          CInt(OutBox.GetSelectDataForDDL(Year, parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)("mailNo")),
                          CInt(DAL.MmsSentBox.GetSelectDataForDDL(parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0)),
                          CInt(DAL.MmsTrashBox.GetSelectDataForDDL(parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0)),
                          CInt(DAL.MmsDraftsBox.GetSelectDTForDDL(parWhereTxt:=Subject, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0)),
                          CInt(DAL.MmsMsgTemplate.GetSelectDTForDDL(parWhereTxt:=" And mmtAliasName = @parText", parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows(0)(0))})
            ' Each of the eight attachment reads finds exactly one row with the file name given in
            ' the parameter.
            Assert.Equal({1, 1, 1, 1, 1, 1, 1, 1},
                         {OutAtt.GetPrimaryKeyDataDT(Year, parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          OutAtt.GetSelectDataForDDL(Year, parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          DAL.mmsSentBoxAttachment.GetPrimaryKeyDataDT(parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          DAL.mmsSentBoxAttachment.GetSelectDataForDDL(parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          DAL.mmsTrashBoxAttachment.GetPrimaryKeyDataDT(parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          DAL.mmsTrashBoxAttachment.GetSelectDataForDDL(parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          DAL.MmsDraftsBoxAttachment.GetPrimaryKeyDataDT(parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count,
                          DAL.MmsDraftsBoxAttachment.GetSelectDTForDDL(parWhereTxt:=FileName, parParams:=TextParam(), parSqlCn:=cn, parSqlTrans:=trans).Rows.Count})
            ' Given the transaction alone, the read takes its connection and leaves it open too.
            Assert.Equal(36013, CInt(DAL.MmsMsgTemplate.GetPrimaryKeyDataDT(parWhereTxt:=" And mmtAliasName = @parText", parParams:=TextParam(), parSqlTrans:=trans).Rows(0)(0)))
            ' Until this commit, none of the rows above can be seen outside the transaction.
            trans.Commit()
        End Using

        ' After the commit, the outbox row can be read on a new connection.
        Assert.Equal(1, OutBox.GetSelectDT(Year, 36013).Rows.Count)
        ' Each table is cleared by mail number, and each attachment table comes before its mail
        ' table.
        For Each table As String In {"mmsOutBoxAttachment", "mmsOutBox", "mmsSentBoxAttachment", "mmsSentBox", "mmsTrashBoxAttachment", "mmsTrashBox"}
            Db.Exec("Delete From " & table & " Where mailNo = 36013")
        Next
        ' Drafts have no mail number, so their rows are removed by file name and subject.
        Db.Exec("Delete From MmsDraftsBoxAttachment Where attFileName = 'keys 36013'")
        Db.Exec("Delete From mmsDraftsBox Where mailSubject = 'keys 36013'")
        DAL.MmsMsgTemplate.DeleteData(36013)
    End Sub

    <Fact>
    Public Sub AnAttachmentIsSavedWithoutContent()
        ' With only names given, the attachment is stored with NULL content.
        Assert.Equal("Y", OutAtt.InsertData(Year, 36014, 1, "empty", ".txt"))
        Assert.Equal("Y", OutAtt.UpdateData(Year, 36014, 1, "still empty", ".txt"))
        Dim att As DataRow = OutAtt.GetSelectDT(Year, 36014, 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal("still empty", att("attFileName"))
        Assert.True(IsDBNull(att("attContent")))
        OutAtt.DeleteData(Year, 36014, 1)
    End Sub

    <Fact>
    Public Sub SentAndTrashAttachmentsKeepTheirTextContent()
        ' The first number, 36016, serves as the sent or trash key directly; no parent row is
        ' needed for the insert.
        Assert.Equal("Y", DAL.mmsSentBoxAttachment.InsertData(36016, 1, Year, 36016, "note", ".txt", "hello"))
        Assert.Equal("Y", DAL.mmsTrashBoxAttachment.InsertData(36016, 1, Year, 36016, "note", ".txt", "hello"))
        ' Text content is stored as its UTF-8 bytes in both tables.
        Assert.Equal(Text.Encoding.UTF8.GetBytes("hello"), CType(DAL.mmsSentBoxAttachment.GetSelectDT(36016, 1).Rows(0)("attContent"), Byte()))
        Assert.Equal(Text.Encoding.UTF8.GetBytes("hello"), CType(DAL.mmsTrashBoxAttachment.GetSelectDT(36016, 1).Rows(0)("attContent"), Byte()))
        DAL.mmsSentBoxAttachment.DeleteData(36016, 1)
        DAL.mmsTrashBoxAttachment.DeleteData(36016, 1)
    End Sub

    <Fact>
    Public Sub ResendingInsideTheCallersTransactionReportsAFailure()
        ' The invalid recipient makes any resend of this row fail.
        DAL.MmsSentBox.InsertData(0, Year, 36015, "office@example.org", "not an address", parMailSubject:="resend 36015")
        Dim sentNo As Integer = CInt(Sent(36015).Single()("mailSentNo"))
        Using cn As SqlConnection = Db.Connection()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' With the caller's connection and transaction, the resend lets the FormatException
            ' through.
            Assert.Throws(Of FormatException)(Sub() mmsSentBoxFun.ReSentMail(sentNo, cn, trans))
            trans.Rollback()
        End Using
        ' After the rollback only the original sent row is left, so the failed resend left no
        ' copy.
        Assert.Single(Sent(36015))
        DAL.MmsSentBox.DeleteData(sentNo)
    End Sub

    <Fact>
    Public Sub SentBoxInsertTakesTheNextOutboxNumber()
        SignIn(115)
        ' The seed makes the recorded mail's expected number 36301, one above it, in session year
        ' 115.
        OutBox.InsertData(115, 36300, parMailSubject:="seed")
        Dim helper As New MailHelper With {.MailAddressFrom = New MailAddress("office@example.org", "Office"), .MailSubject = "recorded", .MailContent = "已寄出",
                                           .MailAddressReply = New MailAddress("reply@example.org", "Reply"), .MailGroupNo = "G36"}
        helper.MailAddressTo.Add("lin@example.org")
        mmsSentBoxFun.InsertData(helper)

        Dim row As DataRow = Rows("Select * From mmsSentBox Where mailYear = 115 And mailNo = 36301").Single()
        ' Unlike a queued mail, the sent box writes the display name and address with no quotes or
        ' space between them, for the reply address too.
        Assert.Equal({"Office<office@example.org>", "lin@example.org", "recorded", "已寄出", "Reply<reply@example.org>", "G36", "測試員"},
                     {row("mailFrom"), row("mailTo"), row("mailSubject"), row("mailContent"), row("mailAddrReply"), row("mailGroupCode"), row("mailSentUser")})
        ' The sent time is the moment of insertion.
        Assert.True(Math.Abs((CDate(row("mailSentDTime")) - Now).TotalMinutes) < 5)

        ' The sent row is deleted by its identity number, and the outbox seed by year and number.
        DAL.MmsSentBox.DeleteData(CInt(row("mailSentNo")))
        OutBox.DeleteData(115, 36300)
    End Sub
End Class
