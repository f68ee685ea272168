/*
 * Returns one page of actMain rows for a given year, joined to their actVisa rows and the work
 * unit's department name. Both GetSelectDT overloads follow the same order: build the query with
 * GetSelectSql, copy its result into a temporary table named by DBCreateTempDT, count that table's
 * rows, select the rows whose DataNo lies in the page range, then drop the temporary table. The
 * first overload works out the range from a MyDataPager and writes the total back to it; the
 * second takes the range directly and returns the total through parDataQty.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Text;
//----------------------
using MyDBTools;
using DBBaseTool = MyDBTools.DBBaseTool;
using MyDataPager;
using MyExtensionsTools;

namespace DB.AddVisa.DAT
{
    public class actMain
    {
        /// <summary>
        /// 取得分頁資料
        /// </summary>
        /// <param name="parDataPager">資料翻頁物件</param>
        /// <param name="parParams">傳遞參數集合，若無設定請給null</param>
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param> 
        public static DataTable GetSelectDT(ref MyDataPager.MyDataPager parDataPager, int parAcmYear,
                                            DBBaseTool.ParameterCollection parParams, string parSelectTxt, string parWhereTxt, string parOrderTxt, SqlConnection parSqlCn, SqlTransaction parSqlTrans)
        {
            // Connection and transaction are passed by value, so a connection opened here stays
            // local and is closed in finally when CheckConnection returns true; the caller's own
            // variables are never reassigned.
            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans);
            string tempDTName = "";
            string sql = GetSelectSql(parSelectTxt, parWhereTxt, parOrderTxt);
            int beginDataNo, endDataNo, dataQty;
            DataTable retDT;

            // parParams is passed by value: a null argument gets a local collection, but a
            // collection passed in still receives @parAcmYear, which the fixed year filter in
            // GetSelectSql needs.
            if (parParams == null)
            {
                parParams = new DBBaseTool.ParameterCollection();
            }
            parParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));

            //(1)於DB中建立TempDT
            tempDTName = DBCreateTempDT.GetSqlTempDTName(sql, "##MyTempDT", true, parOrderTxt, ref parParams, ref parSqlCn, ref parSqlTrans);

            //(2)分頁設定選取條件
            beginDataNo = (parDataPager.PageSize * (parDataPager.CurrentPage - 1)) + 1;
            // Together with the line above, this gives a 1-based range that includes both ends:
            // PageSize 20 and CurrentPage 3 give DataNo 41 to 60.
            endDataNo = (parDataPager.PageSize * parDataPager.CurrentPage);
            dataQty = 0;
            // Paging filters on the DataNo column of the temporary table, not on any column of
            // actMain.
            sql = " Select * From " + tempDTName + " Where DataNo >=@parBDataNo And DataNo <=@parEDataNo";
            // The page query needs only its two bounds, so a fresh collection replaces the one
            // holding @parAcmYear. Both bounds are sent as SmallInt, so they must stay within
            // 32767.
            parParams = new DBBaseTool.ParameterCollection();
            parParams.Add(DBSQLTool.GetSqlParameter("@parBDataNo", beginDataNo, SqlDbType.SmallInt));
            parParams.Add(DBSQLTool.GetSqlParameter("@parEDataNo", endDataNo, SqlDbType.SmallInt));

            //(3)取得資料總筆數
            dataQty = ExtenNum.ToMyInteger(DBSQLTool.GetDBVal(" Select Count(*) From " + tempDTName, null, ref parSqlCn, ref parSqlTrans).ToString());

            //(4)設定datapager資料總筆數
            parDataPager.DataQty = dataQty;

            //(5)取得資料
            try
            {
                // In this overload the page query has no Order By of its own.
                retDT = DBSQLTool.GetDBTable(sql, parParams, ref parSqlCn, ref parSqlTrans);
                //(6)刪除TempTable
                DBCreateTempDT.DropSqlTempTable(tempDTName, ref parSqlCn, ref parSqlTrans);
                return retDT;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans);
                }
            }
        }

        /// <summary>
        /// 取得分頁資料
        /// </summary>
        /// <param name="parBDataNo">開始資料序號</param>
        /// <param name="parEDataNo">結束資料序號</param>
        /// <param name="parParams">傳遞參數集合，若無設定請給null</param>
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param>        
        public static DataTable GetSelectDT(int parBDataNo, int parEDataNo, ref int parDataQty, int parAcmYear,
                                    DBBaseTool.ParameterCollection parParams, string parSelectTxt, string parWhereTxt, string parOrderTxt, SqlConnection parSqlCn, SqlTransaction parSqlTrans)
        {
            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans);
            string tempDTName = "";
            string sql = GetSelectSql(parSelectTxt, parWhereTxt, parOrderTxt);
            DataTable retDT;

            if (parParams == null)
            {
                parParams = new DBBaseTool.ParameterCollection();
            }
            // As in the first overload, the year parameter is added to the caller's collection
            // when one was passed in.
            parParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));

            //(1)於DB中建立TempDT
            tempDTName = DBCreateTempDT.GetSqlTempDTName(sql, "##MyTempDT", true, parOrderTxt, ref parParams, ref parSqlCn, ref parSqlTrans);

            //(2)取得資料總筆數
            parDataQty = ExtenNum.ToMyInteger(DBSQLTool.GetDBVal(" Select Count(*) From " + tempDTName, null, ref parSqlCn, ref parSqlTrans).ToString());

            //(3)分頁設定選取條件
            sql = " Select * From " + tempDTName + " Where DataNo >=@parBDataNo And DataNo <=@parEDataNo";
            // Unlike the first overload, the page query gets its own Order By; without
            // parOrderTxt, rows come sorted by acmWordNum descending.
            sql += " Order By ";
            if (parOrderTxt != null)
            {
                sql += parOrderTxt;
            }
            else
            {
                sql += " acmWordNum Desc ";
            }

            parParams = new DBBaseTool.ParameterCollection();
            // The bounds are used as given, with both ends included, so 1 and 20 return DataNo 1
            // through 20.
            parParams.Add(DBSQLTool.GetSqlParameter("@parBDataNo", parBDataNo, SqlDbType.SmallInt));
            parParams.Add(DBSQLTool.GetSqlParameter("@parEDataNo", parEDataNo, SqlDbType.SmallInt));

            //(4)取得資料
            try
            {
                retDT = DBSQLTool.GetDBTable(sql, parParams, ref parSqlCn, ref parSqlTrans);
                //(5)刪除TempTable
                DBCreateTempDT.DropSqlTempTable(tempDTName, ref parSqlCn, ref parSqlTrans);
                return retDT;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans);
                }
            }
        }

        /// <summary>       
        /// 依參數條件產生SelectSql語法字串
        /// </summary>
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <returns>sqlstring</returns>       
        private static string GetSelectSql(string parSelectTxt, string parWhereTxt, string parOrderTxt)
        {
            StringBuilder retSb = new StringBuilder();

            if (parSelectTxt != null)
            {
                retSb.AppendLine(parSelectTxt);
            }
            else
            {
                // Distinct is needed because the join to actVisa can return one actMain row
                // several times, once per matching visa row.
                retSb.AppendLine(" Select Distinct Top 100 Percent ");
                retSb.AppendLine("          M.*  ");
                retSb.AppendLine("          , WD.dptName As acmWorkUnitName  ");
            }

            retSb.AppendLine(" From actMain M ");
            // A visa row matches on the same year, and on acmNoPrv when that is not null,
            // otherwise on acmNo.
            retSb.AppendLine("  Join actVisa V On M.acmYear=V.acmYear And M.acmNo=IsNull(V.acmNoPrv, V.acmNo) ");
            // The Left Join keeps actMain rows whose work unit has no codDepartName entry;
            // acmWorkUnitName is then NULL.
            retSb.AppendLine("  Left Join codDepartName WD On WD.dptCode=M.acmWorkUnitNo ");
            // The year filter is always present, so every query built here must bind @parAcmYear,
            // and parWhereTxt must start with And to follow it.
            retSb.AppendLine("  Where M.acmYear=@parAcmYear ");

            if (parWhereTxt != null) retSb.AppendLine(parWhereTxt);

            retSb.AppendLine(" Order By ");

            if (parOrderTxt != null)
            {
                retSb.AppendLine(parOrderTxt);
            }
            else
            {
                // With no order given, the query sorts by its first selected column.
                retSb.AppendLine(" 1 ");
            }
            return retSb.ToString();
        }
    }
}
