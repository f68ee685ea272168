' Builds the SQL text for the actMain1Group table and runs inserts, key-changing updates, deletes,
' reads, next-key lookups and DataTable-driven saves against it, with rows identified by the
' three-part key acmYear, acmNo, acmNo1. Reads start from actMain1 (alias M1) and left-join the
' group row (G) and the actMain header (M), so an actMain1 line is returned even when it has no
' group row. Each write method fills a ParameterCollection from TableDBParameter and passes it
' with one of the Get*Sql strings to CheckConnection, then runs the command. The Boolean returned
' by CheckConnection decides whether the method itself commits or rolls back and releases the
' command, connection and transaction; when it is False none of that happens, so a transaction the
' caller passes in can span several calls. Every integer filter treats 0 as "not given", because
' the Optional Integer defaults of Nothing are 0.
Imports DB.VelvaVio.DAT.DataModule
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyDataTableTool.DataColumnTool
Imports MyAutoUpdateDBData.EnumClass
Imports DB.VelvaVio.DAT.DataModule.actMain1Group

Namespace Global.DB.VelvaVio.DAT.DAL
''' <summary>
''' All members are Shared; the class holds no state between calls.
''' </summary>
Public Class ActMain1Group

    ''' <summary>
    ''' The batch first stamps acmModifyUser and acmModifyDTime on the target row and then deletes
    ''' that same row. Both statements match on the full three-part key, so each statement affects
    ''' at most the one row with that key.
    ''' </summary>
    Public Shared Function GetDeleteSql() As String
        Dim sql As String

        ' "Where 1=1" lets every condition be written uniformly as " And ...".
        sql = "" & _
        " Update actMain1Group Set " & vbCrLf & _
        "acmModifyUser = @paracmModifyUser" & vbCrLf & _
        ", acmModifyDTime = @paracmModifyDTime" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And acmYear = @paracmYear" & vbCrLf & _
        " And acmNo = @paracmNo" & vbCrLf & _
        " And acmNo1 = @paracmNo1" & vbCrLf & _
        "; " & vbCrLf & _
        " Delete From  ActMain1Group" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And acmYear = @paracmYear" & vbCrLf & _
        " And acmNo = @paracmNo" & vbCrLf & _
        " And acmNo1 = @paracmNo1" & vbCrLf & _
        "; "

        Return sql
    End Function

    Public Shared Function GetEditSql() As String
        Dim sql As String


        sql = "" & _
        " Update ActMain1Group Set " & vbCrLf & _
        "               acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
        ", acmNo1 = @paracmNo1, acmTopNo1 = @paracmTopNo1 " & vbCrLf & _
        ", acmSourNo1 = @paracmSourNo1, acmModifyUser = @paracmModifyUser, acmModifyDTime = @paracmModifyDTime " & vbCrLf & _
        "                    Where 1=1 " & vbCrLf & _
        "                And acmYear = @parOldacmYear" & vbCrLf & _
        "                And acmNo = @parOldacmNo" & vbCrLf & _
        "                And acmNo1 = @parOldacmNo1" & vbCrLf & _
        ""

        Return sql
    End Function

    Public Shared Function GetInsertSql() As String
        Dim sql As String

        sql = "" & _
        " Insert Into ActMain1Group ( " & vbCrLf & _
        "acmYear , acmNo , acmNo1" & vbCrLf & _
        " , acmTopNo1 , acmSourNo1 , acmModifyUser" & vbCrLf & _
        " , acmModifyDTime                       " & vbCrLf & _
        "                                  ) Values (" & vbCrLf & _
        "@paracmYear , @paracmNo , @paracmNo1" & vbCrLf & _
        " , @paracmTopNo1 , @paracmSourNo1 , @paracmModifyUser" & vbCrLf & _
        " , @paracmModifyDTime                       " & vbCrLf & _
        "                            )"

        Return sql
    End Function

    Public Shared Function GetSelectSql( _
                Optional ByVal paracmYear As Integer = 0 _
                , Optional ByVal paracmNo As Integer = 0 _
                , Optional ByVal paracmTopNo1 As Integer = 0 _
                , Optional ByVal paracmSourNo1 As Integer = 0 _
                , Optional ByVal paracmNo1 As Integer = 0 _
                , Optional ByVal parSelectTxt As String = Nothing _
                                    , Optional ByVal parWhereTxt As String = Nothing _
                                    , Optional ByVal parOrderTxt As String = Nothing _
                                    ) As String
        Dim sql As String

        ' In VB, Nothing and "" compare equal for strings, so an empty parSelectTxt also falls
        ' back to the default list. The same holds for parWhereTxt and parOrderTxt below.
        If parSelectTxt <> Nothing Then
            sql = parSelectTxt
        Else
            sql = "" & _
            " Select " & vbCrLf & _
            "       M1.acmYear, M1.acmNo, M1.acmNo1, M1.acmMemo, M1.acmMoney, G.acmTopNo1, G.acmSourNo1 " & vbCrLf & _
            "       , IsNull(IsNulL(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum " & vbCrLf & _
            "       , (Select Count(*) From actPayVisa PV  " & vbCrLf & _
            "               Where PV.acmYear=M.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=M.acmNo " & vbCrLf & _
            "                   And PV.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf & _
            "           ) As PVCnt" & vbCrLf & _
            ""
        End If

        sql += "" & _
        "   From actMain1 M1" & vbCrLf & _
        "       Left Join actMain1Group G On M1.acmYear=G.acmYear And M1.acmNo=G.acmNo And M1.acmNo1=G.acmNo1" & vbCrLf & _
        "       Left Join actMain M On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf & _
        "   Where 1=1 " & vbCrLf & _
        ""

        ' Each filter is added only for a non-zero argument, so a key value of 0 can never be
        ' filtered on here. The caller must also have added the matching parameter to the command.
        If paracmYear <> Nothing Then
            sql += " And M1.acmYear=@parAcmYear  "
        End If

        If paracmNo <> Nothing Then
            sql += " And M1.acmNo =  @paracmNo"
        End If

        If paracmTopNo1 <> Nothing Then
            sql += " And acmTopNo1 =  @paracmTopNo1"
        End If

        If paracmSourNo1 <> Nothing Then
            sql += " And acmSourNo1 =  @paracmSourNo1"
        End If

        If paracmNo1 <> Nothing Then
            sql += " And M1.acmNo1 =  @parAcmNo1"
        End If

        ' parWhereTxt is appended verbatim after the built conditions, so it has to begin with "
        ' And " (or " Or ") to form valid SQL.
        If parWhereTxt <> Nothing Then sql += parWhereTxt

        sql += "" & _
            "  Order By  "        'order by 條件

        If parOrderTxt <> Nothing Then
            sql += parOrderTxt    'order by 條件
        Else
            ' With no parOrderTxt, "Order By 1" sorts on the first column of the select list,
            ' whichever list was used.
            sql += "  1  "
        End If

        Return sql
    End Function


    ''' <summary>
    ''' This name is stamped on every DataTable returned here. The save methods pass a table's
    ''' TableName on to the update helper.
    ''' </summary>
    Public Shared ReadOnly Property TableName() As String
        Get
            Return "actMain1Group"
        End Get
    End Property


    ''' <summary>
    ''' Returns "Y" on success and rethrows any failure. To change a key, pass the new value with
    ''' its old one. For example, moving acmNo1 from 3 to 4 means parAcmNo1=4 and parOldAcmNo1=3,
    ''' while the year and number default their old values to the new ones.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parAcmYear As Integer _
                                , ByVal parAcmNo As Integer _
                                , ByVal parAcmNo1 As Integer _
                                , Optional ByVal parAcmTopNo1 As Integer = Nothing _
                                , Optional ByVal parAcmSourNo1 As Integer = Nothing _
                                , Optional ByVal parAcmModifyUser As String = Nothing _
                                , Optional ByVal parAcmModifyDTime As String = Nothing _
                                , Optional ByVal parOldAcmYear As Integer = Nothing _
                                , Optional ByVal parOldAcmNo As Integer = Nothing _
                                , Optional ByVal parOldAcmNo1 As Integer = Nothing _
                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                    ) As String

        Dim paramCollection As New ParameterCollection
        Dim ifCnOpen As Boolean  '檢查連線狀態

        paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        ' An old key of 0 counts as "not supplied" and falls back to the new value. So a key
        ' cannot be changed away from 0 through this method.
        paramCollection.Add(TableDBParameter.OldacmYear(If(parOldAcmYear <> Nothing, parOldAcmYear, parAcmYear)))
        paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        paramCollection.Add(TableDBParameter.OldacmNo(If(parOldAcmNo <> Nothing, parOldAcmNo, parAcmNo)))
        paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))
        paramCollection.Add(TableDBParameter.OldacmNo1(If(parOldAcmNo1 <> Nothing, parOldAcmNo1, parAcmNo1)))
        paramCollection.Add(TableDBParameter.acmTopNo1(parAcmTopNo1))
        paramCollection.Add(TableDBParameter.acmSourNo1(parAcmSourNo1))
        paramCollection.Add(TableDBParameter.acmModifyUser(parAcmModifyUser))
        paramCollection.Add(TableDBParameter.acmModifyDTime(parAcmModifyDTime))

        ' CheckConnection receives the command, transaction and connection ByRef together with the
        ' edit SQL. The flag it returns decides whether the Commit, Rollback and disposal below
        ' run.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCollection, ActMain1Group.GetEditSql())

        Try
            ' GetDBVal runs the command; its returned value is not used, so success is signalled
            ' only by reaching Return "Y".
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If ifCnOpen = True Then
                parSqlTrans.Commit()     '提交更新資料庫
            End If
            Return "Y"
        Catch ex As Exception
            ' On failure the rollback happens only for a transaction this call owns; otherwise
            ' undoing the work is left to the caller's transaction.
            If ifCnOpen = True Then
                parSqlTrans.Rollback()      '交易資料庫命令復原
            End If
            Throw ex
        Finally
            '20100610關閉並釋放資源
            If ifCnOpen = True Then
                ' Cleanup is limited to the owned case so that a caller's open connection stays
                ' usable for its next call.
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Inserts one row with the same ownership rules as UpdateData. An omitted acmTopNo1 or
    ''' acmSourNo1 is bound as 0, and "Y" is returned on success.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNo As Integer _
                                    , ByVal parAcmNo1 As Integer _
                                    , Optional ByVal parAcmTopNo1 As Integer = Nothing _
                                    , Optional ByVal parAcmSourNo1 As Integer = Nothing _
                                    , Optional ByVal parAcmModifyUser As String = Nothing _
                                    , Optional ByVal parAcmModifyDTime As String = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                    ) As String

        Dim paramCollection As New ParameterCollection
        Dim ifCnOpen As Boolean  '檢查連線狀態

        paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))
        paramCollection.Add(TableDBParameter.acmTopNo1(parAcmTopNo1))
        paramCollection.Add(TableDBParameter.acmSourNo1(parAcmSourNo1))
        paramCollection.Add(TableDBParameter.acmModifyUser(parAcmModifyUser))
        paramCollection.Add(TableDBParameter.acmModifyDTime(parAcmModifyDTime))

        ' Unlike UpdateData there are no Old parameters, because the insert SQL refers only to the
        ' new values.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCollection, ActMain1Group.GetInsertSql())

        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If ifCnOpen = True Then
                parSqlTrans.Commit()     '提交更新資料庫
            End If
            Return "Y"
        Catch ex As Exception
            If ifCnOpen = True Then
                parSqlTrans.Rollback()      '交易資料庫命令復原
            End If
            Throw ex
        Finally
            '20100610關閉並釋放資源
            If ifCnOpen = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Stamps the modify user and time and deletes the row in one batch. It returns the string "Y"
    ''' typed as Object.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer _
                                , ByVal parAcmNo As Integer _
                                , ByVal parAcmNo1 As Integer _
                                , Optional ByVal parAcmModifyUser As String = Nothing _
                                , Optional ByVal parAcmModifyDTime As String = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                    ) As Object

        Dim paramCollection As New ParameterCollection
        Dim ifCnOpen As Boolean  '檢查連線狀態

        paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))
        paramCollection.Add(TableDBParameter.acmModifyUser(parAcmModifyUser))
        paramCollection.Add(TableDBParameter.acmModifyDTime(parAcmModifyDTime))

        ' Both statements in the delete batch share the same three key parameters, so each is
        ' added to the collection only once.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCollection, ActMain1Group.GetDeleteSql())

        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If ifCnOpen = True Then
                parSqlTrans.Commit()     '提交更新資料庫
            End If
            Return "Y"
        Catch ex As Exception
            If ifCnOpen = True Then
                parSqlTrans.Rollback()      '交易資料庫命令復原
            End If
            Throw ex
        Finally
            '20100610關閉並釋放資源
            If ifCnOpen = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Returns the joined actMain1 rows filtered by the non-zero keys and parWhereTxt, with
    ''' TableName set to actMain1Group. acmTopNo1 and acmSourNo1 are passed to GetSelectSql as 0, so
    ''' those filters never appear here.
    ''' </summary>
    Public Shared Function GetSelectDT(Optional ByVal parAcmYear As Integer = Nothing _
                                        , Optional ByVal parAcmNo As Integer = Nothing _
                                        , Optional ByVal parAcmNo1 As Integer = Nothing _
                                        , Optional ByVal parSelectTxt As String = Nothing _
                                        , Optional ByVal parWhereTxt As String = Nothing _
                                        , Optional ByVal parOrderTxt As String = Nothing _
                                        , Optional ByRef parParams As ParameterCollection = Nothing _
                                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                        , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                        , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                        ) As DataTable

        Dim resultDT As DataTable
        Dim sqlstr As String
        ' parParams is taken by reference and the parameters are added to that same object. A
        ' collection the caller reuses across calls therefore keeps accumulating entries.
        Dim paramCollection As ParameterCollection = parParams
        If paramCollection Is Nothing Then paramCollection = New ParameterCollection
        ' The year parameter is always added, even at 0; GetSelectSql refers to it only for a year
        ' other than 0.
        paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        '---Begin 安排查詢參數與欄位---------------------------------------------------   
        If parAcmNo <> Nothing Then
            paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        End If

        If parAcmNo1 <> Nothing Then
            paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))
        End If

        Try
            ' The key arguments must go in the same order as GetSelectSql's signature: year,
            ' number, top, source, line.
            sqlstr = GetSelectSql(parAcmYear, parAcmNo, 0, 0, parAcmNo1, parSelectTxt, parWhereTxt, parOrderTxt)

            resultDT = MyDBTools.DBSQLTool.GetDBTable(MyDBTools.DBSQLTool.CreateSqlCommand(sqlstr, paramCollection, parSqlCm, parSqlCn, parSqlTrans))
            resultDT.TableName = ActMain1Group.TableName
            Return resultDT
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed only when no transaction was supplied. Inside a caller's
            ' transaction it stays open for the following commands.
            If parSqlTrans Is Nothing Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function


    Public Shared Function GetEmptyDT() As DataTable
        ' The fifth argument is parWhereTxt; " And 1=2 " matches nothing, so the result has the
        ' default select's columns and types but no rows.
        Return GetSelectDT(, , , , " And 1=2 ")
    End Function


    ''' <summary>
    ''' Builds a row-less table in memory without querying the database, with every column typed as
    ''' string. It includes the Old key columns that UpdateData takes, so it can carry both the new
    ''' and old key values.
    ''' </summary>
    Public Shared Function GetEmptyDTByStringType() As DataTable
        Dim dtb As New DataTable

        dtb.Columns.Add(GetNewDataColumnObj("acmYear", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("OldacmYear", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("acmNo", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("OldacmNo", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("acmNo1", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("OldacmNo1", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("acmTopNo1", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("acmSourNo1", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("acmModifyUser", DataColumnDataType.TypeString))
        dtb.Columns.Add(GetNewDataColumnObj("acmModifyDTime", DataColumnDataType.TypeString))

        dtb.TableName = ActMain1Group.TableName
        Return dtb
    End Function


    ''' <summary>
    ''' Returns only the three key columns of the matching actMain1 rows. Unlike GetSelectDT,
    ''' acmYear is added as a parameter only when it is non-zero, matching the way GetSelectSql adds
    ''' the year filter.
    ''' </summary>
    Public Shared Function GetPrimaryKeyDataDT(Optional ByVal parAcmYear As Integer = Nothing _
                                                , Optional ByVal parAcmNo As Integer = Nothing _
                                                , Optional ByVal parAcmNo1 As Integer = Nothing _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional ByRef parParams As ParameterCollection = Nothing _
                                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                ) As DataTable
        Dim resultDT As DataTable
        Dim sqlstr As String
        Dim paramCollection As ParameterCollection = parParams
        If paramCollection Is Nothing Then paramCollection = New ParameterCollection
        Dim selectField As String

        '主要限定條件
        If parAcmYear <> Nothing Then paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> Nothing Then paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        If parAcmNo1 <> Nothing Then paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))

        '---Begin 安排查詢參數與欄位---------------------------------------------------   
        selectField = " Select M1.acmYear, M1.acmNo, M1.acmNo1"

        Try
            ' The fixed key-only select list is handed to GetSelectSql in the parSelectTxt
            ' position, so the usual joins and filters still follow it.
            sqlstr = GetSelectSql(parAcmYear, parAcmNo, 0, 0, parAcmNo1, selectField, parWhereTxt, parOrderTxt)

            resultDT = MyDBTools.DBSQLTool.GetDBTable(MyDBTools.DBSQLTool.CreateSqlCommand(sqlstr, paramCollection, parSqlCm, parSqlCn, parSqlTrans))
            resultDT.TableName = ActMain1Group.TableName
            Return resultDT
        Catch ex As Exception
            Throw ex
        Finally
            If parSqlTrans Is Nothing Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function


    ''' <summary>
    ''' Builds a row-less table of the three key columns as Int32, named through TablePKColName.
    ''' Unlike the other empty tables, its TableName is left unset.
    ''' </summary>
    Public Shared Function GetPrimaryKeyEmptyDT() As DataTable
        Dim myTable As New DataTable
        Dim myColumn As DataColumn

        myColumn = New DataColumn()
        myColumn.ColumnName = TablePKColName.acmYear
        myColumn.DataType = System.Type.GetType("System.Int32")
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn()
        myColumn.ColumnName = TablePKColName.acmNo
        myColumn.DataType = System.Type.GetType("System.Int32")
        myTable.Columns.Add(myColumn)

        myColumn = New DataColumn()
        myColumn.ColumnName = TablePKColName.acmNo1
        myColumn.DataType = System.Type.GetType("System.Int32")
        myTable.Columns.Add(myColumn)


        Return myTable
    End Function


    '----------------------Begin 取得Table的Primary Key資料並加1 取得最新的PKKey值--------
    Public Shared Function GetMaxPKCode(Optional ByVal parAcmYear As Integer = Nothing _
                                                , Optional ByVal parAcmNo As Integer = Nothing _
                                                , Optional ByVal parAcmNo1 As Integer = Nothing _
                                        , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                            , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                            , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                        ) As String
        ' PKCodeStr starts as Nothing so that the first Max column gets no leading comma. Each key
        ' that is supplied becomes a filter, and each key that is omitted becomes a Max column.
        Dim PKCodeStr As String = Nothing
        Dim resultStr As String
        Dim paramCollection As New ParameterCollection
        Dim sqlcm As SqlCommand

        '主要限定條件
        If parAcmYear <> Nothing Then paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        If parAcmNo <> Nothing Then paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        If parAcmNo1 <> Nothing Then paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))

        ' Example: year 5 and number 7 given, line omitted gives " Select Max(M1.acmNo1) As
        ' acmNo1" filtered on year 5 and number 7. If the highest line there is 3, the method
        ' returns "4".
        If parAcmYear = Nothing Then
            If PKCodeStr <> Nothing Then PKCodeStr += ", "
            PKCodeStr += "Max(M1.acmYear) As acmYear"
        End If
        If parAcmNo = Nothing Then
            If PKCodeStr <> Nothing Then PKCodeStr += ", "
            PKCodeStr += "Max(M1.acmNo) As acmNo"
        End If
        If parAcmNo1 = Nothing Then
            If PKCodeStr <> Nothing Then PKCodeStr += ", "
            PKCodeStr += "Max(M1.acmNo1) As acmNo1"
        End If

        ' The Max columns read actMain1 (M1), not the group table. When more than one key is
        ' omitted the list holds several Max columns, but only the single value GetDBVal returns
        ' is used.
        PKCodeStr = " Select " & PKCodeStr

        Try
            sqlcm = MyDBTools.DBSQLTool.CreateSqlCommand(ActMain1Group.GetSelectSql(parAcmYear, parAcmNo, 0, 0, parAcmNo1, PKCodeStr), _
                                                        paramCollection, parSqlCm, parSqlCn, parSqlTrans)
            ' Appending "" turns the value into a string. With no matching rows Max yields NULL,
            ' which ends up as an empty string here.
            resultStr = MyDBTools.DBSQLTool.GetDBVal(sqlcm) & ""

            ' An empty result means no existing key in that scope, so numbering starts at 1.
            If resultStr = "" Then
                resultStr = "1"
            Else
                If IsNumeric(resultStr) = True Then
                    ' The value is incremented as a Double and stored back into the String result.
                    resultStr = CDbl(resultStr) + 1
                Else
                    resultStr = CDbl(resultStr) + 1
                End If
            End If

            Return resultStr
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '----------------------End 取得Table的Primary Key資料並加1 取得最新的PKKey值-----------


    '----------------------Begin 可Call來填下拉選單的dt來源--------
    Public Shared Function GetSelectDataForDDL(Optional ByVal parAcmYear As Integer = Nothing _
                                                , Optional ByVal parAcmNo As Integer = Nothing _
                                                , Optional ByVal parAcmNo1 As Integer = Nothing _
                                                , Optional ByVal parSelectTxt As String = Nothing _
                                                , Optional ByVal parWhereTxt As String = Nothing _
                                                , Optional ByVal parOrderTxt As String = Nothing _
                                                , Optional ByRef parParams As ParameterCollection = Nothing _
                                                , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                                ) As DataTable

        ' Delegates to GetSelectDT with a key-only select list. It therefore inherits
        ' GetSelectDT's parameter handling and connection closing.
        Dim selectField As String
        selectField = " Select M1.acmYear, M1.acmNo, M1.acmNo1"

        Try
            Return GetSelectDT(parAcmYear, parAcmNo, parAcmNo1, selectField, parWhereTxt, parOrderTxt, parParams, parSqlCm, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '----------------------End 可Call來填下拉選單的dt來源--------


    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable _
                                           , ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
                                           , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                           , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                           , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                          )
        ' The DataTable overload hands the rows to SqlDmlPreparation, which generates and runs the
        ' statements. This method only supplies the connection and transaction and decides commit
        ' or rollback.
        Dim ifCnOpen As Boolean  '檢查連線狀態
        Dim SqlDmlObj As MyAutoUpdateDBData.SqlDmlPreparation
        ' This overload of CheckConnection takes only the transaction and connection; the command
        ' argument plays no part in this method.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            SqlDmlObj = New MyAutoUpdateDBData.SqlDmlPreparation
            With SqlDmlObj
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table is taken from parDT.TableName. A table that did not come from
                ' one of the builders above must be named before the call.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            ' The commit happens only when this call owns the transaction, after UpdateData has
            ' processed the whole table.
            If ifCnOpen = True Then parSqlTrans.Commit()     '提交更新資料庫
        Catch ex As Exception
            If ifCnOpen = True Then parSqlTrans.Rollback()     '交易資料庫命令復原
            Throw ex
        Finally
            '20100610關閉並釋放資源
            If ifCnOpen = True Then
                ' Owned resources are released here, the connection through CloseCn and the
                ' transaction by Dispose.
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Saves every table of the DataSet with one DML type, running each table through the DataTable
    ''' overload.
    ''' </summary>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDS As DataSet _
                                           , ByVal parSqlDMLType As MyAutoUpdateDBData.EnumClass.SqlDMLType _
                                           , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                           , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                           , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                          )

        Dim ifCnOpen As Boolean  '檢查連線狀態

        ' The outer call checks the connection once, before the loop, so the inner calls receive
        ' the connection and transaction variables it has already filled in.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            For Each dt As DataTable In parDS.Tables
                ' Each table keeps its own TableName, and the inner call passes that name on to
                ' SqlDmlPreparation.
                AutoUpdateDataToDBSrv(dt, parSqlDMLType, , parSqlCn, parSqlTrans)
            Next
            ' The commit runs once, after all tables have been processed. An exception from any
            ' table leads to the rollback below when this call owns the transaction.
            If ifCnOpen = True Then parSqlTrans.Commit()     '提交更新資料庫
        Catch ex As Exception
            If ifCnOpen = True Then parSqlTrans.Rollback()      '交易資料庫命令復原
            Throw ex
        Finally
            '20100610關閉並釋放資源
            If ifCnOpen = True Then
                ' Release happens only here in the owned case, after the loop has finished or
                ' failed.
                MyDBTools.DBSQLTool.CloseCn(parSqlCn)
                parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
End Namespace
