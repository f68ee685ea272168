Imports System.Data.SqlClient

Namespace DataModule.mmsTrashBox
    '檔案內容：資料表【mmsTrashBox】之欄位的 SQL Server 資料型別
    Public Class TableDataType

'********************************************************************************************
'欄位定義SqlDbType.
'********************************************************************************************

        Public Shared ReadOnly Property trashNo() As SqlDbType
            Get
                ' TableDBParameter reads these types, so a change here changes every parameter
                ' built for that column. trashNo is a 32-bit Int.
                Return SqlDbType.Int
            End Get
        End Property

        ''' <summary>
        ''' Each property in this class is Shared and ReadOnly and returns one fixed SqlDbType
        ''' member. A caller reads it as TableDataType.mailYear with no instance, no setup and no
        ''' order of calls, and the result never varies between calls.
        ''' </summary>
        Public Shared ReadOnly Property mailYear() As SqlDbType
            Get
                ' SmallInt holds -32768 to 32767. TableDBParameter.mailYear takes an Integer, so
                ' larger values do not fit.
                Return SqlDbType.SmallInt
            End Get
        End Property

        ''' <summary>
        ''' mailNo returns Int, the same as trashNo, so both columns hold whole numbers from
        ''' -2,147,483,648 to 2,147,483,647, and a value outside that range cannot be sent as this
        ''' type.
        ''' </summary>
        Public Shared ReadOnly Property mailNo() As SqlDbType
            Get
                Return SqlDbType.Int
            End Get
        End Property

        Public Shared ReadOnly Property mailFrom() As SqlDbType
            Get
                ' The address columns are VarChar, not NVarChar, unlike the subject and body.
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' mailTo, mailCC and mailBCC share VarChar with mailFrom. A VarChar value is stored in the
        ''' column's code page, so a character that code page lacks may be replaced rather than
        ''' kept.
        ''' </summary>
        Public Shared ReadOnly Property mailTo() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailCC() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailBCC() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailSubject() As SqlDbType
            Get
                ' NVarChar keeps Unicode in the subject.
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailContent() As SqlDbType
            Get
                ' NVarChar keeps Unicode in the body.
                Return SqlDbType.NVarChar
            End Get
        End Property

        ''' <summary>
        ''' mailAddrReply also returns VarChar, so reply addresses follow the same non-Unicode rule
        ''' as the other address columns.
        ''' </summary>
        Public Shared ReadOnly Property mailAddrReply() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' From mailContentFormat through mailSentIP every getter returns VarChar, but each returns
        ''' its own literal, so changing one column's type means editing only that getter.
        ''' </summary>
        Public Shared ReadOnly Property mailContentFormat() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailContentEncoding() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailSubjectEncoding() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailReadNotification() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailAttachmentCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailPriority() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailDeliveryNotification() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailGroupCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        ''' <summary>
        ''' The name mailDataSourCode is kept as it stands, and callers must use this exact spelling
        ''' to get the type.
        ''' </summary>
        Public Shared ReadOnly Property mailDataSourCode() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailSentIP() As SqlDbType
            Get
                Return SqlDbType.VarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailSentUser() As SqlDbType
            Get
                ' User names are NVarChar, while mailSentIP above is VarChar.
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailSentDTime() As SqlDbType
            Get
                ' DateTime, although TableDBParameter takes this value as a String. The same holds
                ' for mailCreateDTime and mailModifyDTime.
                Return SqlDbType.DateTime
            End Get
        End Property

        ''' <summary>
        ''' mailCreateUser and mailModifyUser match mailSentUser as NVarChar, so all three user
        ''' columns keep Unicode names alike.
        ''' </summary>
        Public Shared ReadOnly Property mailCreateUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        ''' <summary>
        ''' SqlDbType.DateTime rounds the time part to steps of .000, .003 or .007 seconds, so a
        ''' stored value may differ slightly from the one sent. mailSentDTime and mailModifyDTime
        ''' round the same way.
        ''' </summary>
        Public Shared ReadOnly Property mailCreateDTime() As SqlDbType
            Get
                Return SqlDbType.DateTime
            End Get
        End Property

        Public Shared ReadOnly Property mailModifyUser() As SqlDbType
            Get
                Return SqlDbType.NVarChar
            End Get
        End Property

        Public Shared ReadOnly Property mailModifyDTime() As SqlDbType
            Get
                ' mailModifyDTime is the last column type here. Nothing in the class enumerates
                ' the columns, so a column added to the table needs its own getter written in this
                ' class.
                Return SqlDbType.DateTime
            End Get
        End Property

    End Class
End Namespace
