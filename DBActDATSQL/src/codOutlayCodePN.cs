/*
 * Builds and runs parameterized SQL Server commands against the codOutlayCodePN table, keyed by
 * codCodeVer and oulOutlayCode. Each public method creates a new SqlCommand in the thread-static
 * gCmd and gets its text from a private SQL template, which is passed through
 * MyLibrary.DataBaseExt together with any SELECT, WHERE, ORDER or SET fragments from the caller.
 * The method then binds parameters and runs the command through MyDBTools.DBSQLTool. The templates
 * filter with "column = @param OR @param IS NULL", so a key bound as SQL NULL switches that
 * condition off. Every DataTable that is read back is named after the class.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
     /// <summary>
     /// 科目基础表
     /// </summary>
     public class codOutlayCodePN
     {
          #region 字段定义

          /// <summary>
          /// ThreadStatic gives each thread its own copy, so concurrent calls don't overwrite one
          /// another's SQL text. The "" initializer runs only once, so on other threads the field
          /// starts as null. This does no harm, because every builder assigns gSql before reading
          /// it.
          /// </summary>
          [System.ThreadStatic]
          private static string gSql = "";
          /// <summary>
          /// This is a per-thread command shared by a public method and the helpers it calls on the
          /// same thread. Each public method replaces it with a new SqlCommand, so the field moves
          /// on to the next call's command while an object already returned stays with the caller.
          /// </summary>
          [System.ThreadStatic]
          private static SqlCommand gCmd = null;

          /// <summary>
          /// This field is not thread-static because it is only read. It holds the class name, so
          /// every returned DataTable gets the TableName "codOutlayCodePN".
          /// </summary>
          private static string gDbName = typeof(codOutlayCodePN).Name;
          #endregion

          #region SELECT

          private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
          {
               // TOP 100 PERCENT keeps the ORDER BY legal if the text is used as a derived table.
               // WHERE 1 = 1 gives appended conditions a fixed clause to join with AND.
               gSql = @"
SELECT TOP 100 PERCENT *
  FROM codOutlayCodePN A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.oulOutlayCode = @oulOutlayCode OR @oulOutlayCode IS NULL)
 ORDER BY A.codCodeVer, A.oulOutlayCode
";
               return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
          }

          /// <summary>
          /// 产生Select SqlCommand
          /// </summary>
          /// <param name="pSELECT">SELECT部分</param>
          /// <param name="pWHERE">WHERE部分</param>
          /// <param name="pORDER">ORDER部分</param>
          public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
          {
               gCmd = new SqlCommand();

               // An empty or null connection string leaves Connection unset, but the command is
               // still built and returned.
               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);

               // Both key parameters are set on every call, because the template's WHERE refers to
               // both names.
               MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
               MyLibrary.DataBaseExt.SetParameter(gCmd, "oulOutlayCode", poulOutlayCode);

               return gCmd;
          }

          /// <summary>
          /// Runs the command from SelectCmd and returns its rows. gCmd is passed by ref, so
          /// GetDBTable is able to replace it.
          /// </summary>
          public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
          {
               gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, poulOutlayCode, pConnectionString);

               DataTable dtb = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);

               dtb.TableName = gDbName;

               return dtb;
          }

          /// <summary>
          /// 临时表法查询数据分页
          /// </summary>
          /// <param name="pSELECT"></param>
          /// <param name="pWHERE"></param>
          /// <param name="pORDER"></param>
          /// <param name="pPageIndex"></param>
          /// <param name="pPageSize"></param>
          /// <param name="pConnectionString"></param>
          /// <returns></returns>
          public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
          {
               // Paging passes null for both keys, so the template's key conditions don't restrict
               // rows and only pWHERE narrows the set. pORDER goes to the pager as well as to the
               // SQL builder.
               gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);

               DataTable dtb = MyLibrary.DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);

               dtb.TableName = gDbName;

               return dtb;
          }

          /// <summary>
          /// RowNumber法查询数据分页
          /// </summary>
          /// <param name="pSELECT"></param>
          /// <param name="pWHERE"></param>
          /// <param name="pORDER"></param>
          /// <param name="pPageIndex"></param>
          /// <param name="pPageSize"></param>
          /// <param name="pConnectionString"></param>
          /// <returns></returns>
          public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
          {
               // As in the temp-table variant, both keys are null here, and the pager receives the
               // same pORDER that shaped the SQL.
               gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);

               DataTable dtb = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);

               dtb.TableName = gDbName;

               return dtb;
          }
          #endregion

          #region INSERT

          private static string InsertSQL()
          {
               // The column list and the VALUES list match by position, so a new column must go in
               // at the same place in both lists.
               gSql = @"
INSERT INTO codOutlayCodePN
    (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulLevelEnd
    , oulAccKind, oulCodeKind, oulCodeFinal, oulMapMainCode, oulMapPlanCode
    , oulMapWorkCode, oulCheckNo, oulAliasNo, oulAliasName, oulCreateDate
    , oulStopFlag, oulStopDate, oulChildCnt, oulAbateKind, oulCategory
    )
VALUES
    (@codCodeVer, @oulOutlayCode, @oulOutlayName, @oulLevel, @oulLevelEnd
    , @oulAccKind, @oulCodeKind, @oulCodeFinal, @oulMapMainCode, @oulMapPlanCode
    , @oulMapWorkCode, @oulCheckNo, @oulAliasNo, @oulAliasName, @oulCreateDate
    , @oulStopFlag, @oulStopDate, @oulChildCnt, @oulAbateKind, @oulCategory
    )
";
               return gSql;
          }

          /// <summary>
          /// Inserts one row with parameter values taken from pDr by SetParameters, and returns
          /// what GetDBExec reports for the statement.
          /// </summary>
          public static int InsertData(DataRow pDr, string pConnectionString)
          {
               gCmd = new SqlCommand();

               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               gCmd.CommandText = InsertSQL();

               MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);

               return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
          }
          #endregion

          #region DELETE

          private static string DeleteSQL(string pWHERE)
          {
               gSql = @"
DELETE A
  FROM codOutlayCodePN A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.oulOutlayCode = @oulOutlayCode OR @oulOutlayCode IS NULL)
";
               return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
          }

          public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
          {
               gCmd = new SqlCommand();

               // 连接字符串
               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               // 取得SQL文
               gCmd.CommandText = DeleteSQL(pWHERE);

               // 设定Sql参数
               if (!string.IsNullOrEmpty(pWHERE))
               {
                    // When pWHERE is given, the parameters it refers to come from pParameters
                    // (with pMoneyField passed along), and pcodCodeVer and poulOutlayCode are
                    // ignored.
                    MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
               }
               else
               {
                    // Without pWHERE, the rows matched are those with the given keys. A null key
                    // lifts its own condition, so null for both leaves the template with no key
                    // condition at all.
                    MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
                    MyLibrary.DataBaseExt.SetParameter(gCmd, "oulOutlayCode", poulOutlayCode);
               }

               return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
          }
          #endregion

          #region UPDATE

          private static string UpdateSQL(string pSET, string pWHERE)
          {
               // In the default form the key columns appear in both SET and WHERE with the same
               // parameters, so the row is found by its key and the key is written back unchanged.
               // Every other column is overwritten, so the parameters must carry the whole row.
               gSql = @"
UPDATE A
   SET codCodeVer = @codCodeVer
      ,oulOutlayCode = @oulOutlayCode
      ,oulOutlayName = @oulOutlayName
      ,oulLevel = @oulLevel
      ,oulLevelEnd = @oulLevelEnd
      ,oulAccKind = @oulAccKind
      ,oulCodeKind = @oulCodeKind
      ,oulCodeFinal = @oulCodeFinal
      ,oulMapMainCode = @oulMapMainCode
      ,oulMapPlanCode = @oulMapPlanCode
      ,oulMapWorkCode = @oulMapWorkCode
      ,oulCheckNo = @oulCheckNo
      ,oulAliasNo = @oulAliasNo
      ,oulAliasName = @oulAliasName
      ,oulCreateDate = @oulCreateDate
      ,oulStopFlag = @oulStopFlag
      ,oulStopDate = @oulStopDate
      ,oulChildCnt = @oulChildCnt
      ,oulAbateKind = @oulAbateKind
      ,oulCategory = @oulCategory
  FROM codOutlayCodePN A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.oulOutlayCode = @oulOutlayCode OR @oulOutlayCode IS NULL)
";
               return MyLibrary.DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
          }

          public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr, string pConnectionString)
          {
               gCmd = new SqlCommand();

               // 连接字符串
               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               // 取得SQL文
               gCmd.CommandText = UpdateSQL(pSET, pWHERE);

               // 设定Sql参数
               if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
               {
                    // A SET or WHERE fragment switches the parameter source to pParameters. Values
                    // are read from pDr only when both fragments are empty, and then its columns
                    // feed every @ name in the full template.
                    MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
               }
               else
               {
                    MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
               }

               return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
          }
          #endregion
     }
}
