/*
 * Builds parameterized SQL Server queries and returns their results as DataTables through
 * DataBaseExt. One query reads a single act record by year, word number and sub-number, and the
 * other reads menu entries filtered by optional search text. Each public method first gets its SQL
 * text from a protected builder, then passes the text and its SqlParameters to
 * DataBaseExt.SelectQueryData. For the menu query, the filter builder appends to a caller-owned
 * parameter list, so the WHERE text and the parameters must come from the same call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Linq;
using MyLibrary;

namespace DB.Sign.DAT
{
   public class Sign
    {
        #region 查詢SQL
        protected string GetActMainDataSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // MD is the requested row, and M is the row it points back to: MD's top word number,
            // else its source word number, else its own. For example, with a null acmTopWordNum
            // and acmSourWordNum 'X', M is the row whose acmWordNum is 'X'. acmKidNum prefers
            // actMain1's value over M's. Rows with no actMain1 match count as acmNo1 = 0.
            string tmpSQL = @"
 Select Top 1 IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum, M.acmYear 
        , M.acmNo As acmNoPrv , MD.acmNo As acmNo 
        , M.acmWordNum As acmWordNumPrv , MD.acmWordNum 
        , (select count(*) as actVisaCount from actVisa1 V1
		   Where V1.acmYear=@acmYear And V1.acmNo=MD.acmNo And V1.acmno1=@acmNo1) AS actVisa1Count 
        From (actMain M Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo =M1.acmNo ) 
        Left join actMain MD  On M.acmYear=MD.acmYear 
        And M.acmWordNum = IsNull(IsNull(MD.acmTopWordNum, MD.acmSourWordNum), MD.acmWordNum) 
        Where 1=1
        And MD.acmyear=@acmYear
        And MD.acmWordNum =@acmWordNum
        And IsNull(M1.acmNo1,0)=@acmNo1
        
            ";

            // The three parts are empty when called from SelectActMainData, so the base text is
            // used as written.
            return DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);
        }


        /// <summary>
        /// 查詢 
        /// </summary>
        public DataTable SelectActMainData(int tmpacmYear, string tmpacmWordNum, int tmpacmno1)
        {
            string tmpSQL = GetActMainDataSQL("", "", "");
            // These names must match the @acmYear, @acmWordNum and @acmNo1 placeholders in the
            // SQL, including the subquery's use of @acmYear and @acmNo1.
            SqlParameter[] tmpPras = {
				new SqlParameter("@acmYear", tmpacmYear)
                ,new SqlParameter("@acmWordNum", tmpacmWordNum)
                ,new SqlParameter("@acmNo1", tmpacmno1),
			};

            return DataBaseExt.SelectQueryData(tmpSQL, tmpPras);
        }

        protected string GetSysMenuDataSQL(string pSELECT, string pWHERE, string pORDER)
        {
            string tmpSQL = @"
Select PK_MnuNo, mnuUrl, mnuAlias From sysMenuBase
";

            return DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);
        }
        /// <summary>
        /// Returns WHERE fragments that each begin with AND, and adds one matching parameter to
        /// pPras for every fragment.
        /// </summary>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue, List<SqlParameter> pPras)
        {
            string tmpSQLWhere = "";
            string tmpColumnName = "";

            // A null or empty dictionary, or keys with empty values, add no filter, so the query
            // returns every menu row.
            if (pSearchValue != null
                && pSearchValue.Count > 0)
            {
                tmpColumnName = "acmDataSoure";
                if (pSearchValue.ContainsKey(tmpColumnName)
                    && !string.IsNullOrEmpty(pSearchValue[tmpColumnName]))
                {
                    tmpSQLWhere += "AND A.mnuAlias LIKE @" + tmpColumnName + " " + Environment.NewLine;
                    // The value goes in as a parameter wrapped in %, so 'abc' matches any alias
                    // containing abc.
                    pPras.Add(new SqlParameter("@" + tmpColumnName, "%" + pSearchValue[tmpColumnName] + "%"));
                }
                tmpColumnName = "FormName";
                if (pSearchValue.ContainsKey(tmpColumnName)
                    && !string.IsNullOrEmpty(pSearchValue[tmpColumnName]))
                {
                    tmpSQLWhere += "AND A.mnuAlias LIKE @" + tmpColumnName + " " + Environment.NewLine;
                    pPras.Add(new SqlParameter("@" + tmpColumnName, "%" + pSearchValue[tmpColumnName] + "%"));
                }
                tmpColumnName = "modType";
                if (pSearchValue.ContainsKey(tmpColumnName)
                    && !string.IsNullOrEmpty(pSearchValue[tmpColumnName]))
                {
                    tmpSQLWhere += "AND A.mnuAlias LIKE @" + tmpColumnName + " " + Environment.NewLine;
                    pPras.Add(new SqlParameter("@" + tmpColumnName, "%" + pSearchValue[tmpColumnName] + "%"));
                }
                tmpColumnName = "DataType";
                if (pSearchValue.ContainsKey(tmpColumnName)
                    && !string.IsNullOrEmpty(pSearchValue[tmpColumnName]))
                {
                    tmpSQLWhere += "AND A.mnuAlias LIKE @" + tmpColumnName + " " + Environment.NewLine;
                    pPras.Add(new SqlParameter("@" + tmpColumnName, "%" + pSearchValue[tmpColumnName] + "%"));
                }
            }
            return tmpSQLWhere;
        }

        /// <summary>
        /// 查詢 
        /// </summary>
        public DataTable SelectSysMenuData(Dictionary<string, string> pSearchValue)
        {
            List<SqlParameter> tmpPraList = new List<SqlParameter>();
            // Filling tmpPraList here keeps the placeholders in tmpSQLWhere paired with their
            // values.
            string tmpSQLWhere = GetSearchFilterSQL(pSearchValue, tmpPraList);
            string tmpSQL = GetSysMenuDataSQL("", tmpSQLWhere, "");

            SqlParameter[] tmpPras = tmpPraList.ToArray();

            return DataBaseExt.SelectQueryData(tmpSQL, tmpPras);
        }
        #endregion
    }
}
