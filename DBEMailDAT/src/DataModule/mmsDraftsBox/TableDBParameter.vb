' Builds SqlParameter objects for the drafts-box table, with one shared property per column plus
' one for the prior key value. Each property takes the value as its argument and passes
' DBSQLTool.GetSqlParameter three things: the column name from TableColName, the value, and the
' SqlDbType from the same-named member of TableDataType. Name and type therefore stay in step
' through those two classes. String columns turn an absent value into SqlString.Null, so the
' column gets a database null instead of text.
Imports System.Data.SqlClient
Imports MyDBTools

Namespace DataModule.mmsDraftsBox
    Public Class TableDBParameter
        ''' <summary>
        ''' The name comes from TablePKColNameOld, so the parameter is called OlddraftsNo, but the
        ''' type comes from TableDataType.draftsNo (Int). One command can then carry a key's earlier
        ''' value and a new draftsNo value under two different names.
        ''' </summary>
        Public Shared ReadOnly Property OlddraftsNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TablePKColNameOld.OlddraftsNo, parValue, TableDataType.draftsNo)
            End Get
        End Property

        ''' <summary>
        ''' Integer arguments have no null branch: 0 is sent as the number 0, so this property
        ''' cannot express a missing key.
        ''' </summary>
        Public Shared ReadOnly Property draftsNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return DBSQLTool.GetSqlParameter(TableColName.draftsNo, parValue, TableDataType.draftsNo)
            End Get
        End Property


        ''' <summary>
        ''' In Visual Basic, comparing a String with Nothing by = is true both for Nothing and for
        ''' "". An empty sender such as "" therefore becomes SqlString.Null just as Nothing does.
        ''' Only a string with at least one character, such as "a" or " ", takes the Else branch and
        ''' is sent as VarChar.
        ''' </summary>
        Public Shared ReadOnly Property mailFrom(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    ' SqlString.Null is passed rather than Nothing, so the parameter holds an
                    ' explicit database null while still taking its VarChar type from
                    ' TableDataType.mailFrom.
                    Return DBSQLTool.GetSqlParameter(TableColName.mailFrom, System.Data.SqlTypes.SqlString.Null, TableDataType.mailFrom)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailFrom, parValue, TableDataType.mailFrom)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Same empty-to-null rule as mailFrom: a recipient list of "" reaches the database as
        ''' null, never as an empty string.
        ''' </summary>
        Public Shared ReadOnly Property mailTo(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailTo, System.Data.SqlTypes.SqlString.Null, TableDataType.mailTo)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailTo, parValue, TableDataType.mailTo)
                End If
            End Get
        End Property


        ''' <summary>
        ''' CC follows the mailTo pattern and is paired with VarChar; a blank CC list is written as
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property mailCC(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailCC, System.Data.SqlTypes.SqlString.Null, TableDataType.mailCC)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailCC, parValue, TableDataType.mailCC)
                End If
            End Get
        End Property


        ''' <summary>
        ''' BCC is handled exactly like CC, so a draft with no hidden recipients stores null here.
        ''' </summary>
        Public Shared ReadOnly Property mailBCC(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailBCC, System.Data.SqlTypes.SqlString.Null, TableDataType.mailBCC)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailBCC, parValue, TableDataType.mailBCC)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Subject is paired with NVarChar, so Unicode text passes unchanged; the check below still
        ''' turns an empty subject into null.
        ''' </summary>
        Public Shared ReadOnly Property mailSubject(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSubject, System.Data.SqlTypes.SqlString.Null, TableDataType.mailSubject)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSubject, parValue, TableDataType.mailSubject)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The body shares the subject's NVarChar pairing. No size is given here, so only name,
        ''' value and type reach DBSQLTool.
        ''' </summary>
        Public Shared ReadOnly Property mailContent(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailContent, System.Data.SqlTypes.SqlString.Null, TableDataType.mailContent)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailContent, parValue, TableDataType.mailContent)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The reply address is VarChar like the other address columns; both "" and Nothing become
        ''' null.
        ''' </summary>
        Public Shared ReadOnly Property mailAddrReply(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailAddrReply, System.Data.SqlTypes.SqlString.Null, TableDataType.mailAddrReply)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailAddrReply, parValue, TableDataType.mailAddrReply)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Format, content encoding and subject encoding are plain VarChar strings, stored as
        ''' given, with the same empty-to-null rule.
        ''' </summary>
        Public Shared ReadOnly Property mailContentFormat(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailContentFormat, System.Data.SqlTypes.SqlString.Null, TableDataType.mailContentFormat)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailContentFormat, parValue, TableDataType.mailContentFormat)
                End If
            End Get
        End Property


        Public Shared ReadOnly Property mailContentEncoding(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailContentEncoding, System.Data.SqlTypes.SqlString.Null, TableDataType.mailContentEncoding)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailContentEncoding, parValue, TableDataType.mailContentEncoding)
                End If
            End Get
        End Property


        Public Shared ReadOnly Property mailSubjectEncoding(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSubjectEncoding, System.Data.SqlTypes.SqlString.Null, TableDataType.mailSubjectEncoding)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSubjectEncoding, parValue, TableDataType.mailSubjectEncoding)
                End If
            End Get
        End Property


        ''' <summary>
        ''' mailReadNotification is taken as a String, not a Boolean, so whatever text flag the
        ''' caller uses is sent as VarChar; Nothing or "" means null.
        ''' </summary>
        Public Shared ReadOnly Property mailReadNotification(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailReadNotification, System.Data.SqlTypes.SqlString.Null, TableDataType.mailReadNotification)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailReadNotification, parValue, TableDataType.mailReadNotification)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The attachment code is plain text here; this property does not check it against any
        ''' attachment rows.
        ''' </summary>
        Public Shared ReadOnly Property mailAttachmentCode(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailAttachmentCode, System.Data.SqlTypes.SqlString.Null, TableDataType.mailAttachmentCode)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailAttachmentCode, parValue, TableDataType.mailAttachmentCode)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Priority is taken as a String and typed VarChar, so any numeric meaning is left to the
        ''' caller.
        ''' </summary>
        Public Shared ReadOnly Property mailPriority(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailPriority, System.Data.SqlTypes.SqlString.Null, TableDataType.mailPriority)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailPriority, parValue, TableDataType.mailPriority)
                End If
            End Get
        End Property


        ''' <summary>
        ''' mailDeliveryNotification mirrors mailReadNotification: a String argument, the VarChar
        ''' type, and null when empty.
        ''' </summary>
        Public Shared ReadOnly Property mailDeliveryNotification(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailDeliveryNotification, System.Data.SqlTypes.SqlString.Null, TableDataType.mailDeliveryNotification)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailDeliveryNotification, parValue, TableDataType.mailDeliveryNotification)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Group and data-source codes are VarChar text; the data-source member keeps its
        ''' TableColName spelling, mailDataSourCode.
        ''' </summary>
        Public Shared ReadOnly Property mailGroupCode(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailGroupCode, System.Data.SqlTypes.SqlString.Null, TableDataType.mailGroupCode)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailGroupCode, parValue, TableDataType.mailGroupCode)
                End If
            End Get
        End Property


        Public Shared ReadOnly Property mailDataSourCode(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailDataSourCode, System.Data.SqlTypes.SqlString.Null, TableDataType.mailDataSourCode)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailDataSourCode, parValue, TableDataType.mailDataSourCode)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The sender IP is passed as text without any validation, so this property accepts any
        ''' notation the caller supplies.
        ''' </summary>
        Public Shared ReadOnly Property mailSentIP(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSentIP, System.Data.SqlTypes.SqlString.Null, TableDataType.mailSentIP)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSentIP, parValue, TableDataType.mailSentIP)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The user columns (sent, create, modify) are paired with NVarChar, so user names
        ''' containing Unicode characters are kept.
        ''' </summary>
        Public Shared ReadOnly Property mailSentUser(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSentUser, System.Data.SqlTypes.SqlString.Null, TableDataType.mailSentUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSentUser, parValue, TableDataType.mailSentUser)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The argument is a String while TableDataType.mailSentDTime is DateTime, so the text must
        ''' represent a date-time when the command runs. An empty string avoids that because it
        ''' becomes SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property mailSentDTime(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSentDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.mailSentDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailSentDTime, parValue, TableDataType.mailSentDTime)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Creator name, sent as NVarChar, and null when empty.
        ''' </summary>
        Public Shared ReadOnly Property mailCreateUser(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailCreateUser, System.Data.SqlTypes.SqlString.Null, TableDataType.mailCreateUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailCreateUser, parValue, TableDataType.mailCreateUser)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Creation time follows the mailSentDTime rule: date-time text under a DateTime type, with
        ''' "" or Nothing sent as null.
        ''' </summary>
        Public Shared ReadOnly Property mailCreateDTime(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailCreateDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.mailCreateDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailCreateDTime, parValue, TableDataType.mailCreateDTime)
                End If
            End Get
        End Property


        ''' <summary>
        ''' The modifier name mirrors mailCreateUser.
        ''' </summary>
        Public Shared ReadOnly Property mailModifyUser(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailModifyUser, System.Data.SqlTypes.SqlString.Null, TableDataType.mailModifyUser)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailModifyUser, parValue, TableDataType.mailModifyUser)
                End If
            End Get
        End Property


        ''' <summary>
        ''' Modification time is another String argument under a DateTime type, sent as null when
        ''' empty.
        ''' </summary>
        Public Shared ReadOnly Property mailModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailModifyDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.mailModifyDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailModifyDTime, parValue, TableDataType.mailModifyDTime)
                End If
            End Get
        End Property


        ''' <summary>
        ''' mailAppointmentDTime is the last of the four DateTime columns. An empty string here is
        ''' sent as null, so no time is supplied for the appointment.
        ''' </summary>
        Public Shared ReadOnly Property mailAppointmentDTime(ByVal parValue As String) As SqlParameter
            Get
                If (parValue = Nothing) Then
                    Return DBSQLTool.GetSqlParameter(TableColName.mailAppointmentDTime, System.Data.SqlTypes.SqlString.Null, TableDataType.mailAppointmentDTime)
                Else
                    Return DBSQLTool.GetSqlParameter(TableColName.mailAppointmentDTime, parValue, TableDataType.mailAppointmentDTime)
                End If
            End Get
        End Property

    End Class
End Namespace
