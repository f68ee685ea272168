' Fills the empty columns of one new-year case, given by acmYear and acmNo, with values copied
' from the earlier case it points to through acmBgtYear and acmBgtAcmNo, but only when the new
' case's acmBgtKind is '1'. For each detail table, the column list is read from the database, and
' a SET clause is built that keeps every non-null value in the new rows and takes the earlier
' row's value only where the new one is NULL. Each table's UPDATE is added to one SQL batch, and
' the batch runs once on the caller's connection and transaction. The actMain update runs first in
' that batch, so later subqueries that read acmTopWordNum and acmSourWordNum see the values it has
' just written.
Imports System.Data.SqlClient
Imports ToolsFun
Partial Public Class BudgetDT

#Region "建新案 + 壹位版本 and Update 合約+請購"

  '建新案，抓"上時段"along BgtYear,BgtNo,acvNo                                                           
  '前提：壹位Sever + 採購定錨、驗收定錨完成

  'LAST.PRE,抓複本的上時段，newActMain
  Public Shared Sub UpdateNexYearActData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer _
                                          , Optional ByVal parSqlCm As SqlCommand = Nothing _
                                          , Optional ByVal parSqlCn As SqlConnection = Nothing _
                                          , Optional ByVal parSqlTrans As SqlTransaction = Nothing)
      Dim sSql As String = ""

      Dim iCount As Integer = 0

      ' dtTmp only carries a column list. sSelect2 is rebuilt for each table as that table's
      ' source query. sSetColumn is rebuilt for each table as its SET list. sSelect3 collects
      ' every UPDATE statement into the single batch that runs at the end.
      Dim dtTmp As DataTable
      Dim sSelect1 As String
      Dim sSelect2 As String
      Dim sSelect3 As String
      Dim sSetColumn As String
      Dim sTable As String

      '建構舊案每一張表主要Select ColumnName
      sTable = "actMain"
      sSetColumn = ""
      ' The condition 1=2 matches no row, so the result has the table's columns and no data. This
      ' lets the SET lists follow the live schema without naming any column in code.
      sSql = " Select * From " & sTable & " Where 1=2 "
      ' The schema probe uses the caller's connection and transaction, so it can see tables
      ' changed earlier in the same transaction.
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              ' Each column becomes "col = Case When target.col Is Null Then DS.col Else
              ' target.col End". For example, if the new row has acvNo 3 and a NULL amount, and
              ' the earlier row has acvNo 3 and amount 500, only the amount becomes 500. Key
              ' columns used in the WHERE clause are never NULL on a matched row, so they keep
              ' their own values. Running the batch again changes nothing that is already filled.
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      sSelect1 = " Select Distinct " & vbNewLine _
              & "            ML.* " & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain ML Join actMain MT On ML.acmYear= MT.acmBgtYear And ML.acmNo=MT.acmBgtAcmNo " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      ' The first statement touches only the new actMain row. DS takes isnull(acmTopWordNum,
      ' acmSourWordNum); call this W. If W is empty, the word numbers stay as they are. If some
      ' actMain row in the same year already has acmWordNum = W, acmWordNum and acmTopWordNum stay
      ' as they are. Otherwise acmWordNum becomes W and acmTopWordNum becomes NULL. For example,
      ' Top NULL, Sour 'X', and no row with 'X' give WordNum 'X', Top NULL and Sour NULL, because
      ' acmSourWordNum is set from DS.acmTopWordNum.
      sSelect3 = " Update " & sTable & vbNewLine _
              & " Set acmWordNum = DS.acmWordNum,acmTopWordNum = DS.acmTopWordNum ,acmSourWordNum =DS.acmTopWordNum  " & vbNewLine _
              & " From " & vbNewLine _
              & " ( " & vbTab & vbNewLine _
              & "        Select case when  isnull(isnull(M.acmTopWordNum,M.acmSourWordNum),'') <> '' " & vbNewLine _
              & "            then " & vbNewLine _
              & "               case when (select count(*) from actMain where acmYear =" & parAcmYear & " and acmWordNum = isnull(M.acmTopWordNum,M.acmSourWordNum)) > 0 then M.acmWordNum " _
              & " else isnull(M.acmTopWordNum,M.acmSourWordNum) end " & vbNewLine _
              & "            else M.acmWordNum end as acmWordNum," & vbNewLine _
              & "            case when  isnull(isnull(M.acmTopWordNum,M.acmSourWordNum),'') <> '' " & vbNewLine _
              & "            then " & vbNewLine _
              & "               case when (select count(*) from actMain where acmYear =" & parAcmYear & " and acmWordNum = isnull(M.acmTopWordNum,M.acmSourWordNum)) > 0 then M.acmTopWordNum " _
              & " else NULL end--M.acmWordNum else isnull(M.acmTopWordNum,M.acmSourWordNum) end " & vbNewLine _
              & "            else M.acmTopWordNum end as acmTopWordNum,M.acmYear as NewAcmYear,M.acmNo as NewAcmno " & vbNewLine _
              & "        From actMain M " & vbNewLine _
              & "        Where IsNull(M.acmBgtKind, '0')='1' And M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbNewLine _
              & ") DS  " & vbNewLine _
              & " Where DS.NewAcmYear = actMain.acmYear And DS.NewAcmNo = actMain.acmNo " & vbNewLine _
              & "    And  actMain.acmYear=" & parAcmYear & vbNewLine _
              & "    And  actMain.acmNo=" & parAcmNo & vbNewLine

      ' actVisa rows of the earlier case are found by an inner join on acmBgtYear and acmBgtAcmNo.
      ' A new row is filled only when its acvNo matches an earlier row. New rows with no such
      ' earlier row are left untouched.
      sTable = "actVisa"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      ' acmNoPrvNew is the acmNo of the row in the same year whose acmWordNum equals the new
      ' case's isnull(acmTopWordNum, acmSourWordNum), read after the actMain update above. If no
      ' row matches, it is NULL. If more than one row matches, SQL Server rejects the scalar
      ' subquery and the whole batch fails. The SET list for this table goes through Replace so
      ' that a NULL acmNoPrv is filled from acmNoPrvNew instead of the earlier case's acmNoPrv.
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            VL.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "--2015.01.15 修正acmNoPrv 存新年度的acmNo，非上年度的      " & vbNewLine _
              & "   ,( select acmNo from actmain where acmWordNum = (select isnull(acmTopWordNum ,acmSourWordNum)  from actmain where acmno=" & parAcmNo & " and acmYear =" & parAcmYear & ") and acmYear =" & parAcmYear & ") as acmNoPrvNew       " & vbNewLine _
              & "--" & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Join actVisa VL On VL.acmYear=MT.acmBgtYear And VL.acmNo=MT.acmBgtAcmNo " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      '--2015.01.15
      sSelect3 = sSelect3 & " Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & " --2015.01.15 改抓acmNoPrvNew " & vbNewLine _
              & "         " & sSetColumn.Replace("DS.acmNoPrv", "DS.acmNoPrvNew") & vbNewLine _
              & " --------------------------------      " & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And DS.acvNo= " & sTable & ".acvNo " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' actMain1 rows are copied between cases item by item, matched on acmNo1 under the same new
      ' acmYear and acmNo.
      sTable = "actMain1"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      '建新案 + 壹位版本，先抓上一年度同案號acmNo1的內容，再array到建新案的同項目acmNo1位置
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            M1L.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Left Join actMain1 M1T On M1T.acmYear=MT.acmYear And M1T.acmNo=MT.acmNo " & vbNewLine _
              & "            Left Join actMain1 M1L On M1L.acmYear=MT.acmBgtYear And M1L.acmNo=MT.acmBgtAcmNo  " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      ' DS uses a left join. When the earlier case has no actMain1 rows, DS holds one row whose
      ' copied columns are all NULL. Its acmNo1 then equals nothing, and no target row is updated.
      ' Statements after the first one are joined to the batch with a semicolon, and they run in
      ' the order they are added.
      sSelect3 = sSelect3 & "; Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & "       " & sSetColumn & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And DS.acmNo1= " & sTable & ".acmNo1 " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' For actVisa1, earlier rows are linked to the earlier case through IsNull(acmNoPrv, acmNo).
      ' A row that records a previous case number is therefore matched by that number rather than
      ' its own acmNo. Target rows must agree on acvNo, acmNo1 and acvNo1. As with actVisa,
      ' acmNoPrv is filled from acmNoPrvNew.
      sTable = "actVisa1"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      '建新案 + 壹位版本，先抓上一年度同案號acmNo1、acmNo的內容，再array到建新案的同項目acmNo1、acmNo位置
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            V1L.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "       --2015.01.15 修正acmNoPrv 存新年度的acmNo，非上年度的      " & vbNewLine _
              & "   ,( select acmNo from actmain where acmWordNum = (select isnull(acmTopWordNum ,acmSourWordNum)  from actmain where acmno=" & parAcmNo & " and acmYear =" & parAcmYear & ") and acmYear =" & parAcmYear & ") as acmNoPrvNew       " & vbNewLine _
              & "--" & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Left Join actVisa1 V1L On MT.acmBgtYear=V1L.acmYear And MT.acmBgtAcmNo=IsNull(V1L.acmNoPrv, V1L.acmNo)   " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      '--2015.01.15
      sSelect3 = sSelect3 & "; Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & " --2015.01.15 改抓acmNoPrvNew " & vbNewLine _
              & "         " & sSetColumn.Replace("DS.acmNoPrv", "DS.acmNoPrvNew") & vbNewLine _
              & " --------------------------------      " & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And DS.acvNo= " & sTable & ".acvNo And DS.acmNo1=" & sTable & ".acmNo1 And DS.acvNo1=" & sTable & ".acvNo1 " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' actMain2 follows the same pattern one level deeper. Rows are matched on both acmNo1 and
      ' acmNo2.
      sTable = "actMain2"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      ' The left join to actMain2 behaves like the actMain1 case. If the earlier case has no rows,
      ' DS yields NULL keys and nothing is updated.
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            M2L.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Left Join actMain2 M2L On M2L.acmYear=MT.acmBgtYear And M2L.acmNo=MT.acmBgtAcmNo  " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      ' In an UPDATE ... FROM, if several DS rows match one target row, SQL Server applies only
      ' one of them, with no defined choice. Select Distinct removes only rows that are identical
      ' in every column.
      sSelect3 = sSelect3 & "; Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & "       " & sSetColumn & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And DS.acmNo1= " & sTable & ".acmNo1 And DS.acmNo2= " & sTable & ".acmNo2 " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' actVisa2 uses an inner join to the earlier case. A target row is filled only when acvNo,
      ' acmNo1, acvNo1, acmNo2 and acvNo2 all match. acmNoPrv is filled from acmNoPrvNew, computed
      ' as for actVisa.
      sTable = "actVisa2"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      '建新案 + 壹位版本，先抓上一年度同案號acmNo1、acmNo的內容，再array到建新案的同項目acmNo1、acmNo位置
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            V2L.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "--2015.01.15 修正acmNoPrv 存新年度的acmNo，非上年度的      " & vbNewLine _
              & "   ,( select acmNo from actmain where acmWordNum = (select isnull(acmTopWordNum ,acmSourWordNum)  from actmain where acmno=" & parAcmNo & " and acmYear =" & parAcmYear & ") and acmYear =" & parAcmYear & ") as acmNoPrvNew       " & vbNewLine _
              & "----------------" & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Join actVisa2 V2L On V2L.acmYear=MT.acmBgtYear And V2L.acmNo=MT.acmBgtAcmNo " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      '--2015.01.15
      sSelect3 = sSelect3 & "; Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & " --2015.01.15 改抓acmNoPrvNew " & vbNewLine _
              & "         " & sSetColumn.Replace("DS.acmNoPrv", "DS.acmNoPrvNew") & vbNewLine _
              & " --------------------------------  " & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And DS.acvNo= " & sTable & ".acvNo And DS.acmNo1=" & sTable & ".acmNo1 And DS.acvNo1=" & sTable & ".acvNo1  And DS.acmNo2=" & sTable & ".acmNo2 And DS.acvNo2=" & sTable & ".acvNo2 " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' actPay rows are paired with the earlier case's payments by acpPayYear and acpPayNo within
      ' the same acmNo1.
      sTable = "actPay"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      '建新案 + 壹位版本，先抓上一年度同案號acmNo1、acmNo的內容，再array到建新案的同項目acmNo1、acmNo位置
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            PL.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Left Join actPay PL On PL.acmYear=MT.acmBgtYear And PL.acmNo=MT.acmBgtAcmNo  " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      ' acmNo1 is compared through IsNull(...,0), so payments with no acmNo1 on both sides still
      ' pair up. For example, DS acmNo1 NULL and target acmNo1 NULL compare as 0 = 0 and match.
      ' acpPayYear and acpPayNo use plain equality, so a NULL there never matches.
      sSelect3 = sSelect3 & "; Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & "       " & sSetColumn & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And IsNull(DS.acmNo1,0)= IsNull(" & sTable & ".acmNo1,0) And DS.acpPayYear=" & sTable & ".acpPayYear And DS.acpPayNo=" & sTable & ".acpPayNo " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' In actPayVisa, acmNoPrvNew falls back to the new case's own acmNo when no actMain row in
      ' the year carries the looked-up word number. A NULL acmNoPrv here is therefore always
      ' filled with a case number. For example, with no match and new acmNo 12, acmNoPrv becomes
      ' 12. Matching needs the full key: acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear,
      ' acpPayNo and acvSubNo.
      sTable = "actPayVisa"
      sSetColumn = ""
      sSql = " Select * From " & sTable & " Where 1=2 "
      dtTmp = MsDbFun.GetDbTable(sSql, Nothing, parSqlCn, parSqlTrans, -1)

      With dtTmp
          For i As Integer = 0 To .Columns.Count - 1
              If sSetColumn <> "" Then sSetColumn += ", "
              sSetColumn += .Columns(i).ColumnName & "= (Case When " & sTable & "." & .Columns(i).ColumnName & " Is Null Then DS." & .Columns(i).ColumnName & " Else " & sTable & "." & .Columns(i).ColumnName & " End)" & vbNewLine
          Next
      End With

      '建新案 + 壹位版本，先抓上一年度同案號acmNo1、acmNo的內容，再array到建新案的同項目acmNo1、acmNo位置
      sSelect2 = " Select Distinct " & vbNewLine _
              & "            PVL.* " & vbNewLine _
              & "            , MT.acmYear As NewAcmYear, MT.acmNo As NewAcmNo " & vbNewLine _
              & "--2015.01.15 修正acmNoPrv 存新年度的acmNo，非上年度的      " & vbNewLine _
              & "   ,isnull(( select acmNo from actmain where acmWordNum = (select isnull(acmTopWordNum ,acmSourWordNum)  from actmain where acmno=" & parAcmNo & " and acmYear =" & parAcmYear & ") and acmYear =" & parAcmYear & "),MT.acmno) as acmNoPrvNew       " & vbNewLine _
              & "-------------------" & vbNewLine _
              & "        From " & vbNewLine _
              & "            actMain MT " & vbNewLine _
              & "            Join actPayVisa PVL On PVL.acmYear=MT.acmBgtYear And PVL.acmNo=MT.acmBgtAcmNo " & vbNewLine _
              & "       Where IsNull(MT.acmBgtKind, '0')='1' " & vbNewLine _
              & "            And MT.acmYear=" & parAcmYear & vbNewLine _
              & "            And MT.acmNo=" & parAcmNo & vbNewLine
      '--2015.01.15
      sSelect3 = sSelect3 & "; Update " & sTable & vbNewLine _
              & "       Set " & vbNewLine _
              & " --2015.01.15 改抓acmNoPrvNew " & vbNewLine _
              & "         " & sSetColumn.Replace("DS.acmNoPrv", "DS.acmNoPrvNew") & vbNewLine _
              & " --------------------------------" & vbNewLine _
              & "       From ( " & vbNewLine _
              & "               " & sSelect2 & vbNewLine _
              & "            ) DS " & vbNewLine _
              & "       Where DS.NewAcmYear = " & sTable & ".acmYear And DS.NewAcmNo =  " & sTable & ".acmNo And DS.acvNo= " & sTable & ".acvNo " & vbNewLine _
              & "               And DS.acmNo1=" & sTable & ".acmNo1 And DS.acvNo1=" & sTable & ".acvNo1 " & vbNewLine _
              & "               And DS.acmNo2=" & sTable & ".acmNo2 And DS.acvNo2=" & sTable & ".acvNo2 " & vbNewLine _
              & "               And DS.acpPayYear=" & sTable & ".acpPayYear And DS.acpPayNo=" & sTable & ".acpPayNo And DS.acvSubNo=" & sTable & ".acvSubNo " & vbNewLine _
              & "               And  " & sTable & ".acmYear=" & parAcmYear & vbNewLine _
              & "               And  " & sTable & ".acmNo=" & parAcmNo & vbNewLine

      ' The whole batch, every update from actMain through actPayVisa, is sent in one call on the
      ' given connection and transaction. Each statement sees the changes made by the ones before
      ' it.
      Try
          MsDbFun.GetDbExec(sSelect3, Nothing, parSqlCn, parSqlTrans, -1)
      Catch ex As Exception
          ' Any database error goes back to the caller. No commit or rollback happens here, so the
          ' caller's transaction decides whether the earlier statements in the batch are kept.
          Throw ex
      End Try

  End Sub

#End Region

End Class
