' Builds the SQL text for the MmsTrashBox table and runs its reads and writes, where each row is
' keyed by the integer trashNo and holds mail fields. The Get…Sql functions only assemble
' parameterised statements. UpdateData, InsertData and DeleteData fill a ParameterCollection from
' their arguments, hand it and that SQL to CheckConnection, run the command through GetDBVal, and
' commit or roll back only when CheckConnection reports a connection made for that call. The read
' functions go through GetSelectSql and CreateSqlCommand and name each returned DataTable with
' TableName, which the AutoUpdateDataToDBSrv pair later reads to pick the table to write. Every
' data method takes an optional command, connection and transaction, so several calls can share
' one transaction.
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool

Namespace DAL
Public Class MmsTrashBox
    ''' <summary>
    ''' Name given to the DataTables from GetSelectDT, GetPrimaryKeyDataDT, GetEmptyDT and
    ''' GetEmptyDTByStringType; AutoUpdateDataToDBSrv writes to whatever table a DataTable's
    ''' TableName names, so such tables can go straight back to it.
    ''' </summary>
    Public Shared ReadOnly Property TableName As String
        Get
            Return "mmsTrashBox"
        End Get
    End Property

    Public Shared Function GetDeleteSql() As String
        Dim I_Sql As String
        ' Where 1=1 is always true; it only lets each condition follow as an And clause, the same
        ' pattern GetSelectSql relies on for caller-supplied filters.
        I_Sql = " Update mmsTrashBox Set " & vbNewLine & _
                "mailModifyUser = @parmailModifyUser" & vbNewLine & _
                ", mailModifyDTime = @parmailModifyDTime" & vbNewLine & _
                " Where 1=1 " & vbNewLine & _
                " And trashNo = @partrashNo" & vbNewLine & _
                "; " & vbNewLine & _
                " Delete From  MmsTrashBox" & vbNewLine & _
                " Where 1=1 " & vbNewLine & _
                " And trashNo = @partrashNo" & vbNewLine & _
                "; "
        Return I_Sql
    End Function

    Public Shared Function GetEditSql() As String
        Dim I_Sql As String
        I_Sql = " Update MmsTrashBox Set " & vbNewLine & _
                "               mailYear = @parmailYear, mailNo = @parmailNo " & vbNewLine & _
                ", mailFrom = @parmailFrom, mailTo = @parmailTo " & vbNewLine & _
                ", mailCC = @parmailCC, mailBCC = @parmailBCC " & vbNewLine & _
                ", mailSubject = @parmailSubject, mailContent = @parmailContent " & vbNewLine & _
                ", mailAddrReply = @parmailAddrReply, mailContentFormat = @parmailContentFormat " & vbNewLine & _
                ", mailContentEncoding = @parmailContentEncoding, mailSubjectEncoding = @parmailSubjectEncoding " & vbNewLine & _
                ", mailReadNotification = @parmailReadNotification, mailAttachmentCode = @parmailAttachmentCode " & vbNewLine & _
                ", mailPriority = @parmailPriority, mailDeliveryNotification = @parmailDeliveryNotification " & vbNewLine & _
                ", mailGroupCode = @parMailGroupCode, mailDataSourCode = @parMailDataSourCode " & vbNewLine & _
                ", mailSentIP = @parmailSentIP, mailSentUser = @parmailSentUser " & vbNewLine & _
                ", mailSentDTime = @parmailSentDTime, mailCreateUser = @parmailCreateUser " & vbNewLine & _
                ", mailCreateDTime = @parmailCreateDTime, mailModifyUser = @parmailModifyUser " & vbNewLine & _
                ", mailModifyDTime = @parmailModifyDTime " & vbNewLine & _
                "                    Where 1=1 " & vbNewLine & _
                "                And trashNo = @parOldtrashNo" & vbNewLine
        Return I_Sql
    End Function

    ''' <summary>
    ''' Inserts one row with all mail columns. trashNo is not in the column list, so the new row's
    ''' number comes from the database. The parameter names here must match the names produced by
    ''' the TableDBParameter builders that InsertData adds.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim I_Sql As String

        I_Sql = " Insert Into MmsTrashBox ( " & vbNewLine & _
                "mailYear , mailNo , mailFrom" & vbNewLine & _
                " , mailTo , mailCC , mailBCC" & vbNewLine & _
                " , mailSubject , mailContent , mailAddrReply" & vbNewLine & _
                " , mailContentFormat , mailContentEncoding , mailSubjectEncoding" & vbNewLine & _
                " , mailReadNotification , mailAttachmentCode , mailPriority" & vbNewLine & _
                " , mailDeliveryNotification , mailGroupCode , mailDataSourCode" & vbNewLine & _
                " , mailSentIP , mailSentUser , mailSentDTime" & vbNewLine & _
                " , mailCreateUser , mailCreateDTime , mailModifyUser" & vbNewLine & _
                " , mailModifyDTime                       " & vbNewLine & _
                "                                  ) Values (" & vbNewLine & _
                "@parmailYear , @parmailNo , @parmailFrom" & vbNewLine & _
                " , @parmailTo , @parmailCC , @parmailBCC" & vbNewLine & _
                " , @parmailSubject , @parmailContent , @parmailAddrReply" & vbNewLine & _
                " , @parmailContentFormat , @parmailContentEncoding , @parmailSubjectEncoding" & vbNewLine & _
                " , @parmailReadNotification , @parmailAttachmentCode , @parmailPriority" & vbNewLine & _
                " , @parmailDeliveryNotification , @parMailGroupCode , @parMailDataSourCode" & vbNewLine & _
                " , @parmailSentIP , @parmailSentUser , @parmailSentDTime" & vbNewLine & _
                " , @parmailCreateUser , @parmailCreateDTime , @parmailModifyUser" & vbNewLine & _
                " , @parmailModifyDTime                       " & vbNewLine & _
                "                            )"
        ' IDENT_CURRENT returns the last identity value generated for the named table in any
        ' session or scope, and the batch stores it in @parNewtrashNo, which InsertData registers
        ' before running the command.
        I_Sql &= " ; Select @parNewtrashNo =IDENT_CURRENT('MmsTrashBox') "
        Return I_Sql
    End Function

    Public Shared Function GetSelectSql( _
                                    Optional ByVal partrashNo As Integer = 0, _
                                    Optional ByVal parSelectTxt As String = Nothing, _
                                    Optional ByVal parWhereTxt As String = Nothing, _
                                    Optional ByVal parOrderTxt As String = Nothing _
                                    ) As String
        Dim I_Sql As String
        ' Comparing a String with Nothing by <> treats Nothing as an empty string, so an empty
        ' parSelectTxt also falls back to Select *; the same holds for parWhereTxt and parOrderTxt
        ' below.
        If parSelectTxt <> Nothing Then
            I_Sql = parSelectTxt
        Else
            I_Sql = " Select * "
        End If
        I_Sql &= "  From  MmsTrashBox" & vbNewLine & _
                                "                                Where 1=1 " & vbNewLine
        ' Only a positive number adds the key filter, so 0 and negative values leave the query
        ' unfiltered. The callers in this class add the trashNo parameter for any non-zero value.
        If partrashNo > 0 Then
            I_Sql &= " And trashNo =  @partrashNo"
        End If
        If parWhereTxt <> Nothing Then
            ' This is appended with no space or newline after the trashNo clause, so the caller's
            ' text needs its own leading space.
            I_Sql &= parWhereTxt
        End If
        ' The Order By keyword is always emitted, so parOrderTxt must hold only the column list,
        ' for example "trashNo Desc".
        I_Sql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            I_Sql &= parOrderTxt
        Else
            I_Sql &= "  1  "
        End If
        Return I_Sql
    End Function

    ''' <summary>
    ''' Writes one row through GetEditSql and returns "Y" on success; any failure is rethrown after
    ''' the rollback. Every column in the Set list is overwritten, so arguments left at their
    ''' defaults (0 or Nothing) are written too. A caller changing one field must therefore pass
    ''' every other value it wants to keep. The trailing ByRef command, connection and transaction
    ''' let a caller run this inside its own transaction, and then commit, rollback and disposal are
    ''' left to that caller.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parTrashNo As Integer, _
                Optional ByVal parMailYear As Integer = 0, _
                Optional ByVal parMailNo As Integer = 0, _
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
                Optional ByVal parMmsGroupCode As String = Nothing, _
                Optional ByVal parMmsDataSourCode As String = Nothing, _
                Optional ByVal parMailSentIP As String = Nothing, _
                Optional ByVal parMailSentUser As String = Nothing, _
                Optional ByVal parMailSentDTime As String = Nothing, _
                Optional ByVal parMailCreateUser As String = Nothing, _
                Optional ByVal parMailCreateDTime As String = Nothing, _
                Optional ByVal parMailModifyUser As String = Nothing, _
                Optional ByVal parMailModifyDTime As String = Nothing, _
                Optional ByVal parOldTrashNo As Integer = 0, _
                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                ) As String
        Dim I_Params As New ParameterCollection
        Dim I_isNewConnection As Boolean

        With I_Params
            .Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
            ' The Where clause matches this old number. Example: UpdateData(12) targets row 12.
            ' UpdateData(12, parOldTrashNo:=9) targets row 9, and because trashNo is not in the
            ' Set list, row 9 keeps its number.
            .Add(DataModule.mmsTrashBox.TableDBParameter.OldtrashNo(CInt(IIf(parOldTrashNo <> 0, parOldTrashNo, parTrashNo))))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailYear(parMailYear))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailNo(parMailNo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailFrom(parMailFrom))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailTo(parMailTo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailCC(parMailCC))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailBCC(parMailBCC))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSubject(parMailSubject))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailContent(parMailContent))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailAddrReply(parMailAddrReply))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailContentFormat(parMailContentFormat))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailContentEncoding(parMailContentEncoding))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailReadNotification(parMailReadNotification))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailPriority(parMailPriority))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailGroupCode(parMmsGroupCode))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailDataSourCode(parMmsDataSourCode))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentIP(parMailSentIP))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentUser(parMailSentUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentDTime(parMailSentDTime))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailCreateUser(parMailCreateUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailCreateDTime(parMailCreateDTime))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyUser(parMailModifyUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyDTime(parMailModifyDTime))
        End With
        ' CheckConnection receives the parameters and SQL and returns whether it created the
        ' connection itself. Through the ByRef arguments it hands back the command, transaction
        ' and connection that the Try block below runs, commits, rolls back and disposes.
        I_isNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, I_Params, GetEditSql)

        Try
            ' The scalar result of the command is discarded; success is signalled only by reaching
            ' the return below.
            GetDBVal(parSqlCm)

            ' 若是新建立的Connection，則執行Commit
            If I_isNewConnection Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' 若是新建立的Connection，則執行Rollback
            If I_isNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup runs only for a connection created in this call, so a command and connection
            ' owned by the caller stay open for its next call in the same transaction.
            If I_isNewConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds one row through GetInsertSql and returns "Y", with the same commit, rollback and
    ''' cleanup rules as UpdateData. parTrashNo is placed in the parameter set, but the insert's
    ''' column list has no trashNo, so the stored row's number comes from the database and not from
    ''' this argument.
    ''' </summary>
    Public Shared Function InsertData(ByVal parTrashNo As Integer, _
                Optional ByVal parMailYear As Integer = 0, _
                Optional ByVal parMailNo As Integer = 0, _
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
                Optional ByVal parMmsGroupCode As String = Nothing, _
                Optional ByVal parMmsDataSourCode As String = Nothing, _
                Optional ByVal parMailSentIP As String = Nothing, _
                Optional ByVal parMailSentUser As String = Nothing, _
                Optional ByVal parMailSentDTime As String = Nothing, _
                Optional ByVal parMailCreateUser As String = Nothing, _
                Optional ByVal parMailCreateDTime As String = Nothing, _
                Optional ByVal parMailModifyUser As String = Nothing, _
                Optional ByVal parMailModifyDTime As String = Nothing, _
                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                ) As String
        Dim I_Params As New ParameterCollection
        Dim I_isNewConnection As Boolean

        With I_Params
            .Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailYear(parMailYear))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailNo(parMailNo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailFrom(parMailFrom))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailTo(parMailTo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailCC(parMailCC))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailBCC(parMailBCC))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSubject(parMailSubject))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailContent(parMailContent))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailAddrReply(parMailAddrReply))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailContentFormat(parMailContentFormat))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailContentEncoding(parMailContentEncoding))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSubjectEncoding(parMailSubjectEncoding))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailReadNotification(parMailReadNotification))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailAttachmentCode(parMailAttachmentCode))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailPriority(parMailPriority))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailDeliveryNotification(parMailDeliveryNotification))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailGroupCode(parMmsGroupCode))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailDataSourCode(parMmsDataSourCode))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentIP(parMailSentIP))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentUser(parMailSentUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailSentDTime(parMailSentDTime))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailCreateUser(parMailCreateUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailCreateDTime(parMailCreateDTime))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyUser(parMailModifyUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyDTime(parMailModifyDTime))
        End With
        ' Starts at 0 as an Int parameter; the final Select of the batch assigns the table's
        ' current identity value to it. InsertData itself still returns only "Y".
        I_Params.Add(GetSqlParameter("@parNewtrashNo", 0, SqlDbType.Int))
        I_isNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, I_Params, GetInsertSql)

        Try
            GetDBVal(parSqlCm)

            ' 若是新建立的Connection，則執行Commit
            If I_isNewConnection Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' 若是新建立的Connection，則執行Rollback
            If I_isNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If I_isNewConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stamps the modifier fields and then deletes the row with the given trashNo, both in one
    ''' command. Because the function has no As clause, it returns Object, which holds "Y" on
    ''' success. Passing an existing transaction lets the delete roll back together with the
    ''' caller's other work.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parTrashNo As Integer, _
                     Optional ByVal parMailModifyUser As String = Nothing, _
            Optional ByVal parMailModifyDTime As String = Nothing, _
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
            )
        ' Only the key and the two modifier values are needed; they match the three parameters
        ' that GetDeleteSql uses.
        Dim I_Params As New ParameterCollection
        Dim I_isNewConnection As Boolean

        With I_Params
            .Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyUser(parMailModifyUser))
            .Add(DataModule.mmsTrashBox.TableDBParameter.mailModifyDTime(parMailModifyDTime))
        End With
        I_isNewConnection = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, I_Params, GetDeleteSql)

        Try
            GetDBVal(parSqlCm)

            ' 若是新建立的Connection，則執行Commit
            If I_isNewConnection Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' 若是新建立的Connection，則執行Rollback
            If I_isNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If I_isNewConnection Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the query from GetSelectSql and returns the rows as a DataTable named TableName. A
    ''' parParams supplied by the caller is used as-is, so the trashNo parameter is added to the
    ''' caller's own collection; this lets parWhereTxt refer to extra parameters the caller put
    ''' there. Any opening or reuse of a connection happens in CreateSqlCommand from the command,
    ''' connection and transaction passed, and this method closes nothing itself.
    ''' </summary>
    Public Shared Function GetSelectDT( _
                    Optional ByVal parTrashNo As Integer = 0, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing _
                    , Optional ByRef parParams As ParameterCollection = Nothing _
                                   , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                   , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                   , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                    ) As DataTable
        Dim I_DT As DataTable
        Dim I_SqlCm As SqlClient.SqlCommand
        Dim I_Params As ParameterCollection = parParams
        If I_Params Is Nothing Then
            I_Params = New ParameterCollection
        End If

        If parTrashNo <> 0 Then
            I_Params.Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
        End If
        Try
            I_SqlCm = CreateSqlCommand(GetSelectSql(parTrashNo, parSelectTxt, parWhereTxt, parOrderTxt), I_Params, parSqlCm, parSqlCn, parSqlTrans)
            I_DT = GetDBTable(I_SqlCm)
            ' The table is named so it can go to AutoUpdateDataToDBSrv without being renamed.
            I_DT.TableName = TableName
            Return I_DT
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' " And 1=2 " is never true, so the query returns no rows, but the DataTable still carries the
    ''' table's columns and database types, ready for new rows, under the name TableName.
    ''' </summary>
    Public Shared Function GetEmptyDT() As DataTable
        Return GetSelectDT(parWhereTxt:=" And 1=2 ")
    End Function

    ''' <summary>
    ''' Builds a similar shape without a database round trip, with every column typed as string. It
    ''' also adds an OldtrashNo column, which none of the SQL here reads or writes as a column. The
    ''' column list follows the parameter order used by UpdateData, so each parameter has a matching
    ''' column.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim I_DT As DataTable

        I_DT = New DataTable
        With I_DT
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("trashNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("OldtrashNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailYear", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailNo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailFrom", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailTo", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCC", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailBCC", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSubject", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContent", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAddrReply", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContentFormat", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailContentEncoding", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSubjectEncoding", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailReadNotification", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailAttachmentCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailPriority", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailDeliveryNotification", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailGroupCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailDataSourCode", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentIP", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailSentDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCreateUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailCreateDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailModifyUser", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            .Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj("mailModifyDTime", MyDataTableTool.DataColumnTool.DataColumnDataType.TypeString))
            ' The name is set so that a table filled from this shape names mmsTrashBox as its
            ' target.
            .TableName = TableName
        End With

        Return I_DT
    End Function

    ''' <summary>
    ''' Returns only the trashNo values of the matching rows by giving GetSelectSql a fixed " Select
    ''' trashNo" list, so parSelectTxt has no effect here. Filtering and parameter handling are the
    ''' same as in GetSelectDT, including the reuse of a caller-supplied parParams.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(
                    Optional ByVal parTrashNo As Integer = 0, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing _
                    , Optional ByRef parParams As ParameterCollection = Nothing _
                                   , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                   , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                   , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                    ) As DataTable
        Dim I_DT As DataTable
        Dim I_SqlCm As SqlClient.SqlCommand
        Dim I_Params As ParameterCollection
        Dim I_Sql As String

        I_Params = parParams
        If I_Params Is Nothing Then
            I_Params = New ParameterCollection
        End If
        If parTrashNo <> 0 Then
            I_Params.Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
        End If

        ' This text replaces the Select clause in GetSelectSql, so the result has exactly one
        ' column.
        I_Sql = " Select trashNo"
        Try
            I_SqlCm = CreateSqlCommand(GetSelectSql(parTrashNo, I_Sql, parWhereTxt, parOrderTxt), I_Params, parSqlCm, parSqlCn, parSqlTrans)
            I_DT = GetDBTable(I_SqlCm)
            I_DT.TableName = TableName
            Return I_DT
        Catch ex As Exception
            Throw ex
        Finally
            ' A connection that holds the caller's transaction stays open for the caller.
            If parSqlTrans Is Nothing Then CloseCn(parSqlCn)
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-column table with no rows. The column name comes from the data module's key
    ''' name and its type is Int32, matching the integer trashNo. No TableName is set.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim I_DT As DataTable
        Dim I_DC As DataColumn

        I_DT = New DataTable

        I_DC = New DataColumn
        I_DC.ColumnName = DataModule.mmsTrashBox.TablePKColName.trashNo
        I_DC.DataType = Type.GetType("System.Int32")
        I_DT.Columns.Add(I_DC)

        Return I_DT
    End Function

    ''' <summary>
    ''' Proposes the next key as text by reading Max(trashNo) and adding one. Example: a highest
    ''' trashNo of 41 gives "42", and an empty table gives "1". With a positive parTrashNo the
    ''' maximum is taken over that row alone, so an existing 7 gives "8" and a missing 7 gives "1".
    ''' </summary>
    Public Shared Function GetMaxPKCode( _
                     Optional ByVal parTrashNo As Integer = 0, _
                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                   , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                   , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                    ) As String
        Dim I_Params As ParameterCollection
        Dim I_Sql As String
        Dim I_Val As String
        Dim I_SqlCm As SqlClient.SqlCommand

        I_Params = New ParameterCollection
        If parTrashNo <> 0 Then
            I_Params.Add(DataModule.mmsTrashBox.TableDBParameter.trashNo(parTrashNo))
        End If

        ' An aggregate replaces the select list. GetSelectSql still appends Order By 1, which is
        ' valid on the single aggregate row.
        I_Sql = " Select Max(trashNo) As trashNo"

        Try
            I_SqlCm = CreateSqlCommand(GetSelectSql(parTrashNo, I_Sql), I_Params, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns a Nothing result into an empty string, which is how an empty
            ' table or an unmatched filter is detected.
            I_Val = GetDBVal(I_SqlCm) & ""
            If I_Val = "" Then
                I_Val = "1"
            Else
                If IsNumeric(I_Val) Then
                    ' CDbl parses the text, and the sum converts back to String on assignment; for
                    ' example "41" becomes 41.0 + 1 and then "42".
                    I_Val = CDbl(I_Val) + 1
                Else
                    I_Val = CDbl(I_Val) + 1
                End If
            End If

            Return I_Val
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fetches only trashNo through GetSelectDT and keeps its filtering, parameter and connection
    ''' handling. The select list is fixed, so parSelectTxt is accepted but replaced.
    ''' </summary>
    Public Shared Function GetSelectDataForDDL( _
                    Optional ByVal parTrashNo As Integer = 0, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing _
                    , Optional ByRef parParams As ParameterCollection = Nothing _
                                   , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                   , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                   , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                    ) As DataTable
        Dim I_DT As DataTable
        Dim I_Sql As String

        I_Sql = " Select trashNo"

        Try
            I_DT = GetSelectDT(parTrashNo, I_Sql, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
            Return I_DT

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Hands the whole DataTable to SqlDmlPreparation, which writes it to the table named by
    ''' parDT.TableName, using the kind of DML given by parSqlDMLType. When CheckConnection supplies
    ''' a new connection and transaction, this method commits on success, rolls back on failure, and
    ''' then closes the connection and disposes the transaction. With a caller's transaction, all of
    ''' that is left to the caller.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, _
                                                 ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                                                 Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
                                                 Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
                                                 Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                                                 )
        Dim I_isNewConnection As Boolean

        ' This two-argument overload prepares only the transaction and connection, because no SQL
        ' text or parameters are built here and the DataTable supplies the data.
        I_isNewConnection = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            Dim I_DA As New MyAutoUpdateDBData.SqlDmlPreparation
            With I_DA
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans

                .SetSqlDMLType = parSqlDMLType
                ' The target comes from the DataTable, so a table from GetSelectDT or GetEmptyDT,
                ' named with TableName, is written to mmsTrashBox.
                .TableName = parDT.TableName

                .UpdateData()
            End With
            ' The commit comes only after UpdateData has returned, so a failure partway through
            ' the table reaches the rollback below instead.
            If I_isNewConnection Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If I_isNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If I_isNewConnection Then
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes every table of a DataSet through the DataTable overload and passes the one connection
    ''' and transaction obtained here to each call. When this overload created them, its single
    ''' commit follows the writes of all tables, and a rollback covers them all. An empty DataSet
    ''' writes nothing and, if the transaction is new, commits it with no changes.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet, _
                                 ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType, _
                                 Optional ByRef parSqlCm As System.Data.SqlClient.SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing _
                         )
        Dim I_isNewConnection As Boolean
        Dim I_DT As DataTable
        I_isNewConnection = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            ' Each table is written to the target named by its own TableName. An exception from
            ' any table ends the loop and goes to the rollback below.
            For Each I_DT In parDS.Tables
                Call AutoUpdateDataToDBSrv(I_DT, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next
            If I_isNewConnection Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If I_isNewConnection Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            If I_isNewConnection Then
                ' The connection is closed before the transaction is disposed, the same order as
                ' in the DataTable overload.
                CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
