Namespace DataModule.mmsOutBox
''' <summary>
''' Builds SqlParameter objects for mmsOutBox, pairing each TableColName entry with its
''' TableDataType. The integer key builders always send a value. Every text builder sends a database
''' null when given Nothing or "".
''' </summary>
Public Class TableDBParameter
#Region " "
    ''' <summary>
    ''' The name differs from mailYear so that a prior key value and a new one can share one
    ''' command. It reuses the mailYear type, so both bind as SmallInt.
    ''' </summary>
    Public Shared ReadOnly Property OldmailYear(ByVal parValue As Int32) As SqlClient.SqlParameter
        Get
            ' Only the name comes from TablePKColNameOld; the type still comes from
            ' TableDataType.mailYear, so if that entry changes, the old and the new year
            ' parameters both change with it.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmailYear, parValue, TableDataType.mailYear)
        End Get
    End Property

    ''' <summary>
    ''' Takes Int32 but binds as SmallInt, so a value outside -32768 to 32767 cannot be stored. Zero
    ''' is sent as 0, never as null.
    ''' </summary>
    Public Shared ReadOnly Property mailYear(ByVal parValue As Int32) As SqlClient.SqlParameter
        Get
            ' mailYear takes its name from TableColName, while OldmailYear takes it from
            ' TablePKColNameOld, and both pass the same TableDataType entry.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailYear, parValue, TableDataType.mailYear)
        End Get
    End Property

    ''' <summary>
    ''' Same pairing as OldmailYear, using the Int type of mailNo.
    ''' </summary>
    Public Shared ReadOnly Property OldmailNo(ByVal parValue As Int32) As SqlClient.SqlParameter
        Get
            ' OldmailNo and mailNo read the same TableDataType entry, so a change to that type
            ' reaches both, and only the parameter name differs between them.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmailNo, parValue, TableDataType.mailNo)
        End Get
    End Property

    Public Shared ReadOnly Property mailNo(ByVal parValue As Int32) As SqlClient.SqlParameter
        Get
            ' Like mailYear, this takes a value type, so there is no null branch: a caller with no
            ' mailNo still sends a number, 0 if the variable was never set.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailNo, parValue, TableDataType.mailNo)
        End Get
    End Property

    ''' <summary>
    ''' Every text builder below follows this same two-branch shape and differs only in which
    ''' TableColName and TableDataType entries it reads, so a new text column can copy it with those
    ''' two names swapped.
    ''' </summary>
    Public Shared ReadOnly Property mailFrom(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' VB's <> treats Nothing as "", so this test is false for both. An empty address is
            ' therefore stored as null, never as an empty string, and readers must treat null as
            ' "no value".
            If parValue <> Nothing Then
                ' Any text that is not empty goes through as given, with no trimming: " " differs
                ' from "", so a single space is stored as a space rather than as null.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailFrom, parValue, TableDataType.mailFrom)
            Else
                ' Both branches use the same name and the same type entry, so a command gets one
                ' parameter of one declared type whichever branch runs; only the value differs,
                ' SqlString.Null here.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailFrom, SqlTypes.SqlString.Null, TableDataType.mailFrom)
            End If
        End Get
    End Property

    ''' <summary>
    ''' mailTo, mailCC and mailBCC bind as VarChar, which is non-Unicode. Characters outside the
    ''' database code page are not kept.
    ''' </summary>
    Public Shared ReadOnly Property mailTo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' No address parsing or splitting happens here, so a list of several recipients is
                ' passed as one string, exactly as the caller joined it.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailTo, parValue, TableDataType.mailTo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailTo, SqlTypes.SqlString.Null, TableDataType.mailTo)
            End If
        End Get
    End Property

    ''' <summary>
    ''' mailCC and mailBCC repeat the mailTo shape, so a message with no copies yields null for both
    ''' parameters, not empty strings.
    ''' </summary>
    Public Shared ReadOnly Property mailCC(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCC, parValue, TableDataType.mailCC)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCC, SqlTypes.SqlString.Null, TableDataType.mailCC)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailBCC(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailBCC, parValue, TableDataType.mailBCC)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailBCC, SqlTypes.SqlString.Null, TableDataType.mailBCC)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSubject(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' A subject made only of spaces is non-empty and is sent as those spaces, while a
            ' subject of "" becomes null.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubject, parValue, TableDataType.mailSubject)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubject, SqlTypes.SqlString.Null, TableDataType.mailSubject)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the address columns, mailContent and mailSubject bind as NVarChar, so Unicode text is
    ''' kept as sent.
    ''' </summary>
    Public Shared ReadOnly Property mailContent(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' The whole body travels in this one parameter, and nothing here limits its length, so
            ' any size limit comes from the TableDataType entry or the column itself.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContent, parValue, TableDataType.mailContent)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContent, SqlTypes.SqlString.Null, TableDataType.mailContent)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailAddrReply(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' A reply address of "" simply yields null here; this builder does not look at
                ' mailFrom or require one when the other is set.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAddrReply, parValue, TableDataType.mailAddrReply)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAddrReply, SqlTypes.SqlString.Null, TableDataType.mailAddrReply)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The format, content encoding and subject encoding are plain text passed through unchecked,
    ''' and this builder does not compare them with the body or the subject they describe.
    ''' </summary>
    Public Shared ReadOnly Property mailContentFormat(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentFormat, parValue, TableDataType.mailContentFormat)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentFormat, SqlTypes.SqlString.Null, TableDataType.mailContentFormat)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailContentEncoding(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' An encoding name such as "utf-8" is sent as plain text; nothing here checks that
                ' the name is a known encoding.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentEncoding, parValue, TableDataType.mailContentEncoding)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentEncoding, SqlTypes.SqlString.Null, TableDataType.mailContentEncoding)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSubjectEncoding(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubjectEncoding, parValue, TableDataType.mailSubjectEncoding)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubjectEncoding, SqlTypes.SqlString.Null, TableDataType.mailSubjectEncoding)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailReadNotification(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' This flag is held as text: "0" or "N" are non-empty and are sent as written, while
            ' only "" or Nothing give null, so null and an explicit "0" remain distinct values.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailReadNotification, parValue, TableDataType.mailReadNotification)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailReadNotification, SqlTypes.SqlString.Null, TableDataType.mailReadNotification)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailAttachmentCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' A blank attachment code is sent as null, and this builder does not read
            ' mmsOutBoxAttachment, so it sends the code whether or not matching attachment rows
            ' exist.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAttachmentCode, parValue, TableDataType.mailAttachmentCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAttachmentCode, SqlTypes.SqlString.Null, TableDataType.mailAttachmentCode)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The priority is sent as text, not as a number. Both "" and Nothing become null, so a blank
    ''' priority cannot be told apart from a missing one.
    ''' </summary>
    Public Shared ReadOnly Property mailPriority(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' For example, mailPriority("1") sends the text "1", and mailPriority("") sends null
            ' under the same name and type.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailPriority, parValue, TableDataType.mailPriority)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailPriority, SqlTypes.SqlString.Null, TableDataType.mailPriority)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailDeliveryNotification(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' This is separate from mailReadNotification: each builder tests only its own
            ' argument, so one flag can be null while the other holds text.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDeliveryNotification, parValue, TableDataType.mailDeliveryNotification)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDeliveryNotification, SqlTypes.SqlString.Null, TableDataType.mailDeliveryNotification)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailGroupCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Group and data-source codes are sent as given; a code padded with spaces keeps those
            ' spaces, since no trimming happens here.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailGroupCode, parValue, TableDataType.mailGroupCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailGroupCode, SqlTypes.SqlString.Null, TableDataType.mailGroupCode)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailDataSourCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDataSourCode, parValue, TableDataType.mailDataSourCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDataSourCode, SqlTypes.SqlString.Null, TableDataType.mailDataSourCode)
            End If
        End Get
    End Property

    ''' <summary>
    ''' No format check happens in this builder, so any non-empty string is passed on unchanged.
    ''' </summary>
    Public Shared ReadOnly Property mailSentIP(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentIP, parValue, TableDataType.mailSentIP)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentIP, SqlTypes.SqlString.Null, TableDataType.mailSentIP)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSentUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' The sending user is whatever the caller passes; this builder reads no login or
            ' session and only wraps the given string.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentUser, parValue, TableDataType.mailSentUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentUser, SqlTypes.SqlString.Null, TableDataType.mailSentUser)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The value is text while the type is DateTime. Only Nothing or "" bypass conversion, so any
    ''' other text must be a readable date and time.
    ''' </summary>
    Public Shared ReadOnly Property mailSentDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' No parsing happens in this builder; the string itself is handed over together
                ' with the DateTime type entry.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentDTime, parValue, TableDataType.mailSentDTime)
            Else
                ' In the null branch the value is a SqlString null while the type entry is
                ' DateTime, and the type argument is the same in both branches.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentDTime, SqlTypes.SqlString.Null, TableDataType.mailSentDTime)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' The create and modify users follow the same blank-to-null rule, so a blank user
                ' name becomes a null parameter rather than an empty string.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateUser, parValue, TableDataType.mailCreateUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateUser, SqlTypes.SqlString.Null, TableDataType.mailCreateUser)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' mailCreateDTime, mailModifyDTime and mailAppointmentDTime share the
                ' mailSentDTime handling: text, or null, paired with a DateTime type entry.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateDTime, parValue, TableDataType.mailCreateDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateDTime, SqlTypes.SqlString.Null, TableDataType.mailCreateDTime)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' As with mailCreateUser, no current-user lookup happens here, and the value is
                ' exactly what the caller passed.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyUser, parValue, TableDataType.mailModifyUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyUser, SqlTypes.SqlString.Null, TableDataType.mailModifyUser)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like the other time builders, this takes a String rather than a DateTime, so the value
    ''' arriving here is already text.
    ''' </summary>
    Public Shared ReadOnly Property mailModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyDTime, parValue, TableDataType.mailModifyDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyDTime, SqlTypes.SqlString.Null, TableDataType.mailModifyDTime)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as mailSentDTime: a blank appointment time is stored as null.
    ''' </summary>
    Public Shared ReadOnly Property mailAppointmentDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAppointmentDTime, parValue, TableDataType.mailAppointmentDTime)
            Else
                ' As in every text builder here, the null branch keeps the same name, so the
                ' parameter list carries the same names whether or not a time was given.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAppointmentDTime, SqlTypes.SqlString.Null, TableDataType.mailAppointmentDTime)
            End If
        End Get
    End Property
#End Region
End Class
End Namespace
