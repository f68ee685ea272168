Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient

'************************************************************
' DAT name: codCostKind
'*************************************************************
Public Class codCostKind
#Region "codCostKind-Base"

    Public Shared Function GetDeleteSql() As String  '删除Sql 
        Return " Delete From  codCostKind" & vbCrLf & _
           "               Where 1=1 " & vbCrLf & _
           "                   And cskCode = @parcskCode" & vbCrLf
    End Function

    Public Shared Function GetEditSql() As String  '更新Sql 
        Return " Update codCostKind Set " & vbCrLf & _
           "               cskCode = @parcskCode, cskName = @parcskName " & vbCrLf & _
", cskAliasNo = @parcskAliasNo, cskAliasName = @parcskAliasName " & vbCrLf & _
", cskCreateDate = @parcskCreateDate, cskStopFlag = @parcskStopFlag, cskStopDate = @parcskStopDate " & vbCrLf & _
   "                    Where 1=1 " & vbCrLf & _
   "                And cskCode = @parOldcskCode" & vbCrLf
    End Function

    Public Shared Function GetInsertSql() As String  '插入语句
        Return " Insert Into codCostKind ( " & vbCrLf & _
                                       "cskCode , cskName , cskAliasNo" & vbCrLf & _
                                       " , cskAliasName , cskCreateDate , cskStopFlag" & vbCrLf & _
                                       " , cskStopDate                       " & vbCrLf & _
                                      "                                  ) Values (" & vbCrLf & _
                                       "@parcskCode , @parcskName , @parcskAliasNo" & vbCrLf & _
                                       " , @parcskAliasName , @parcskCreateDate , @parcskStopFlag" & vbCrLf & _
                                       " , @parcskStopDate                       " & vbCrLf & _
                                       "                            )"
    End Function

#End Region

    Public Shared Function GetSelectSql(Optional ByVal parCskCode As String = Nothing, Optional ByVal parCskName As String = Nothing, Optional ByVal parStopDate As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As String

        Dim sql As String
        ' parSelectTxt replaces the default " Select * " whole, so it must begin with the Select
        ' keyword and its own column list.
        If parSelectTxt <> Nothing Then
            sql = parSelectTxt
        Else
            sql = " Select * "
        End If
        sql = sql & "  From  codCostKind" & vbCrLf & _
                    "              Where 1=1 " & vbCrLf

        If parCskCode <> Nothing Then
            sql = sql & " And cskCode =  @parCskCode"
        End If

        ' Uses Like rather than equality. GetSelectData appends "%" to the name, so "Tr" matches
        ' every name starting with "Tr".
        If parCskName <> Nothing Then
            sql = sql & " And cskName Like @parCskName "
        End If

        ' Keeps rows that were valid at some point in the month of parStopDate. d1 is the first
        ' day of that month and d2 the last, so for any day in February of a non-leap year, d1 is
        ' Y/2/1 and d2 is Y/2/28. A row passes when it was created by d2 and either its stop flag
        ' is not '1' (a null flag counts as not stopped) or it stopped after d1. CDate throws for
        ' text it cannot read as a date.
        If parStopDate <> Nothing Then      ''改成默认过滤日期是有效的数据，月 
            Dim d1 As String = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/1"
            Dim d2 As String = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/" & Date.DaysInMonth(CDate(parStopDate).Year, CDate(parStopDate).Month)
            sql = sql & " AND (ISNULL( cskCreateDate,'')" & "<=" & "'" & d2 & "' AND ( ISNULL(cskStopFlag,'')" & "<>" & "'1' OR cskStopDate>'" & d1 & "')) "
        End If

        ' Appended verbatim after the built conditions, so the text must start with its own " And
        ' " or " Or ".
        If parWhereTxt <> Nothing Then
            sql = sql & parWhereTxt
        End If

        ' An Order By is always emitted; without parOrderTxt, "1" sorts by the first selected
        ' column.
        sql = sql & "  Order By  "

        If parOrderTxt <> Nothing Then
            sql = sql & parOrderTxt
        Else
            sql = sql & "  1  "
        End If

        Return sql
    End Function

    ''' <summary>
    ''' Returns "Y" on success and rethrows any failure. Empty or omitted optional values are
    ''' written as NULL, so a caller that leaves a field out clears that column rather than keeping
    ''' its stored value.
    ''' </summary>
    Public Shared Function UpdateData(ByVal parCskCode As String, Optional ByVal parCskName As String = Nothing, Optional ByVal parCskAliasNo As String = Nothing, Optional ByVal parCskAliasName As String = Nothing, Optional ByVal parCskCreateDate As String = Nothing, Optional ByVal parCskStopFlag As String = Nothing, Optional ByVal parCskStopDate As String = Nothing, Optional ByVal parOldCskCode As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim vpc As New ParameterCollection
        Dim vParameter As SqlParameter

        Dim vInTrans As Boolean

        ' Falls back to the new code when no old code is given, so a caller that is not renaming
        ' the key can pass just parCskCode.
        vParameter = New SqlParameter("@parOldCskCode", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parOldCskCode <> Nothing, parOldCskCode, IIf(parCskCode <> Nothing, parCskCode, DBNull.Value))
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskCode", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskCode <> Nothing, parCskCode, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskName", SqlDbType.NVarChar, 0)
        vParameter.Value = IIf(parCskName <> Nothing, parCskName, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskAliasNo", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskAliasNo <> Nothing, parCskAliasNo, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskAliasName", SqlDbType.NVarChar, 0)
        vParameter.Value = IIf(parCskAliasName <> Nothing, parCskAliasName, DBNull.Value)
        vpc.Add(vParameter)

        ' The date arrives as a string on a DateTime parameter and is converted at execution, so
        ' unreadable text fails there and reaches the Catch below.
        vParameter = New SqlParameter("@parCskCreateDate", SqlDbType.DateTime, 0)
        vParameter.Value = IIf(parCskCreateDate <> Nothing, parCskCreateDate, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskStopFlag", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskStopFlag <> Nothing, parCskStopFlag, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskStopDate", SqlDbType.DateTime, 0)
        vParameter.Value = IIf(parCskStopDate <> Nothing, parCskStopDate, DBNull.Value)
        vpc.Add(vParameter)

        ' CheckConnection prepares parSqlCm from the SQL and parameters. When it returns True,
        ' this method finishes the work itself: it commits on success, rolls back on failure, and
        ' then disposes the command and closes the connection. When it returns False, the caller's
        ' transaction and connection are left open for the caller to finish.
        vInTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vpc, GetEditSql())

        Try
            Call DBSQLTool.GetDBVal(parSqlCm)

            'End Transaction
            If vInTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch vex As Exception
            ' The rollback runs before the rethrow, so no change from a failed statement stays
            ' pending in a transaction this method opened.
            If vInTrans Then
                parSqlTrans.Rollback()
                Throw (vex)
            Else
                Throw (vex)
            End If
        Finally
            If vInTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Follows the same flow as UpdateData but uses the insert statement and has no old-code
    ''' parameter; it returns "Y" or rethrows. Omitted fields are stored as NULL.
    ''' </summary>
    Public Shared Function InsertData(ByVal parCskCode As String, Optional ByVal parCskName As String = Nothing, Optional ByVal parCskAliasNo As String = Nothing, Optional ByVal parCskAliasName As String = Nothing, Optional ByVal parCskCreateDate As String = Nothing, Optional ByVal parCskStopFlag As String = Nothing, Optional ByVal parCskStopDate As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim vpc As New ParameterCollection
        Dim vParameter As SqlParameter

        Dim vInTrans As Boolean


        vParameter = New SqlParameter("@parCskCode", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskCode <> Nothing, parCskCode, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskName", SqlDbType.NVarChar, 0)
        vParameter.Value = IIf(parCskName <> Nothing, parCskName, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskAliasNo", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskAliasNo <> Nothing, parCskAliasNo, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskAliasName", SqlDbType.NVarChar, 0)
        vParameter.Value = IIf(parCskAliasName <> Nothing, parCskAliasName, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskCreateDate", SqlDbType.DateTime, 0)
        vParameter.Value = IIf(parCskCreateDate <> Nothing, parCskCreateDate, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskStopFlag", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskStopFlag <> Nothing, parCskStopFlag, DBNull.Value)
        vpc.Add(vParameter)

        vParameter = New SqlParameter("@parCskStopDate", SqlDbType.DateTime, 0)
        vParameter.Value = IIf(parCskStopDate <> Nothing, parCskStopDate, DBNull.Value)
        vpc.Add(vParameter)

        vInTrans = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vpc, GetInsertSql())

        Try
            Call DBSQLTool.GetDBVal(parSqlCm)

            'End Transaction
            If vInTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch vex As Exception
            If vInTrans Then
                parSqlTrans.Rollback()
                Throw (vex)
            Else
                Throw (vex)
            End If
        Finally
            If vInTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Deletes by code, with the same commit, rollback and cleanup rules as UpdateData. An empty or
    ''' omitted code is bound as NULL, and under SQL Server's default ANSI_NULLS setting "cskCode =
    ''' NULL" matches no row.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parCskCode As String, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String


        Dim vpc As New ParameterCollection
        Dim vParameter As SqlParameter

        Dim vInTrans As Boolean

        vParameter = New SqlParameter("@parCskCode", SqlDbType.VarChar, 0)
        vParameter.Value = IIf(parCskCode <> Nothing, parCskCode, DBNull.Value)
        vpc.Add(vParameter)

        vInTrans = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vpc, GetDeleteSql())

        Try
            Call DBSQLTool.GetDBVal(parSqlCm)

            'End Transaction
            If vInTrans Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch vex As Exception
            If vInTrans Then
                parSqlTrans.Rollback()
                Throw (vex)
            Else
                Throw (vex)
            End If
        Finally
            If vInTrans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs the query from GetSelectSql with the same filter arguments and returns the rows as a
    ''' DataTable; no transaction is involved.
    ''' </summary>
    Public Shared Function GetSelectData(Optional ByVal parCskCode As String = Nothing, Optional ByVal parCskName As String = Nothing, Optional ByVal parStopDate As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing) As DataTable


        Dim vInTrans As Boolean
        ' The two-argument CheckConnection decides who owns the connection. When it returns True,
        ' the Finally block disposes the command and closes the connection.
        vInTrans = CheckConnection(parSqlCm, parSqlCn)

        Try
            Dim vpc As New ParameterCollection
            Dim vParameter As SqlParameter

            ' Each parameter is added under exactly the test GetSelectSql uses for its clause.
            ' Changing one condition without the other leaves a placeholder unbound or a parameter
            ' unused.
            If parCskCode <> Nothing Then
                vParameter = New SqlParameter("@parCskCode", SqlDbType.VarChar, 0)
                vParameter.Value = parCskCode
                vpc.Add(vParameter)
            End If


            If parCskName <> Nothing Then
                vParameter = New SqlParameter("@parCskName", SqlDbType.VarChar, 0)
                ' The trailing "%" turns the Like in GetSelectSql into a prefix match.
                vParameter.Value = parCskName + "%"
                vpc.Add(vParameter)
            End If


            Dim vSql As String = GetSelectSql(parCskCode, parCskName, parStopDate, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim vCm As SqlCommand = CreateSqlCommand(vSql, vpc, parSqlCm, parSqlCn, Nothing)

            Return DBSQLTool.GetDBTable(vCm)

        Catch vex As Exception
            Throw (vex)
        Finally
            If vInTrans Then
                parSqlCm.Dispose()
                CloseCn(parSqlCn)
            End If
        End Try

    End Function
End Class
