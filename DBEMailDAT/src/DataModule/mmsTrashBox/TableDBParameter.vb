Imports System.Data.SqlClient

Namespace DataModule.mmsTrashBox
    ''' <summary>
    ''' Builds SqlParameter objects for mmsTrashBox. Each pairs a TableColName name with its
    ''' TableDataType type. Apart from the two trashNo parameters, zero or empty input is sent as a
    ''' database null, so callers cannot store a real 0 or "" in those columns.
    ''' </summary>
    Public Class TableDBParameter
        ''' <summary>
        ''' Named from TablePKColNameOld but typed as trashNo, so one command can hold this and
        ''' trashNo side by side. Zero is passed as zero.
        ''' </summary>
        Public Shared ReadOnly Property OldtrashNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' The argument goes to GetSqlParameter with no zero test, so 0 or a negative
                ' number reaches the parameter unchanged. Only the source of the name sets this
                ' property apart from trashNo below.
                Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TablePKColNameOld.OldtrashNo, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.trashNo)
            End Get
        End Property
        ''' <summary>
        ''' Key column: the value goes through unchanged, with no null mapping.
        ''' </summary>
        Public Shared ReadOnly Property trashNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' Both key properties read their type from TableDataType.trashNo, so changing that
                ' one entry changes the type of the old key parameter and the current key
                ' parameter together.
                Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.trashNo, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.trashNo)
            End Get
        End Property
        ''' <summary>
        ''' Nothing is kept in the class between calls, and the result depends only on the argument.
        ''' Reads with different values do not affect each other and can happen in any order.
        ''' </summary>
        Public Shared ReadOnly Property mailYear(ByVal parValue As Integer) As SqlParameter
            Get
                ' Zero means "no year" and becomes a null. Since the column is SmallInt, any
                ' non-zero value must lie within -32768 to 32767.
                If parValue <> 0 Then
                    ' Only exact zero is tested, so negative values take this branch too: -1 is
                    ' sent as -1, just as 7 is sent as 7.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailYear, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailYear)
                Else
                    ' The null branch keeps the same column name and the same TableDataType entry
                    ' as the branch above. Only the value object changes, to SqlInt16.Null, so
                    ' callers get one parameter shape either way.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailYear, System.Data.SqlTypes.SqlInt16.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailYear)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The same zero-to-null rule as mailYear applies. Once the parameter is built, a mail
        ''' number of 0 cannot be told apart from no mail number at all.
        ''' </summary>
        Public Shared ReadOnly Property mailNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' Zero becomes a null; any other value goes through as an Int.
                If parValue <> 0 Then
                    ' As an example, mailNo(12) takes this branch and passes 12 with
                    ' TableDataType.mailNo. mailNo(0) skips it and falls through to the null
                    ' branch.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailNo, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailNo)
                Else
                    ' The null object here is SqlInt16.Null, the same one mailYear uses. The type
                    ' argument is TableDataType.mailNo, as in the branch above.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailNo, System.Data.SqlTypes.SqlInt16.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailNo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Every String property from here down has one shape. Both branches use the same
        ''' TableColName and TableDataType entries, and only the value switches between the argument
        ''' and SqlString.Null.
        ''' </summary>
        Public Shared ReadOnly Property mailFrom(ByVal parValue As String) As SqlParameter
            Get
                ' VB compares a String with Nothing as if Nothing were "", so Nothing and "" both
                ' take the null branch. Whitespace-only text is sent as is.
                If parValue <> Nothing Then
                    ' The text is passed exactly as given. Nothing here trims it or checks its
                    ' length, so "x " keeps its trailing blank.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailFrom, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailFrom)
                Else
                    ' As an example, mailFrom(Nothing) and mailFrom("") both reach this line and
                    ' yield a SqlString.Null value, but mailFrom(" ") does not.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailFrom, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailFrom)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Because "" is folded into the null case, no call to this property can produce a
        ''' parameter holding an empty string for this column.
        ''' </summary>
        Public Shared ReadOnly Property mailTo(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null. Any other text is sent to a VarChar column.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailTo, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailTo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailTo, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailTo)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The argument is one string and is not split or checked, so whatever separators it holds
        ''' reach the parameter unchanged.
        ''' </summary>
        Public Shared ReadOnly Property mailCC(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailCC, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailCC)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailCC, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailCC)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailBCC(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' This branch is reached for any string other than Nothing or "", including
                    ' one made only of blanks.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailBCC, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailBCC)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailBCC, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailBCC)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailSubject(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null. Other text goes to an NVarChar column, so Unicode
                ' is kept.
                If parValue <> Nothing Then
                    ' No encoding step is applied here: the String is passed as it is. This
                    ' differs from attContent in mmsSentBoxAttachment, which first turns its text
                    ' into UTF-8 bytes.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSubject, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSubject)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSubject, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSubject)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailContent(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null, so an empty body is stored as null, not as an
                ' empty string.
                If parValue <> Nothing Then
                    ' The whole body goes in one parameter, and no length limit is applied by this
                    ' property.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailContent, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailContent)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailContent, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailContent)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailAddrReply(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' The text is not parsed or checked for form here, so any non-empty string is
                    ' passed on.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailAddrReply, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailAddrReply)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailAddrReply, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailAddrReply)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailContentFormat(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' The format value is free text. It is not compared with a set of known
                    ' values, so any non-empty string reaches the parameter.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailContentFormat, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailContentFormat)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailContentFormat, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailContentFormat)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailContentEncoding(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' As with the format, the encoding name is not checked against a known list
                    ' before it is passed on.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailContentEncoding, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailContentEncoding)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailContentEncoding, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailContentEncoding)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailSubjectEncoding(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' Subject encoding follows the same free-text rule as content encoding. The
                    ' two are separate columns and are set independently.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSubjectEncoding, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSubjectEncoding)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSubjectEncoding, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSubjectEncoding)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The test is on text, not on meaning. "0" or "False" are non-empty, so they are sent as
        ''' given; only Nothing or "" become a null.
        ''' </summary>
        Public Shared ReadOnly Property mailReadNotification(ByVal parValue As String) As SqlParameter
            Get
                ' The flag is taken as text. Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' The flag string goes on exactly as the caller supplies it, with no
                    ' conversion to a Boolean or a number here.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailReadNotification, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailReadNotification)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailReadNotification, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailReadNotification)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailAttachmentCode(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' The code is passed as text, so leading zeros in a value such as "007" are
                    ' kept.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailAttachmentCode, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailAttachmentCode)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailAttachmentCode, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailAttachmentCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Because the argument is a String, "0" counts as non-empty and is sent as "0". This
        ''' differs from the Integer properties above, where 0 becomes a null.
        ''' </summary>
        Public Shared ReadOnly Property mailPriority(ByVal parValue As String) As SqlParameter
            Get
                ' Priority is taken as text, not as a number. Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailPriority, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailPriority)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailPriority, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailPriority)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The same text flag rule as mailReadNotification applies: any non-empty string, whatever
        ''' it says, takes the value branch.
        ''' </summary>
        Public Shared ReadOnly Property mailDeliveryNotification(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailDeliveryNotification, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailDeliveryNotification)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailDeliveryNotification, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailDeliveryNotification)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailGroupCode(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' The group code is passed as text with no trimming, so "A" and "A " yield
                    ' different parameter values.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailGroupCode, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailGroupCode)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailGroupCode, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailGroupCode)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailDataSourCode(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    ' The value is sent unchanged. This property does not look it up or check it
                    ' against any other table.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailDataSourCode, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailDataSourCode)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailDataSourCode, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailDataSourCode)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The address is handled as plain text and is not parsed, so this property neither checks
        ''' nor rewrites its form.
        ''' </summary>
        Public Shared ReadOnly Property mailSentIP(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSentIP, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSentIP)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSentIP, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSentIP)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailSentUser(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null. Other text goes to an NVarChar column.
                If parValue <> Nothing Then
                    ' The user text is passed as given, with no case folding or trimming.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSentUser, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSentUser)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSentUser, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSentUser)
                End If
            End Get
        End Property
        ''' <summary>
        ''' No parsing happens in this property. The text goes on exactly as given, so its date
        ''' format is left to the caller and to what GetSqlParameter and the database accept.
        ''' </summary>
        Public Shared ReadOnly Property mailSentDTime(ByVal parValue As String) As SqlParameter
            Get
                ' The column is DateTime but the argument is a String. An empty string is no valid
                ' DateTime, so Nothing or "" sends a null instead.
                If parValue <> Nothing Then
                    ' The String itself, not a DateTime, is the value handed over, paired with the
                    ' DateTime type from TableDataType.mailSentDTime.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSentDTime, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSentDTime)
                Else
                    ' The null object is SqlString.Null, the same one the text columns use, while
                    ' the type argument stays TableDataType.mailSentDTime.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailSentDTime, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailSentDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This property, mailModifyUser and mailSentUser all take user text under the same
        ''' Nothing-or-empty rule, so a blank user name is stored as null in each.
        ''' </summary>
        Public Shared ReadOnly Property mailCreateUser(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailCreateUser, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailCreateUser)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailCreateUser, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailCreateUser)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailCreateDTime(ByVal parValue As String) As SqlParameter
            Get
                ' DateTime column fed from a String. Nothing or "" sends a null rather than an
                ' empty string.
                If parValue <> Nothing Then
                    ' As with mailSentDTime, the unparsed String is the value passed for this
                    ' DateTime-typed parameter.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailCreateDTime, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailCreateDTime)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailCreateDTime, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailCreateDTime)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The modify fields mirror the create fields: one user text and one time text, each nulled
        ''' on Nothing or "".
        ''' </summary>
        Public Shared ReadOnly Property mailModifyUser(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailModifyUser, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailModifyUser)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailModifyUser, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailModifyUser)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailModifyDTime(ByVal parValue As String) As SqlParameter
            Get
                ' DateTime column fed from a String. Nothing or "" sends a null rather than an
                ' empty string.
                If parValue <> Nothing Then
                    ' As an example, mailModifyDTime("x") takes this branch and passes "x"
                    ' unchanged. Whether such text is accepted as a time is not decided here.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailModifyDTime, parValue, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailModifyDTime)
                Else
                    ' This is the last property in the class, and it ends with the same pattern as
                    ' the others: SqlString.Null with the column's own TableDataType entry.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsTrashBox.TableColName.mailModifyDTime, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsTrashBox.TableDataType.mailModifyDTime)
                End If
            End Get
        End Property
    End Class
End Namespace
