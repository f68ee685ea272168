Imports MyDBTools
Namespace DataModule.mmsSentBox
''' <summary>
''' Typed SqlParameters for the sent-mail table. Apart from the two mailSentNo keys, every builder
''' sends database null in place of an empty value: Nothing or "" for strings, 0 for integers. A
''' caller cannot store an empty string or a zero through these builders.
''' </summary>
Public Class TableDBParameter
    ''' <summary>
    ''' Named "OldmailSentNo" but typed as mailSentNo, so a command can carry this and mailSentNo
    ''' side by side.
    ''' </summary>
    Public Shared ReadOnly Property OldmailSentNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' The parameter name comes from TablePKColNameOld rather than TableColName, while the
            ' data type is borrowed from the mailSentNo column. There is no zero test here, so
            ' OldmailSentNo(0) sends 0 and never null, and negative numbers are also sent as
            ' given.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TablePKColNameOld.OldmailSentNo, parValue, TableDataType.mailSentNo)
        End Get
    End Property

    ''' <summary>
    ''' Passes 0 unchanged; only the key parameters skip the null conversion.
    ''' </summary>
    Public Shared ReadOnly Property mailSentNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' The name is taken from TableColName.mailSentNo. No test of any kind is made on the
            ' value, so a negative number goes through as given, just as 0 does.
            Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentNo, parValue, TableDataType.mailSentNo)
        End Get
    End Property

    ''' <summary>
    ''' For an Integer, "&lt;&gt; Nothing" means "&lt;&gt; 0". mailYear(0) yields null, and any
    ''' other value is sent as given.
    ''' </summary>
    Public Shared ReadOnly Property mailYear(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Only zero is tested. For example, mailYear(-3) is sent as -3 and mailYear(2) as 2,
            ' and no range check is made here before the Integer reaches GetSqlParameter.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailYear, parValue, TableDataType.mailYear)
            Else
                ' The null comes as an SqlInt16 null, while the other branch passes the plain
                ' Integer. Both branches use the same name and TableDataType.mailYear, so only the
                ' value differs between them.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailYear, Data.SqlTypes.SqlInt16.Null, TableDataType.mailYear)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as mailYear: mailNo(0) yields null, mailNo(15) yields 15.
    ''' </summary>
    Public Shared ReadOnly Property mailNo(ByVal parValue As Integer) As SqlClient.SqlParameter
        Get
            ' Zero is the only value mapped to null here. mailNo(-1) is sent as -1, and mailNo(1)
            ' as 1.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailNo, parValue, TableDataType.mailNo)
            Else
                ' This mirrors the mailYear null branch and uses the same SqlInt16 null, with the
                ' name and data type taken from the mailNo entries.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailNo, Data.SqlTypes.SqlInt16.Null, TableDataType.mailNo)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every string builder below repeats this pattern: one test for Nothing or empty, then the
    ''' text goes to GetSqlParameter untouched. No trimming or length check is done, so mailFrom(" x
    ''' ") is sent with both spaces, while mailFrom("") and mailFrom(Nothing) give null.
    ''' </summary>
    Public Shared ReadOnly Property mailFrom(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Comparing a String with Nothing treats Nothing as "", so a missing sender and an
            ' empty sender both become null.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailFrom, parValue, TableDataType.mailFrom)
            Else
                ' SqlString.Null gives the parameter an explicit database null value, so the
                ' command receives null instead of an empty string.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailFrom, Data.SqlTypes.SqlString.Null, TableDataType.mailFrom)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailTo(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Recipient lists go out as VarChar, so characters outside the server code page may
            ' not survive.
            If parValue <> Nothing Then
                ' The whole string is sent as one value. Nothing here splits, counts or validates
                ' its content.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailTo, parValue, TableDataType.mailTo)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailTo, Data.SqlTypes.SqlString.Null, TableDataType.mailTo)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailCC(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' This follows the same null rule as mailFrom: mailCC("") and mailCC(Nothing) both
            ' give null, while any other text, even a single space, is passed on unchanged.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCC, parValue, TableDataType.mailCC)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCC, Data.SqlTypes.SqlString.Null, TableDataType.mailCC)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailBCC(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' A blank BCC value becomes null, the same as the other recipient fields above.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailBCC, parValue, TableDataType.mailBCC)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailBCC, Data.SqlTypes.SqlString.Null, TableDataType.mailBCC)
            End If
        End Get
    End Property

    ''' <summary>
    ''' NVarChar keeps Unicode in the subject.
    ''' </summary>
    Public Shared ReadOnly Property mailSubject(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Only the empty test runs here. The subject text is not encoded, trimmed or shortened
            ' by this code, whatever mailSubjectEncoding holds.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubject, parValue, TableDataType.mailSubject)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubject, Data.SqlTypes.SqlString.Null, TableDataType.mailSubject)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailContent(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' An empty body is stored as null, so readers see null rather than "".
            If parValue <> Nothing Then
                ' A non-empty body of any size is handed over whole, and no length limit is
                ' checked before the call.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContent, parValue, TableDataType.mailContent)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContent, Data.SqlTypes.SqlString.Null, TableDataType.mailContent)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailAddrReply(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Non-empty text is passed as is, so a value of only spaces is stored as spaces,
                ' not as null.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAddrReply, parValue, TableDataType.mailAddrReply)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAddrReply, Data.SqlTypes.SqlString.Null, TableDataType.mailAddrReply)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailContentFormat(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' To this code the format is free text. No allowed set of values is enforced, so
                ' any non-empty string is sent.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentFormat, parValue, TableDataType.mailContentFormat)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentFormat, Data.SqlTypes.SqlString.Null, TableDataType.mailContentFormat)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailContentEncoding(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' As with the format builder, the encoding name is not checked; only the
                ' empty-to-null rule applies.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentEncoding, parValue, TableDataType.mailContentEncoding)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailContentEncoding, Data.SqlTypes.SqlString.Null, TableDataType.mailContentEncoding)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSubjectEncoding(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' This value is built on its own, apart from mailSubject; nothing here derives it
                ' from the subject or checks it against the subject.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubjectEncoding, parValue, TableDataType.mailSubjectEncoding)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSubjectEncoding, Data.SqlTypes.SqlString.Null, TableDataType.mailSubjectEncoding)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A string, not a Boolean; any non-empty text is sent as given.
    ''' </summary>
    Public Shared ReadOnly Property mailReadNotification(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' For example, "0" and "False" are non-empty and are sent as written, not as null.
            ' Only an empty or missing string gives null.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailReadNotification, parValue, TableDataType.mailReadNotification)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailReadNotification, Data.SqlTypes.SqlString.Null, TableDataType.mailReadNotification)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailAttachmentCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' A non-empty code is sent as given, and nothing in this builder checks what the
                ' code refers to.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAttachmentCode, parValue, TableDataType.mailAttachmentCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailAttachmentCode, Data.SqlTypes.SqlString.Null, TableDataType.mailAttachmentCode)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Also a string; an empty value becomes null, not a default priority.
    ''' </summary>
    Public Shared ReadOnly Property mailPriority(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' For example, mailPriority("") gives null while mailPriority("1") sends "1"; no
            ' numeric conversion happens here.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailPriority, parValue, TableDataType.mailPriority)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailPriority, Data.SqlTypes.SqlString.Null, TableDataType.mailPriority)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailDeliveryNotification(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' As with mailReadNotification, the flag is text, so only empty or missing input
                ' maps to null and any other string is kept.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDeliveryNotification, parValue, TableDataType.mailDeliveryNotification)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDeliveryNotification, Data.SqlTypes.SqlString.Null, TableDataType.mailDeliveryNotification)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailGroupCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' A non-empty group code passes through unchanged, with no trimming.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailGroupCode, parValue, TableDataType.mailGroupCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailGroupCode, Data.SqlTypes.SqlString.Null, TableDataType.mailGroupCode)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailDataSourCode(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' Empty and missing codes become null; any other code is passed on exactly as
                ' given.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDataSourCode, parValue, TableDataType.mailDataSourCode)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailDataSourCode, Data.SqlTypes.SqlString.Null, TableDataType.mailDataSourCode)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSentIP(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' The text is not parsed or checked as an address. Any non-empty string is sent,
                ' including one with surrounding spaces.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentIP, parValue, TableDataType.mailSentIP)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentIP, Data.SqlTypes.SqlString.Null, TableDataType.mailSentIP)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSentUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' The same empty-to-null rule applies as in mailCreateUser and mailModifyUser, so
                ' all three user columns treat "" the same way.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentUser, parValue, TableDataType.mailSentUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentUser, Data.SqlTypes.SqlString.Null, TableDataType.mailSentUser)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailSentDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' The value arrives as a string but the parameter type is DateTime. An empty string
            ' becomes null instead of being passed on as text.
            If parValue <> Nothing Then
                ' No parsing or format check is done here. The non-empty string goes to
                ' GetSqlParameter unchanged, so a badly formed date is not caught by this builder.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentDTime, parValue, TableDataType.mailSentDTime)
            Else
                ' A string-typed null is used here, as in the other string builders, while the
                ' declared type still comes from TableDataType.mailSentDTime.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailSentDTime, Data.SqlTypes.SqlString.Null, TableDataType.mailSentDTime)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Null replaces an empty creator name. Whitespace-only text is not empty and is sent
            ' as given.
            If parValue <> Nothing Then
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateUser, parValue, TableDataType.mailCreateUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateUser, Data.SqlTypes.SqlString.Null, TableDataType.mailCreateUser)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailCreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            ' Same rule as mailSentDTime: an empty string becomes null.
            If parValue <> Nothing Then
                ' mailCreateDTime("") and mailCreateDTime(Nothing) both yield null; any other text
                ' is passed on without parsing.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateDTime, parValue, TableDataType.mailCreateDTime)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailCreateDTime, Data.SqlTypes.SqlString.Null, TableDataType.mailCreateDTime)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' A user name made only of whitespace is kept as given, just as in mailCreateUser,
                ' because only the empty string counts as missing.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyUser, parValue, TableDataType.mailModifyUser)
            Else
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyUser, Data.SqlTypes.SqlString.Null, TableDataType.mailModifyUser)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property mailModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
        Get
            If parValue <> Nothing Then
                ' As with the other time builders, a non-empty string is passed on unparsed.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyDTime, parValue, TableDataType.mailModifyDTime)
            Else
                ' Each access calls GetSqlParameter again. The class has no fields and caches
                ' nothing, so any builder can be used for many commands in any order.
                Return MyDBTools.DBSQLTool.GetSqlParameter(TableColName.mailModifyDTime, Data.SqlTypes.SqlString.Null, TableDataType.mailModifyDTime)
            End If
        End Get
    End Property

End Class
End Namespace
