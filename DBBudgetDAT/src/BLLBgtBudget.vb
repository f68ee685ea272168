Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

''' <summary>
''' Builds one SqlParameter per column value, takes the SQL text from DALBgtBudget, and runs it
''' through DBSQLTool, either in a connection and transaction that CheckConnection reports as owned
''' here or in the command, connection and transaction the caller passes by reference. UpdateData is
''' an instance method, while InsertData, DeleteData and GetSelectData are Shared, so only the
''' update needs a BLLBgtBudget object. The three write methods share one order: build every
''' parameter, call CheckConnection, execute, then commit, roll back and release only when lbIsTrans
''' is True.
''' </summary>
Public Class BLLBgtBudget
#Region "==================UpdateData 更新资料=================="
    ''' <summary>
    ''' 更新资料
    ''' </summary>
    ''' <param name="parBgtYear">预算年份</param>
    ''' <param name="parBgtNo">预算流水号</param>
    ''' <param name="parBgtTeaCode">年度-教师代号</param>
    ''' <param name="parBgtMarkUnitNo">预算计划-申请单位代号</param>
    ''' <param name="parBgtMarkUnitSubNo">预算计划-申请单位子代号</param>
    ''' <param name="parBgtMarkUserNo">预算计划-申请人账号</param>
    ''' <param name="parBgtDepCode">预算计划-会计代号1</param>
    ''' <param name="parBgtDptwCode">预算计划-部门代号(空2)</param>
    ''' <param name="parBgtWorkUnitNo">预算计划-执行单位代号</param>
    ''' <param name="parBgtWorkUnitSubNo">预算计划-执行单位子代号</param>
    ''' <param name="parBgtOutlayYear">预算计划-融资年度</param>
    ''' <param name="parBgtPlanCode">预算计划-计划代号</param>
    ''' <param name="parBgtOutlayCode">预算计划-科目支出代号</param>
    ''' <param name="parBgtBgtSourceCode">预算计划-经费来源代号</param>
    ''' <param name="parBgtAccKind">预算计划-计划用途</param>
    ''' <param name="parBgtBizCode">预算计划-经济用途代码</param>
    ''' <param name="parBgtKind">预算计划-分类</param>
    ''' <param name="parBgtIndepFlag">预算计划-是否独立入帐</param>
    ''' <param name="parBgtValKind">预算计划-金额类型代号</param>
    ''' <param name="parBgtMoney">预算金额</param>
    ''' <param name="parBgtFreezeMoney">冻结金额</param>
    ''' <param name="parBgtDate">申请日期</param>
    ''' <param name="parBgsNo">预算提案 流水号</param>
    ''' <param name="parBgtMemo">说明</param>
    ''' <param name="parPassFlag">核定-通过与否</param>
    ''' <param name="parPassDTime">核定-时间</param>
    ''' <param name="parPassUser">核定-人员</param>
    ''' <param name="parCreateDTime">新增时间</param>
    ''' <param name="parCreateUser">新增人员</param>
    ''' <param name="parModifyDTime">修改时间</param>
    ''' <param name="parModifyUser">修改人员</param>
    ''' <param name="parBgtGbaFlag">总预算</param>
    ''' <param name="parAcmYear">会计年度</param>
    ''' <param name="parAcmNo">会计流水号</param>
    ''' <param name="parBgtBidFlag">是否公开招标</param>
    ''' <param name="parAcmNo1">关联会计流水号1</param>
    ''' <param name="parAcmNo2">关联会计流水号2</param>
    ''' <param name="parBgtMainCode">预算计划-科目主代号</param>
    ''' <param name="parBgtWorkCode">预算计划-工作计划代号</param>
    ''' <param name="parBgtOutlaySubCode">预算计划-科目支出子代号</param>
    ''' <param name="parBgtSubKind">预算计划-子分类</param>
    ''' <param name="parOldBgtYear">预算年份-Old</param>
    ''' <param name="parOldBgtNo">预算流水号-Old</param>
    ''' <param name="parSqlCm">Transaction SqlCommand</param>
    ''' <param name="parSqlCn">Transaction SqlConnection</param>
    ''' <param name="parSqlTrans">Transaction SqlTransaction</param>
    Public Function UpdateData(ByVal parBgtYear As Integer,
                               ByVal parBgtNo As Integer,
                               Optional ByVal parBgtTeaCode As String = Nothing,
                               Optional ByVal parBgtMarkUnitNo As String = Nothing,
                               Optional ByVal parBgtMarkUnitSubNo As String = Nothing,
                               Optional ByVal parBgtMarkUserNo As String = Nothing,
                               Optional ByVal parBgtDepCode As String = Nothing,
                               Optional ByVal parBgtDptwCode As String = Nothing,
                               Optional ByVal parBgtWorkUnitNo As String = Nothing,
                               Optional ByVal parBgtWorkUnitSubNo As String = Nothing,
                               Optional ByVal parBgtOutlayYear As Integer = Nothing,
                               Optional ByVal parBgtPlanCode As String = Nothing,
                               Optional ByVal parBgtOutlayCode As String = Nothing,
                               Optional ByVal parBgtBgtSourceCode As String = Nothing,
                               Optional ByVal parBgtAccKind As String = Nothing,
                               Optional ByVal parBgtBizCode As String = Nothing,
                               Optional ByVal parBgtKind As String = Nothing,
                               Optional ByVal parBgtIndepFlag As String = Nothing,
                               Optional ByVal parBgtValKind As String = Nothing,
                               Optional ByVal parBgtMoney As Double = Nothing,
                               Optional ByVal parBgtFreezeMoney As Double = Nothing,
                               Optional ByVal parBgtDate As String = Nothing,
                               Optional ByVal parBgtMemo As String = Nothing,
                               Optional ByVal parPassFlag As String = Nothing,
                               Optional ByVal parPassDTime As String = Nothing,
                               Optional ByVal parPassUser As String = Nothing,
                               Optional ByVal parBgsNo As Integer = Nothing,
                               Optional ByVal parCreateDTime As String = Nothing,
                               Optional ByVal parCreateUser As String = Nothing,
                               Optional ByVal parModifyDTime As String = Nothing,
                               Optional ByVal parModifyUser As String = Nothing,
                               Optional ByVal parBgtGbaFlag As String = Nothing,
                               Optional ByVal parAcmYear As Integer = Nothing,
                               Optional ByVal parAcmNo As Integer = Nothing,
                               Optional ByVal parBgtBidFlag As String = Nothing,
                               Optional ByVal parAcmNo1 As Integer = Nothing,
                               Optional ByVal parAcmNo2 As Integer = Nothing,
                               Optional ByVal parBgtMainCode As String = Nothing,
                               Optional ByVal parBgtWorkCode As String = Nothing,
                               Optional ByVal parBgtOutlaySubCode As String = Nothing,
                               Optional ByVal parBgtSubKind As String = Nothing,
                               Optional ByVal parOldBgtYear As Integer = Nothing,
                               Optional ByVal parOldBgtNo As Integer = Nothing,
                               Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                               Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                               Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        '将传入参数化组
        Dim lsPar As New DBBaseTool.ParameterCollection
        ' One variable is reused for every parameter, but each assignment below makes a New
        ' SqlParameter before Add, so the collection keeps a distinct object per column and later
        ' reassignments leave parameters already added unchanged.
        Dim lsSqlPar As SqlClient.SqlParameter
        '预算年份-Old
        lsSqlPar = New SqlClient.SqlParameter("@parOldBgtYear", SqlDbType.SmallInt)
        ' Picks the old year by a two-step fallback: a positive parOldBgtYear wins, else a
        ' positive parBgtYear, else SqlInt16.Null. Omitted Integer optionals arrive as 0, so a
        ' caller that never passes the old key sends the same year in @parOldBgtYear and
        ' @parBgtYear. IIf evaluates all its arguments before choosing, which costs nothing here
        ' because each is a plain value.
        lsSqlPar.Value = IIf(parOldBgtYear > 0, parOldBgtYear, IIf(parBgtYear > 0, parBgtYear, SqlTypes.SqlInt16.Null))
        lsPar.Add(lsSqlPar)
        '预算年份
        lsSqlPar = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt)
        ' The new year goes out as SmallInt: a positive value is used as is, while 0 (the value an
        ' omitted argument takes) or a negative becomes SqlInt16.Null, so the parameter is always
        ' in the collection even when it carries no value.
        lsSqlPar.Value = IIf(parBgtYear > 0, parBgtYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算流水号-Old
        lsSqlPar = New SqlClient.SqlParameter("@parOldBgtNo", SqlDbType.Int)
        ' Same fallback as the old year. With parOldBgtNo = 0 and parBgtNo = 57 the old number
        ' sent is 57; with parOldBgtNo = 40 and parBgtNo = 57 it is 40, so both the old and the
        ' new number travel in one call.
        lsSqlPar.Value = IIf(parOldBgtNo > 0, parOldBgtNo, IIf(parBgtNo > 0, parBgtNo, SqlTypes.SqlInt32.Null))
        lsPar.Add(lsSqlPar)
        '预算流水号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int)
        ' Typed Int rather than SmallInt, so the serial number may go past the 16-bit range that
        ' the year parameters are limited to; 0 or less is sent as SqlInt32.Null.
        lsSqlPar.Value = IIf(parBgtNo > 0, parBgtNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)
        '年度-教师代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtTeaCode", SqlDbType.VarChar)
        ' Strings are compared with the VB <> operator against Nothing, which sends DBNull.Value
        ' for an omitted argument; a supplied string goes out as VarChar with no Size set, so
        ' SqlClient sizes the parameter from the value itself.
        lsSqlPar.Value = IIf(parBgtTeaCode <> Nothing, parBgtTeaCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-申请单位代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMarkUnitNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMarkUnitNo <> Nothing, parBgtMarkUnitNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-申请单位子代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMarkUnitSubNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMarkUnitSubNo <> Nothing, parBgtMarkUnitSubNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-申请人账号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMarkUserNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMarkUserNo <> Nothing, parBgtMarkUserNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-会计代号1
        lsSqlPar = New SqlClient.SqlParameter("@parBgtDepCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtDepCode <> Nothing, parBgtDepCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-部门代号(空2)
        lsSqlPar = New SqlClient.SqlParameter("@parBgtDptwCode", SqlDbType.VarChar)
        ' Every code column from here to the plan codes follows the same string rule, so the edit
        ' SQL receives DBNull.Value for each code the caller did not pass rather than a missing
        ' parameter.
        lsSqlPar.Value = IIf(parBgtDptwCode <> Nothing, parBgtDptwCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-执行单位代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtWorkUnitNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtWorkUnitNo <> Nothing, parBgtWorkUnitNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-执行单位子代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtWorkUnitSubNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtWorkUnitSubNo <> Nothing, parBgtWorkUnitSubNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-融资年度
        lsSqlPar = New SqlClient.SqlParameter("@parBgtOutlayYear", SqlDbType.SmallInt)
        ' The funding year follows the integer rule: 0 means not given and is sent as
        ' SqlInt16.Null, so a year of 0 can never be written through this method.
        lsSqlPar.Value = IIf(parBgtOutlayYear > 0, parBgtOutlayYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算计划-计划代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtPlanCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtPlanCode <> Nothing, parBgtPlanCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-科目支出代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtOutlayCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtOutlayCode <> Nothing, parBgtOutlayCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-经费来源代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtBgtSourceCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtBgtSourceCode <> Nothing, parBgtBgtSourceCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-计划用途
        lsSqlPar = New SqlClient.SqlParameter("@parBgtAccKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtAccKind <> Nothing, parBgtAccKind, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-经济用途代码
        lsSqlPar = New SqlClient.SqlParameter("@parBgtBizCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtBizCode <> Nothing, parBgtBizCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-分类
        lsSqlPar = New SqlClient.SqlParameter("@parBgtKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtKind <> Nothing, parBgtKind, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-是否独立入帐
        lsSqlPar = New SqlClient.SqlParameter("@parBgtIndepFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtIndepFlag <> Nothing, parBgtIndepFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-金额类型代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtValKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtValKind <> Nothing, parBgtValKind, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算金额  
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMoney", SqlDbType.Money)
        ' A Double is sent as Money only when it is greater than 0; 0, the default, and any
        ' negative amount become SqlMoney.Null. For example parBgtMoney = 1250.5 is sent as
        ' 1250.5, while a deliberate 0 cannot be told apart from an omitted argument and is also
        ' sent as NULL.
        lsSqlPar.Value = IIf(parBgtMoney > 0, parBgtMoney, SqlTypes.SqlMoney.Null)
        lsPar.Add(lsSqlPar)
        '冻结金额  
        lsSqlPar = New SqlClient.SqlParameter("@parBgtFreezeMoney", SqlDbType.Money)
        ' The frozen amount is tested on its own, so a call may set the budget amount and leave
        ' this one NULL, or the reverse.
        lsSqlPar.Value = IIf(parBgtFreezeMoney > 0, parBgtFreezeMoney, SqlTypes.SqlMoney.Null)
        lsPar.Add(lsSqlPar)
        '申请日期
        lsSqlPar = New SqlClient.SqlParameter("@parBgtDate", SqlDbType.DateTime)
        ' The date arrives as a String but the parameter is typed DateTime, so turning the text
        ' into a date is left to SqlClient when the command runs; a Nothing string becomes
        ' DBNull.Value before any conversion is tried.
        lsSqlPar.Value = IIf(parBgtDate <> Nothing, parBgtDate, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '说明
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMemo", SqlDbType.NVarChar)
        ' The memo is NVarChar, unlike most code columns here, so Unicode text is sent as Unicode;
        ' the approver, creator and modifier parameters below use the same type.
        lsSqlPar.Value = IIf(parBgtMemo <> Nothing, parBgtMemo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '核定-通过与否
        lsSqlPar = New SqlClient.SqlParameter("@parPassFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parPassFlag <> Nothing, parPassFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '核定-时间
        lsSqlPar = New SqlClient.SqlParameter("@parPassDTime", SqlDbType.DateTime)
        ' Like the application date, the approval time is text carried in a DateTime parameter,
        ' with Nothing sent as DBNull.Value.
        lsSqlPar.Value = IIf(parPassDTime <> Nothing, parPassDTime, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '核定-人员
        lsSqlPar = New SqlClient.SqlParameter("@parPassUser", SqlDbType.NVarChar)
        lsSqlPar.Value = IIf(parPassUser <> Nothing, parPassUser, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算提案 流水号
        lsSqlPar = New SqlClient.SqlParameter("@parBgsNo", SqlDbType.Int)
        ' The proposal serial number is Int with the same positive test, so parBgsNo = 0 sends
        ' SqlInt32.Null.
        lsSqlPar.Value = IIf(parBgsNo > 0, parBgsNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)
        '新增时间
        lsSqlPar = New SqlClient.SqlParameter("@parCreateDTime", SqlDbType.DateTime)
        lsSqlPar.Value = IIf(parCreateDTime <> Nothing, parCreateDTime, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '新增人员
        lsSqlPar = New SqlClient.SqlParameter("@parCreateUser", SqlDbType.NVarChar)
        lsSqlPar.Value = IIf(parCreateUser <> Nothing, parCreateUser, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '修改时间
        lsSqlPar = New SqlClient.SqlParameter("@parModifyDTime", SqlDbType.DateTime)
        ' Modification time and user are ordinary arguments here, not filled in by this method, so
        ' they reach the database only if the caller supplies them.
        lsSqlPar.Value = IIf(parModifyDTime <> Nothing, parModifyDTime, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '修改人员
        lsSqlPar = New SqlClient.SqlParameter("@parModifyUser", SqlDbType.NVarChar)
        lsSqlPar.Value = IIf(parModifyUser <> Nothing, parModifyUser, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '总预算
        lsSqlPar = New SqlClient.SqlParameter("@parBgtGbaFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtGbaFlag <> Nothing, parBgtGbaFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '会计年度
        lsSqlPar = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' Accounting year and accounting number are tested separately, so one can be NULL while
        ' the other carries a value.
        lsSqlPar.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '会计流水号
        lsSqlPar = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        lsSqlPar.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)
        '是否公开招标
        lsSqlPar = New SqlClient.SqlParameter("@parBgtBidFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtBidFlag <> Nothing, parBgtBidFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '关联会计流水号1
        lsSqlPar = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        ' The two related accounting numbers are SmallInt parameters while parAcmNo above is Int,
        ' so values sent here must fit the 16-bit range; 0 becomes SqlInt16.Null.
        lsSqlPar.Value = IIf(parAcmNo1 > 0, parAcmNo1, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '关联会计流水号2
        lsSqlPar = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt)
        lsSqlPar.Value = IIf(parAcmNo2 > 0, parAcmNo2, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算计划-科目主代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMainCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMainCode <> Nothing, parBgtMainCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-工作计划代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtWorkCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtWorkCode <> Nothing, parBgtWorkCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-科目支出子代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtOutlaySubCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtOutlaySubCode <> Nothing, parBgtOutlaySubCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-子分类
        lsSqlPar = New SqlClient.SqlParameter("@parBgtSubKind", SqlDbType.VarChar)
        ' This is the last parameter; all parameters are now in lsPar, NULL or not, and they must
        ' all be in place before the collection is handed to CheckConnection with the edit SQL.
        lsSqlPar.Value = IIf(parBgtSubKind <> Nothing, parBgtSubKind, DBNull.Value)
        lsPar.Add(lsSqlPar)

        '更新资料
        '检查connection状况
        Dim lbIsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, lsPar, _
                                                        DALBgtBudget.GetEditSql)
        ' Execution and the transaction handling sit in one Try so that a failure can roll back an
        ' owned transaction and the Finally can release what is owned here; CheckConnection runs
        ' before the Try, so an exception raised there skips both the rollback and the release.
        Try
            '执行SQL
            DBSQLTool.GetDBVal(parSqlCm)
            ' Commit happens only when lbIsTrans is True; when it is False nothing is committed
            ' here, so a caller that supplied its own objects must commit or roll back itself.
            If lbIsTrans = True Then
                '提交事务
                parSqlTrans.Commit()
            End If
            '-Return 
            Return "Y"
        Catch ex As Exception
            ' On failure an owned transaction is rolled back and the same exception is rethrown;
            ' in both branches the exception reaches the caller, so failure is never reported
            ' through the return value, which is only ever "Y".
            If lbIsTrans = True Then
                '回滚事务
                parSqlTrans.Rollback()
                '-Throw Error
                Throw ex
            Else
                '-Throw Error
                Throw ex
            End If

        Finally
            ' Finally also runs after Return "Y" and after a rethrow, so an owned command and
            ' connection are released on every path that got past CheckConnection, while command
            ' and connection objects kept by the caller are not touched.
            If lbIsTrans = True Then
                '释放资源
                parSqlCm.Dispose()
                ' The connection is closed before it is disposed, after the command that used it
                ' has been disposed.
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try

    End Function
#End Region
#Region "==================InsertData 添加资料=================="
    ''' <summary>
    ''' 添加资料
    ''' </summary>
    ''' <param name="parBgtYear">预算年份</param>
    ''' <param name="parBgtNo">预算流水号</param>
    ''' <param name="parBgtTeaCode">年度-教师代号</param>
    ''' <param name="parBgtMarkUnitNo">预算计划-申请单位代号</param>
    ''' <param name="parBgtMarkUnitSubNo">预算计划-申请单位子代号</param>
    ''' <param name="parBgtMarkUserNo">预算计划-申请人账号</param>
    ''' <param name="parBgtDepCode">预算计划-会计代号1</param>
    ''' <param name="parBgtDptwCode">预算计划-部门代号(空2)</param>
    ''' <param name="parBgtWorkUnitNo">预算计划-执行单位代号</param>
    ''' <param name="parBgtWorkUnitSubNo">预算计划-执行单位子代号</param>
    ''' <param name="parBgtOutlayYear">预算计划-融资年度</param>
    ''' <param name="parBgtPlanCode">预算计划-计划代号</param>
    ''' <param name="parBgtOutlayCode">预算计划-科目支出代号</param>
    ''' <param name="parBgtBgtSourceCode">预算计划-经费来源代号</param>
    ''' <param name="parBgtAccKind">预算计划-计划用途</param>
    ''' <param name="parBgtBizCode">预算计划-经济用途代码</param>
    ''' <param name="parBgtKind">预算计划-分类</param>
    ''' <param name="parBgtIndepFlag">预算计划-是否独立入帐</param>
    ''' <param name="parBgtValKind">预算计划-金额类型代号</param>
    ''' <param name="parBgtMoney">预算金额</param>
    ''' <param name="parBgtFreezeMoney">冻结金额</param>
    ''' <param name="parBgtDate">申请日期</param>
    ''' <param name="parBgsNo">预算提案 流水号</param>
    ''' <param name="parBgtMemo">说明</param>
    ''' <param name="parPassFlag">核定-通过与否</param>
    ''' <param name="parPassDTime">核定-时间</param>
    ''' <param name="parPassUser">核定-人员</param>
    ''' <param name="parCreateDTime">新增时间</param>
    ''' <param name="parCreateUser">新增人员</param>
    ''' <param name="parModifyDTime">修改时间</param>
    ''' <param name="parModifyUser">修改人员</param>
    ''' <param name="parBgtGbaFlag">总预算</param>
    ''' <param name="parAcmYear">会计年度</param>
    ''' <param name="parAcmNo">会计流水号</param>
    ''' <param name="parBgtBidFlag">是否公开招标</param>
    ''' <param name="parAcmNo1">关联会计流水号1</param>
    ''' <param name="parAcmNo2">关联会计流水号2</param>
    ''' <param name="parBgtMainCode">预算计划-科目主代号</param>
    ''' <param name="parBgtWorkCode">预算计划-工作计划代号</param>
    ''' <param name="parBgtOutlaySubCode">预算计划-科目支出子代号</param>
    ''' <param name="parBgtSubKind">预算计划-子分类</param>
    ''' <param name="parSqlCm">Transaction SqlCommand</param>
    ''' <param name="parSqlCn">Transaction SqlConnection</param>
    ''' <param name="parSqlTrans">Transaction SqlTransaction</param>
    Public Shared Function InsertData(ByVal parBgtYear As Integer,
                                      ByVal parBgtNo As Integer,
                                      Optional ByVal parBgtTeaCode As String = Nothing,
                                      Optional ByVal parBgtMarkUnitNo As String = Nothing,
                                      Optional ByVal parBgtMarkUnitSubNo As String = Nothing,
                                      Optional ByVal parBgtMarkUserNo As String = Nothing,
                                      Optional ByVal parBgtDepCode As String = Nothing,
                                      Optional ByVal parBgtDptwCode As String = Nothing,
                                      Optional ByVal parBgtWorkUnitNo As String = Nothing,
                                      Optional ByVal parBgtWorkUnitSubNo As String = Nothing,
                                      Optional ByVal parBgtOutlayYear As Integer = Nothing,
                                      Optional ByVal parBgtPlanCode As String = Nothing,
                                      Optional ByVal parBgtOutlayCode As String = Nothing,
                                      Optional ByVal parBgtBgtSourceCode As String = Nothing,
                                      Optional ByVal parBgtAccKind As String = Nothing,
                                      Optional ByVal parBgtBizCode As String = Nothing,
                                      Optional ByVal parBgtKind As String = Nothing,
                                      Optional ByVal parBgtIndepFlag As String = Nothing,
                                      Optional ByVal parBgtValKind As String = Nothing,
                                      Optional ByVal parBgtMoney As Double = Nothing,
                                      Optional ByVal parBgtFreezeMoney As Double = Nothing,
                                      Optional ByVal parBgtDate As String = Nothing,
                                      Optional ByVal parBgtMemo As String = Nothing,
                                      Optional ByVal parPassFlag As String = Nothing,
                                      Optional ByVal parPassDTime As String = Nothing,
                                      Optional ByVal parPassUser As String = Nothing,
                                      Optional ByVal parBgsNo As Integer = Nothing,
                                      Optional ByVal parCreateDTime As String = Nothing,
                                      Optional ByVal parCreateUser As String = Nothing,
                                      Optional ByVal parModifyDTime As String = Nothing,
                                      Optional ByVal parModifyUser As String = Nothing,
                                      Optional ByVal parBgtGbaFlag As String = Nothing,
                                      Optional ByVal parAcmYear As Integer = Nothing,
                                      Optional ByVal parAcmNo As Integer = Nothing,
                                      Optional ByVal parBgtBidFlag As String = Nothing,
                                      Optional ByVal parAcmNo1 As Integer = Nothing,
                                      Optional ByVal parAcmNo2 As Integer = Nothing,
                                      Optional ByVal parBgtMainCode As String = Nothing,
                                      Optional ByVal parBgtWorkCode As String = Nothing,
                                      Optional ByVal parBgtOutlaySubCode As String = Nothing,
                                      Optional ByVal parBgtSubKind As String = Nothing,
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        '将传入参数化组
        Dim lsPar As New DBBaseTool.ParameterCollection
        ' As in UpdateData, a single variable serves every parameter; here no old-key parameters
        ' are built, so the year and number are the only key values sent.
        Dim lsSqlPar As SqlClient.SqlParameter
        '预算年份
        lsSqlPar = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt)
        ' Year and number are the only arguments that are not Optional, yet a 0 or negative value
        ' still becomes NULL instead of raising an error; nothing in this method rejects a missing
        ' key before the insert runs.
        lsSqlPar.Value = IIf(parBgtYear > 0, parBgtYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算流水号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int)
        lsSqlPar.Value = IIf(parBgtNo > 0, parBgtNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)
        '年度-教师代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtTeaCode", SqlDbType.VarChar)
        ' An insert that passes only the year and number sends DBNull.Value for every string
        ' column parameter, since each omitted string defaults to Nothing.
        lsSqlPar.Value = IIf(parBgtTeaCode <> Nothing, parBgtTeaCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-申请单位代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMarkUnitNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMarkUnitNo <> Nothing, parBgtMarkUnitNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-申请单位子代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMarkUnitSubNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMarkUnitSubNo <> Nothing, parBgtMarkUnitSubNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-申请人账号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMarkUserNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMarkUserNo <> Nothing, parBgtMarkUserNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-会计代号1
        lsSqlPar = New SqlClient.SqlParameter("@parBgtDepCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtDepCode <> Nothing, parBgtDepCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-部门代号(空2)
        lsSqlPar = New SqlClient.SqlParameter("@parBgtDptwCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtDptwCode <> Nothing, parBgtDptwCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-执行单位代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtWorkUnitNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtWorkUnitNo <> Nothing, parBgtWorkUnitNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-执行单位子代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtWorkUnitSubNo", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtWorkUnitSubNo <> Nothing, parBgtWorkUnitSubNo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-融资年度
        lsSqlPar = New SqlClient.SqlParameter("@parBgtOutlayYear", SqlDbType.SmallInt)
        ' For example parBgtOutlayYear = 0 is sent as SqlInt16.Null, and any positive value is
        ' sent unchanged as SmallInt.
        lsSqlPar.Value = IIf(parBgtOutlayYear > 0, parBgtOutlayYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算计划-计划代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtPlanCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtPlanCode <> Nothing, parBgtPlanCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-科目支出代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtOutlayCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtOutlayCode <> Nothing, parBgtOutlayCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-经费来源代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtBgtSourceCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtBgtSourceCode <> Nothing, parBgtBgtSourceCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-计划用途
        lsSqlPar = New SqlClient.SqlParameter("@parBgtAccKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtAccKind <> Nothing, parBgtAccKind, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-经济用途代码
        lsSqlPar = New SqlClient.SqlParameter("@parBgtBizCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtBizCode <> Nothing, parBgtBizCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-分类
        lsSqlPar = New SqlClient.SqlParameter("@parBgtKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtKind <> Nothing, parBgtKind, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-是否独立入帐
        lsSqlPar = New SqlClient.SqlParameter("@parBgtIndepFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtIndepFlag <> Nothing, parBgtIndepFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-金额类型代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtValKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtValKind <> Nothing, parBgtValKind, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算金额  
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMoney", SqlDbType.Money)
        ' With parBgtMoney = 0 and parBgtFreezeMoney = 300 the two Money parameters carry NULL and
        ' 300; only strictly positive amounts reach the database as numbers.
        lsSqlPar.Value = IIf(parBgtMoney > 0, parBgtMoney, SqlTypes.SqlMoney.Null)
        lsPar.Add(lsSqlPar)
        '冻结金额  
        lsSqlPar = New SqlClient.SqlParameter("@parBgtFreezeMoney", SqlDbType.Money)
        lsSqlPar.Value = IIf(parBgtFreezeMoney > 0, parBgtFreezeMoney, SqlTypes.SqlMoney.Null)
        lsPar.Add(lsSqlPar)
        '申请日期
        lsSqlPar = New SqlClient.SqlParameter("@parBgtDate", SqlDbType.DateTime)
        ' Date text is passed through unchanged in a DateTime parameter; no parsing or format
        ' check happens in this method.
        lsSqlPar.Value = IIf(parBgtDate <> Nothing, parBgtDate, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '说明
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMemo", SqlDbType.NVarChar)
        lsSqlPar.Value = IIf(parBgtMemo <> Nothing, parBgtMemo, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '核定-通过与否
        lsSqlPar = New SqlClient.SqlParameter("@parPassFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parPassFlag <> Nothing, parPassFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '核定-时间
        lsSqlPar = New SqlClient.SqlParameter("@parPassDTime", SqlDbType.DateTime)
        lsSqlPar.Value = IIf(parPassDTime <> Nothing, parPassDTime, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '核定-人员
        lsSqlPar = New SqlClient.SqlParameter("@parPassUser", SqlDbType.NVarChar)
        lsSqlPar.Value = IIf(parPassUser <> Nothing, parPassUser, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算提案 流水号
        lsSqlPar = New SqlClient.SqlParameter("@parBgsNo", SqlDbType.Int)
        ' Same positive test as in UpdateData: a proposal number of 0 is sent as SqlInt32.Null.
        lsSqlPar.Value = IIf(parBgsNo > 0, parBgsNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)
        '新增时间
        lsSqlPar = New SqlClient.SqlParameter("@parCreateDTime", SqlDbType.DateTime)
        lsSqlPar.Value = IIf(parCreateDTime <> Nothing, parCreateDTime, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '新增人员
        lsSqlPar = New SqlClient.SqlParameter("@parCreateUser", SqlDbType.NVarChar)
        ' Creator name and creation time come only from the arguments; a caller that leaves them
        ' out sends DBNull.Value for both.
        lsSqlPar.Value = IIf(parCreateUser <> Nothing, parCreateUser, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '修改时间
        lsSqlPar = New SqlClient.SqlParameter("@parModifyDTime", SqlDbType.DateTime)
        lsSqlPar.Value = IIf(parModifyDTime <> Nothing, parModifyDTime, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '修改人员
        lsSqlPar = New SqlClient.SqlParameter("@parModifyUser", SqlDbType.NVarChar)
        lsSqlPar.Value = IIf(parModifyUser <> Nothing, parModifyUser, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '总预算
        lsSqlPar = New SqlClient.SqlParameter("@parBgtGbaFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtGbaFlag <> Nothing, parBgtGbaFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '会计年度
        lsSqlPar = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' Accounting year stays SmallInt and accounting number Int, matching the types the update
        ' uses for the same columns.
        lsSqlPar.Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '会计流水号
        lsSqlPar = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int)
        lsSqlPar.Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)
        '是否公开招标
        lsSqlPar = New SqlClient.SqlParameter("@parBgtBidFlag", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtBidFlag <> Nothing, parBgtBidFlag, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '关联会计流水号1
        lsSqlPar = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
        ' SmallInt again for the related numbers, so an insert and an update of the same row send
        ' these two values with the same type.
        lsSqlPar.Value = IIf(parAcmNo1 > 0, parAcmNo1, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '关联会计流水号2
        lsSqlPar = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt)
        lsSqlPar.Value = IIf(parAcmNo2 > 0, parAcmNo2, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算计划-科目主代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtMainCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtMainCode <> Nothing, parBgtMainCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-工作计划代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtWorkCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtWorkCode <> Nothing, parBgtWorkCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-科目支出子代号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtOutlaySubCode", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtOutlaySubCode <> Nothing, parBgtOutlaySubCode, DBNull.Value)
        lsPar.Add(lsSqlPar)
        '预算计划-子分类
        lsSqlPar = New SqlClient.SqlParameter("@parBgtSubKind", SqlDbType.VarChar)
        lsSqlPar.Value = IIf(parBgtSubKind <> Nothing, parBgtSubKind, DBNull.Value)
        ' With this final Add the insert's collection is complete and goes to CheckConnection
        ' together with the insert SQL from DALBgtBudget.
        lsPar.Add(lsSqlPar)

        '添加数据
        '检查connection状况
        Dim lbIsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, lsPar, _
                                                        DALBgtBudget.GetInsertSql)
        ' Execution, commit and the "Y" result come in the same order as in UpdateData: the commit
        ' follows a successful execution, and the Return runs before the Finally releases the
        ' owned connection.
        Try
            '执行SQL
            DBSQLTool.GetDBVal(parSqlCm)
            ' When lbIsTrans is False the new row is committed or rolled back only by whatever the
            ' caller does with its own transaction.
            If lbIsTrans = True Then
                '提交事务
                parSqlTrans.Commit()
            End If
            '-Return 
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back before the exception moves on, so the caller
            ' never has to undo an owned, half-applied insert.
            If lbIsTrans = True Then
                '回滚事务
                parSqlTrans.Rollback()
                '-Throw Error
                Throw ex
            Else
                '-Throw Error
                Throw ex
            End If

        Finally
            ' Release is tied to the same flag as the commit, so objects the caller passed in stay
            ' open for later calls in the same unit of work.
            If lbIsTrans = True Then
                '释放资源
                parSqlCm.Dispose()
                ' Close and Dispose run only after the commit or rollback above has finished with
                ' the transaction.
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try

    End Function
#End Region
#Region "==================DeleteData 删除资料=================="
    ''' <summary>
    ''' 删除资料
    ''' </summary>
    ''' <param name="parBgtYear">预算年份</param>
    ''' <param name="parBgtNo">预算流水号</param>
    ''' <param name="parSqlCm">Transaction SqlCommand</param>
    ''' <param name="parSqlCn">Transaction SqlConnection</param>
    ''' <param name="parSqlTrans">Transaction SqlTransaction</param>
    Public Shared Function DeleteData(Optional ByVal parBgtYear As Integer = Nothing,
                                        Optional ByVal parBgtNo As Integer = Nothing,
                                        Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                        Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                                        Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        ' DeleteData builds only the two key parameters; with both arguments omitted, both are
        ' sent as NULL and the delete SQL receives no key values.
        Dim lsPar As New DBBaseTool.ParameterCollection
        Dim lsSqlPar As SqlClient.SqlParameter
        '预算年份
        lsSqlPar = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt)
        ' A positive year is sent as SmallInt; 0 or a negative becomes SqlInt16.Null.
        lsSqlPar.Value = IIf(parBgtYear > 0, parBgtYear, SqlTypes.SqlInt16.Null)
        lsPar.Add(lsSqlPar)
        '预算流水号
        lsSqlPar = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int)
        ' A positive number is sent as Int; for example parBgtNo = 0 sends SqlInt32.Null.
        lsSqlPar.Value = IIf(parBgtNo > 0, parBgtNo, SqlTypes.SqlInt32.Null)
        lsPar.Add(lsSqlPar)

        '删除资料
        '检查connection状况
        Dim lbIsTrans As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, lsPar, _
                                                        DALBgtBudget.GetDeleteSql(0, parBgtNo))
        ' Same Try shape as the other write methods, so a failed delete in an owned transaction is
        ' rolled back and rethrown.
        Try
            '执行SQL
            DBSQLTool.GetDBVal(parSqlCm)
            ' A delete inside a caller's transaction is not committed here and can still be undone
            ' by that caller.
            If lbIsTrans = True Then
                '提交事务
                parSqlTrans.Commit()
            End If
            '-Return 
            Return "Y"
        Catch ex As Exception
            ' The exception always propagates, so a "Y" result means the delete statement ran
            ' without error, not that a row was found.
            If lbIsTrans = True Then
                '回滚事务
                parSqlTrans.Rollback()
                '-Throw Error
                Throw ex
            Else
                '-Throw Error
                Throw ex
            End If

        Finally
            ' Owned objects are released after commit or rollback; passed-in ones are left open.
            If lbIsTrans = True Then
                '释放资源
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If

        End Try

    End Function
#End Region
#Region "==================GetSelectData 获取资料表=================="
    ''' <summary>
    ''' 获取资料表
    ''' </summary>
    ''' <param name="parBgtYear">预算年份</param>
    ''' <param name="parBgtNo">预算流水号</param>
    ''' <param name="parSelectTxt">所选字段，默认所有字段</param>
    ''' <param name="parWhereTxt">条件，默认没有条件</param>
    ''' <param name="parOrderTxt">排序，默认没有排序</param>
    ''' <param name="parSqlCm">Select SqlCommand</param>
    ''' <param name="parCn">Select SqlConnection</param>
    ''' <param name="parTrans">Select SqlTransaction</param>
    Public Shared Function GetSelectData(Optional ByVal parBgtYear As Integer = Nothing,
                                         Optional ByVal parBgtNo As Integer = Nothing,
                                         Optional ByVal parSelectTxt As String = Nothing,
                                         Optional ByVal parWhereTxt As String = Nothing,
                                         Optional ByVal parOrderTxt As String = Nothing,
                                         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                                         Optional ByRef parCn As SqlClient.SqlConnection = Nothing,
                                         Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        ' The outer Try has only a Finally, which passes parCn to DBSQLTool.CloseCn whenever
        ' parTrans is Nothing, whether GetDBTable returns or throws, even when the caller supplied
        ' parCn itself; with a transaction the connection is left alone.
        Try
            ' The inner Catch only rethrows, so any exception still passes through the outer
            ' Finally on its way to the caller.
            Try
                ' Unlike the write methods, this collection gets a key parameter only when that
                ' key is positive, so with both keys omitted it stays empty.
                Dim lsPar As New DBBaseTool.ParameterCollection
                Dim lsSqlPar As SqlClient.SqlParameter
                '预算年份
                If parBgtYear > 0 Then
                    ' Added only for a positive year; with parBgtYear = 0 nothing is added, while
                    ' the same 0 is still handed to GetSelectSql below.
                    lsSqlPar = New SqlClient.SqlParameter("@parBgtYear", SqlDbType.SmallInt)
                    lsSqlPar.Value = parBgtYear
                    lsPar.Add(lsSqlPar)
                End If
                '预算流水号
                If parBgtNo > 0 Then
                    ' Same rule for the number: parBgtNo = 15 adds @parBgtNo with 15, while
                    ' parBgtNo = 0 leaves it out and only the select, where and order texts shape
                    ' the query.
                    lsSqlPar = New SqlClient.SqlParameter("@parBgtNo", SqlDbType.Int)
                    lsSqlPar.Value = parBgtNo
                    lsPar.Add(lsSqlPar)
                End If

                '获取资料表
                GetSelectData = DBSQLTool.GetDBTable( _
                        DBSQLTool.CreateSqlCommand(DALBgtBudget.GetSelectSql(parBgtYear, parBgtNo, parSelectTxt, parWhereTxt, parOrderTxt), lsPar, parSqlCm, parCn, parTrans))

            Catch ex As Exception
                ' The exception object is rethrown unchanged, and the outer Finally runs after
                ' this point.
                Throw ex
            End Try
        Finally
            '释放资源
            If parTrans Is Nothing Then Call DBSQLTool.CloseCn(parCn)
        End Try

    End Function
#End Region

End Class
