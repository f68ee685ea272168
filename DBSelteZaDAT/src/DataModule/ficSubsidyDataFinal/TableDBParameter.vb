' Builds the SqlClient parameters for the subsidy settlement table. Each column has one shared
' read-only property that takes a typed value and passes it to
' MyDBTools.DBSQLTool.GetSqlParameter, together with a TableColName or TablePKColNameOld member
' for the parameter name and a TableDataType member for its type. The four key builders pass the
' value straight through. Every other builder first compares the argument with Nothing and, when
' they match, substitutes a typed SQL null. The class has no fields, so reads share no state, and
' it has no builder for the auto-ID column idx.
Imports PName = DB.SelteZa.DAT.DataModule.ficSubsidyDataFinal.TablePKColNameOld
Imports CName = DB.SelteZa.DAT.DataModule.ficSubsidyDataFinal.TableColName
Imports DType = DB.SelteZa.DAT.DataModule.ficSubsidyDataFinal.TableDataType

Namespace DataModule.ficSubsidyDataFinal
   ''' <summary>
   ''' Callers index a property by the value to send, for example TableDBParameter.PayMoney(1500.5)
   ''' or TableDBParameter.prjCaseNo(3). Each getter returns whatever GetSqlParameter produces for
   ''' that column.
   ''' </summary>
   Public Class TableDBParameter
      ''' <summary>
      ''' 开案年度
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property OldprjYear(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' The name comes from the old-key alias PName.OldprjYear, but the type comes from
            ' DType.prjYear, so the old and current year share one type and get different
            ' parameter names. The TablePKColNameOld enum marks these names for update filtering.
            ' There is no Nothing test, so a year of 0 is sent as 0, unlike the non-key Integer
            ' builders further down.
            Return MyDBTools.DBSQLTool.GetSqlParameter(PName.OldprjYear, parValue, DType.prjYear)
         End Get
      End Property
      ''' <summary>
      ''' 开案年度
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property prjYear(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' This is the current-key partner of OldprjYear. It has the same type but takes its
            ' name from CName.prjYear, which the column enum marks with DBTableKey. One command
            ' can therefore hold both the original year, for filtering, and the year being
            ' written.
            Return MyDBTools.DBSQLTool.GetSqlParameter(CName.prjYear, parValue, DType.prjYear)
         End Get
      End Property
   
      ''' <summary>
      ''' 案件编号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property OldprjCaseNo(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' This follows the same split as the year key. The name comes from TablePKColNameOld
            ' and the type from DType.prjCaseNo, so the original case number gets its own
            ' parameter name next to the current one.
            Return MyDBTools.DBSQLTool.GetSqlParameter(PName.OldprjCaseNo, parValue, DType.prjCaseNo)
         End Get
      End Property
      ''' <summary>
      ''' 案件编号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property prjCaseNo(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' The value is sent unconditionally, including 0. Reading both this property and
            ' OldprjCaseNo gives two differently named parameters of the same type.
            Return MyDBTools.DBSQLTool.GetSqlParameter(CName.prjCaseNo, parValue, DType.prjCaseNo)
         End Get
      End Property
      ''' <summary>
      ''' 核定文号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property prjCaseNum(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' VB's string <> operator treats Nothing and "" as equal, so this test is False for
            ' both. prjCaseNum("") and prjCaseNum(Nothing) both take the Else branch, while
            ' prjCaseNum("123") returns a parameter holding "123".
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.prjCaseNum, parValue, DType.prjCaseNum)
            Else
               ' DType.prjCaseNum is passed in both branches, so the type argument does not depend
               ' on whether text was supplied. Only the value changes, to SqlString.Null. Every
               ' String builder below repeats this pattern.
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.prjCaseNum, SqlTypes.SqlString.Null, DType.prjCaseNum)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 计画名称
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property OulName(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' Blank and Nothing names both become SqlString.Null. A name made only of spaces is
            ' not equal to Nothing under this test, so it is passed as given.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.OulName, parValue, DType.OulName)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.OulName, SqlTypes.SqlString.Null, DType.OulName)
            End If
         End Get
      End Property
      ''' <summary>
      ''' NoUse原名-计划性质---补助科目
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmMemo(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmMemo, parValue, DType.acmMemo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmMemo, SqlTypes.SqlString.Null, DType.acmMemo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 核定项目
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PlanName(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' The same blank-to-null rule applies here. Because DType.PlanName is supplied, the
            ' parameter's type comes from TableDataType and not from the text passed in.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PlanName, parValue, DType.PlanName)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PlanName, SqlTypes.SqlString.Null, DType.PlanName)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 已核定有该项次
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property subsidy_y(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' subsidy_y and subsidy_n are built independently, and nothing in this class keeps the
            ' pair consistent. A caller setting one must choose the value for the other. A blank
            ' string for either becomes NULL, not an empty text.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.subsidy_y, parValue, DType.subsidy_y)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.subsidy_y, SqlTypes.SqlString.Null, DType.subsidy_y)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 无该核定项次
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property subsidy_n(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.subsidy_n, parValue, DType.subsidy_n)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.subsidy_n, SqlTypes.SqlString.Null, DType.subsidy_n)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 已补助
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PayMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            ' For a Double, Nothing means 0.0, so this test fails exactly when the amount is zero.
            ' PayMoney(1500.5) sends 1500.5, while PayMoney(0) takes the Else branch. NaN compares
            ' unequal to 0.0 and is passed as given.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PayMoney, parValue, DType.PayMoney)
            Else
               ' A zero amount is replaced by SqlMoney.Null with the same DType.PayMoney. A NULL
               ' written through this builder can therefore come from an argument of exactly 0.
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PayMoney, SqlTypes.SqlMoney.Null, DType.PayMoney)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 待完成补助
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property KeepMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            ' The zero-to-null rule of PayMoney applies. KeepMoney(0.01) is sent as 0.01, but
            ' KeepMoney(0) is sent as SqlMoney.Null.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.KeepMoney, parValue, DType.KeepMoney)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.KeepMoney, SqlTypes.SqlMoney.Null, DType.KeepMoney)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 付款暂付款
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property AcpRealPayMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            ' AcpRealPayMoney and AcpTempPayMoney are separate builders with separate names and
            ' types. A caller filling both gets two parameters, and each one turns 0 into NULL on
            ' its own.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.AcpRealPayMoney, parValue, DType.AcpRealPayMoney)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.AcpRealPayMoney, SqlTypes.SqlMoney.Null, DType.AcpRealPayMoney)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 收款暂收款
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property AcpTempPayMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.AcpTempPayMoney, parValue, DType.AcpTempPayMoney)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.AcpTempPayMoney, SqlTypes.SqlMoney.Null, DType.AcpTempPayMoney)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 应退补助
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property ReturnMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            ' A negative Double, such as -200.0, is non-zero and passes through unchanged. Only
            ' exactly 0.0 becomes SqlMoney.Null.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.ReturnMoney, parValue, DType.ReturnMoney)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.ReturnMoney, SqlTypes.SqlMoney.Null, DType.ReturnMoney)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 结算金额
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property TotalMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            ' This class does not compute TotalMoney from PayMoney, KeepMoney or ReturnMoney. The
            ' caller supplies the finished figure, and a total of 0 is stored as NULL.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.TotalMoney, parValue, DType.TotalMoney)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.TotalMoney, SqlTypes.SqlMoney.Null, DType.TotalMoney)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 已完成工作-是
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property finish_y(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' finish_y and finish_n work like the subsidy pair. Each one is built on its own, and
            ' "" or Nothing becomes SqlString.Null.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.finish_y, parValue, DType.finish_y)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.finish_y, SqlTypes.SqlString.Null, DType.finish_y)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 已完成工作-否
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property finish_n(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.finish_n, parValue, DType.finish_n)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.finish_n, SqlTypes.SqlString.Null, DType.finish_n)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 查核点-是
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property bgt_y(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' bgt_y and bgt_n are also independent text flags. Any non-empty value, even a single
            ' space, is sent as given.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.bgt_y, parValue, DType.bgt_y)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.bgt_y, SqlTypes.SqlString.Null, DType.bgt_y)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 查核点-否
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property bgt_n(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.bgt_n, parValue, DType.bgt_n)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.bgt_n, SqlTypes.SqlString.Null, DType.bgt_n)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 未完成原因
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property unfinishmemo(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' The reason text goes through the same Nothing test, so an empty reason is sent as
            ' NULL rather than as an empty string.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.unfinishmemo, parValue, DType.unfinishmemo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.unfinishmemo, SqlTypes.SqlString.Null, DType.unfinishmemo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 补助款(收回)-日期
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property markdate(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' markdate is passed as a String, not as a date value, so the caller does any date
            ' formatting. An empty string becomes SqlString.Null, and the type comes from
            ' DType.markdate.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.markdate, parValue, DType.markdate)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.markdate, SqlTypes.SqlString.Null, DType.markdate)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 财务审核-是
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property check_y(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' check_y and check_n follow the same independent-flag rule as the other yes/no pairs.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.check_y, parValue, DType.check_y)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.check_y, SqlTypes.SqlString.Null, DType.check_y)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 财务审核-否
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property check_n(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.check_n, parValue, DType.check_n)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.check_n, SqlTypes.SqlString.Null, DType.check_n)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 备注说明
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property memo1(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' The blank-to-null rule applies, so clearing the note with "" stores NULL.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.memo1, parValue, DType.memo1)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.memo1, SqlTypes.SqlString.Null, DType.memo1)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 计划名称分类
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property subsidykind(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.subsidykind, parValue, DType.subsidykind)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.subsidykind, SqlTypes.SqlString.Null, DType.subsidykind)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 建档日期
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property CreateDTime(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' CreateDTime takes already formatted text, like markdate. This builder does not parse
            ' or validate it. Only "" and Nothing become NULL.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.CreateDTime, parValue, DType.CreateDTime)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.CreateDTime, SqlTypes.SqlString.Null, DType.CreateDTime)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 建档人员
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property CreateUser(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' User text is passed through unchanged when it is non-empty, and is replaced by
            ' SqlString.Null otherwise.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.CreateUser, parValue, DType.CreateUser)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.CreateUser, SqlTypes.SqlString.Null, DType.CreateUser)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 修改日期
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property ModifyDTime(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' ModifyDTime is text, like CreateDTime, and follows the same blank-to-null rule. No
            ' timestamp is generated here.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.ModifyDTime, parValue, DType.ModifyDTime)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.ModifyDTime, SqlTypes.SqlString.Null, DType.ModifyDTime)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 修改人员
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property ModifyUser(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.ModifyUser, parValue, DType.ModifyUser)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.ModifyUser, SqlTypes.SqlString.Null, DType.ModifyUser)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 鼎新已产生记账否
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PassFlag(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' Only "" or Nothing becomes NULL, so a flag text such as "N" stays distinct from a
            ' NULL flag.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassFlag, parValue, DType.PassFlag)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassFlag, SqlTypes.SqlString.Null, DType.PassFlag)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 鼎新记账日期
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PassDate(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' PassDate and PassDTime are separate text columns with separate types. Each is built
            ' independently, and a blank becomes NULL.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassDate, parValue, DType.PassDate)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassDate, SqlTypes.SqlString.Null, DType.PassDate)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 产生记账时间
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PassDTime(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassDTime, parValue, DType.PassDTime)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassDTime, SqlTypes.SqlString.Null, DType.PassDTime)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 归档附件夹
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property attachFilesCode(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' The same String rule applies: a non-empty code is sent as given, and "" or Nothing
            ' is sent as SqlString.Null.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.attachFilesCode, parValue, DType.attachFilesCode)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.attachFilesCode, SqlTypes.SqlString.Null, DType.attachFilesCode)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 鼎新自动建档
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property AutoSaveFlag(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.AutoSaveFlag, parValue, DType.AutoSaveFlag)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.AutoSaveFlag, SqlTypes.SqlString.Null, DType.AutoSaveFlag)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 画面确认记账人员
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PassUser(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassUser, parValue, DType.PassUser)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PassUser, SqlTypes.SqlString.Null, DType.PassUser)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 说明
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property attachMemo(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            ' attachMemo and the builders after it serve columns that the column enum marks with
            ' DBTableIsAdditional. Their parameters are built exactly like those of the base
            ' columns.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.attachMemo, parValue, DType.attachMemo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.attachMemo, SqlTypes.SqlString.Null, DType.attachMemo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 收文文号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmWordNum(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWordNum, parValue, DType.acmWordNum)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWordNum, SqlTypes.SqlString.Null, DType.acmWordNum)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 收文单位
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmWorkUnitNo(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWorkUnitNo, parValue, DType.acmWorkUnitNo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWorkUnitNo, SqlTypes.SqlString.Null, DType.acmWorkUnitNo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 建档人员
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmWorkUserNo(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWorkUserNo, parValue, DType.acmWorkUserNo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWorkUserNo, SqlTypes.SqlString.Null, DType.acmWorkUserNo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 建档部门
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property WorkDepName(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.WorkDepName, parValue, DType.WorkDepName)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.WorkDepName, SqlTypes.SqlString.Null, DType.WorkDepName)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 年度别
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acvOutlayYear(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' For an Integer, Nothing means 0, so acvOutlayYear(0) takes the Else branch and
            ' acvOutlayYear(5) sends 5. Unlike the key year builders, a 0 here does not reach the
            ' database as 0.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvOutlayYear, parValue, DType.acvOutlayYear)
            Else
               ' The null used here is SqlInt16.Null. DType.acvOutlayYear is the type argument in
               ' both branches.
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvOutlayYear, SqlTypes.SqlInt16.Null, DType.acvOutlayYear)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 概预算代号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acvOutlayCode(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvOutlayCode, parValue, DType.acvOutlayCode)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvOutlayCode, SqlTypes.SqlString.Null, DType.acvOutlayCode)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 计画代号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acvPlanCode(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvPlanCode, parValue, DType.acvPlanCode)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvPlanCode, SqlTypes.SqlString.Null, DType.acvPlanCode)
            End If
         End Get
      End Property
      ''' <summary>
      ''' This builder has no summary but follows the usual String rule: any non-empty text is
      ''' passed as given, and "" or Nothing becomes SqlString.Null.
      ''' </summary>
      Public Shared ReadOnly Property actKeys(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.actKeys, parValue, DType.actKeys)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.actKeys, SqlTypes.SqlString.Null, DType.actKeys)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 收文完整文号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmWordNumFull(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWordNumFull, parValue, DType.acmWordNumFull)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmWordNumFull, SqlTypes.SqlString.Null, DType.acmWordNumFull)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 次档案性质
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property PayName(ByVal parValue As String) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PayName, parValue, DType.PayName)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.PayName, SqlTypes.SqlString.Null, DType.PayName)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 核定发文序号-1
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' The sequence number 0 takes the Else branch, so acmNo1(1) sends 1 and acmNo1(0)
            ' sends a null.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmNo1, parValue, DType.acmNo1)
            Else
               ' As with acvOutlayYear, the zero case uses SqlInt16.Null with the column's own
               ' type.
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmNo1, SqlTypes.SqlInt16.Null, DType.acmNo1)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 核定发文序号-2
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acmNo2(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' acmNo2 has its own name and type, so it can sit beside acmNo1 in one command. Each
            ' applies the zero-to-null rule separately.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmNo2, parValue, DType.acmNo2)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmNo2, SqlTypes.SqlInt16.Null, DType.acmNo2)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 补助单位流水号
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acpPayNo(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            ' A negative number such as -1 is non-zero and is passed as given. Only 0 becomes
            ' SqlInt16.Null.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acpPayNo, parValue, DType.acpPayNo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acpPayNo, SqlTypes.SqlInt16.Null, DType.acpPayNo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' This builder has no summary. acmNo follows the Integer rule: 0 maps to SqlInt16.Null, and
      ''' any other value is passed as given.
      ''' </summary>
      Public Shared ReadOnly Property acmNo(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmNo, parValue, DType.acmNo)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acmNo, SqlTypes.SqlInt16.Null, DType.acmNo)
            End If
         End Get
      End Property
      ''' <summary>
      ''' acpPayNo1 uses its own enum member for the name, so it produces a parameter distinct from
      ''' acpPayNo. Both can be added to the same command.
      ''' </summary>
      Public Shared ReadOnly Property acpPayNo1(ByVal parValue As Integer) As SqlClient.SqlParameter
         Get
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acpPayNo1, parValue, DType.acpPayNo1)
            Else
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acpPayNo1, SqlTypes.SqlInt16.Null, DType.acpPayNo1)
            End If
         End Get
      End Property
      ''' <summary>
      ''' 调整补助款 
      ''' </summary>
      ''' <remarks></remarks>
      Public Shared ReadOnly Property acvAdjustMoney(ByVal parValue As Double) As SqlClient.SqlParameter
         Get
            ' An adjustment such as -250.0 is non-zero and passes through. Only exactly 0.0 takes
            ' the Else branch.
            If parValue <> Nothing Then
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvAdjustMoney, parValue, DType.acvAdjustMoney)
            Else
               ' A zero adjustment becomes SqlMoney.Null with DType.acvAdjustMoney, the same
               ' substitution the other Double builders make.
               Return MyDBTools.DBSQLTool.GetSqlParameter(CName.acvAdjustMoney, SqlTypes.SqlMoney.Null, DType.acvAdjustMoney)
            End If
         End Get
      End Property
   End Class
End Namespace
