/*
 * Turns DataTable rows into SQL INSERT statements, runs them against SQL Server and logs each
 * executed command to a text file. InsertData picks a connection string, then for each row
 * GetInsertCommandFromDataRow builds a parameterized INSERT whose values GetColumnValue converts,
 * and myRunSQLCmd executes it on its own connection. Before execution WriteSqlLog writes a header,
 * DECLARE/SET lines from GetSqlParasDeclare and the SQL text, and WriteFile appends it under a
 * static lock. GetInsetStringFromDataTable builds INSERT text with literal values instead and runs
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Configuration;
using System.Web;
using System.IO;
using System.Text;
using MyLibrary;
using ToolsFun;
namespace DB.WebService.DAT
{
    /// <summary>
    /// Holds no instance state, so instances share nothing but the static log lock.
    /// </summary>
    public class BPMHistoryList
    {

        // 取得insert 字串
        public static string GetInsetStringFromDataTable(string tmpTableName, DataTable tmpInsertData)
        {
            // Gets one INSERT per row, each followed by ";" and a newline; an empty table returns
            // "".
            string tmpResult = "";

            foreach (DataRow tmpRow in tmpInsertData.Rows)
            {
                string templateSQL1 = @"
INSERT INTO    {@replace_Table}
(
   {@replace_Columns} 
)
VALUES
(
   {@replace_Columns_value} 
) ";

                string columns_value = "";
                string columns_name = "";
                foreach (DataColumn item in tmpInsertData.Columns)
                {

                    // Every column is listed whatever its value, so names and values stay in the
                    // same order.
                    columns_name += (item.ColumnName + ",");
                    string value_final = "";

                    string value = tmpRow[item].ToString();

                    // A DBNull string gives '' here, an empty literal rather than Null; quotes are
                    // doubled, so O'Brien becomes 'O''Brien'.
                    if (item.DataType == typeof(string))
                        value_final = "'" + value.Replace("'", "''") + "'" + Environment.NewLine;
                    else if (item.DataType == typeof(DateTime))
                    {
                        // A DBNull date yields "", which the whitespace check below turns into
                        // Null.
                        value_final = Convert.IsDBNull(tmpRow[item]) ? "" : "'" + Convert.ToDateTime(tmpRow[item]).ToString("yyyy/MM/dd HH:mm:ss") + "'" + Environment.NewLine;

                    }
                    else if (item.DataType == typeof(int) || item.DataType == typeof(Int16) || item.DataType == typeof(Int64))
                    {
                        value_final = StrFun.atoi(value).ToString() + Environment.NewLine;
                    }
                    else if (item.DataType == typeof(decimal))
                    {
                        decimal outvalue = 0;
                        // A failed parse leaves 0, so a blank or DBNull decimal is written as 0,
                        // not Null.
                        decimal.TryParse(value, out outvalue);
                        value_final = outvalue.ToString() + Environment.NewLine;
                    }
                    else if (item.DataType == typeof(double))
                    {
                        double outvalue = 0;
                        double.TryParse(value, out outvalue);
                        value_final = outvalue.ToString() + Environment.NewLine;
                    }

                    else
                        value_final = value + Environment.NewLine;

                    // Each value ends with a newline, so an empty value is whitespace only and
                    // becomes Null here; quoted '' and numeric 0 are not.
                    if (string.IsNullOrWhiteSpace(value_final))
                    {
                        value_final = "Null";
                    }

                    columns_value += (value_final + ",");


                }

                if (columns_name.Length > 0)
                {
                    // Drops the trailing comma; the length guard covers a table with no columns.
                    columns_name = columns_name.Remove(columns_name.LastIndexOf(','), 1);
                }
                if (columns_value.Length > 0)
                {
                    columns_value = columns_value.Remove(columns_value.LastIndexOf(','), 1);
                }

                string InsertSQL = templateSQL1.Replace("{@replace_Table}", tmpTableName)
                                               .Replace("{@replace_Columns}", columns_name)
                                               .Replace("{@replace_Columns_value}", columns_value);


                tmpResult += InsertSQL + ";" + Environment.NewLine; ;



            }

            return tmpResult;
        }

        /// <summary>
        /// 輸入的時候，將DataTable中的資料，轉成 insert 指令。
        /// </summary>
        public int InsertData(string tmpTableName, DataTable tmpInsertData, string tmpDBselect)
        {
            int tmpResultRowCount = 0;

            // With no rows, returns 0 without reading configuration or opening a connection.
            if (tmpInsertData.Rows.Count > 0)
            {
                string tmpConnectionString;
                // Only "F" selects SqlDbConnStrFC; any other value uses SqlDbConnStr, and a null
                // flag throws here.
                if (tmpDBselect.Equals("F"))
                    tmpConnectionString = ConfigExt.GetConnectionString("SqlDbConnStrFC");
                else
                    tmpConnectionString = ConfigExt.GetConnectionString("SqlDbConnStr");

                foreach (DataRow tmpRow in tmpInsertData.Rows)
                {
                    // A fresh list per row, since a SqlParameter already added to one command's
                    // collection cannot be added to another.
                    List<SqlParameter> tmpParameter = new List<SqlParameter>();
                    string SqlInsert = GetInsertCommandFromDataRow(tmpTableName, tmpRow, tmpParameter);
                    // Each row runs on its own connection with no transaction, so if a row fails,
                    // the rows before it stay inserted and the exception propagates.
                    tmpResultRowCount += myRunSQLCmd(SqlInsert, tmpConnectionString, tmpParameter);
                }
            }

            return tmpResultRowCount;
        }

        // 取得單筆 insert 指令與參數
        private static string GetInsertCommandFromDataRow(string tmpTableName, DataRow tmpRow, List<SqlParameter> tmpParameter)
        {
            StringBuilder columns_name = new StringBuilder();
            StringBuilder columns_value = new StringBuilder();
            int i = 0;
            foreach (DataColumn item in tmpRow.Table.Columns)
            {
                if (i > 0)
                {
                    columns_name.Append(",");
                    columns_value.Append(",");
                }
                // For columns A, B, C this gives [A],[B],[C] and @p0,@p1,@p2, built side by side.
                string parameterName = "@p" + i;
                // Column names are bracketed with "]" doubled, so a]b becomes [a]]b]; the table
                // name is used as given.
                columns_name.Append("[" + item.ColumnName.Replace("]", "]]") + "]");
                columns_value.Append(parameterName);
                tmpParameter.Add(new SqlParameter(parameterName, GetColumnValue(item, tmpRow)));
                i++;
            }

            return "INSERT INTO " + tmpTableName + Environment.NewLine
                 + "(" + columns_name.ToString() + ")" + Environment.NewLine
                 + "VALUES" + Environment.NewLine
                 + "(" + columns_value.ToString() + ")";
        }

        private static object GetColumnValue(DataColumn item, DataRow tmpRow)
        {
            // DBNull.ToString() is "", which the checks below rely on.
            object rawValue = tmpRow[item];
            string value = rawValue.ToString();

            // String columns return even a DBNull as "", so they are stored as an empty string,
            // not NULL.
            if (item.DataType == typeof(string))
                return value;
            if (item.DataType == typeof(DateTime))
                return Convert.IsDBNull(rawValue) ? (object)DBNull.Value : Convert.ToDateTime(rawValue);
            if (item.DataType == typeof(int) || item.DataType == typeof(Int16) || item.DataType == typeof(Int64))
                return StrFun.atoi(value);
            // A failed parse yields 0, matching the literal builder above.
            if (item.DataType == typeof(decimal))
            {
                decimal outvalue = 0;
                decimal.TryParse(value, out outvalue);
                return outvalue;
            }
            if (item.DataType == typeof(double))
            {
                double outvalue = 0;
                double.TryParse(value, out outvalue);
                return outvalue;
            }
            // Only columns of other types reach this; blank or null values become DBNull.
            if (string.IsNullOrWhiteSpace(value))
                return DBNull.Value;
            return rawValue;
        }

        public int myRunSQLCmd(string tmpSQL, string SQLDBConnectionString, List<SqlParameter> tmpParameter = null)
        {
            // The tmpParameter argument is optional; null means the command runs without
            // parameters.
            SqlConnection cnn = new SqlConnection(SQLDBConnectionString);
            try
            {
                SqlCommand SqlCommand = new SqlCommand();

                if (tmpParameter != null)
                {
                    SqlCommand.Parameters.AddRange(tmpParameter.ToArray());
                }

                SqlCommand.CommandText = tmpSQL;
                SqlCommand.CommandType = CommandType.Text;
                SqlCommand.Connection = cnn;
                // Logging comes after Open and before execution, so a statement that fails on
                // execution is still logged, but a failed connection is not.
                cnn.Open();
                //log
                WriteSqlLog(tmpSQL, SqlCommand);
                return SqlCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Closes the connection on both success and exception.
                cnn.Close();
            }
        }

        public object NullToDBNullValue(object originalObject)
        {
            // Maps a C# null to DBNull; any other value passes through unchanged.
            return originalObject ?? DBNull.Value;
        }
        public object NullToDBNullValue_DateTime(object originalObject)
        {
            // Anything other than null or DBNull goes through Convert.ToDateTime, which throws for
            // values it cannot convert.
            if (originalObject != null && originalObject != DBNull.Value)
                return Convert.ToDateTime(originalObject);
            else
                return DBNull.Value;


        }

        /// <summary>
        /// Serializes the size check, delete and append across concurrent calls in this process.
        /// </summary>
        private static readonly object _LogFileLock = new object();

        private static void WriteFile(string pContent)
        {
            // With no SQLLogFile setting nothing is written.
            string _FilePath = ConfigurationManager.AppSettings["SQLLogFile"];

            string _FilePath2 = _FilePath;
            // Inside a web request the setting is mapped with Server.MapPath; otherwise it is used
            // as a plain file path.
            if (HttpContext.Current != null && !string.IsNullOrEmpty(_FilePath))
            {
                _FilePath2 = HttpContext.Current.Server.MapPath(_FilePath);
            }
            if (!string.IsNullOrEmpty(_FilePath2))
            {
                lock (_LogFileLock)
                {
                if (File.Exists(_FilePath2))
                {
                    FileInfo tmpFileInfo = new FileInfo(_FilePath2);
                    // Once the file exceeds 5,120,000 bytes it is deleted, so the log restarts
                    // with this entry.
                    if (tmpFileInfo.Length > 5120000L)
                    {
                        tmpFileInfo.Delete();
                    }
                }


                File.AppendAllText(_FilePath2, pContent);
                }

            }


        }

        // 取得 DECLARE 
        private static string GetSqlParasDeclare(dynamic xDataModel)
        {
            // Expects an object with Parameters, each exposing ParameterName, SqlDbType and Value,
            // and writes a DECLARE/SET pair for each one.
            if (xDataModel == null)
            {
                throw new ArgumentNullException(nameof(xDataModel));
            }

            var result = new StringBuilder();
            // Parameters built from GetColumnValue take their SqlDbType from the value, so string
            // values arrive as NVarChar.
            foreach (var item in xDataModel.Parameters)
            {
                var ParameterName = item.ParameterName;
                var name = item.SqlDbType;
                var value = item.Value;

                if ((name == SqlDbType.DateTime) || (name == SqlDbType.Date) || (name == SqlDbType.DateTime2))
                {
                    if (!Convert.IsDBNull(value))
                    {
                        DateTime date = new DateTime();
                        // A failed parse leaves DateTime's default, which is logged as 0001/01/01
                        // 00:00:00.000.
                        DateTime.TryParse(value.ToString(), out date);
                        value = string.Format("'{0}'", date.ToString("yyyy/MM/dd HH:mm:ss.fff"));
                    }
                    else value = "NULL";


                }
                else if (name == SqlDbType.NVarChar)
                {
                    if (!Convert.IsDBNull(value))
                    {
                        var length = 0;
                        // The declared length is twice the character count, so "abc" gives
                        // NVARCHAR(6); an empty string keeps the enum name NVarChar.
                        length = value.ToString().Length * 2;
                        if (length > 0)
                        {
                            name = "NVARCHAR(" + length + ")";
                        }
                        value = string.Format("N'{0}'", value);
                    }
                    else value = "NULL";
                }
                else if (name == SqlDbType.VarChar)
                {
                    if (!Convert.IsDBNull(value))
                    {
                        var length = 0;
                        length = value.ToString().Length * 1;
                        if (length > 0)
                        {
                            name = "VarChar(" + length + ")";
                        }
                        // VarChar values are also written with the N prefix.
                        value = string.Format("N'{0}'", value);
                    }
                    else value = "NULL";
                }



                // Other types write the enum name and the value's own ToString, e.g. DECLARE @p0
                // AS Int then SET @p0 = 5.
                result.AppendLine(string.Format("DECLARE {0} AS {1}", ParameterName, name));
                result.AppendLine(string.Format("SET {0} = {1}", ParameterName, value));

            }
            return result.ToString();
        }


        protected static void WriteSqlLog(string pSql, dynamic SqlCommand)
        {
            // DB連線字串 
            string connectionString = SqlCommand.Connection.ConnectionString;
            // Only the Password key is removed before logging; all other connection settings
            // appear in the log.
            SqlConnectionStringBuilder connectionBuilder = new SqlConnectionStringBuilder(connectionString);
            connectionBuilder.Remove("Password");
            connectionString = connectionBuilder.ConnectionString;

            StringBuilder logText = new StringBuilder();

            logText.AppendLine(string.Format("-- 執行時間：{0} ",
                                           DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff")));
            logText.AppendLine(string.Format("-- 連線字串：{0} ", connectionString));
            logText.AppendLine("--==============================================================================================================================--");


            // 取得 DECLARE 字串
            if (SqlCommand.Parameters != null)
            {
                // Puts the DECLARE block before the SQL, so each @pN in the logged statement is
                // declared above it.
                logText.AppendLine(GetSqlParasDeclare(SqlCommand));
            }

            // SQL 指令
            logText.AppendLine();
            logText.AppendLine(pSql);

            logText.AppendLine("--==============================================================================================================================--");
            logText.AppendLine(); logText.AppendLine();
            // One entry per call: header, separators, declarations, SQL and two blank lines.
            WriteFile(logText.ToString());

        }

    }
}
