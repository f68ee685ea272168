' Reads and writes rows of the mmsDraftsBox table through SQL text built here and the DBSQLTool
' helpers. GetSelectSql assembles every query, and the select helpers pass it their own select
' lists, where fragments and order text before filling a DataTable named after the table.
' InsertData, UpdateData and DeleteData wrap column values with TableDBParameter, hand them with
' the matching SQL from GetInsertSql, GetEditSql or GetDeleteSql to CheckConnection, and then run
' the command. Connection, command and transaction are passed ByRef so a call can join a caller's
' transaction; when CheckConnection returns True the method commits, rolls back and closes them
' itself. AutoUpdateDataToDBSrv writes whole DataTables or DataSets through SqlDmlPreparation,
' using each table's TableName as the target.
Imports DB.EMail.DAT.DataModule.mmsDraftsBox
Imports System.Data.SqlClient
Imports MyTools
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyAutoUpdateDBData
Imports MyDataTableTool

Namespace DAL
''' <summary>
''' Every member is Shared and the class keeps no fields, so calls share state only through the
''' SqlConnection, SqlTransaction and SqlCommand objects that callers pass in.
''' </summary>
Public Class MmsDraftsBox

#Region " Structure "
    '    CREATE TABLE [dbo].[mmsDraftsBox](
    '	[draftsNo] [int] IDENTITY(1,1) NOT FOR REPLICATION NOT NULL,
    '	[mailFrom] [nvarchar](1024) NULL,
    '	[mailTo] [ntext] Null,
    '	[mailCC] [ntext] NULL,
    '	[mailBCC] [ntext] NULL,
    '	[mailSubject] [nvarchar](1024) NULL,
    '	[mailContent] [ntext] NULL,
    '	[mailAddrReply] [nvarchar](1024) NULL,
    '	[mailContentFormat] [nvarchar](1024) NULL,
    '	[mailContentEncoding] [nvarchar](1024) NULL,
    '	[mailSubjectEncoding] [nvarchar](1024) NULL,
    '	[mailReadNotification] [nvarchar](1024) NULL,
    '	[mailAttachmentCode] [nvarchar](1024) NULL,
    '	[mailPriority] [nvarchar](1024) NULL,
    '	[mailDeliveryNotification] [datetime] NULL,
    '	[mailGroupCode] [nvarchar](1024) NULL,
    '	[mailDataSourCode] [nvarchar](1024) NULL,
    '	[mailSentIP] [nvarchar](1024) NULL,
    '	[mailSentUser] [nvarchar](1024) NULL,
    '	[mailSentDTime] [datetime] NULL,
    '	[mailCreateUser] [nvarchar](1024) NULL,
    '	[mailCreateDTime] [datetime] NULL,
    '	[mailModifyUser] [nvarchar](1024) NULL,
    '	[mailModifyDTime] [datetime] NULL,
    '	[mailAppointmentDTime] [datetime] NULL,
    ')
#End Region

#Region " Custom Data Access "
    'Table Name (5) :mmsDraftsBox
    Public Shared Function GetDeleteSql() As String
        'Main SQL For Delete Command
        Dim strSql As String = _
 " Update mmsDraftsBox Set " & vbCrLf & _
 "mailModifyUser = @parmailModifyUser" & vbCrLf & _
 ", mailModifyDTime = @parmailModifyDTime" & vbCrLf & _
 " Where 1=1 " & vbCrLf & _
 " And draftsNo = @pardraftsNo" & vbCrLf & _
 "; " & vbCrLf & _
 " Delete From  MmsDraftsBox" & vbCrLf & _
 " Where 1=1 " & vbCrLf & _
 " And draftsNo = @pardraftsNo" & vbCrLf & _
 "; "
        ' The batch first stamps mailModifyUser and mailModifyDTime on the row and then deletes
        ' that same row, both matched on @pardraftsNo, all in one command text; DeleteData
        ' supplies exactly these three parameters. The "Where 1=1" lets every condition be written
        ' with a leading "And".
        Return strSql
    End Function


    'Table Name (4) :MmsDraftsBox
    Public Shared Function GetEditSql() As String
        'Main SQL For Update Command
        Dim strSql As String = _
 " Update MmsDraftsBox Set " & vbCrLf & _
 "               mailFrom = @parmailFrom, mailTo = @parmailTo " & vbCrLf & _
 ", mailCC = @parmailCC, mailBCC = @parmailBCC " & vbCrLf & _
 ", mailSubject = @parmailSubject, mailContent = @parmailContent " & vbCrLf & _
 ", mailAddrReply = @parmailAddrReply, mailContentFormat = @parmailContentFormat " & vbCrLf & _
 ", mailContentEncoding = @parmailContentEncoding, mailSubjectEncoding = @parmailSubjectEncoding " & vbCrLf & _
 ", mailReadNotification = @parmailReadNotification, mailAttachmentCode = @parmailAttachmentCode " & vbCrLf & _
 ", mailPriority = @parmailPriority, mailDeliveryNotification = @parmailDeliveryNotification " & vbCrLf & _
 ", mailGroupCode = @parmailGroupCode, mailDataSourCode = @parmailDataSourCode " & vbCrLf & _
 ", mailSentIP = @parmailSentIP, mailSentUser = @parmailSentUser " & vbCrLf & _
 ", mailSentDTime = @parmailSentDTime, mailCreateUser = @parmailCreateUser " & vbCrLf & _
 ", mailCreateDTime = @parmailCreateDTime, mailModifyUser = @parmailModifyUser " & vbCrLf & _
 ", mailModifyDTime = @parmailModifyDTime, mailAppointmentDTime = @parmailAppointmentDTime " & vbCrLf & _
 "    Where 1=1 " & vbCrLf & _
 "                And draftsNo = @parOlddraftsNo" & vbCrLf
        ' draftsNo is an IDENTITY column and is absent from the Set list; the row is found through
        ' @parOlddraftsNo, which UpdateData fills with the old key or, when none is given, with
        ' the same draftsNo. Every other column is assigned, so a value left at Nothing in
        ' UpdateData is written as whatever TableDBParameter makes of Nothing rather than keeping
        ' the stored value.
        Return strSql
    End Function

    'Table Name (2) :MmsDraftsBox
    Public Shared Function GetInsertSql() As String
        'Main SQL For Insert Command
        Dim strSql As String = _
 " Insert Into MmsDraftsBox ( " & vbCrLf & _
 "mailFrom , mailTo , mailCC" & vbCrLf & _
 " , mailBCC , mailSubject , mailContent" & vbCrLf & _
 " , mailAddrReply , mailContentFormat , mailContentEncoding" & vbCrLf & _
 " , mailSubjectEncoding , mailReadNotification , mailAttachmentCode" & vbCrLf & _
 " , mailPriority , mailDeliveryNotification , mailGroupCode" & vbCrLf & _
 " , mailDataSourCode , mailSentIP , mailSentUser" & vbCrLf & _
 " , mailSentDTime , mailCreateUser , mailCreateDTime" & vbCrLf & _
 " , mailModifyUser , mailModifyDTime , mailAppointmentDTime" & vbCrLf & _
 "                                  ) Values (" & vbCrLf & _
 "@parmailFrom , @parmailTo , @parmailCC" & vbCrLf & _
 " , @parmailBCC , @parmailSubject , @parmailContent" & vbCrLf & _
 " , @parmailAddrReply , @parmailContentFormat , @parmailContentEncoding" & vbCrLf & _
 " , @parmailSubjectEncoding , @parmailReadNotification , @parmailAttachmentCode" & vbCrLf & _
 " , @parmailPriority , @parmailDeliveryNotification , @parmailGroupCode" & vbCrLf & _
 " , @parmailDataSourCode , @parmailSentIP , @parmailSentUser" & vbCrLf & _
 " , @parmailSentDTime , @parmailCreateUser , @parmailCreateDTime" & vbCrLf & _
 " , @parmailModifyUser , @parmailModifyDTime , @parmailAppointmentDTime" & vbCrLf & _
 "                            )"
        ' The column list leaves out draftsNo, so the database assigns it from the identity seed;
        ' the appended statement then copies IDENT_CURRENT('MmsDraftsBox'), the table's last
        ' generated identity value, into @parNewdraftsNo, the parameter InsertData adds with a
        ' starting value of 0.
        strSql &= " ; Select @parNewdraftsNo =IDENT_CURRENT('MmsDraftsBox') "
        Return strSql
    End Function

    'Table Name (1) :mmsDraftsBox
    Public Shared Function GetSelectSql(Optional ByVal pardraftsNo As Integer = Nothing, _
                                          Optional ByVal parSelectTxt As String = Nothing, _
                                          Optional ByVal parWhereTxt As String = Nothing, _
                                          Optional ByVal parOrderTxt As String = Nothing) As String
        'Main SQL For Select Command
        Dim strSql As String
        ' The query is assembled in a fixed order: select list, From, "Where 1=1", optional key
        ' filter, raw where text, then "Order By" with the caller's order text or column position
        ' 1. For example, pardraftsNo 5 with nothing else gives " Select Top 100 Percent *  From
        ' MmsDraftsBox Where 1=1  And draftsNo =  @pardraftsNo  Order By    1  ". So parSelectTxt
        ' must hold the Select clause without From, parWhereTxt must begin with " And", and
        ' parOrderTxt must leave out the words Order By.
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt
        Else
            ' "Top 100 Percent" keeps every row, and "*" returns every column in table order, so
            ' draftsNo is the first column.
            strSql = " Select Top 100 Percent * "
        End If
        strSql &= _
 "  From  MmsDraftsBox" & vbCrLf & _
 "  Where 1=1 " & vbCrLf
        ' pardraftsNo is an Integer, so its Nothing default is 0; a key of 0 adds no filter and
        ' the query returns every row. Whenever the key is non-zero the caller must supply a
        ' matching @pardraftsNo parameter, as GetSelectDT does.
        If pardraftsNo <> Nothing Then
            strSql &= " And draftsNo =  @pardraftsNo"
        End If
        If parWhereTxt <> Nothing Then
            ' The where text is concatenated into the SQL as is, so values in it are parameterized
            ' only if the caller writes them as @names and supplies those parameters through
            ' parParams.
            strSql &= parWhereTxt
        End If
        strSql &= _
 "  Order By  "
        If parOrderTxt <> Nothing Then
            strSql &= parOrderTxt
        Else
            ' Ordering by position 1 sorts by the first selected column, which works for any
            ' select list a caller passes.
            strSql &= _
 "  1  "
        End If
        Return strSql
    End Function

#End Region

#Region " Table function "
    ''' <summary>
    ''' This lowercase name is given to every DataTable returned here; AutoUpdateDataToDBSrv reads a
    ''' table's TableName as its target, so tables filled by this class can be written back without
    ''' renaming.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "mmsDraftsBox"
        End Get
    End Property

    Public Shared Function UpdateData( _
                                  ByVal parDraftsNo As Integer, _
                                   Optional ByVal parMailFrom As String = Nothing, _
               Optional ByVal parMailTo As String = Nothing, _
               Optional ByVal parMailCC As String = Nothing, _
               Optional ByVal parMailBCC As String = Nothing, _
               Optional ByVal parMailSubject As String = Nothing, _
               Optional ByVal parMailContent As String = Nothing, _
               Optional ByVal parMailAddrReply As String = Nothing, _
               Optional ByVal parMailContentFormat As String = Nothing, _
               Optional ByVal parMailContentEncoding As String = Nothing, _
               Optional ByVal parMailSubjectEncoding As String = Nothing, _
               Optional ByVal parMailReadNotification As String = Nothing, _
               Optional ByVal parMailAttachmentCode As String = Nothing, _
               Optional ByVal parMailPriority As String = Nothing, _
               Optional ByVal parMailDeliveryNotification As String = Nothing, _
               Optional ByVal parMailGroupCode As String = Nothing, _
               Optional ByVal parMailDataSourCode As String = Nothing, _
               Optional ByVal parMailSentIP As String = Nothing, _
               Optional ByVal parMailSentUser As String = Nothing, _
               Optional ByVal parMailSentDTime As String = Nothing, _
               Optional ByVal parMailCreateUser As String = Nothing, _
               Optional ByVal parMailCreateDTime As String = Nothing, _
               Optional ByVal parMailModifyUser As String = Nothing, _
               Optional ByVal parMailModifyDTime As String = Nothing, _
               Optional ByVal parMailAppointmentDTime As String = Nothing, _
             Optional ByVal parOldDraftsNo As Integer = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing _
      ) As String
        ' Every column value is wrapped by TableDBParameter, and the whole collection goes with
        ' the edit SQL to CheckConnection, which gets the connection, transaction and command
        ' ByRef and can replace them. A True result means this call owns them: it commits on
        ' success, rolls back on any exception, and in Finally disposes the command and closes the
        ' connection. With False, commit, rollback and closing are left to whoever holds the
        ' transaction. Success returns "Y"; failures surface as exceptions.
        Dim blnNeedClose As Boolean
        Dim pParams As New ParameterCollection
        pParams.Add(TableDBParameter.draftsNo(parDraftsNo))
        ' This is the key used in the Where clause. With no old key (0, the Integer default) the
        ' row is matched by parDraftsNo, so UpdateData(12) updates row 12, while UpdateData(12,
        ' parOldDraftsNo:=7) updates row 7.
        pParams.Add(TableDBParameter.OlddraftsNo(IIf(parOldDraftsNo <> 0, parOldDraftsNo, parDraftsNo)))  'Primary Key
        pParams.Add(TableDBParameter.mailFrom(parMailFrom))
        pParams.Add(TableDBParameter.mailTo(parMailTo))
        pParams.Add(TableDBParameter.mailCC(parMailCC))
        pParams.Add(TableDBParameter.mailBCC(parMailBCC))
        pParams.Add(TableDBParameter.mailSubject(parMailSubject))
        pParams.Add(TableDBParameter.mailContent(parMailContent))
        pParams.Add(TableDBParameter.mailAddrReply(parMailAddrReply))
        pParams.Add(TableDBParameter.mailContentFormat(parMailContentFormat))
        pParams.Add(TableDBParameter.mailContentEncoding(parMailContentEncoding))
        pParams.Add(TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
        pParams.Add(TableDBParameter.mailReadNotification(parMailReadNotification))
        pParams.Add(TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
        pParams.Add(TableDBParameter.mailPriority(parMailPriority))
        pParams.Add(TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
        pParams.Add(TableDBParameter.mailGroupCode(parMailGroupCode))
        pParams.Add(TableDBParameter.mailDataSourCode(parMailDataSourCode))
        pParams.Add(TableDBParameter.mailSentIP(parMailSentIP))
        pParams.Add(TableDBParameter.mailSentUser(parMailSentUser))
        pParams.Add(TableDBParameter.mailSentDTime(parMailSentDTime))
        pParams.Add(TableDBParameter.mailCreateUser(parMailCreateUser))
        pParams.Add(TableDBParameter.mailCreateDTime(parMailCreateDTime))
        pParams.Add(TableDBParameter.mailModifyUser(parMailModifyUser))
        pParams.Add(TableDBParameter.mailModifyDTime(parMailModifyDTime))
        pParams.Add(TableDBParameter.mailAppointmentDTime(parMailAppointmentDTime))
        blnNeedClose = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, pParams, GetEditSql())
        Try
            ' The command's return value is not used; success is judged only by the absence of an
            ' exception.
            DBSQLTool.GetDBVal(parSqlCm)
            If blnNeedClose Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If blnNeedClose Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnNeedClose Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    Public Shared Function InsertData( _
               ByVal parDraftsNo As Integer, _
               Optional ByVal parMailFrom As String = Nothing, _
               Optional ByVal parMailTo As String = Nothing, _
               Optional ByVal parMailCC As String = Nothing, _
               Optional ByVal parMailBCC As String = Nothing, _
               Optional ByVal parMailSubject As String = Nothing, _
               Optional ByVal parMailContent As String = Nothing, _
               Optional ByVal parMailAddrReply As String = Nothing, _
               Optional ByVal parMailContentFormat As String = Nothing, _
               Optional ByVal parMailContentEncoding As String = Nothing, _
               Optional ByVal parMailSubjectEncoding As String = Nothing, _
               Optional ByVal parMailReadNotification As String = Nothing, _
               Optional ByVal parMailAttachmentCode As String = Nothing, _
               Optional ByVal parMailPriority As String = Nothing, _
               Optional ByVal parMailDeliveryNotification As String = Nothing, _
               Optional ByVal parMailGroupCode As String = Nothing, _
               Optional ByVal parMailDataSourCode As String = Nothing, _
               Optional ByVal parMailSentIP As String = Nothing, _
               Optional ByVal parMailSentUser As String = Nothing, _
               Optional ByVal parMailSentDTime As String = Nothing, _
               Optional ByVal parMailCreateUser As String = Nothing, _
               Optional ByVal parMailCreateDTime As String = Nothing, _
               Optional ByVal parMailModifyUser As String = Nothing, _
               Optional ByVal parMailModifyDTime As String = Nothing, _
               Optional ByVal parMailAppointmentDTime As String = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing _
      ) As String
        ' InsertData follows the same ownership pattern as UpdateData: commit, rollback and
        ' closing happen here only when CheckConnection returns True.
        Dim blnNeedClose As Boolean
        Dim pParams As New ParameterCollection
        pParams.Add(TableDBParameter.draftsNo(parDraftsNo))
        pParams.Add(TableDBParameter.mailFrom(parMailFrom))
        pParams.Add(TableDBParameter.mailTo(parMailTo))
        pParams.Add(TableDBParameter.mailCC(parMailCC))
        pParams.Add(TableDBParameter.mailBCC(parMailBCC))
        pParams.Add(TableDBParameter.mailSubject(parMailSubject))
        pParams.Add(TableDBParameter.mailContent(parMailContent))
        pParams.Add(TableDBParameter.mailAddrReply(parMailAddrReply))
        pParams.Add(TableDBParameter.mailContentFormat(parMailContentFormat))
        pParams.Add(TableDBParameter.mailContentEncoding(parMailContentEncoding))
        pParams.Add(TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
        pParams.Add(TableDBParameter.mailReadNotification(parMailReadNotification))
        pParams.Add(TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
        pParams.Add(TableDBParameter.mailPriority(parMailPriority))
        pParams.Add(TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
        pParams.Add(TableDBParameter.mailGroupCode(parMailGroupCode))
        pParams.Add(TableDBParameter.mailDataSourCode(parMailDataSourCode))
        pParams.Add(TableDBParameter.mailSentIP(parMailSentIP))
        pParams.Add(TableDBParameter.mailSentUser(parMailSentUser))
        pParams.Add(TableDBParameter.mailSentDTime(parMailSentDTime))
        pParams.Add(TableDBParameter.mailCreateUser(parMailCreateUser))
        pParams.Add(TableDBParameter.mailCreateDTime(parMailCreateDTime))
        pParams.Add(TableDBParameter.mailModifyUser(parMailModifyUser))
        pParams.Add(TableDBParameter.mailModifyDTime(parMailModifyDTime))
        pParams.Add(TableDBParameter.mailAppointmentDTime(parMailAppointmentDTime))
        ' This Int parameter matches the @parNewdraftsNo target of the trailing statement in
        ' GetInsertSql and starts at 0; the method still returns "Y" rather than this value.
        pParams.Add(DBSQLTool.GetSqlParameter("@parNewdraftsNo", 0, SqlDbType.Int))
        blnNeedClose = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, pParams, GetInsertSql())
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If blnNeedClose Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If blnNeedClose Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnNeedClose Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function
    Public Shared Function DeleteData( _
               ByVal parDraftsNo As Integer, _
               Optional ByVal parMailModifyUser As String = Nothing, _
               Optional ByVal parMailModifyDTime As String = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing _
      ) As Object
        ' Only the key and the two modify fields are needed, matching the three parameters in
        ' GetDeleteSql. The same ownership rule as UpdateData applies, and the result is "Y" typed
        ' as Object.
        Dim blnNeedClose As Boolean
        Dim pParams As New ParameterCollection
        pParams.Add(TableDBParameter.draftsNo(parDraftsNo))
        pParams.Add(TableDBParameter.mailModifyUser(parMailModifyUser))
        pParams.Add(TableDBParameter.mailModifyDTime(parMailModifyDTime))
        blnNeedClose = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans, parSqlCm, pParams, GetDeleteSql())
        Try
            DBSQLTool.GetDBVal(parSqlCm)
            If blnNeedClose Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If blnNeedClose Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If blnNeedClose Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    Public Shared Function GetSelectDT( _
               Optional ByVal parDraftsNo As Integer = Nothing, _
                           Optional ByVal parSelectTxt As String = Nothing, _
                           Optional ByVal parWhereTxt As String = Nothing, _
                                                    Optional ByVal parOrderTxt As String = Nothing, _
             Optional ByRef parParams As ParameterCollection = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing _
      ) As DataTable
        ' A ParameterCollection passed by the caller is used as the same object, so the draftsNo
        ' parameter added below also ends up in the caller's collection; this lets parWhereTxt
        ' refer to the caller's own @ parameters.
        Dim pParams As ParameterCollection = parParams
        If pParams Is Nothing Then
            pParams = New ParameterCollection
        End If
        ' A key of 0 adds no parameter, which matches GetSelectSql adding no key filter for 0.
        If Not (parDraftsNo = Nothing) Then
            pParams.Add(TableDBParameter.draftsNo(parDraftsNo))
        End If
        Dim ResultDT As DataTable
        Try
            Dim strSql As String = GetSelectSql(parDraftsNo, parSelectTxt, parWhereTxt, parOrderTxt)
            ' CreateSqlCommand receives the connection and transaction, so the read can run inside
            ' the caller's transaction; the table is then tagged with TableName for later
            ' write-back.
            ResultDT = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, pParams, Nothing, parSqlCn, parSqlTrans))
            ResultDT.TableName = TableName
            Return ResultDT
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " Auto generation Code "

    Public Shared Function GetEmptyDT() As DataTable
        ' The condition 1=2 is never true, so the query returns the full column set of "Select *"
        ' with no rows, giving a correctly typed table to fill and write back.
        Return GetSelectDT(Nothing, Nothing, " And 1=2 ")
    End Function

    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim ResultDT As New DataTable
        ' Every column, including the key and the datetime columns, is created as a string column.
        ' The list also adds OlddraftsNo, which is not a column of the database table but shares
        ' its name with the old-key parameter UpdateData builds.
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("draftsNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OlddraftsNo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailFrom", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailTo", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCC", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailBCC", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSubject", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContent", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAddrReply", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContentFormat", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContentEncoding", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSubjectEncoding", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailReadNotification", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAttachmentCode", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailPriority", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailDeliveryNotification", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailGroupCode", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailDataSourCode", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentIP", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentUser", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentDTime", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCreateUser", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCreateDTime", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailModifyUser", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailModifyDTime", DataColumnTool.DataColumnDataType.TypeString))
        ResultDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAppointmentDTime", DataColumnTool.DataColumnDataType.TypeString))

        ResultDT.TableName = TableName
        Return ResultDT
    End Function

    Public Shared Function GetPrimaryKeyDataDT( _
               Optional ByVal parDraftsNo As Integer = Nothing, _
                           Optional ByVal parSelectTxt As String = Nothing, _
                           Optional ByVal parWhereTxt As String = Nothing, _
                                                    Optional ByVal parOrderTxt As String = Nothing, _
             Optional ByRef parParams As ParameterCollection = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing _
      ) As DataTable

        ' Parameter handling is the same as in GetSelectDT, but the select list is fixed to "
        ' Select draftsNo", so the result holds only the key column.
        Dim pParams As ParameterCollection = parParams
        If pParams Is Nothing Then
            pParams = New ParameterCollection
        End If
        If Not (parDraftsNo = Nothing) Then
            pParams.Add(TableDBParameter.draftsNo(parDraftsNo))
        End If
        Dim strSql As String = _
 " Select draftsNo"
        Try
            Dim ResultDT As DataTable
            ' GetSelectSql gets the key as well, so a non-zero parDraftsNo adds both the
            ' @pardraftsNo parameter above and the matching filter; 9 yields " Select draftsNo
            ' From  MmsDraftsBox Where 1=1  And draftsNo =  @pardraftsNo  Order By    1  ".
            strSql = GetSelectSql(parDraftsNo, strSql, parWhereTxt, parOrderTxt)
            ResultDT = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSql, pParams, Nothing, parSqlCn, parSqlTrans))
            ResultDT.TableName = TableName
            Return ResultDT
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        'Table variable declarations
        Dim emp As New DataTable
        Dim col As DataColumn
        'primary key column
        col = New DataColumn()
        ' The result is a single Int32 column named after the key, with no rows and no TableName,
        ' built without a database round trip, unlike GetEmptyDT.
        col.ColumnName = TablePKColName.draftsNo
        col.DataType = Type.GetType("System.Int32")
        emp.Columns.Add(col)
        Return emp
    End Function

    Public Shared Function GetNewPKCode( _
                Optional ByVal parDraftsNo As Integer = Nothing, _
              Optional ByRef parSqlCm As SqlCommand = Nothing, _
        Optional ByRef parSqlCn As SqlConnection = Nothing, _
        Optional ByRef parSqlTrans As SqlTransaction = Nothing _
   ) As String
        ' The next key is the current maximum draftsNo plus 1, read through the shared select
        ' builder; a maximum of 41 gives "42". With parDraftsNo set, the filter limits the maximum
        ' to that row, so 7 gives "8" when row 7 exists.
        Dim pParams As New ParameterCollection
        If Not (parDraftsNo = Nothing) Then
            pParams.Add(TableDBParameter.draftsNo(parDraftsNo))
        End If
        Dim strSql As String = _
 " Select Max(draftsNo) As draftsNo"
        Try
            Dim keyVal As String
            ' parSqlCm is handed to CreateSqlCommand together with the connection and transaction,
            ' so the lookup can run in the caller's transaction.
            Dim cm As SqlCommand = DBSQLTool.CreateSqlCommand(GetSelectSql(parDraftsNo, strSql), pParams, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a missing maximum, as on an empty table, into an empty string,
            ' which the next check maps to the first key "1".
            keyVal = DBSQLTool.GetDBVal(cm) & ""
            If keyVal = "" Then
                keyVal = "1"
            Else
                If IsNumeric(keyVal) Then
                    ' CDbl plus 1 yields a Double, and assigning it back to the String keyVal
                    ' turns it into text such as "42".
                    keyVal = CDbl(keyVal) + 1
                Else
                    keyVal = CDbl(keyVal) + 1
                End If
            End If
            Return keyVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function GetSelectDTForDDL( _
                          Optional ByVal parDraftsNo As Integer = Nothing, _
                                      Optional ByVal parSelectTxt As String = Nothing, _
                                      Optional ByVal parWhereTxt As String = Nothing, _
                                                               Optional ByVal parOrderTxt As String = Nothing, _
             Optional ByRef parParams As ParameterCollection = Nothing, _
            Optional ByRef parSqlCm As SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlTransaction = Nothing _
      ) As DataTable

        ' Two columns are selected: draftsNo turned into text by LTrim, and mailFrom. The key
        ' filter, ordering and transaction all go through GetSelectDT, so this table is also named
        ' mmsDraftsBox.
        Dim strSql As String = _
 " Select LTrim(draftsNo), mailFrom"
        Try
            Return GetSelectDT(parDraftsNo, strSql, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, _
                                          ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                  Optional ByRef parSqlCm As SqlCommand = Nothing, _
                           Optional ByRef parSqlCn As SqlConnection = Nothing, _
           Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        ' A Nothing table is ignored without touching the connection. Otherwise the table is the
        ' data source and its TableName names the target, so it must carry the database table's
        ' name, as tables from GetSelectDT and GetEmptyDT do; the DML type is passed through to
        ' SqlDmlPreparation.
        If Not (parDT Is Nothing) Then
            ' The ownership rule matches the write methods: with True this call commits after
            ' UpdateData, rolls back on any exception, and in Finally closes the connection
            ' through DBSQLTool.CloseCn and disposes the transaction.
            Dim blnNeedClose As Boolean = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)
            Try
                Dim sdp As New SqlDmlPreparation
                With sdp
                    .DataSource = parDT
                    .SqlCn = parSqlCn
                    .SqlTrans = parSqlTrans
                    .SetSqlDMLType = parSqlDMLType
                    .TableName = parDT.TableName
                    .UpdateData()
                End With

                If blnNeedClose Then
                    parSqlTrans.Commit()
                End If
            Catch ex As Exception

                If blnNeedClose Then
                    parSqlTrans.Rollback()
                End If
                Throw ex
            Finally

                If blnNeedClose Then
                    DBSQLTool.CloseCn(parSqlCn)
                    parSqlTrans.Dispose()
                End If
            End Try
        End If
    End Sub

    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, _
                                          ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                  Optional ByRef parSqlCm As SqlCommand = Nothing, _
                           Optional ByRef parSqlCn As SqlConnection = Nothing, _
           Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        ' Every table in the set is written through the DataTable overload, in the order of
        ' parDS.Tables, using the one connection and transaction held here. The commit waits until
        ' the loop ends, and an exception from any table reaches the rollback below. parDS must
        ' not be Nothing, since its Tables are read inside the Try.
        Dim blnNeedClose As Boolean = DBSQLTool.CheckConnection(parSqlCn, parSqlTrans)
        Try
            Dim dt As DataTable
            For Each dt In parDS.Tables
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next

            If blnNeedClose Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception

            If blnNeedClose Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally

            If blnNeedClose Then
                DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
