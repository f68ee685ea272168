/*
 * Reads and maintains rows of the chkActBgtCode table, which are keyed by code version, chsNo and
 * chkNo, and runs two kinds of lookup against it. Each public method creates a fresh command in
 * the thread-static gCmd and takes its text from a private builder that also stores it in gSql. It
 * then binds parameters through DataBaseExt and executes through DBSQLTool. In the select, delete
 * and update templates a NULL key means no filter. SelectCheckOverBgtData matches rows of a
 * caller-named table against the stored rules and returns the most specific match.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.BudgetCS.DAT.SQL
{
    public class chkActBgtCode
    {
        /// <summary>
        /// ThreadStatic gives each thread its own gSql and gCmd, so concurrent calls keep separate
        /// text and commands. The initializers run only on the first thread, but every method
        /// assigns both fields before reading them.
        /// </summary>
        [System.ThreadStatic]
        static string gSql = "";
        [System.ThreadStatic]
        static SqlCommand gCmd = null;
        /// <summary>
        /// The class name doubles as the table name in every template, so renaming the class
        /// changes the table used.
        /// </summary>
        static string gDbName = typeof(chkActBgtCode).Name;

        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // If all three keys are bound as NULL, every row is returned in key order. Binding
            // only @codCodeVer returns all rows of that version.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM " + gDbName + @" A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.chsNo = @chsNo OR @chsNo IS NULL)
   AND (A.chkNo = @chkNo OR @chkNo IS NULL)
 ORDER BY A.codCodeVer, A.chsNo, A.chkNo
";
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER
            , object pcodCodeVer, object pchsNo, object pchkNo)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            DataBaseExt.SetParameter(gCmd, "chsNo", pchsNo);
            DataBaseExt.SetParameter(gCmd, "chkNo", pchkNo);
            DataTable tbT = DBSQLTool.GetDBTable(ref gCmd);
            tbT.TableName = gDbName;
            return tbT;
        }

        private static string InsertSQL()
        {
            // The column list and the VALUES list pair up by position, so a new column goes into
            // both at the same place, and also into UpdateSQL.
            gSql = @"
INSERT INTO " + gDbName + @"
    (codCodeVer, chsNo, chkNo, chkSourKind, chkAimKind
    , chkActStage, chkSaveFlag, chkMsgType, chkTeaCode, chkBgtUnitNo
    , chkWorkUnitNo, chkWorkUserName, chkEmpNo, chkAccKind, chkBgtSourCode
    , chkBgtDepCode, chkOulYear, chkBizCode, chkPlanCode, chkOulCode
    , chkPlanCodePN, chkOulCodePN, chkPercent, chkMoney, chkGroupNo
    , chkMoneyKind, chkDataKind, chkDateKind, acmProdLevelKind, acmProdVisaKind
    , acmProdKind, chkAutoSaveFlag)
VALUES
    (@codCodeVer, @chsNo, @chkNo, @chkSourKind, @chkAimKind
    , @chkActStage, @chkSaveFlag, @chkMsgType, @chkTeaCode, @chkBgtUnitNo
    , @chkWorkUnitNo, @chkWorkUserName, @chkEmpNo, @chkAccKind, @chkBgtSourCode
    , @chkBgtDepCode, @chkOulYear, @chkBizCode, @chkPlanCode, @chkOulCode
    , @chkPlanCodePN, @chkOulCodePN, @chkPercent, @chkMoney, @chkGroupNo
    , @chkMoneyKind, @chkDataKind, @chkDateKind, @acmProdLevelKind, @acmProdVisaKind
    , @acmProdKind, @chkAutoSaveFlag)
";
            return gSql;
        }

        public static Int32 InsertData(DataRow pDr)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = InsertSQL();
            DataBaseExt.SetParameters(gCmd, pDr, "chkMoney");
            return DBSQLTool.GetDBExecNonQuery(ref gCmd);
        }

        private static string DeleteSQL(string pWHERE)
        {
            // If no key is bound and no pWHERE is given, every condition here is true and the
            // whole table is deleted.
            gSql = @"
DELETE A
  FROM " + gDbName + @" A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.chsNo = @chsNo OR @chsNo IS NULL)
   AND (A.chkNo = @chkNo OR @chkNo IS NULL)
";
            return DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        public static Int32 DeleteData(string pWHERE, System.Collections.Generic.Dictionary<string, object> pParameters
            , string[] pMoneyField
            , object pcodCodeVer, object pchsNo, object pchkNo)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = DeleteSQL(pWHERE);
            // A non-empty pWHERE switches binding to the pParameters dictionary, and the three key
            // arguments are then ignored. With an empty pWHERE, only the keys are bound.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
                DataBaseExt.SetParameter(gCmd, "chsNo", pchsNo);
                DataBaseExt.SetParameter(gCmd, "chkNo", pchkNo);
            }
            return DBSQLTool.GetDBExecNonQuery(ref gCmd);
        }

        private static string UpdateSQL(string pSET, string pWHERE)
        {
            // In the default form every column, keys included, is set from the same parameters the
            // WHERE filters on, so a row's key values both locate the row and rewrite it. NULL
            // keys widen the match.
            gSql = @"
UPDATE A
   SET codCodeVer = @codCodeVer
      ,chsNo = @chsNo
      ,chkNo = @chkNo
      ,chkSourKind = @chkSourKind
      ,chkAimKind = @chkAimKind
      ,chkActStage = @chkActStage
      ,chkSaveFlag = @chkSaveFlag
      ,chkMsgType = @chkMsgType
      ,chkTeaCode = @chkTeaCode
      ,chkBgtUnitNo = @chkBgtUnitNo
      ,chkWorkUnitNo = @chkWorkUnitNo
      ,chkWorkUserName = @chkWorkUserName
      ,chkEmpNo = @chkEmpNo
      ,chkAccKind = @chkAccKind
      ,chkBgtSourCode = @chkBgtSourCode
      ,chkBgtDepCode = @chkBgtDepCode
      ,chkOulYear = @chkOulYear
      ,chkBizCode = @chkBizCode
      ,chkPlanCode = @chkPlanCode
      ,chkOulCode = @chkOulCode
      ,chkPlanCodePN = @chkPlanCodePN
      ,chkOulCodePN = @chkOulCodePN
      ,chkPercent = @chkPercent
      ,chkMoney = @chkMoney
      ,chkGroupNo = @chkGroupNo
      ,chkMoneyKind = @chkMoneyKind
      ,chkDataKind = @chkDataKind
      ,chkDateKind = @chkDateKind
      ,acmProdLevelKind = @acmProdLevelKind
      ,acmProdVisaKind = @acmProdVisaKind
      ,acmProdKind = @acmProdKind
      ,chkAutoSaveFlag = @chkAutoSaveFlag
  FROM " + gDbName + @" A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.chsNo = @chsNo OR @chsNo IS NULL)
   AND (A.chkNo = @chkNo OR @chkNo IS NULL)
";
            return DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
        }

        public static Int32 UpdateData(string pSET, string pWHERE, System.Collections.Generic.Dictionary<string, object> pParameters
            , string[] pMoneyField, DataRow pDr)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = UpdateSQL(pSET, pWHERE);
            // Values are taken from pDr only when pSET and pWHERE are both empty. A non-empty
            // value in either one switches binding to pParameters and pMoneyField.
            if (!(string.IsNullOrEmpty(pSET) && string.IsNullOrEmpty(pWHERE)))
            {
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                DataBaseExt.SetParameters(gCmd, pDr, "chkMoney");
            }
            return DBSQLTool.GetDBExecNonQuery(ref gCmd);
        }

        private static string SelectInitialByOutlayCodeSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Lists the level-2 outlay codes of @codCodeVer that lack a rule row with the same
            // version, chkOulYear equal to the version, that outlay code and a NULL chkPlanCode.
            // The LEFT JOIN plus "CB.chkOulCode IS NULL" keeps only the unmatched codes.
            gSql = @"
-- 抓出設定檔沒有，但 codOutlayCode 有的資料
SELECT TOP 100 PERCENT
    /*IDENTITY(INT, 1, 1) AS NUM
    ,*/ OPN.codCodeVer, OPN.oulOutlayCode
    --, OPN.*, CB.*
  --INTO #temp
  FROM codOutlayCode OPN
  LEFT JOIN chkActBgtCode CB ON CB.codCodeVer=OPN.codCodeVer
    AND CB.chkOulYear=OPN.codCodeVer AND CB.chkOulCode=OPN.oulOutlayCode
    AND CB.chkPlanCode IS NULL
 WHERE 1=1
   AND OPN.codCodeVer=@codCodeVer
   AND OPN.oulLevel=2
   AND CB.chkOulCode IS NULL
";
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        public static DataTable SelectInitialByOutlayCodeData(string pSELECT, string pWHERE, string pORDER
            , object pcodCodeVer)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectInitialByOutlayCodeSQL(pSELECT, pWHERE, pORDER);
            DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            DataTable tbT = DBSQLTool.GetDBTable(ref gCmd);
            tbT.TableName = gDbName;
            return tbT;
        }

        private static string SelectInitialByOutlayCodePNSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Runs the same anti-join as the outlay query, against codOutlayCodePN and the PN
            // columns.
            gSql = @"
-- 抓出設定檔沒有，但 codOutlayCodePN 有的資料
SELECT TOP 100 PERCENT
    /*IDENTITY(INT, 1, 1) AS NUM
    ,*/ OPN.codCodeVer, OPN.oulOutlayCode
    --, OPN.*, CB.*
  --INTO #temp
  FROM codOutlayCodePN OPN
  LEFT JOIN chkActBgtCode CB ON CB.codCodeVer=OPN.codCodeVer
    AND CB.chkOulYear=OPN.codCodeVer AND CB.chkOulCodePN=OPN.oulOutlayCode
    AND CB.chkPlanCodePN IS NULL
 WHERE 1=1
   AND OPN.codCodeVer=@codCodeVer
   AND OPN.oulLevel=2
   AND CB.chkOulCodePN IS NULL
";
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        public static DataTable SelectInitialByOutlayCodePNData(string pSELECT, string pWHERE, string pORDER
            , object pcodCodeVer)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectInitialByOutlayCodePNSQL(pSELECT, pWHERE, pORDER);
            DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            DataTable tbT = DBSQLTool.GetDBTable(ref gCmd);
            tbT.TableName = gDbName;
            return tbT;
        }

        private static string SelectCheckOverBgtSQL(string pSELECT, string pWHERE, string pORDER, string pTempTable)
        {
            // Joins each row of the named table to every rule that fits it. A rule column that is
            // NULL or empty, or a zero chkOulYear, is replaced by the row's own value and so
            // matches itself. Code columns match as prefixes through LIKE, and the other columns
            // must be equal. For example, rule chkPlanCode '12' fits PlanCode '1234' because
            // '1234' LIKE '12%'.
            gSql = @"
SELECT TOP 1
    A.*
  FROM
(
    SELECT
        ISNULL(B.codCodeVer, T.CodeVer) AS CodeVer
        , ISNULL(B.chkOulYear, T.OulYear) AS OulYear
        , ISNULL(B.chkPlanCode, T.PlanCode) AS PlanCode
        , ISNULL(B.chkOulCode, T.OulCode) AS OulCode
        , ISNULL(B.chkPlanCodePN, T.PlanCodePN) AS PlanCodePN
        , ISNULL(B.chkOulCodePN, T.OulCodePN) AS OulCodePN
        , ISNULL(B.chkBizCode, T.BizCode) AS BizCode
        , ISNULL(B.chkBgtSourCode, T.BgtSourCode) AS BgtSourCode
        , ISNULL(B.chkAccKind, T.AccKind) AS AccKind
        , ISNULL(B.chkBgtDepCode, T.BgtDepCode) AS BgtDepCode
        , chkSourKind, chkActStage
        --, B.*, T.*
      FROM " + pTempTable + @" T
      Left JOIN chkActBgtCode B ON 1=1
       AND T.CodeVer=ISNULL(B.codCodeVer, T.CodeVer)
       AND ISNULL(T.OulYear, 0)=ISNULL(ISNULL(NULLIF(B.chkOulYear, 0), T.OulYear), 0)
       AND ISNULL(T.PlanCode, '') LIKE ISNULL(ISNULL(NULLIF(B.chkPlanCode, ''), T.PlanCode), '')+'%'
       AND ISNULL(T.OulCode, '') LIKE ISNULL(ISNULL(NULLIF(B.chkOulCode, ''), T.OulCode), '')+'%'
       AND ISNULL(T.PlanCodePN, '') LIKE ISNULL(ISNULL(NULLIF(B.chkPlanCodePN, ''), T.PlanCodePN), '')+'%'
       AND ISNULL(T.OulCodePN, '') LIKE ISNULL(ISNULL(NULLIF(B.chkOulCodePN, ''), T.OulCodePN), '')+'%'
       AND ISNULL(T.BizCode, '')=ISNULL(ISNULL(NULLIF(B.chkBizCode, ''), T.BizCode), '')
       AND ISNULL(T.BgtSourCode, '')=ISNULL(ISNULL(NULLIF(B.chkBgtSourCode, ''), T.BgtSourCode), '')
       AND ISNULL(T.AccKind, '')=ISNULL(ISNULL(NULLIF(B.chkAccKind, ''), T.AccKind), '')
       AND ISNULL(T.BgtDepCode, '')=ISNULL(ISNULL(NULLIF(B.chkBgtDepCode, ''), T.BgtDepCode), '')
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.CodeVer AND P.plnPlanCode=A.PlanCode
  LEFT JOIN codOutlayCode O ON O.codCodeVer=A.CodeVer AND O.oulOutlayCode=A.OulCode
  LEFT JOIN codPlanCodePN PPN ON PPN.codCodeVer=A.CodeVer AND PPN.plnPlanCode=A.PlanCodePN
  LEFT JOIN codOutlayCodePN OPN ON OPN.codCodeVer=A.CodeVer AND OPN.oulOutlayCode=A.OulCodePN
 ORDER BY (ISNULL(P.plnLevel, 0)+ISNULL(O.oulLevel, 0)+ISNULL(PPN.plnLevel, 0)+ISNULL(OPN.oulLevel, 0)) DESC

";
            // TOP 1 with the descending sum of the resolved codes' levels keeps the deepest match.
            // A row that no rule fits still appears, taking its values from the named table and
            // leaving chkSourKind and chkActStage NULL.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        public static DataTable SelectCheckOverBgtData(string pSELECT, string pWHERE, string pORDER
            , object pTempTable, SqlConnection parSqlCn, SqlTransaction parSqlTrans)
        {
            // With a connection, the command comes from it and carries the caller's transaction,
            // so it can read a temp table created earlier in that session.
            if (parSqlCn == null)
            {
                gCmd = new SqlCommand();
            }
            else
            {
                gCmd = parSqlCn.CreateCommand();
            }
            // pTempTable is converted with ToString and pasted into FROM as a table name rather
            // than bound as a parameter, so it must be non-null.
            gCmd.CommandText = SelectCheckOverBgtSQL(pSELECT, pWHERE, pORDER, pTempTable.ToString());
            gCmd.Connection = parSqlCn;
            gCmd.Transaction = parSqlTrans;
            DataTable tbT = DBSQLTool.GetDBTable(ref gCmd);
            tbT.TableName = gDbName;
            return tbT;
        }

        public static Int32 InsertDataV2(DataRow pDr)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = InsertSQL();
            // Uses the same insert text as InsertData; only the helper that copies values from pDr
            // differs.
            DataBaseExt.SetParametersBySrcData(gCmd, pDr, "chkMoney");
            return DBSQLTool.GetDBExecNonQuery(ref gCmd);
        }

    }

}
