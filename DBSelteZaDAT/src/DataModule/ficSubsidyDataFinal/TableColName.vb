Imports DBTableSortAttribute = DB.BeltaLor.DAT.DBTableSortAttribute

Namespace DataModule.ficSubsidyDataFinal
#Region " 表定义 "
   ''' <summary>
   ''' Single table entry in this module; its DBTableSortAttribute value is 1.
   ''' </summary>
   Public Enum DBTables
      <DBTableSortAttribute(1)> Table
   End Enum
#End Region

#Region " 表字段作别名定义, 用于通用方法(不是字段实际名称，用于程序内部与字段名不一致的地方) "
   ''' <summary>
   ''' 表主键旧字段名, 必须与Table Object字段顺序与完全一直(要作为更新过滤条件时使用, 最多6个主键)
   ''' </summary>
   ''' <remarks></remarks>
   Public Enum TablePKColNameOld
      ''' <summary>
      ''' Member order follows the key columns in TableColName: OldprjYear pairs with prjYear, and
      ''' OldprjCaseNo with prjCaseNo. TableDBParameter builds each old key with the data type of
      ''' its current key.
      ''' </summary>
      <DBTableKey()> OldprjYear
      <DBTableKey()> OldprjCaseNo
   End Enum
#End Region

#Region " 表字段列表 "
   ''' <summary>
   ''' 表字段列表
   ''' </summary>
   ''' <remarks></remarks>
   Public Enum TableColName
      ''' <summary>
      ''' TableDBParameter has no builder for idx, so that class never puts it into a parameter.
      ''' </summary>
      <DBTableIsAutoID()> idx                 '自增档案编号
      ''' <summary>
      ''' prjYear and prjCaseNo are the key columns. Their builders have no null branch, so a value
      ''' of 0 is sent as 0.
      ''' </summary>
      <DBTableKey()> prjYear                  '开案年度
      <DBTableKey()> prjCaseNo                '案件编号
      prjCaseNum              '核定文号
      OulName                 '计画名称
      acmMemo                 'NoUse原名-计划性质---补助科目
      PlanName                '核定项目
      ''' <summary>
      ''' subsidy, finish, bgt and check each come as a _y and _n pair of separate text columns. The
      ''' builders set each side on its own and do not keep the pair exclusive.
      ''' </summary>
      subsidy_y               '已核定有该项次
      subsidy_n               '无该核定项次
      PayMoney                '已补助
      KeepMoney               '待完成补助
      AcpRealPayMoney         '付款暂付款
      AcpTempPayMoney         '收款暂收款
      ReturnMoney             '应退补助
      TotalMoney              '结算金额
      finish_y                '已完成工作-是
      finish_n                '已完成工作-否
      bgt_y                   '查核点-是
      bgt_n                   '查核点-否
      unfinishmemo            '未完成原因
      ''' <summary>
      ''' markdate and the DTime columns are built as text, so dates reach the database as strings
      ''' in whatever format the caller gives.
      ''' </summary>
      markdate                '补助款(收回)-日期
      check_y                 '财务审核-是
      check_n                 '财务审核-否
      memo1                   '备注说明
      subsidykind             '计划名称分类
      CreateDTime             '建档日期
      CreateUser              '建档人员
      ModifyDTime             '修改日期
      ModifyUser              '修改人员

      PassFlag                '鼎新已产生记账否
      PassDate                '鼎新记账日期
      PassDTime               '产生记账时间
      attachFilesCode         '归档附件夹
      AutoSaveFlag            '鼎新自动建档
      PassUser                '画面确认记账人员

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(附加资料)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> attachMemo                  '说明

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(收文档案编号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmWordNum                  '收文文号

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(单位别代号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmWorkUnitNo               '收文单位

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(制文者代号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmWorkUserNo               '建档人员

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(制文部门)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> WorkDepName                 '建档部门

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(概预算年度)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acvOutlayYear               '年度别

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(概预算代号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acvOutlayCode               '概预算代号

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(计画代号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acvPlanCode                 '计画代号

      ''' <summary>
      ''' (附加)公文/会计系统附属档案()
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> actKeys

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(收文完整档案编号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmWordNumFull              '收文完整文号

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(次档案性质名称)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> PayName                     '次档案性质

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(核定发文序号-1)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmNo1                      '核定发文序号-1

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(核定发文序号-2)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmNo2                      '核定发文序号-2

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(补助单位流水号)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acpPayNo                    '补助单位流水号

      ''' <summary>
      ''' (附加)公文/会计系统附属档案()
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acmNo

      ''' <summary>
      ''' (附加)公文/会计系统附属档案()
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acpPayNo1

      ''' <summary>
      ''' (附加)公文/会计系统附属档案(调整补助款)
      ''' </summary>
      ''' <remarks></remarks>
      <DBTableIsAdditional()> acvAdjustMoney              '调整补助款 

   End Enum
#End Region
End Namespace
