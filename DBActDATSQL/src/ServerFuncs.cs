/*
 * Builds and runs a query on the database table function dbo.fn_GetActSourPayDT and returns its
 * rows as a DataTable named "ActSourPay". The word-number argument goes in as a command parameter.
 * The four numeric arguments are written into the SQL text as literals by GetFuncParaSql.
 * DataBaseExt.SelectExtension then combines that text with the caller's select, where and order
 * fragments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using MyLibrary;

namespace DB.Act.DAT.SQL
{
    public class ServerFuncs
    {
        /// <summary>
        /// Returns SQL literal text for a value: null gives default, the text NULL in any letter
        /// case gives NULL, and an unhandled type gives an empty string.
        /// </summary>
        static private string GetFuncParaSql(Type pType, Object pObject)
        {
            String para = "";

            if (pType == typeof(String))
            {
                if (pObject == null)
                {
                    para = "default";
                }
                else
                {
                    if (String.Compare(pObject.ToString(), "NULL", true) == 0)
                    {
                        para = "NULL";
                    }
                    else
                    {
                        // Doubling single quotes keeps the value inside one literal, so O'Neil
                        // becomes 'O''Neil'.
                        para = "'" + pObject.ToString().Replace("'", "''") + "'";
                    }
                }
            }
            else if (pType == typeof(Int32))
            {
                if (pObject == null)
                {
                    para = "default";
                }
                else
                {
                    if (String.Compare(pObject.ToString(), "NULL", true) == 0)
                    {
                        para = "NULL";
                    }
                    else
                    {
                        long number;
                        // Text that does not parse, such as "12a", becomes NULL rather than
                        // throwing. Parsing as Int64 also lets values beyond the Int32 range
                        // through.
                        if (Int64.TryParse(pObject.ToString(), out number))
                        {
                            para = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            para = "NULL";
                        }
                    }
                }
            }

            return para;
        }

        static private string fn_GetActSourPayDTSQL(string pSELECT, string pWHERE, string pORDER
            , object pacmWordNum, object pacmNo1, object pacmNo2, object pacpPayYear, object pacpPayNo)
        {
            List<String> paramList = new List<String>();
            paramList.Add(GetFuncParaSql(typeof(Int32), pacmNo1));
            paramList.Add(GetFuncParaSql(typeof(Int32), pacmNo2));
            paramList.Add(GetFuncParaSql(typeof(Int32), pacpPayYear));
            paramList.Add(GetFuncParaSql(typeof(Int32), pacpPayNo));

            // The @acmWordNum placeholder must keep the same name as the parameter set in
            // fn_GetActSourPayDTData.
            string sql = @"
SELECT * FROM dbo.fn_GetActSourPayDT(@acmWordNum, "
                + String.Join(", ", paramList.ToArray())
                +@")
";
            return DataBaseExt.SelectExtension(sql, pSELECT, pWHERE, pORDER);
        }

        static public DataTable fn_GetActSourPayDTData(string pSELECT, string pWHERE, string pORDER
            , object pacmWordNum, object pacmNo1, object pacmNo2, object pacpPayYear, object pacpPayNo)
        {
            SqlCommand cmd = new SqlCommand();
            cmd.CommandText = fn_GetActSourPayDTSQL(pSELECT, pWHERE, pORDER, pacmWordNum, pacmNo1, pacmNo2, pacpPayYear, pacpPayNo);
            // This supplies the @acmWordNum value, which is the only argument not written into the
            // SQL text.
            DataBaseExt.SetParameter(cmd, "acmWordNum", pacmWordNum);
            DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref cmd);
            dt.TableName = "ActSourPay";
            return dt;
        }
    }
}
