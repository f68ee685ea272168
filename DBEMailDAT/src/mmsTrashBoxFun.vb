''' <summary>
''' Moves records out of the trash tables into the outbox tables.
''' </summary>
Public Class mmsTrashBoxFun

    '[垃圾桶]移至[寄件夾]
    Public Shared Sub MoveDataToOutBox(parTrashNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' One builder is cleared and refilled for three batches in turn: stamp and copy the mail
        ' row, copy its attachments, then delete both from the trash tables.
        Dim sbSql As New Text.StringBuilder
        Dim intRowAffect As Integer = 0

        With sbSql
            .Append("" & vbCrLf)
            ' The trash row is stamped first so that the copy later in the same batch carries the
            ' current user and time into mmsOutBox as its modify values.
            .Append(" Update mmsTrashBox Set " & vbCrLf)
            ' These parameter names must match the ones produced by the mmsTrashBox parameter
            ' helpers added below, or the batch fails on an undeclared variable.
            .Append("         mailModifyUser=@parMailModifyUser, mailModifyDTime=@parMailModifyDTime" & vbCrLf)
            ' If no trash row has this trashNo, nothing is updated and nothing is copied. The
            ' later batches then also copy and delete nothing, and the shown code raises no error
            ' for this case.
            .Append("   Where 1=1 And trashNo=@parTrashNo " & vbCrLf)
            .Append(";" & vbCrLf)


            ' Every listed column is taken straight from the trash row, so the outbox keeps the
            ' original sent IP, user and time. Only the modify user and time reflect this move,
            ' because of the update just before.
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
            .Append("       , mailAttachmentCode, mailPriority, mailDeliveryNotification, mailSentIP " & vbCrLf)
            .Append("       , mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime   " & vbCrLf)
            .Append("       , mailModifyUser, mailModifyDTime, mailAppointmentDTime " & vbCrLf)
            .Append("   From mmsTrashBox " & vbCrLf)
            .Append("   Where 1=1 And trashNo=@parTrashNo " & vbCrLf)
            ' Semicolons separate the update and the insert, so both run as one batch in a single
            ' call.
            .Append(";" & vbCrLf)
        End With

        '----------------------------------------------------------------------------------
        '新增主資料
        '----------------------------------------------------------------------------------
        Dim paraInsert As New MyDBTools.DBBaseTool.ParameterCollection
        With paraInsert
            .Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentIP(MyWebTools.srvVariables.GetClientIP()))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyUser(MySessionTools.SessionManager.Login_UserName))
            ' All stamps use the "yyyy/MM/dd HH:mm:ss" text form, so 2:05:09 PM is stored with a
            ' time part of 14:05:09.
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyDTime(Format(Now(), "yyyy/MM/dd HH:mm:ss")))
        End With
        ' The method opens no transaction. Passing parSqlTrans lets the three batches commit or
        ' roll back together. Without it, a failure in a later batch leaves the earlier copy in
        ' place.
        intRowAffect = CInt(MyDBTools.DBSQLTool.GetDBVal(sbSql.ToString, paraInsert, parSqlCn, parSqlTrans))

        '----------------------------------------------------------------------------------
        '新增附件檔資料
        '----------------------------------------------------------------------------------

        sbSql.Length = 0
        With sbSql
            ' Attachments are matched by trashNo but land in the outbox keyed by their own
            ' mailYear and mailNo. Those values must equal the ones on the copied mail row for the
            ' link to hold.
            .Append(" Insert Into mmsOutBoxAttachment (" & vbCrLf)
            ' attNo, mailYear and mailNo are copied unchanged, so each attachment keeps its own
            ' numbering in the outbox.
            .Append("        attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("      ) " & vbCrLf)
            .Append(" SELECT " & vbCrLf)
            .Append("        attNo, mailYear, mailNo" & vbCrLf)
            .Append("       , attFileName, attExtension, attContent" & vbCrLf)
            .Append("       , attContentType, attLength, attMemo, attDesc" & vbCrLf)
            .Append("FROM mmsTrashBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And trashNo=@parTrashNo " & vbCrLf)
            .Append(";" & vbCrLf)
        End With

        ' A fresh collection is built because this batch and the delete batch need only
        ' @parTrashNo.
        paraInsert = New MyDBTools.DBBaseTool.ParameterCollection
        With paraInsert
            .Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
        End With
        ' This copy must finish before the delete batch, which removes the source attachments it
        ' reads.
        MyDBTools.DBSQLTool.GetDBExec(sbSql.ToString, paraInsert, parSqlCn, parSqlTrans)

        '----------------------------------------------------------------------------------
        '刪除附件
        '----------------------------------------------------------------------------------
        sbSql.Length = 0
        ' Deletion runs only after both copies have been made. It removes the attachments before
        ' the mail row that owns them.
        With sbSql
            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsTrashBoxAttachment " & vbCrLf)
            .Append("   Where 1=1 And trashNo=@parTrashNo " & vbCrLf)
            .Append(";" & vbCrLf)


            ' After this delete the trashNo no longer exists, so a second call with the same
            ' number copies nothing.
            .Append(" Delete " & vbCrLf)
            .Append("   FROM mmsTrashBox " & vbCrLf)
            .Append("   Where 1=1 And trashNo=@parTrashNo " & vbCrLf)
            .Append(";" & vbCrLf)
        End With

        paraInsert = New MyDBTools.DBBaseTool.ParameterCollection
        With paraInsert
            .Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
        End With
        ' The attachment delete and the mail row delete share this single call, in the order they
        ' were appended.
        MyDBTools.DBSQLTool.GetDBExec(sbSql.ToString, paraInsert, parSqlCn, parSqlTrans)

    End Sub

End Class
