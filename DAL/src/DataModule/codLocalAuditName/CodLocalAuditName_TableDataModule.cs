/*
 * Defines the column names, SQL types and SqlParameter builders for the codLocalAuditName table
 * that the DAL class uses. TableColName and TablePKColName return column names, TablePKColNameOld
 * returns the OldlaCode name that carries a key's earlier value, and TableDataType gives each
 * column's SqlDbType. TableDBParameter ties these together: each builder pairs one name with its
 * type through DBSQLTool.GetSqlParameter. A new column therefore needs entries in TableColName,
 * TableDataType and TableDBParameter, as well as in the SQL text of the DAL class.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;

using MyDBTools;

namespace DataModule.codLocalAuditName
{
    #region 檢視衍生SQL_VIEW用之欄位加入alias原條件之欄位名
    /// <summary>
    /// 檢視衍生SQL_VIEW用之欄位加入alias原條件之欄位名，(用於檢視衍生SQL_VIEW之欄位，並不影響原TABLE SQL)
    /// </summary>
    public class TablePKColNameOld
    {
        /// <summary>
        /// 檢視衍生SQL_VIEW用之欄位加入alias原條件之欄位名
        /// </summary>
        public static string OldlaCode { get { return "OldlaCode"; } }
    }

    #endregion

    #region TableIdentityColName
    /// <summary>
    /// 資料表識別欄位名稱
    /// </summary>
    public class TableIdentityColName
    {
        
    }
    #endregion

    #region TablePKColName
    /// <summary>
    /// 資料表主索引欄位名稱
    /// </summary>
    public class TablePKColName
    {
        /// <summary>
        /// 當地稽核人員工號
        /// </summary>
        public static string laCode { get { return "laCode"; } }
    }
    #endregion

    #region TableColName
    /// <summary>
    /// 資料表欄位名稱
    /// </summary>
    public class TableColName
    {		
        /// <summary>
        /// 當地稽核人員工號
        /// </summary>
        public static string laCode { get { return "laCode"; } }
		
        /// <summary>
        /// 當地稽核人員姓名
        /// </summary>
        public static string laName { get { return "laName"; } }
		
        /// <summary>
        /// 建立日期
        /// </summary>
        public static string laCreateDate { get { return "laCreateDate"; } }
		
        /// <summary>
        /// 停用註記
        /// </summary>
        public static string laStopFlag { get { return "laStopFlag"; } }
		
        /// <summary>
        /// 停用日期
        /// </summary>
        public static string laSoptDate { get { return "laSoptDate"; } }
		
        /// <summary>
        /// 註記
        /// </summary>
        public static string laMemo { get { return "laMemo"; } }
		
        /// <summary>
        /// 說明欄
        /// </summary>
        public static string laDesc { get { return "laDesc"; } }
		
    }

    #endregion

    #region TableDBParameter
    /// <summary>
    /// 欄位與值configuration區域
    /// </summary>
    public class TableDBParameter
    {
        #region Pair_共用SQL之值Configuration
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter OldlaCode(string parValue) {
            // Uses laCode's VarChar type because it carries an earlier laCode value; the name
            // OldlaCode matches the old-key placeholder of the update statement and the extra
            // column in GetEmptyDTByStringType.
            return DBSQLTool.GetSqlParameter(TablePKColNameOld.OldlaCode, parValue, TableDataType.laCode); 
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laCode(string parValue) {
            // The key value is passed through as given, without the null-to-SqlString.Null step
            // that the other column builders apply.
            return DBSQLTool.GetSqlParameter(TableColName.laCode, parValue, TableDataType.laCode); 
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laName(string parValue) {
            // A null C# string becomes SqlString.Null, so the column is written as database NULL;
            // any non-null string, even an empty one, is sent as text.
            if (parValue != null) 
                return DBSQLTool.GetSqlParameter(TableColName.laName, parValue, TableDataType.laName);
            else 
                return DBSQLTool.GetSqlParameter(TableColName.laName, SqlString.Null, TableDataType.laName);
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laCreateDate(string parValue) {
            // The date is passed as a string with SqlDbType.DateTime, so the text must be one the
            // DateTime parameter can convert; null becomes SqlString.Null.
            if (parValue != null) 
                return DBSQLTool.GetSqlParameter(TableColName.laCreateDate, parValue, TableDataType.laCreateDate);
            else 
                return DBSQLTool.GetSqlParameter(TableColName.laCreateDate, SqlString.Null, TableDataType.laCreateDate);
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laStopFlag(string parValue) {
            // The stop flag is VarChar, and a null flag is stored as NULL, not as an empty string.
            if (parValue != null) 
                return DBSQLTool.GetSqlParameter(TableColName.laStopFlag, parValue, TableDataType.laStopFlag);
            else 
                return DBSQLTool.GetSqlParameter(TableColName.laStopFlag, SqlString.Null, TableDataType.laStopFlag);
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laSoptDate(string parValue) {
            // The stop date is handled like laCreateDate and is also typed DateTime.
            if (parValue != null) 
                return DBSQLTool.GetSqlParameter(TableColName.laSoptDate, parValue, TableDataType.laSoptDate);
            else 
                return DBSQLTool.GetSqlParameter(TableColName.laSoptDate, SqlString.Null, TableDataType.laSoptDate);
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laMemo(string parValue) {
            if (parValue != null) 
                return DBSQLTool.GetSqlParameter(TableColName.laMemo, parValue, TableDataType.laMemo);
            else 
                return DBSQLTool.GetSqlParameter(TableColName.laMemo, SqlString.Null, TableDataType.laMemo);
        }
        /// <summary>
        /// codLocalAuditName._Field對應於codLocalAuditName._Value
        /// </summary>        
        public static SqlParameter laDesc(string parValue) {
            if (parValue != null) 
                return DBSQLTool.GetSqlParameter(TableColName.laDesc, parValue, TableDataType.laDesc);
            else 
                return DBSQLTool.GetSqlParameter(TableColName.laDesc, SqlString.Null, TableDataType.laDesc);
        }
        #endregion
    }
    #endregion

    #region TableDataType
    /// <summary>
    /// 欄位Sql資料類型
    /// </summary>
    public class TableDataType
    {
        /// <summary>
        /// 當地稽核人員工號
        /// </summary>
        public static SqlDbType laCode{get { return SqlDbType.VarChar; } }		
        /// <summary>
        /// 當地稽核人員姓名
        /// </summary>
        public static SqlDbType laName{get { return SqlDbType.NVarChar; } }		
        /// <summary>
        /// 建立日期
        /// </summary>
        public static SqlDbType laCreateDate{get { return SqlDbType.DateTime; } }		
        /// <summary>
        /// 停用註記
        /// </summary>
        public static SqlDbType laStopFlag{get { return SqlDbType.VarChar; } }		
        /// <summary>
        /// 停用日期
        /// </summary>
        public static SqlDbType laSoptDate{get { return SqlDbType.DateTime; } }		
        /// <summary>
        /// 註記
        /// </summary>
        public static SqlDbType laMemo{get { return SqlDbType.NVarChar; } }		
        /// <summary>
        /// 說明欄
        /// </summary>
        public static SqlDbType laDesc{get { return SqlDbType.NVarChar; } }		
    }
    #endregion
}
