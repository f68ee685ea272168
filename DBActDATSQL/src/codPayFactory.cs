/*
 * Builds and runs parameterized SQL Server commands for the codPayFactory table, keyed by cpfNo,
 * using the same per-thread gSql and gCmd pattern as codOutlayCodePN. Each public method creates a
 * new SqlCommand, fills its text from a template passed through MyLibrary.DataBaseExt, binds
 * parameters and runs it through MyDBTools.DBSQLTool. Writes also fill audit columns: when the
 * caller leaves the creator, the modifier or their times empty, the placeholders in the SQL text
 * are replaced with a parameter holding the logged-in user's name, or with GETDATE(). A delete
 * first stamps the modifier fields on the target rows and then removes them in the same batch. A
 * second family of selects adds a display label for the stop flag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
     public class codPayFactory
     {
          #region 字段定义

          /// <summary>
          /// Each thread has its own copy, and the "" initializer runs only once, so on other
          /// threads gSql starts as null until a builder assigns it.
          /// </summary>
          [System.ThreadStatic]
          private static string gSql = "";
          /// <summary>
          /// LoginUserParameter reads this field, so on each thread it must already hold the
          /// current call's command before any placeholder is replaced.
          /// </summary>
          [System.ThreadStatic]
          private static SqlCommand gCmd = null;

          private static string gDbName = typeof(codPayFactory).Name;

          /// <summary>
          /// This is the name of the extra parameter that carries the login user's name. It is
          /// spliced into the SQL text in place of an audit placeholder, so it must not clash with
          /// any column parameter name.
          /// </summary>
          private const string gLoginUserParam = "@pLoginUserName";
          #endregion

          /// <summary>
          /// 登录用户参数
          /// </summary>
          private static string LoginUserParameter()
          {
               // The Contains check adds the parameter only once, even when both the creator and
               // the modifier placeholders are replaced on the same command. Concatenating with ""
               // turns a null user name into an empty string.
               if (!gCmd.Parameters.Contains(gLoginUserParam))
                    gCmd.Parameters.AddWithValue(gLoginUserParam, "" + Sys.BusinessLayer.Info.SysSessions.login_UserName);

               return gLoginUserParam;
          }

          #region SELECT

          private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
          {
               // cpfNo is the only key condition, so a cpfNo bound as SQL NULL leaves only the
               // caller's pWHERE to filter rows.
               gSql = @"
SELECT TOP 100 PERCENT *
  FROM codPayFactory A
 WHERE 1 = 1
   AND (A.cpfNo = @cpfNo OR @cpfNo IS NULL)
 ORDER BY A.cpfNo
";
               return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
          }

          /// <summary>
          /// 产生Select SqlCommand
          /// </summary>
          /// <param name="pSELECT">SELECT部分</param>
          /// <param name="pWHERE">WHERE部分</param>
          /// <param name="pORDER">ORDER部分</param>
          public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, object pcpfNo, string pConnectionString)
          {
               gCmd = new SqlCommand();

               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);

               MyLibrary.DataBaseExt.SetParameter(gCmd, "cpfNo", pcpfNo);

               return gCmd;
          }

          public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, object pcpfNo, string pConnectionString)
          {
               gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pcpfNo, pConnectionString);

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
               // The key is null, so only pWHERE narrows the rows that are paged.
               gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, pConnectionString);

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
               gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, pConnectionString);

               DataTable dtb = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);

               dtb.TableName = gDbName;

               return dtb;
          }
          #endregion

          #region INSERT

          private static string InsertSQL()
          {
               // The four sys* placeholders in VALUES may be rewritten by InsertData before the
               // command runs, so their names must stay exactly as InsertData searches for them.
               gSql = @"
INSERT INTO codPayFactory
    (cpfNo, cpfCode, cpfName, cpfStopFlag, cpfMemo
    , cpfDesc, sysCreateUser, sysCreateDTime, sysModifyUser, sysModifyDTime
    )
VALUES
    (@cpfNo, @cpfCode, @cpfName, @cpfStopFlag, @cpfMemo
    , @cpfDesc, @sysCreateUser, @sysCreateDTime, @sysModifyUser, @sysModifyDTime
    )
";
               return gSql;
          }

          public static int InsertData(DataRow pDr, string pConnectionString)
          {
               // Each flag records whether the row supplies its own audit value. A false flag
               // makes InsertData replace the matching placeholder with a server-side default.
               bool flag_sysCreateUser = false;
               bool flag_sysCreateDTime = false;
               bool flag_sysModifyUser = false;
               bool flag_sysModifyDTime = false;

               gCmd = new SqlCommand();

               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               gCmd.CommandText = InsertSQL();

               // Parameters are bound from the row first. The text replacements below change only
               // which names the SQL refers to, not the bound values. pDr must contain all four
               // sys* columns, because the DataRow indexer throws on a missing column.
               // DBNull.ToString() gives "", so a DBNull cell counts as empty.
               MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);

               // 新建人
               if (!string.IsNullOrEmpty(pDr["sysCreateUser"].ToString()))
                    flag_sysCreateUser = true;

               // 新建日期
               if (!string.IsNullOrEmpty(pDr["sysCreateDTime"].ToString()))
                    flag_sysCreateDTime = true;

               // 变更人
               if (!string.IsNullOrEmpty(pDr["sysModifyUser"].ToString()))
                    flag_sysModifyUser = true;

               // 变更日期
               if (!string.IsNullOrEmpty(pDr["sysModifyDTime"].ToString()))
                    flag_sysModifyDTime = true;

               // For example, a row with an empty sysCreateUser and a set sysCreateDTime turns
               // "@sysCreateUser" in VALUES into "@pLoginUserName" and leaves "@sysCreateDTime"
               // bound to the row's value. The replacement is plain text over the whole command.
               if (flag_sysCreateUser == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysCreateUser", LoginUserParameter());

               // With GETDATE() the timestamp comes from the database server's clock, not from the
               // client.
               if (flag_sysCreateDTime == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysCreateDTime", "GETDATE()");

               if (flag_sysModifyUser == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysModifyUser", LoginUserParameter());

               if (flag_sysModifyDTime == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysModifyDTime", "GETDATE()");

               return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
          }
          #endregion

          #region DELETE

          private static string DeleteSQL(string pWHERE)
          {
               gSql = @"
DELETE A
  FROM codPayFactory A
 WHERE 1 = 1
   AND (A.cpfNo = @cpfNo OR @cpfNo IS NULL)
";
               return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
          }

          public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, object pcpfNo, string pConnectionString)
          {
               bool flag_sysModifyUser = false;   // 变更人
               bool flag_sysModifyDTime = false;   // 变更日期

               gCmd = new SqlCommand();

               // 连接字符串
               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               // 取得SQL文
               gCmd.CommandText = UpdateModifierInfoSQL(null, pWHERE) + Environment.NewLine;
               // The modifier update goes before the delete in one batch, so the audit stamp lands
               // on the rows while they still exist. Both builders receive the same pWHERE, and
               // both statements share the command's parameters.
               gCmd.CommandText += DeleteSQL(pWHERE);

               // 设定Sql参数
               if (!string.IsNullOrEmpty(pWHERE))
               {
                    // In pWHERE mode the caller may supply its own modifier values in pParameters.
                    // Looking them up decides whether the defaults are substituted.
                    MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);

                    // 变更人
                    if (!string.IsNullOrEmpty(Convert.ToString(MyLibrary.DictionaryExt.GetValue(pParameters, "sysModifyUser"))))
                         flag_sysModifyUser = true;

                    // 变更日期
                    if (!string.IsNullOrEmpty(Convert.ToString(MyLibrary.DictionaryExt.GetValue(pParameters, "sysModifyDTime"))))
                         flag_sysModifyDTime = true;
               }
               else
               {
                    // Without pWHERE both flags stay false, so the stamp always uses the login
                    // user and GETDATE().
                    MyLibrary.DataBaseExt.SetParameter(gCmd, "cpfNo", pcpfNo);
               }

               if (flag_sysModifyUser == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysModifyUser", LoginUserParameter());

               if (flag_sysModifyDTime == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysModifyDTime", "GETDATE()");

               return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
          }
          #endregion

          #region UPDATE

          private static string UpdateSQL(string pSET, string pWHERE)
          {
               // Only the modifier columns are audited here, and the creator columns are not in
               // the SET list, so an update never touches them.
               gSql = @"
UPDATE A
   SET cpfNo = @cpfNo
      ,cpfCode = @cpfCode
      ,cpfName = @cpfName
      ,cpfStopFlag = @cpfStopFlag
      ,cpfMemo = @cpfMemo
      ,cpfDesc = @cpfDesc
      ,sysModifyUser = @sysModifyUser
      ,sysModifyDTime = @sysModifyDTime
  FROM codPayFactory A
 WHERE 1 = 1
   AND (A.cpfNo = @cpfNo OR @cpfNo IS NULL)
";
               return MyLibrary.DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
          }

          public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr, string pConnectionString)
          {
               bool flag_sysModifyUser = false;   // 变更人
               bool flag_sysModifyDTime = false;   // 变更日期

               gCmd = new SqlCommand();

               // 连接字符串
               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               // 取得SQL文
               gCmd.CommandText = UpdateSQL(pSET, pWHERE);

               // 设定Sql参数
               if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
               {
                    // A SET or WHERE fragment switches the parameter source to pParameters, and
                    // any sysModifyUser or sysModifyDTime entries there override the defaults.
                    MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);

                    // 变更人
                    if (!string.IsNullOrEmpty(Convert.ToString(MyLibrary.DictionaryExt.GetValue(pParameters, "sysModifyUser"))))
                         flag_sysModifyUser = true;

                    // 变更日期
                    if (!string.IsNullOrEmpty(Convert.ToString(MyLibrary.DictionaryExt.GetValue(pParameters, "sysModifyDTime"))))
                         flag_sysModifyDTime = true;
               }
               else
               {
                    // In row mode the row must contain sysModifyUser and sysModifyDTime columns
                    // for the checks below. Empty or DBNull cells fall back to the defaults.
                    MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);

                    // 变更人
                    if (!string.IsNullOrEmpty(pDr["sysModifyUser"].ToString()))
                         flag_sysModifyUser = true;

                    // 变更日期
                    if (!string.IsNullOrEmpty(pDr["sysModifyDTime"].ToString()))
                         flag_sysModifyDTime = true;
               }

               // The replacement runs after binding, so when the default is used, an
               // @sysModifyUser value bound from the row or the dictionary is simply no longer
               // referenced by the SQL.
               if (flag_sysModifyUser == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysModifyUser", LoginUserParameter());

               if (flag_sysModifyDTime == false)
                    gCmd.CommandText = gCmd.CommandText.Replace("@sysModifyDTime", "GETDATE()");

               return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
          }

          private static string UpdateModifierInfoSQL(string pSET, string pWHERE)
          {
               // The key condition matches DeleteSQL's, so with the default WHERE the stamp and
               // the delete target the same cpfNo rows. Its only caller passes null for pSET.
               gSql = @"
UPDATE A
   SET sysModifyUser = @sysModifyUser
      ,sysModifyDTime = @sysModifyDTime
  FROM codPayFactory A
 WHERE 1 = 1
   AND (A.cpfNo = @cpfNo OR @cpfNo IS NULL)
";
               return MyLibrary.DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
          }
          #endregion

          #region SELECT EXTENSION

          private static string SelectExtSQL(string pSELECT, string pWHERE, string pORDER)
          {
               // cpfStopName turns cpfStopFlag into a yes/no label: '1' gives '是', and '0', any
               // other value, or NULL (turned into '0' by ISNULL) gives '否'.
               gSql = @"
SELECT TOP 100 PERCENT
    *
    , (CASE WHEN ISNULL(cpfStopFlag, '0')='1' THEN '是' ELSE '否' END) AS cpfStopName
  FROM codPayFactory A
 WHERE 1 = 1
   AND (A.cpfNo = @cpfNo OR @cpfNo IS NULL)
 ORDER BY A.cpfNo
";
               return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
          }

          /// <summary>
          /// 产生SelectExt SqlCommand
          /// </summary>
          /// <param name="pSELECT">SELECT部分</param>
          /// <param name="pWHERE">WHERE部分</param>
          /// <param name="pORDER">ORDER部分</param>
          public static SqlCommand SelectExtCmd(string pSELECT, string pWHERE, string pORDER, object pcpfNo, string pConnectionString)
          {
               gCmd = new SqlCommand();

               if (!string.IsNullOrEmpty(pConnectionString))
                    gCmd.Connection = new SqlConnection(pConnectionString);

               gCmd.CommandText = SelectExtSQL(pSELECT, pWHERE, pORDER);

               MyLibrary.DataBaseExt.SetParameter(gCmd, "cpfNo", pcpfNo);

               return gCmd;
          }

          /// <summary>
          /// Works like SelectData but builds its command with SelectExtCmd, so each row also
          /// carries the computed cpfStopName column.
          /// </summary>
          public static DataTable SelectExtData(string pSELECT, string pWHERE, string pORDER, object pcpfNo, string pConnectionString)
          {
               gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, pcpfNo, pConnectionString);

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
          public static DataTable SelectExtPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
          {
               // The key is null, so pWHERE alone filters the extended rows before paging.
               gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, null, pConnectionString);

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
          public static DataTable SelectExtPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
          {
               gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, null, pConnectionString);

               // The paged rows include cpfStopName, but the table gets the same TableName as
               // SelectData's result, so the name doesn't show which query produced it.
               DataTable dtb = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);

               dtb.TableName = gDbName;

               return dtb;
          }
          #endregion
     }
}
