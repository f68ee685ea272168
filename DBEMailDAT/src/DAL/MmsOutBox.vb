' Builds the SQL text for the mmsOutBox table and runs its insert, update, delete and select
' operations; rows in this table are keyed by the pair mailYear and mailNo. The Get...Sql
' functions return parameterized statements. InsertData, UpdateData and DeleteData fill the @par
' placeholders with values built by DataModule.mmsOutBox.TableDBParameter, pass the statement and
' parameters to CheckConnection, and run the result with GetDBVal. The read functions combine
' GetSelectSql with optional key filters and caller text, then name the returned DataTable after
' TableName. AutoUpdateDataToDBSrv later uses that name to push edited rows back through
' SqlDmlPreparation. Each writer takes the caller's command, connection and transaction by
' reference, and commits or rolls back only when the flag from CheckConnection is set.
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyAutoUpdateDBData.EnumClass
Imports System.Data.SqlClient
Imports DB.EMail.DAT.DataModule
Imports MyAutoUpdateDBData

Namespace DAL
''' <summary>
''' Holds no instance state, and every member is Shared, so the methods are called directly on the
''' class.
''' </summary>
Public Class MmsOutBox
    Public Shared Function GetDeleteSql() As String
        
        Dim StrSql As String = 
" Update mmsOutBox Set 
mailModifyUser = @parmailModifyUser
, mailModifyDTime = @parmailModifyDTime
 Where 1=1 
 And mailYear = @parmailYear
 And mailNo = @parmailNo
; 
 Delete From  MmsOutBox
 Where 1=1 
 And mailYear = @parmailYear
 And mailNo = @parmailNo
; "
        Return StrSql
    End Function

    Public Shared Function GetEditSql() As String
        
        Dim StrSql As String = 
" Update MmsOutBox Set 
               mailYear = @parmailYear, mailNo = @parmailNo 
, mailFrom = @parmailFrom, mailTo = @parmailTo 
, mailCC = @parmailCC, mailBCC = @parmailBCC 
, mailSubject = @parmailSubject, mailContent = @parmailContent 
, mailAddrReply = @parmailAddrReply, mailContentFormat = @parmailContentFormat 
, mailContentEncoding = @parmailContentEncoding, mailSubjectEncoding = @parmailSubjectEncoding 
, mailReadNotification = @parmailReadNotification, mailAttachmentCode = @parmailAttachmentCode 
, mailPriority = @parmailPriority, mailDeliveryNotification = @parmailDeliveryNotification 
, mailGroupCode = @parMailGroupCode, mailDataSourCode = @parMailDataSourCode 
, mailSentIP = @parmailSentIP, mailSentUser = @parmailSentUser 
, mailSentDTime = @parmailSentDTime, mailCreateUser = @parmailCreateUser 
, mailCreateDTime = @parmailCreateDTime, mailModifyUser = @parmailModifyUser 
, mailModifyDTime = @parmailModifyDTime, mailAppointmentDTime = @parmailAppointmentDTime 
                    Where 1=1 
                And mailYear = @parOldmailYear
                And mailNo = @parOldmailNo
"
        Return StrSql
    End Function
    Public Shared Function GetInsertSql() As String
        Dim StrSql As String = 
" Insert Into MmsOutBox ( 
mailYear , mailNo , mailFrom
 , mailTo , mailCC , mailBCC
 , mailSubject , mailContent , mailAddrReply
 , mailContentFormat , mailContentEncoding , mailSubjectEncoding
 , mailReadNotification , mailAttachmentCode , mailPriority
 , mailDeliveryNotification , mailGroupCode , mailDataSourCode
 , mailSentIP , mailSentUser , mailSentDTime
 , mailCreateUser , mailCreateDTime , mailModifyUser
 , mailModifyDTime , mailAppointmentDTime                       
                                  ) Values (
@parmailYear , @parmailNo , @parmailFrom
 , @parmailTo , @parmailCC , @parmailBCC
 , @parmailSubject , @parmailContent , @parmailAddrReply
 , @parmailContentFormat , @parmailContentEncoding , @parmailSubjectEncoding
 , @parmailReadNotification , @parmailAttachmentCode , @parmailPriority
 , @parmailDeliveryNotification , @parMailGroupCode , @parMailDataSourCode
 , @parmailSentIP , @parmailSentUser , @parmailSentDTime
 , @parmailCreateUser , @parmailCreateDTime , @parmailModifyUser
 , @parmailModifyDTime , @parmailAppointmentDTime                       
                            )"
        Return StrSql
    End Function
    Public Shared Function GetSelectSql(Optional parmailYear As Integer = 0,
                                        Optional parmailNo As Integer = 0,
                                         Optional parSelectTxt As String = Nothing,
                                         Optional parWhereTxt As String = Nothing,
                                         Optional parOrderTxt As String = Nothing) As String
        Dim StrSql As String
        ' In Visual Basic, a String compared with Nothing is compared as an empty string, so both
        ' Nothing and "" fall back to Select *. Supplied select text must begin with Select,
        ' because the From clause is appended straight after it.
        If parSelectTxt <> Nothing Then
            StrSql = parSelectTxt
        Else
            StrSql = " Select * "
        End If
        ' The constant Where 1=1 lets every later filter start with And, without tracking which
        ' condition comes first.
        StrSql += "  From  MmsOutBox
                                Where 1=1 
"
        ' Key filters are written only for positive values, so 0 (the default) or a negative
        ' number leaves that key unfiltered. The matching parameters are added separately by each
        ' caller.
        If parmailYear > 0 Then
            StrSql += " And mailYear =  @parmailYear"
        End If
        If parmailNo > 0 Then
            StrSql += " And mailNo =  @parmailNo"
        End If

        ' The where text is appended verbatim with no separator, so it must start with a space and
        ' And, as in GetEmptyDT's " And 1=2 ". Any placeholders it contains need parameters from
        ' the caller.
        If parWhereTxt <> Nothing Then
            StrSql += parWhereTxt
        End If
        ' Without order text, the query sorts by ordinal 1 (the first selected column), which
        ' stays valid whatever select text was given. Order text replaces this and must be written
        ' without the Order By keywords.
        StrSql += "  Order By  "
        If parOrderTxt <> Nothing Then
            StrSql += parOrderTxt
        Else
            StrSql += "  1  "
        End If
        Return StrSql
    End Function

    ''' <summary>
    ''' The select helpers give this name to each DataTable they return. AutoUpdateDataToDBSrv uses
    ''' DataTable.TableName as its target table, so this value must be the database table's name.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "mmsOutBox"
        End Get
    End Property
    ''' <summary>
    ''' Updates one row by key: it builds a parameter for every column from the arguments, defaults
    ''' the old key to the new key, and runs GetEditSql. Optional strings that are omitted are
    ''' passed as Nothing, and the SET list names every column, so a partial call writes whatever
    ''' the TableDBParameter builders produce for Nothing into those columns. Returns "Y" on
    ''' success, and any failure is rethrown after the rollback step.
    ''' </summary>
    Public Shared Function UpdateData(parMailYear As Integer,
parMailNo As Integer,
Optional parMailFrom As String = Nothing,
Optional parMailTo As String = Nothing,
Optional parMailCC As String = Nothing,
Optional parMailBCC As String = Nothing,
Optional parMailSubject As String = Nothing,
Optional parMailContent As String = Nothing,
Optional parMailAddrReply As String = Nothing,
Optional parMailContentFormat As String = Nothing,
Optional parMailContentEncoding As String = Nothing,
Optional parMailSubjectEncoding As String = Nothing,
Optional parMailReadNotification As String = Nothing,
Optional parMailAttachmentCode As String = Nothing,
Optional parMailPriority As String = Nothing,
Optional parMailDeliveryNotification As String = Nothing,
Optional parMmsGroupCode As String = Nothing,
Optional parMailDataSourCode As String = Nothing,
Optional parMailSentIP As String = Nothing,
Optional parMailSentUser As String = Nothing,
Optional parMailSentDTime As String = Nothing,
Optional parMailCreateUser As String = Nothing,
Optional parMailCreateDTime As String = Nothing,
Optional parMailModifyUser As String = Nothing,
Optional parMailModifyDTime As String = Nothing,
Optional parMailAppointmentDTime As String = Nothing,
Optional parOldMailYear As Integer = 0,
Optional parOldMailNo As Integer = 0,
Optional ByRef parSqlCm As SqlCommand = Nothing,
Optional ByRef parSqlCn As SqlConnection = Nothing,
Optional ByRef parSqlTrans As SqlTransaction = Nothing
                       ) As String
        ' Set by CheckConnection. When True, this method commits or rolls back and disposes the
        ' command and connection. When False, the caller's transaction and connection are left as
        ' they were.
        Dim IsCloseCn As Boolean
        Dim params As New ParameterCollection
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(parMailYear))
        ' An Integer compared with Nothing is compared with 0, so an old key of 0 falls back to
        ' the new key. For example, new key 5/12 with old year 4 and old number 0 rewrites row
        ' 4/12 as 5/12.
        params.Add(DataModule.mmsOutBox.TableDBParameter.OldmailYear(IIf(parOldMailYear <> Nothing, parOldMailYear, parMailYear)))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(parMailNo))
        params.Add(DataModule.mmsOutBox.TableDBParameter.OldmailNo(IIf(parOldMailNo <> Nothing, parOldMailNo, parMailNo)))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailFrom(parMailFrom))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailTo(parMailTo))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailCC(parMailCC))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailBCC(parMailBCC))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSubject(parMailSubject))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailContent(parMailContent))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailAddrReply(parMailAddrReply))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailContentFormat(parMailContentFormat))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailContentEncoding(parMailContentEncoding))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailReadNotification(parMailReadNotification))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailPriority(parMailPriority))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailGroupCode(parMmsGroupCode))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailDataSourCode(parMailDataSourCode))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSentIP(parMailSentIP))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSentUser(parMailSentUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSentDTime(parMailSentDTime))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateUser(parMailCreateUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateDTime(parMailCreateDTime))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyUser(parMailModifyUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyDTime(parMailModifyDTime))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailAppointmentDTime(parMailAppointmentDTime))

        ' CheckConnection receives the command, transaction and connection by reference, together
        ' with the parameters and the GetEditSql text. GetDBVal then runs whatever command
        ' CheckConnection left in parSqlCm.
        IsCloseCn = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, params, GetEditSql)
        Try
            GetDBVal(parSqlCm)
            ' Commits only when the flag is set. Inside a caller's transaction nothing is
            ' committed here, and "Y" means only that the statement ran.
            If IsCloseCn Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If IsCloseCn Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Cleanup is skipped when the flag is False, so the caller's connection stays usable
            ' for its remaining statements.
            If IsCloseCn Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
     End Function

    ''' <summary>
    ''' Inserts one row with all 26 columns from GetInsertSql. Unlike UpdateData, it adds no old-key
    ''' parameters, because the INSERT has no WHERE clause. The caller chooses mailYear and mailNo,
    ''' for instance with GetMaxPKCode. Connection handling and the "Y" result follow the same
    ''' pattern as UpdateData.
    ''' </summary>
    Public Shared Function InsertData(parMailYear As Integer,
parMailNo As Integer,
Optional parMailFrom As String = Nothing,
Optional parMailTo As String = Nothing,
Optional parMailCC As String = Nothing,
Optional parMailBCC As String = Nothing,
Optional parMailSubject As String = Nothing,
Optional parMailContent As String = Nothing,
Optional parMailAddrReply As String = Nothing,
Optional parMailContentFormat As String = Nothing,
Optional parMailContentEncoding As String = Nothing,
Optional parMailSubjectEncoding As String = Nothing,
Optional parMailReadNotification As String = Nothing,
Optional parMailAttachmentCode As String = Nothing,
Optional parMailPriority As String = Nothing,
Optional parMailDeliveryNotification As String = Nothing,
Optional parMmsGroupCode As String = Nothing,
Optional parMailDataSourCode As String = Nothing,
Optional parMailSentIP As String = Nothing,
Optional parMailSentUser As String = Nothing,
Optional parMailSentDTime As String = Nothing,
Optional parMailCreateUser As String = Nothing,
Optional parMailCreateDTime As String = Nothing,
Optional parMailModifyUser As String = Nothing,
Optional parMailModifyDTime As String = Nothing,
Optional parMailAppointmentDTime As String = Nothing,
Optional ByRef parSqlCm As SqlCommand = Nothing,
Optional ByRef parSqlCn As SqlConnection = Nothing,
Optional ByRef parSqlTrans As SqlTransaction = Nothing
                       ) As String
        Dim IsCloseCn As Boolean
        Dim params As New ParameterCollection
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(parMailYear))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(parMailNo))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailFrom(parMailFrom))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailTo(parMailTo))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailCC(parMailCC))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailBCC(parMailBCC))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSubject(parMailSubject))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailContent(parMailContent))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailAddrReply(parMailAddrReply))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailContentFormat(parMailContentFormat))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailContentEncoding(parMailContentEncoding))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailReadNotification(parMailReadNotification))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailPriority(parMailPriority))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailGroupCode(parMmsGroupCode))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailDataSourCode(parMailDataSourCode))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSentIP(parMailSentIP))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSentUser(parMailSentUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailSentDTime(parMailSentDTime))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateUser(parMailCreateUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateDTime(parMailCreateDTime))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyUser(parMailModifyUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyDTime(parMailModifyDTime))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailAppointmentDTime(parMailAppointmentDTime))

        IsCloseCn = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, params, GetInsertSql)
        Try
            GetDBVal(parSqlCm)
            If IsCloseCn Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If IsCloseCn Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If IsCloseCn Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row by key using the stamp-then-delete batch from GetDeleteSql, so the modify
    ''' user and time are written to the row just before it is removed. No return type is declared,
    ''' and it returns the same "Y" marker as the other writers.
    ''' </summary>
    Public Shared Function DeleteData(parMailYear As Integer,
parMailNo As Integer,
Optional parMailModifyUser As String = Nothing,
Optional parMailModifyDTime As String = Nothing,
Optional ByRef parSqlCm As SqlCommand = Nothing,
Optional ByRef parSqlCn As SqlConnection = Nothing,
Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim IsCloseCn As Boolean
        Dim params As New ParameterCollection
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(parMailYear))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(parMailNo))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyUser(parMailModifyUser))
        params.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyDTime(parMailModifyDTime))
        
        IsCloseCn = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, params, GetDeleteSql)
        Try
            GetDBVal(parSqlCm)
            If IsCloseCn Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If IsCloseCn Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If IsCloseCn Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

 
    ''' <summary>
    ''' Runs GetSelectSql with the given filters and returns the rows as a DataTable named after
    ''' TableName. When the caller passes a collection, key parameters are added to that object
    ''' itself, so reusing it in a later call carries them along. When parParams is Nothing, a local
    ''' collection is used and the caller's reference stays Nothing.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional parMailYear As Integer = 0,
         Optional parMailNo As Integer = 0,
         Optional parSelectTxt As String = Nothing,
         Optional parWhereTxt As String = Nothing,
         Optional parOrderTxt As String = Nothing,
         Optional ByRef parParams As ParameterCollection = Nothing,
         Optional ByRef parSqlCm As SqlCommand = Nothing,
         Optional ByRef parSqlCn As SqlConnection = Nothing,
         Optional ByRef parSqlTrans As SqlTransaction = Nothing
        ) As DataTable
        Dim params As ParameterCollection = parParams
        Dim dt As DataTable
        If params Is Nothing Then
            params = New ParameterCollection
        End If
        ' Every non-zero key gets a parameter here, while GetSelectSql writes the SQL filter only
        ' for positive keys.
        If parMailYear <> Nothing Then
            params.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(parMailYear))
        End If
        If parMailNo <> Nothing Then
            params.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(parMailNo))
        End If

        Try
            ' Nothing is passed as the command, so parSqlCm plays no part in this method. The
            ' command comes from CreateSqlCommand with the caller's connection and transaction.
            dt = GetDBTable(CreateSqlCommand(GetSelectSql(parMailYear, parMailNo, parSelectTxt, parWhereTxt, parOrderTxt), params, Nothing, parSqlCn, parSqlTrans))
            ' Naming the result lets AutoUpdateDataToDBSrv find its target table later.
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '--取得空的DataTable(只有欄位名稱,沒有資料)
    Public Shared Function GetEmptyDT() As DataTable
        '--取得空的DataTable(只有欄位名稱,沒有資料)
        Return GetSelectDT(parWhereTxt:=" And 1=2 ")
    End Function
    '--取得空的DataTable(只有欄位名稱,沒有資料)
    Public Shared Function GetEmptyDTByStringType() As DataTable
        ' Builds a schema-only table without querying the database, with every column typed as
        ' String whatever its database type.
        Dim dt As New DataTable
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        ' OldmailYear and OldmailNo are not columns of the table. They mirror UpdateData's old-key
        ' parameters, so one row can carry both the original key and the new key.
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldmailYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldmailNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailFrom", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailTo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCC", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailBCC", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSubject", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContent", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAddrReply", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContentFormat", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContentEncoding", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSubjectEncoding", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailReadNotification", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAttachmentCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailPriority", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailDeliveryNotification", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailGroupCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailDataSourCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentIP", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        dt.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAppointmentDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
        ' Given the same name as the query results, so code keyed on TableName treats both tables
        ' alike.
        dt.TableName = TableName
        Return dt
    End Function
    '--取得資料表PK用資料表(含 parMailYear,parMailNo 等欄位,可為空的DataTable)
    Public Shared Function GetPrimaryKeyDataDT(Optional parMailYear As Integer = 0,
                                     Optional parMailNo As Integer = 0,
                                     Optional parSelectTxt As String = Nothing,
                                     Optional parWhereTxt As String = Nothing,
                                     Optional parOrderTxt As String = Nothing,
                                     Optional ByRef parParams As ParameterCollection = Nothing,
                                     Optional ByRef parSqlCm As SqlCommand = Nothing,
                                     Optional ByRef parSqlCn As SqlConnection = Nothing,
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing
        ) As DataTable
        ' Handles parameters as GetSelectDT does: key parameters are appended to the caller's
        ' collection when one is given.
        Dim params As ParameterCollection = parParams
        If params Is Nothing Then
            params = New ParameterCollection
        End If
        If parMailYear <> Nothing Then
            params.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(parMailYear))
        End If
        If parMailNo <> Nothing Then
            params.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(parMailNo))
        End If

        Dim sqlSQL As String
        ' The select clause is fixed to the two key columns, so parSelectTxt is ignored. Unlike
        ' GetSelectDT, this method passes parSqlCm through to CreateSqlCommand.
        sqlSQL = " Select mailYear, mailNo"
        Try
            Dim dt As DataTable = GetDBTable(CreateSqlCommand(GetSelectSql(parMailYear, parMailNo, sqlSQL, parWhereTxt, parOrderTxt), params, parSqlCm, parSqlCn, parSqlTrans))
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try

    End Function
    '--取得資料表PK用資料表(含 parMailYear,parMailNo 等欄位,可為空的DataTable)
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        ' Builds the two key columns locally with no query, typed Int32 to match the Integer key
        ' arguments. Their names come from TablePKColName, so they follow any change made there.
        Dim dt As New DataTable
        Dim DataColumn As New DataColumn
        DataColumn.ColumnName = DataModule.mmsOutBox.TablePKColName.mailYear
        DataColumn.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(DataColumn)
        DataColumn = New DataColumn
        DataColumn.ColumnName = DataModule.mmsOutBox.TablePKColName.mailNo
        DataColumn.DataType = Type.GetType("System.Int32")
        dt.Columns.Add(DataColumn)
        Return dt
    End Function

    '--取得最大PK值加1的編號
    Shared Function GetMaxPKCode(Optional parMailYear As Integer = 0,
                                     Optional parMailNo As Integer = 0,
                                     Optional ByRef parSqlCm As SqlCommand = Nothing,
                                     Optional ByRef parSqlCn As SqlConnection = Nothing,
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing
        ) As String
        ' Computes the next key value: each key that is supplied becomes a filter, and each
        ' missing key is replaced by Max() of that column.
        Dim params As New ParameterCollection
        If parMailYear <> Nothing Then
            params.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(parMailYear))
        End If
        If parMailNo <> Nothing Then
            params.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(parMailNo))
        End If
        Dim sqlSQL As String
        Dim tmpTxt As String = ""
        ' tmpTxt starts as an empty string, which compares equal to Nothing, so a comma is written
        ' only before the second aggregate. With neither key given, the select becomes
        ' "Max(mailYear) As mailYear, Max(mailNo) As mailNo".
        If parMailYear = Nothing Then
            If tmpTxt <> Nothing Then tmpTxt += ", "
            tmpTxt += "Max(mailYear) As mailYear"
        End If
        If parMailNo = Nothing Then
            If tmpTxt <> Nothing Then tmpTxt += ", "
            tmpTxt += "Max(mailNo) As mailNo"
        End If

        ' Example: parMailYear 5 with parMailNo 0 produces Select Max(mailNo) As mailNo From
        ' MmsOutBox Where 1=1 And mailYear = @parmailYear Order By 1. This asks for the highest
        ' number within year 5.
        sqlSQL = " Select " & tmpTxt
        Dim tmpMaxValue As String
        Try
            Dim sqlCM As SqlCommand = CreateSqlCommand(GetSelectSql(parMailYear, parMailNo, sqlSQL), params, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending an empty string turns a database null, which Max() returns when no row
            ' matches, into "". A numeric maximum becomes its text.
            tmpMaxValue = GetDBVal(sqlCM) & ""
            ' If no rows match, numbering starts at "1". Otherwise the maximum is converted with
            ' CDbl, incremented and stored back as text, so a maximum of 12 returns "13".
            If tmpMaxValue = "" Then
                tmpMaxValue = "1"
            ElseIf IsNumeric(tmpMaxValue) Then
                tmpMaxValue = CDbl(tmpMaxValue) + 1
            Else
                tmpMaxValue = CDbl(tmpMaxValue) + 1
            End If
            Return tmpMaxValue
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns only mailYear and mailNo for the filtered rows by handing a fixed select clause to
    ''' GetSelectDT. The result therefore carries TableName, and key parameters are appended to
    ''' parParams in the same way.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(Optional parMailYear As Integer = 0,
         Optional parMailNo As Integer = 0,
         Optional parSelectTxt As String = Nothing,
         Optional parWhereTxt As String = Nothing,
         Optional parOrderTxt As String = Nothing,
         Optional ByRef parParams As ParameterCollection = Nothing,
         Optional ByRef parSqlCm As SqlCommand = Nothing,
         Optional ByRef parSqlCn As SqlConnection = Nothing,
         Optional ByRef parSqlTrans As SqlTransaction = Nothing
        ) As DataTable
        Dim sqlSQL As String
        sqlSQL = " Select mailYear, mailNo"
        Try
            ' parSelectTxt is overridden by the key columns.
            Return GetSelectDT(parMailYear, parMailNo, sqlSQL, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "AutoUpdateDataToDB"
    '自動依資料表特徵執行新增或更新指令
    Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, parSqlDMLType As SqlDMLType,
                                     Optional ByRef parSqlCm As SqlCommand = Nothing,
                                     Optional ByRef parSqlCn As SqlConnection = Nothing,
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Pushes the rows of one DataTable to the database through SqlDmlPreparation. It uses the
        ' DML type chosen by the caller, the table's own TableName as the target, and the
        ' connection and transaction arranged by CheckConnection.
        Dim IsCloseCn As Boolean
        ' This CheckConnection overload takes only the transaction and connection, and its flag
        ' again decides whether this call commits, rolls back, closes the connection and disposes
        ' the transaction. parSqlCm is accepted but not used in this method.
        IsCloseCn = CheckConnection(parSqlTrans, parSqlCn)
        Dim dmlObj As SqlDmlPreparation
        Try
            dmlObj = New MyAutoUpdateDBData.SqlDmlPreparation
            With dmlObj
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target name comes from the DataTable, not from the TableName property. A
                ' table not produced by this class's select helpers must therefore have its
                ' TableName set first.
                .TableName = parDT.TableName
                .UpdateData()
            End With
            If IsCloseCn Then parSqlTrans.Commit()
        Catch ex As Exception
            If IsCloseCn Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Unlike the single-statement writers, cleanup here goes through CloseCn and also
            ' disposes the transaction object.
            If IsCloseCn Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    '自動依資料表特徵執行新增或更新指令
    Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, parSqlDMLType As SqlDMLType,
                                     Optional ByRef parSqlCm As SqlCommand = Nothing,
                                     Optional ByRef parSqlCn As SqlConnection = Nothing,
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Sends every table in the DataSet through the DataTable overload, passing this call's
        ' connection and transaction by reference. An exception from any table reaches the Catch
        ' below, which rolls back only when this call's flag is set.
        Dim IsCloseCn As Boolean
        IsCloseCn = CheckConnection(parSqlTrans, parSqlCn)
        Try
            ' Nothing is passed as the command because the DataTable overload does not use it.
            ' Each table is written to the database table named by its own TableName, so one
            ' DataSet can carry tables with different names.
            For Each dt As DataTable In parDS.Tables
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            If IsCloseCn Then parSqlTrans.Commit()
        Catch ex As Exception
            If IsCloseCn Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If IsCloseCn Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub
#End Region
End Class
End Namespace
