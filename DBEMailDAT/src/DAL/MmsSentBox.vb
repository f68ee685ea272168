' Builds parameterized SQL text for the mmsSentBox table and runs insert, update, delete and
' select calls against it through shared database helper routines. The Get...Sql functions only
' produce text. The CRUD and read methods fill a ParameterCollection from their arguments, then
' hand that text and collection to CheckConnection or CreateSqlCommand, and run the command with
' GetDBVal or GetDBTable. Every write method takes an optional command, connection and transaction
' by reference, so a caller can enlist several calls in one transaction. When CheckConnection
' returns True, the method itself commits or rolls back and releases the objects. The
' AutoUpdateDataToDBSrv overloads pass whole DataTables or DataSets to SqlDmlPreparation and use
' the same commit and rollback pattern.
Imports System.Data.SqlClient
Imports MyAutoUpdateDBData
Imports MyAutoUpdateDBData.EnumClass
Imports MyDataTableTool.DataColumnTool
Imports MyDataTableTool.DataColumnTool.DataColumnDataType
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports DB.EMail.DAT.DataModule.mmsSentBox
Imports TableDBParameter = DB.EMail.DAT.DataModule.mmsSentBox.TableDBParameter
Imports TablePKColName = DB.EMail.DAT.DataModule.mmsSentBox.TablePKColName

Namespace DAL
''' <summary>
''' Every member is Shared, so the class holds no per-instance state. Each parameter name built by
''' TableDBParameter must match a placeholder in the SQL text below, because the collection and the
''' text are produced separately.
''' </summary>
Public Class MmsSentBox

#Region "Static Get SQL Method"

    Public Shared Function GetDeleteSql() As String
        Dim Sql As String = ""
        Sql &= " Update mmsSentBox Set " & vbCrLf
        Sql &= "mailModifyUser = @parmailModifyUser" & vbCrLf
        Sql &= ", mailModifyDTime = @parmailModifyDTime" & vbCrLf
        ' "Where 1=1" lets every condition that follows start uniformly with " And ".
        Sql &= " Where 1=1 " & vbCrLf
        Sql &= " And mailSentNo = @parmailSentNo" & vbCrLf
        Sql &= "; " & vbCrLf
        ' Runs in the same batch after the update, so the row carries the modifying user and time
        ' at the moment it is removed.
        Sql &= " Delete From  MmsSentBox" & vbCrLf
        Sql &= " Where 1=1 " & vbCrLf
        Sql &= " And mailSentNo = @parmailSentNo" & vbCrLf
        Sql &= "; "

        Return Sql
    End Function

    Public Shared Function GetEditSql() As String
        Dim Sql As String = ""
        Sql &= " Update MmsSentBox Set " & vbCrLf
        ' Each placeholder here needs a same-named parameter in the collection UpdateData builds.
        ' A name missing from the collection would make the command fail when it runs.
        Sql &= "               mailYear = @parmailYear, mailNo = @parmailNo " & vbCrLf
        Sql &= ", mailFrom = @parmailFrom, mailTo = @parmailTo " & vbCrLf
        Sql &= ", mailCC = @parmailCC, mailBCC = @parmailBCC " & vbCrLf
        Sql &= ", mailSubject = @parmailSubject, mailContent = @parmailContent " & vbCrLf
        Sql &= ", mailAddrReply = @parmailAddrReply, mailContentFormat = @parmailContentFormat " & vbCrLf
        Sql &= ", mailContentEncoding = @parmailContentEncoding, mailSubjectEncoding = @parmailSubjectEncoding " & vbCrLf
        Sql &= ", mailReadNotification = @parmailReadNotification, mailAttachmentCode = @parmailAttachmentCode " & vbCrLf
        Sql &= ", mailPriority = @parmailPriority, mailDeliveryNotification = @parmailDeliveryNotification " & vbCrLf
        Sql &= ", mailGroupCode = @parMailGroupCode, mailDataSourCode = @parMailDataSourCode " & vbCrLf
        Sql &= ", mailSentIP = @parmailSentIP, mailSentUser = @parmailSentUser " & vbCrLf
        Sql &= ", mailSentDTime = @parmailSentDTime, mailCreateUser = @parmailCreateUser " & vbCrLf
        Sql &= ", mailCreateDTime = @parmailCreateDTime, mailModifyUser = @parmailModifyUser " & vbCrLf
        Sql &= ", mailModifyDTime = @parmailModifyDTime " & vbCrLf
        Sql &= "                    Where 1=1 " & vbCrLf
        ' No trailing semicolon or Order By is added, so a caller can append nothing further here
        ' without adding its own separator.
        Sql &= "                And mailSentNo = @parOldmailSentNo" & vbCrLf

        Return Sql
    End Function

    ''' <summary>
    ''' mailSentNo is absent from both the column list and the value list, so the database supplies
    ''' the key of the new row.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim Sql As String = ""
        Sql &= " Insert Into MmsSentBox ( " & vbCrLf
        Sql &= "            mailYear , mailNo , mailFrom" & vbCrLf
        Sql &= "             , mailTo , mailCC , mailBCC" & vbCrLf
        Sql &= "             , mailSubject , mailContent , mailAddrReply" & vbCrLf
        Sql &= "             , mailContentFormat , mailContentEncoding , mailSubjectEncoding" & vbCrLf
        Sql &= "             , mailReadNotification , mailAttachmentCode , mailPriority" & vbCrLf
        Sql &= "             , mailDeliveryNotification , mailGroupCode , mailDataSourCode" & vbCrLf
        Sql &= "             , mailSentIP , mailSentUser , mailSentDTime" & vbCrLf
        Sql &= "             , mailCreateUser , mailCreateDTime , mailModifyUser" & vbCrLf
        Sql &= "             , mailModifyDTime                       " & vbCrLf
        Sql &= "   ) Values (" & vbCrLf
        Sql &= "            @parmailYear , @parmailNo , @parmailFrom" & vbCrLf
        Sql &= "             , @parmailTo , @parmailCC , @parmailBCC" & vbCrLf
        Sql &= "             , @parmailSubject , @parmailContent , @parmailAddrReply" & vbCrLf
        Sql &= "             , @parmailContentFormat , @parmailContentEncoding , @parmailSubjectEncoding" & vbCrLf
        Sql &= "             , @parmailReadNotification , @parmailAttachmentCode , @parmailPriority" & vbCrLf
        Sql &= "             , @parmailDeliveryNotification , @parMailGroupCode , @parMailDataSourCode" & vbCrLf
        Sql &= "             , @parmailSentIP , @parmailSentUser , @parmailSentDTime" & vbCrLf
        Sql &= "             , @parmailCreateUser , @parmailCreateDTime , @parmailModifyUser" & vbCrLf
        Sql &= "             , @parmailModifyDTime                       " & vbCrLf
        Sql &= "                            )"

        ' After the insert, the table's current identity value is written into the variable
        ' @parNewmailSentNo in the same batch. InsertData adds a parameter of that name so the
        ' batch has a matching variable.
        Sql &= " ; Select @parNewmailSentNo =IDENT_CURRENT('MmsSentBox') "
        Return Sql
    End Function

    Public Shared Function GetSelectSql(Optional parmailSentNo As Integer = 0, Optional parSelectTxt As String = Nothing, Optional parWhereTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As String
        Dim Sql As String = ""
        ' In Visual Basic, comparing a string with Nothing treats Nothing as "", so an empty
        ' parSelectTxt also falls back to "Select *".
        If parSelectTxt <> Nothing Then
            Sql &= parSelectTxt
        Else
            Sql &= " Select * "
        End If

        Sql &= "  From  MmsSentBox" & vbCrLf & "                                Where 1=1 " & vbCrLf

        ' Only positive numbers add the key filter. Zero and negative values select without it.
        If parmailSentNo > 0 Then
            Sql &= " And mailSentNo =  @parmailSentNo"
        End If
        ' The text is appended with no separator right after the previous clause. It therefore has
        ' to begin with a space and " And ...", as GetEmptyDT's " And 1=2 " does.
        If parWhereTxt <> Nothing Then
            Sql &= parWhereTxt
        End If

        ' "Order By 1" sorts on the first selected column when no order text is given. This keeps
        ' the Order By clause valid whatever the select list is.
        Sql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            Sql &= parOrderTxt
        Else
            Sql &= "  1  "
        End If

        Return Sql
    End Function

    ''' <summary>
    ''' Name given to every DataTable returned by the read methods. AutoUpdateDataToDBSrv later uses
    ''' a table's name to decide which database table to write.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "mmsSentBox"
        End Get
    End Property
#End Region

#Region "Static CURD Model Method"
    ''' <summary>
    ''' Binds every column plus the lookup key and runs GetEditSql. It returns "Y" on success and
    ''' rethrows any failure after rolling back a transaction that it owns.
    ''' </summary>
    Public Shared Function UpdateData(
                    ByVal parMailSentNo As Integer,
                   Optional ByVal parMailYear As Integer = 0,
                   Optional ByVal parMailNo As Integer = 0,
                   Optional ByVal parMailFrom As String = Nothing,
                   Optional ByVal parMailTo As String = Nothing,
                   Optional ByVal parMailCC As String = Nothing,
                   Optional ByVal parMailBCC As String = Nothing,
                   Optional ByVal parMailSubject As String = Nothing,
                   Optional ByVal parMailContent As String = Nothing,
                   Optional ByVal parMailAddrReply As String = Nothing,
                   Optional ByVal parMailContentFormat As String = Nothing,
                   Optional ByVal parMailContentEncoding As String = Nothing,
                   Optional ByVal parMailSubjectEncoding As String = Nothing,
                   Optional ByVal parMailReadNotification As String = Nothing,
                   Optional ByVal parMailAttachmentCode As String = Nothing,
                   Optional ByVal parMailPriority As String = Nothing,
                   Optional ByVal parMailDeliveryNotification As String = Nothing,
                   Optional ByVal parMmsGroupCode As String = Nothing,
                   Optional ByVal parMmsDataSourCode As String = Nothing,
                   Optional ByVal parMailSentIP As String = Nothing,
                   Optional ByVal parMailSentUser As String = Nothing,
                   Optional ByVal parMailSentDTime As String = Nothing,
                   Optional ByVal parMailCreateUser As String = Nothing,
                   Optional ByVal parMailCreateDTime As String = Nothing,
                   Optional ByVal parMailModifyUser As String = Nothing,
                   Optional ByVal parMailModifyDTime As String = Nothing,
                   Optional ByVal parOldMailSentNo As Integer = 0,
                    Optional ByRef parSqlCm As SqlCommand = Nothing,
                    Optional ByRef parSqlCn As SqlConnection = Nothing,
                    Optional ByRef parSqlTrans As SqlTransaction = Nothing
                ) As String

        Dim iHasTrans As Boolean = False
        Dim pCol As New ParameterCollection
        pCol.Add(TableDBParameter.mailSentNo(parMailSentNo))
        ' A zero parOldMailSentNo means "the row is not being re-keyed": the lookup key falls back
        ' to parMailSentNo. For example, UpdateData(12) updates row 12, while UpdateData(12,
        ' parOldMailSentNo:=7) writes the values to the row whose key is 7.
        pCol.Add(TableDBParameter.OldmailSentNo(CInt(IIf(parOldMailSentNo <> 0, parOldMailSentNo, parMailSentNo))))
        pCol.Add(TableDBParameter.mailYear(parMailYear))
        pCol.Add(TableDBParameter.mailNo(parMailNo))
        pCol.Add(TableDBParameter.mailFrom(parMailFrom))
        pCol.Add(TableDBParameter.mailTo(parMailTo))
        pCol.Add(TableDBParameter.mailCC(parMailCC))
        pCol.Add(TableDBParameter.mailBCC(parMailBCC))
        pCol.Add(TableDBParameter.mailSubject(parMailSubject))
        pCol.Add(TableDBParameter.mailContent(parMailContent))
        pCol.Add(TableDBParameter.mailAddrReply(parMailAddrReply))
        pCol.Add(TableDBParameter.mailContentFormat(parMailContentFormat))
        pCol.Add(TableDBParameter.mailContentEncoding(parMailContentEncoding))
        pCol.Add(TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
        pCol.Add(TableDBParameter.mailReadNotification(parMailReadNotification))
        pCol.Add(TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
        pCol.Add(TableDBParameter.mailPriority(parMailPriority))
        pCol.Add(TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
        ' parMmsGroupCode feeds the mailGroupCode column, and parMmsDataSourCode on the next line
        ' feeds mailDataSourCode.
        pCol.Add(TableDBParameter.mailGroupCode(parMmsGroupCode))
        pCol.Add(TableDBParameter.mailDataSourCode(parMmsDataSourCode))
        pCol.Add(TableDBParameter.mailSentIP(parMailSentIP))
        pCol.Add(TableDBParameter.mailSentUser(parMailSentUser))
        pCol.Add(TableDBParameter.mailSentDTime(parMailSentDTime))
        pCol.Add(TableDBParameter.mailCreateUser(parMailCreateUser))
        pCol.Add(TableDBParameter.mailCreateDTime(parMailCreateDTime))
        pCol.Add(TableDBParameter.mailModifyUser(parMailModifyUser))
        pCol.Add(TableDBParameter.mailModifyDTime(parMailModifyDTime))
        ' The command, connection and transaction are passed by reference, so CheckConnection can
        ' hand back the objects that the following lines use. A True result is taken to mean this
        ' call owns them and must finish them.
        iHasTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pCol, GetEditSql)
        Try
            ' The update is run through GetDBVal. The value it returns is not used; only success
            ' or an exception matters here.
            Call GetDBVal(parSqlCm)
            ' Commits only a transaction this call owns. A caller-supplied transaction is left
            ' open, so the caller can commit several writes together.
            If iHasTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If iHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' Releases the command and connection only when this call owns them. Otherwise a
            ' caller's shared connection would be closed under it.
            If iHasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Binds the same column values as UpdateData, but without the old-key parameter, and runs
    ''' GetInsertSql. parMailSentNo is bound, yet the insert text never references it, so the new
    ''' key comes from the database.
    ''' </summary>
    Public Shared Function InsertData(
                    ByVal parMailSentNo As Integer,
                   Optional ByVal parMailYear As Integer = 0,
                   Optional ByVal parMailNo As Integer = 0,
                   Optional ByVal parMailFrom As String = Nothing,
                   Optional ByVal parMailTo As String = Nothing,
                   Optional ByVal parMailCC As String = Nothing,
                   Optional ByVal parMailBCC As String = Nothing,
                   Optional ByVal parMailSubject As String = Nothing,
                   Optional ByVal parMailContent As String = Nothing,
                   Optional ByVal parMailAddrReply As String = Nothing,
                   Optional ByVal parMailContentFormat As String = Nothing,
                   Optional ByVal parMailContentEncoding As String = Nothing,
                   Optional ByVal parMailSubjectEncoding As String = Nothing,
                   Optional ByVal parMailReadNotification As String = Nothing,
                   Optional ByVal parMailAttachmentCode As String = Nothing,
                   Optional ByVal parMailPriority As String = Nothing,
                   Optional ByVal parMailDeliveryNotification As String = Nothing,
                   Optional ByVal parMmsGroupCode As String = Nothing,
                   Optional ByVal parMmsDataSourCode As String = Nothing,
                   Optional ByVal parMailSentIP As String = Nothing,
                   Optional ByVal parMailSentUser As String = Nothing,
                   Optional ByVal parMailSentDTime As String = Nothing,
                   Optional ByVal parMailCreateUser As String = Nothing,
                   Optional ByVal parMailCreateDTime As String = Nothing,
                   Optional ByVal parMailModifyUser As String = Nothing,
                   Optional ByVal parMailModifyDTime As String = Nothing,
                    Optional ByRef parSqlCm As SqlCommand = Nothing,
                    Optional ByRef parSqlCn As SqlConnection = Nothing,
                    Optional ByRef parSqlTrans As SqlTransaction = Nothing
                ) As String

        Dim iHasTrans As Boolean = False


        Dim pCol As New ParameterCollection
        pCol.Add(TableDBParameter.mailSentNo(parMailSentNo))
        pCol.Add(TableDBParameter.mailYear(parMailYear))
        pCol.Add(TableDBParameter.mailNo(parMailNo))
        pCol.Add(TableDBParameter.mailFrom(parMailFrom))
        pCol.Add(TableDBParameter.mailTo(parMailTo))
        pCol.Add(TableDBParameter.mailCC(parMailCC))
        pCol.Add(TableDBParameter.mailBCC(parMailBCC))
        pCol.Add(TableDBParameter.mailSubject(parMailSubject))
        pCol.Add(TableDBParameter.mailContent(parMailContent))
        pCol.Add(TableDBParameter.mailAddrReply(parMailAddrReply))
        pCol.Add(TableDBParameter.mailContentFormat(parMailContentFormat))
        pCol.Add(TableDBParameter.mailContentEncoding(parMailContentEncoding))
        pCol.Add(TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
        pCol.Add(TableDBParameter.mailReadNotification(parMailReadNotification))
        pCol.Add(TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
        pCol.Add(TableDBParameter.mailPriority(parMailPriority))
        pCol.Add(TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
        pCol.Add(TableDBParameter.mailGroupCode(parMmsGroupCode))
        pCol.Add(TableDBParameter.mailDataSourCode(parMmsDataSourCode))
        pCol.Add(TableDBParameter.mailSentIP(parMailSentIP))
        pCol.Add(TableDBParameter.mailSentUser(parMailSentUser))
        pCol.Add(TableDBParameter.mailSentDTime(parMailSentDTime))
        pCol.Add(TableDBParameter.mailCreateUser(parMailCreateUser))
        pCol.Add(TableDBParameter.mailCreateDTime(parMailCreateDTime))
        pCol.Add(TableDBParameter.mailModifyUser(parMailModifyUser))
        pCol.Add(TableDBParameter.mailModifyDTime(parMailModifyDTime))
        ' Integer parameter, starting at 0, named to match the variable assigned at the end of the
        ' insert batch.
        pCol.Add(GetSqlParameter("@parNewmailSentNo", 0, SqlDbType.Int))
        ' Same ownership rule as in UpdateData: the commit, rollback and disposal below happen
        ' only when this returns True.
        iHasTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pCol, GetInsertSql)
        Try
            Call GetDBVal(parSqlCm)
            If iHasTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If iHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If iHasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row by key after stamping its modify user and time. It returns "Y" on success;
    ''' errors are rethrown after a rollback of an owned transaction.
    ''' </summary>
    Public Shared Function DeleteData(
                    ByVal parMailSentNo As Integer,
                    Optional ByVal parMailModifyUser As String = Nothing,
                    Optional ByVal parMailModifyDTime As String = Nothing,
                    Optional ByRef parSqlCm As SqlCommand = Nothing,
                    Optional ByRef parSqlCn As SqlConnection = Nothing,
                    Optional ByRef parSqlTrans As SqlTransaction = Nothing
                ) As Object

        Dim iHasTrans As Boolean = False
        Dim pCol As New ParameterCollection
        pCol.Add(TableDBParameter.mailSentNo(parMailSentNo))
        pCol.Add(TableDBParameter.mailModifyUser(parMailModifyUser))
        pCol.Add(TableDBParameter.mailModifyDTime(parMailModifyDTime))
        ' The three parameters here cover every placeholder in GetDeleteSql, whose @parmailSentNo
        ' appears twice but is bound once.
        iHasTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, pCol, GetDeleteSql)
        Try
            Call GetDBVal(parSqlCm)
            If iHasTrans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If iHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If iHasTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

#End Region

#Region "Static Read Data Method"
    ''' <summary>
    ''' Returns rows of mmsSentBox as a DataTable named after the table. Callers can pass their own
    ''' select list, filter, order and extra parameters for placeholders inside parWhereTxt.
    ''' </summary>
    Public Shared Function GetSelectDT(
                                Optional ByVal parMailSentNo As Integer = 0,
                                Optional ByVal parSelectTxt As String = Nothing,
                                Optional ByVal parWhereTxt As String = Nothing,
                                Optional ByVal parOrderTxt As String = Nothing,
                                Optional ByRef parParams As ParameterCollection = Nothing,
                                Optional ByRef parSqlCm As SqlCommand = Nothing,
                                Optional ByRef parSqlCn As SqlConnection = Nothing,
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                ) As DataTable
        ' When the caller supplies a collection, this method adds to that same object. A
        ' mailSentNo parameter added below therefore remains in the caller's collection
        ' afterwards.
        Dim pCol As ParameterCollection = parParams
        If pCol Is Nothing Then pCol = New ParameterCollection

        ' Adds the key parameter whenever the number is non-zero. GetSelectSql writes the matching
        ' filter only for positive numbers, so a negative value binds a parameter that the text
        ' does not use.
        If parMailSentNo <> 0 Then
            pCol.Add(TableDBParameter.mailSentNo(parMailSentNo))

        End If

        Try
            Dim cmd As SqlCommand = CreateSqlCommand(
                        GetSelectSql(parMailSentNo, parSelectTxt, parWhereTxt, parOrderTxt),
                        pCol,
                        parSqlCm,
                        parSqlCn,
                        parSqlTrans)
            Dim t As DataTable = GetDBTable(cmd)
            ' Names the result so it can be passed straight to AutoUpdateDataToDBSrv.
            t.TableName = TableName
            Return t
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The filter " And 1=2 " can never be true, so the query returns no rows but keeps the table's
    ''' column schema and types. Nothing converts to 0 for the key, so no key filter is added.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Dim t As DataTable = GetSelectDT(Nothing, Nothing, " And 1=2 ")
        Return t
    End Function

    ''' <summary>
    ''' Builds the shape of UpdateData's argument list, including the OldmailSentNo column that is
    ''' not in the table. Every column is text, so input can be collected before any type
    ''' conversion.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim t As New DataTable
        t.Columns.Add(GetNewDataColumnObj("mailSentNo", TypeString))
        t.Columns.Add(GetNewDataColumnObj("OldmailSentNo", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailYear", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailNo", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailFrom", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailTo", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailCC", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailBCC", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailSubject", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailContent", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailAddrReply", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailContentFormat", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailContentEncoding", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailSubjectEncoding", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailReadNotification", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailAttachmentCode", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailPriority", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailDeliveryNotification", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailGroupCode", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailDataSourCode", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailSentIP", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailSentUser", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailSentDTime", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailCreateUser", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailCreateDTime", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailModifyUser", TypeString))
        t.Columns.Add(GetNewDataColumnObj("mailModifyDTime", TypeString))
        t.TableName = TableName
        Return t
    End Function

    ''' <summary>
    ''' Reads only the key column, with the same filtering rules as GetSelectDT. Whatever select
    ''' text the caller passes is replaced by " Select mailSentNo".
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(
                                Optional ByVal parMailSentNo As Integer = 0,
                                Optional ByVal parSelectTxt As String = Nothing,
                                Optional ByVal parWhereTxt As String = Nothing,
                                Optional ByVal parOrderTxt As String = Nothing,
                                Optional ByRef parParams As ParameterCollection = Nothing,
                                Optional ByRef parSqlCm As SqlCommand = Nothing,
                                Optional ByRef parSqlCn As SqlConnection = Nothing,
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                ) As DataTable
        Dim pCol As ParameterCollection = parParams
        If pCol Is Nothing Then pCol = New ParameterCollection
        If parMailSentNo <> 0 Then
            pCol.Add(TableDBParameter.mailSentNo(parMailSentNo))

        End If
        ' Overrides parSelectTxt. This is passed as GetSelectSql's select text, so only key values
        ' come back.
        Dim sql As String = " Select mailSentNo"

        Try
            Dim cmd As SqlCommand = CreateSqlCommand(
                        GetSelectSql(parMailSentNo, sql, parWhereTxt, parOrderTxt),
                        pCol,
                        parSqlCm,
                        parSqlCn,
                        parSqlTrans)
            Dim t As DataTable = GetDBTable(cmd)
            t.TableName = TableName
            Return t
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then Call CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds a table with a single Int32 key column named through TablePKColName. Unlike the other
    ''' builders, it sets no TableName.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim t As New DataTable
        Dim c As DataColumn
        c = New DataColumn
        c.ColumnName = TablePKColName.mailSentNo
        ' The type is looked up by name. "System.Int32" resolves to Integer, matching the integer
        ' key used by the other methods.
        c.DataType = Type.GetType("System.Int32")
        t.Columns.Add(c)

        Return t
    End Function

    ''' <summary>
    ''' 先取出最大的主鍵值(Max PK Value)，若第一筆則回傳1，否則將主鍵值 + 1
    ''' </summary>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks>parSqlCm 參數若有傳入，則會使用parSqlCm連線及命令</remarks>
    Public Shared Function GetMaxPKCode(Optional ByVal parMailSentNo As Integer = 0,
                    Optional ByRef parSqlCm As SqlCommand = Nothing,
                    Optional ByRef parSqlCn As SqlConnection = Nothing,
                    Optional ByRef parSqlTrans As SqlTransaction = Nothing
                ) As String
        Dim pCol As New ParameterCollection
        If parMailSentNo <> 0 Then
            pCol.Add(TableDBParameter.mailSentNo(parMailSentNo))

        End If
        ' With no key filter this reads the highest key in the table. With a non-zero
        ' parMailSentNo the filter limits Max to that one row.
        Dim sql As String = " Select Max(mailSentNo) As mailSentNo"

        Try
            Dim cmd As SqlCommand = CreateSqlCommand(
                        GetSelectSql(parMailSentNo, sql),
                        pCol, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns the scalar into a string. An empty table yields an empty result
            ' text and reaches the "1" branch below.
            Dim PKV As String = GetDBVal(cmd) & ""

            ' Numbering starts at 1 when nothing is found; otherwise the maximum is raised by one.
            ' For example, a maximum of 41 gives "42".
            If PKV = "" Then
                PKV = "1"
            Else
                If IsNumeric(PKV) Then
                    PKV = CStr(CDbl(PKV) + 1)
                Else
                    PKV = CStr(CDbl(PKV) + 1)
                End If
            End If
            Return PKV
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Feeds list controls with the key column only, by delegating to GetSelectDT with a fixed
    ''' select list. parSelectTxt is accepted but replaced, and errors from GetSelectDT are rethrown
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL(
                                Optional ByVal parMailSentNo As Integer = 0,
                                Optional ByVal parSelectTxt As String = Nothing,
                                Optional ByVal parWhereTxt As String = Nothing,
                                Optional ByVal parOrderTxt As String = Nothing,
                                Optional ByRef parParams As ParameterCollection = Nothing,
                                Optional ByRef parSqlCm As SqlCommand = Nothing,
                                Optional ByRef parSqlCn As SqlConnection = Nothing,
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing
                                ) As DataTable
        Dim sql As String = " Select mailSentNo"

        Try
            Return GetSelectDT(parMailSentNo,
                        sql,
                        parWhereTxt,
                        parOrderTxt, parParams,
                        parSqlCm,
                        parSqlCn,
                        parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Static Common SQL Data Methods"
    ''' <summary>
    ''' 自動處理SQL新增修改刪除更新所有資料到DB
    ''' </summary>
    ''' <param name="parDT">含有DataTable名稱 及 要自動變成SQL新增修改刪除更新的資料 的DataTable</param>
    ''' <param name="parSqlDMLType">SQL新增修改刪除類型</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks>parSqlCm 參數若有傳入，則會使用parSqlCm連線及命令</remarks>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable,
                                parSqlDMLType As SqlDMLType,
                                Optional ByRef parSqlCm As SqlCommand = Nothing,
                                Optional ByRef parSqlCn As SqlConnection = Nothing,
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' This overload of CheckConnection receives only the transaction and connection by
        ' reference. Its True result decides whether this method commits, rolls back and closes
        ' below.
        Dim iHasTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim sfu As New SqlDmlPreparation
            With sfu
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The DataTable's own name chooses the target table, so a table must carry a name
                ' such as the one set from TableName by the read methods.
                .TableName = parDT.TableName
                .UpdateData()
            End With
            ' The commit follows UpdateData on SqlDmlPreparation, so an exception from any row
            ' skips it and reaches the rollback instead.
            If iHasTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If iHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            ' The connection is closed and the transaction disposed only by the call that owns
            ' them, leaving a caller's shared objects usable.
            If iHasTrans Then
                Call CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 自動處理多個DataTable的SQL新增修改刪除更新所有資料到DB
    ''' </summary>
    ''' <param name="parDS">含有多個DataTable名稱 及 要自動變成SQL新增修改刪除更新的資料 的DataSet</param>
    ''' <param name="parSqlDMLType">SQL新增修改刪除類型</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parSqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    ''' <remarks>parSqlCm 參數若有傳入，則會使用parSqlCm連線及命令</remarks>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet,
                                parSqlDMLType As SqlDMLType,
                                Optional ByRef parSqlCm As SqlCommand = Nothing,
                                Optional ByRef parSqlCn As SqlConnection = Nothing,
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        ' Processes every table of a DataSet under one connection and transaction check made
        ' before the loop.
        Dim iHasTrans As Boolean = CheckConnection(parSqlTrans, parSqlCn)
        Try
            Dim dt As DataTable
            ' Each table is written through the same connection and transaction references, with
            ' Nothing for the command. The commit below therefore comes only after the last table
            ' has been processed.
            For Each dt In parDS.Tables
                Call AutoUpdateDataToDBSrv(dt, parSqlDMLType, Nothing, parSqlCn, parSqlTrans)
            Next
            ' One commit or one rollback covers the whole loop when this call owns the
            ' transaction. A failure in a later table reaches the rollback before the commit is
            ' ever called.
            If iHasTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If iHasTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If iHasTrans Then
                Call CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
End Namespace
