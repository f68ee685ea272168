/*
 * Builds and runs parameterized SQL Server queries over three pairs of header and visa tables:
 * actMain/actVisa, actMain1/actVisa1 and actMain2/actVisa2. MainStage unions their rows into one
 * shape, tags them Type '1', '2' or '3', and filters them by year and optional numbers.
 * SelectBaseSQL supplies the text, SelectBaseCmd wraps it in a SqlCommand with five parameters,
 * and SelectBaseData runs it into a DataTable. RptCash reuses the command from SelectBaseCmd and
 * nests its text as a derived table inside a grouping query. It then runs that same command object
 * with the same parameters. Each class keeps its last SQL and command in thread-static fields.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;
using DB.Act.DAT;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// 01：主要內容
    /// </summary>
    public class MainStage
    {
        /// <summary>
        /// [ThreadStatic] gives each thread its own copy, so concurrent callers do not overwrite
        /// each other's SQL. The "" initializer runs only on the thread that first touches the
        /// class, so on other threads the field starts as null. SelectBaseSQL always assigns it
        /// before reading it.
        /// </summary>
        [ThreadStatic]
        private static string gSql = "";
        /// <summary>
        /// Holds the last command built on this thread. SelectBaseCmd replaces it with a new
        /// SqlCommand on each call, and SelectBaseData then reassigns it. The reference returned to
        /// a caller is therefore the object this field points to until the next call on that
        /// thread.
        /// </summary>
        [ThreadStatic]
        private static SqlCommand gCmd = null;
        /// <summary>
        /// Evaluates to "MainStage" and is used only as the name of the returned DataTable.
        /// </summary>
        private static string gDbName = typeof(MainStage).Name;

        private static string SelectBaseSQL(string pSELECT, string pWHERE, string pORDER)
        {
        // The three SELECTs return the same columns in the same order, which UNION requires, and
        // columns a stage lacks are filled with ''. UNION also drops rows that repeat across
        // stages. Stages 2 and 3 take plan, outlay and source codes from their own visa row,
        // falling back to earlier-stage visa rows when NULL; stage 3 tries V, then V_R1, then
        // V_R2. Plan and outlay names fall back to the code when no code-table row matches. A NULL
        // @acmYear lets no row pass, while every other filter is skipped when its parameter is
        // NULL or 0.
        gSql = @"
--#region ↓↓ 請示階段的所有明細資料，依 請示、再簽、決標 做分類 ↓↓ ------------------------------------------------------------------------------------------------
--DECLARE @acmYear AS INT
--DECLARE @acmNoTop AS INT
--DECLARE @acmNo1 AS INT
--DECLARE @acmNo2 AS INT
--DECLARE @acmNo AS INT
--
--SET @acmYear = 102
--SET @acmNoTop = 1483
--SET @acmNo1=0
--SET @acmNo2=0
--SET @acmNo=0


SELECT TOP 100 PERCENT
    A.*
    , ISNULL(P.plnPlanName, A.acvPlanCode) AS plnPlanName
    , ISNULL(O.oulOutlayName, A.acvOutlayCode) AS oulOutlayName
  FROM
(
--#region 1：請示
SELECT
    '1' AS [Type], '請示' AS [TypeName]
    , M.acmYear, M.acmNo AS acmNoTop, 0 AS acmNo1, 0 AS acmNo2
    , acvNo, 0 AS acvNo1, 0 AS acvNo2
    , M.acmNo AS M_acmNo, V.acmNo AS V_acmNo, acmNoPrv

    , acmWordNum, acmWordNumSubNo, acmSourWordNum, acmTopWordNum

    , acmKidNum, acmMonth, acmDay, /*acmBgtKind, acmBgtYear,
    acmBgtMonth, acmBgtAcmNo,*/ acmBgtUnitNo, acmBgtUnitSubNo, /*acmWord,*/
    acmMarkDate,
    acmTeaCode, acmMarkUnitNo, acmMarkUnitSubNo, acmMarkUserNo, acmWorkUnitNo,
    acmWorkUnitSubNo, acmWorkUserNo, acmWorkRankNo, acmWorkLevelNo,
    acmWorkLevelName, acmWorkRankKind, acmWorkLevelKind, acmWorkMapNo,
    acmMoney, acmMemo, acmSubMemo, acmBillCnt, acmRepayKind, acmDtlMoney,
    acmProdLevelKind, acmProdVisaKind, acmProdKind, acmPayName, acmPayReMoney,
    acmPayReMemo, acmCreateDTime, acmCreateUser, acmModifyDTime, acmModifyUser,
    acmPassFlag, acmPassDate, acmPassDTime, acmPassUser, acmFinalKind,
    acmFinalDate, acmSubsidyCode, acmPassMoney, acmPassMemo, acmEmpNo,
    acmAutoBidFlag, acmDate, acmUnitPassFlag, acmUnitPassDate,
    acmUnitPassDTime, acmUnitPassUser, acmUnitPassMoney, acmUnitPassMemo,
    acmBgtKindSet, /*acmAutoApplyFlag, acmProcessType, acmActKind,*/
    acmAutoPrePayFlag, acmBaseItemsKindCode, /*acmBatchMemo,*/ acmCateGrpFlag,
    acmEtcPayment, /*acmFimPK,*/ acmPayHour, /*acmPayMethodCode,*/ acmPrePayDate,
    acmProdDepCode, acmProdMethodCode, acmReadyFlag, acmRequireDate,
    acmRequireDepCode, acmRequireUserName, /*acmReserveFlag, acmReserveWordNum,*/
    acmReturnDate, acmSelfProdFlag, acmUserModifyDTime, acmVisaKindCode,
    /*FK_VisaNo, M.inspect,*/ acmExt
    , '' AS acmProdCaseNum, '' AS acmProdCaseName, '' AS acmProdCaseDate, '' AS acmProdCaseVDate
    , '' AS acmProdCaseSDate, '' AS acmProdCaseEDate, '' AS acmProdCaseKind, '' AS acmProdCaseMoney
    ,
    acvBgtYear, acvBgtMonth
    , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode,
    acvAccKind, acvBizCode
    , acvPrePayFlag, acvMoney, acvMemo,
    V.inspect, acvPassAdjustMoney, acvNextYearFlag, acvPassMoney, acvBgtKind,
    acvPlanCodePN, acvOutlayCodePN, acvPrePayKind, /*acvPrePayMoney, acvGroupPay,*/
    acvDesc, acvBgtDepCode, acvBgtKindSet, acvCostKind, acvPlanCateCode
FROM dbo.actMain M
JOIN dbo.actVisa V ON V.acmYear = M.acmYear AND (CASE
        WHEN ISNULL(@acmNoTop, 0) > 0 THEN ISNULL(V.acmNoPrv, V.acmNo) ELSE V
    .acmNo END) = M.acmNo
--WHERE 1 = 1
--  AND M.acmYear = @acmYear
--  AND (M.acmNo = @acmNoTop OR NULLIF(@acmNoTop, 0) IS NULL)
--  AND (M.acmNo = @acmNo OR NULLIF(@acmNo, 0) IS NULL)
--#endregion


UNION


--#region 2：再簽
SELECT
    '2' AS [Type], '再簽' AS [TypeName]
    , M.acmYear, M.acmNo AS acmNoTop, M.acmNo1, 0 AS acmNo2
    , V.acvNo, acvNo1, 0 AS acvNo2
    , M.acmNo AS M_acmNo, V.acmNo AS V_acmNo, V.acmNoPrv

    , M_R1.acmWordNum, M_R1.acmWordNumSubNo, M_R1.acmSourWordNum, M_R1.acmTopWordNum

    , M.acmKidNum, M.acmMonth, M.acmDay, /*M.acmBgtKind, M.acmBgtYear,
    M.acmBgtMonth, M.acmBgtAcmNo,*/ M.acmBgtUnitNo, M.acmBgtUnitSubNo, /*M.acmWord,*/
    M.acmMarkDate,
    M.acmTeaCode, M.acmMarkUnitNo, M.acmMarkUnitSubNo, M.acmMarkUserNo, M.acmWorkUnitNo,
    M.acmWorkUnitSubNo, M.acmWorkUserNo, M.acmWorkRankNo, M.acmWorkLevelNo,
    M.acmWorkLevelName, M.acmWorkRankKind, M.acmWorkLevelKind, M.acmWorkMapNo,
    M.acmMoney, M.acmMemo, M.acmSubMemo, M.acmBillCnt, M.acmRepayKind, M.acmDtlMoney,
    M.acmProdLevelKind, M.acmProdVisaKind, M.acmProdKind, M.acmPayName, M.acmPayReMoney,
    M.acmPayReMemo, M.acmCreateDTime, M.acmCreateUser, M.acmModifyDTime, M.acmModifyUser,
    M.acmPassFlag, M.acmPassDate, M.acmPassDTime, M.acmPassUser, M.acmFinalKind,
    M.acmFinalDate, M.acmSubsidyCode, M.acmPassMoney, M.acmPassMemo, M.acmEmpNo,
    M.acmAutoBidFlag, M.acmDate, M.acmUnitPassFlag, M.acmUnitPassDate,
    M.acmUnitPassDTime, M.acmUnitPassUser, M.acmUnitPassMoney, M.acmUnitPassMemo,
    M.acmBgtKindSet, /*M.acmAutoApplyFlag, M.acmProcessType, M.acmActKind,*/
    M.acmAutoPrePayFlag, M.acmBaseItemsKindCode, /*M.acmBatchMemo,*/ M.acmCateGrpFlag,
    M.acmEtcPayment, /*M.acmFimPK,*/ M.acmPayHour, /*M.acmPayMethodCode,*/ M.acmPrePayDate,
    M.acmProdDepCode, M.acmProdMethodCode, M.acmReadyFlag, M.acmRequireDate,
    M.acmRequireDepCode, M.acmRequireUserName, /*M.acmReserveFlag, M.acmReserveWordNum,*/
    M.acmReturnDate, M.acmSelfProdFlag, M.acmUserModifyDTime, M.acmVisaKindCode,
    /*M.FK_VisaNo, M.M.inspect,*/ M.acmExt
    , '' AS acmProdCaseNum, '' AS acmProdCaseName, '' AS acmProdCaseDate, '' AS acmProdCaseVDate
    , '' AS acmProdCaseSDate, '' AS acmProdCaseEDate, '' AS acmProdCaseKind, '' AS acmProdCaseMoney
    ,
    V.acvBgtYear, V.acvBgtMonth
    , ISNULL(V.acvPlanCode, V_R1.acvPlanCode) AS acvPlanCode
    , ISNULL(V.acvOutlayYear, V_R1.acvOutlayYear) AS acvOutlayYear
    , ISNULL(V.acvOutlayCode, V_R1.acvOutlayCode) AS acvOutlayCode
    , ISNULL(V.acvBgtSourceCode, V_R1.acvBgtSourceCode) AS acvBgtSourceCode
    , ISNULL(V.acvAccKind, V_R1.acvAccKind) AS acvAccKind
    , ISNULL(V.acvBizCode, V_R1.acvBizCode) AS acvBizCode
    , V.acvPrePayFlag, V.acvMoney, V.acvMemo,
    V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvPassMoney, V.acvBgtKind,
    V.acvPlanCodePN, V.acvOutlayCodePN, V.acvPrePayKind, /*V.acvPrePayMoney, V.acvGroupPay,*/
    V.acvDesc, V.acvBgtDepCode, V.acvBgtKindSet, V.acvCostKind, V.acvPlanCateCode
FROM dbo.actMain1 M
JOIN dbo.actVisa1 V ON V.acmYear = M.acmYear AND ISNULL(V.acmNoPrv, V.acmNo)
     = M.acmNo AND V.acmNo1=M.acmNo1
LEFT JOIN (dbo.actMain M_R1 JOIN dbo.actVisa V_R1 ON V_R1.acmYear = M_R1.acmYear
    AND ISNULL(V_R1.acmNoPrv, V_R1.acmNo) = M_R1.acmNo)
        ON M_R1.acmYear=M.acmYear AND M_R1.acmNo=M.acmNo AND V_R1.acvNo=V.acvNo
--JOIN dbo.actVisa1 V ON V.acmYear = M.acmYear AND (CASE
--        WHEN ISNULL(@acmNoTop, 0) > 0 THEN ISNULL(V.acmNoPrv, V.acmNo) ELSE V
--    .acmNo END) = M.acmNo AND V.acmNo1=M.acmNo1
--WHERE 1 = 1
--  AND M.acmYear = @acmYear
--  AND (M.acmNo = @acmNoTop OR NULLIF(@acmNoTop, 0) IS NULL)
--  AND (M.acmNo = @acmNo OR NULLIF(@acmNo, 0) IS NULL)
--  AND (M.acmNo1 = @acmNo1 OR NULLIF(@acmNo1, 0) IS NULL)
--#endregion


UNION


--#region 3：決標
SELECT
    '3' AS [Type], '決標' AS [TypeName]
    , M.acmYear, M.acmNo AS acmNoTop, M.acmNo1, M.acmNo2
    , V.acvNo, V.acvNo1, V.acvNo2
    , M.acmNo AS M_acmNo, V.acmNo AS V_acmNo, V.acmNoPrv

    , M_R2.acmWordNum, M_R2.acmWordNumSubNo, M_R2.acmSourWordNum, M_R2.acmTopWordNum

    , '' AS acmKidNum, M.acmMonth, M.acmDay, /*M.acmBgtKind, M.acmBgtYear,
    M.acmBgtMonth, M.acmBgtAcmNo,*/ '' AS acmBgtUnitNo, '' AS acmBgtUnitSubNo, /*M.acmWord,*/
    M.acmMarkDate,
    M.acmTeaCode, M.acmMarkUnitNo, M.acmMarkUnitSubNo, M.acmMarkUserNo, '' AS acmWorkUnitNo,
    '' AS acmWorkUnitSubNo, '' AS acmWorkUserNo, '' AS acmWorkRankNo, '' AS acmWorkLevelNo,
    '' AS acmWorkLevelName, '' AS acmWorkRankKind, '' AS acmWorkLevelKind, '' AS acmWorkMapNo,
    M.acmMoney, M.acmMemo, M.acmSubMemo, '' AS acmBillCnt, '' AS acmRepayKind, '' AS acmDtlMoney,
    '' AS acmProdLevelKind, '' AS acmProdVisaKind, '' AS acmProdKind, M.acmPayName, '' AS acmPayReMoney,
    '' AS acmPayReMemo, M.acmCreateDTime, M.acmCreateUser, M.acmModifyDTime, M.acmModifyUser,
    M.acmPassFlag, M.acmPassDate, M.acmPassDTime, M.acmPassUser, '' AS acmFinalKind,
    '' AS acmFinalDate, M.acmSubsidyCode, M.acmPassMoney, M.acmPassMemo, '' AS acmEmpNo,
    M.acmAutoBidFlag, M.acmDate, M.acmUnitPassFlag, M.acmUnitPassDate,
    M.acmUnitPassDTime, M.acmUnitPassUser, M.acmUnitPassMoney, M.acmUnitPassMemo,
    '' AS acmBgtKindSet, /*M.acmAutoApplyFlag, M.acmProcessType, M.acmActKind,*/
    '' AS acmAutoPrePayFlag, '' AS acmBaseItemsKindCode, /*M.acmBatchMemo,*/ '' AS acmCateGrpFlag,
    '' AS acmEtcPayment, /*M.acmFimPK,*/ '' AS acmPayHour, /*M.acmPayMethodCode,*/ '' AS acmPrePayDate,
    '' AS acmProdDepCode, '' AS acmProdMethodCode, M.acmReadyFlag, '' AS acmRequireDate,
    '' AS acmRequireDepCode, '' AS acmRequireUserName, /*M.acmReserveFlag, M.acmReserveWordNum,*/
    '' AS acmReturnDate, '' AS acmSelfProdFlag, '' AS acmUserModifyDTime, '' AS acmVisaKindCode,
    /*M.FK_VisaNo, M.M.inspect,*/ '' AS acmExt
    , M.acmProdCaseNum, M.acmProdCaseName, M.acmProdCaseDate, M.acmProdCaseVDate
    , M.acmProdCaseSDate, M.acmProdCaseEDate, M.acmProdCaseKind, M.acmProdCaseMoney
    ,
    V.acvBgtYear, V.acvBgtMonth
    , ISNULL(ISNULL(V.acvPlanCode, V_R1.acvPlanCode), V_R2.acvPlanCode) AS acvPlanCode
    , ISNULL(ISNULL(V.acvOutlayYear, V_R1.acvOutlayYear), V_R2.acvOutlayYear) AS acvOutlayYear
    , ISNULL(ISNULL(V.acvOutlayCode, V_R1.acvOutlayCode), V_R2.acvOutlayCode) AS acvOutlayCode
    , ISNULL(ISNULL(V.acvBgtSourceCode, V_R1.acvBgtSourceCode), V_R2.acvBgtSourceCode) AS acvBgtSourceCode
    , ISNULL(ISNULL(V.acvAccKind, V_R1.acvAccKind), V_R2.acvAccKind) AS acvAccKind
    , ISNULL(ISNULL(V.acvBizCode, V_R1.acvBizCode), V_R2.acvBizCode) AS acvBizCode
    , V.acvPrePayFlag, V.acvMoney, V.acvMemo,
    V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag, V.acvPassMoney, V.acvBgtKind,
    V.acvPlanCodePN, V.acvOutlayCodePN, V.acvPrePayKind, /*V.acvPrePayMoney, V.acvGroupPay,*/
    V.acvDesc, V.acvBgtDepCode, V.acvBgtKindSet, V.acvCostKind, V.acvPlanCateCode
FROM dbo.actMain2 M
JOIN dbo.actVisa2 V ON V.acmYear = M.acmYear AND ISNULL(V.acmNoPrv, V.acmNo)
     = M.acmNo AND V.acmNo1=M.acmNo1 AND V.acmno2=M.acmNo2
LEFT JOIN (dbo.actMain1 M_R1 JOIN dbo.actVisa1 V_R1 ON V_R1.acmYear = M_R1.acmYear
    AND ISNULL(V_R1.acmNoPrv, V_R1.acmNo) = M_R1.acmNo AND V_R1.acmNo1=M_R1.acmNo1)
    ON M_R1.acmYear=M.acmYear AND M_R1.acmNo=M.acmNo AND V_R1.acvNo=V.acvNo
        AND M_R1.acmNo1=M.acmNo1 AND V_R1.acvNo1=V.acvNo1
LEFT JOIN (dbo.actMain M_R2 JOIN dbo.actVisa V_R2 ON V_R2.acmYear = M_R2.acmYear
    AND ISNULL(V_R2.acmNoPrv, V_R2.acmNo) = M_R2.acmNo)
    ON M_R2.acmYear=M.acmYear AND M_R2.acmNo=M.acmNo AND V_R2.acvNo=V.acvNo
--WHERE 1 = 1
--  AND M.acmYear = @acmYear
--  AND (M.acmNo = @acmNoTop OR NULLIF(@acmNoTop, 0) IS NULL)
--  AND (M.acmNo = @acmNo OR NULLIF(@acmNo, 0) IS NULL)
--  AND (M.acmNo1 = @acmNo1 OR NULLIF(@acmNo1, 0) IS NULL)
--#endregion
) A
  LEFT JOIN codPlanCode P ON P.codCodeVer=A.acmYear AND P.plnPlanCode=A.acvPlanCode
  LEFT JOIN codOutlayCode O ON O.codCodeVer=A.acvOutlayYear AND O.oulOutlayCode=A.acvOutlayCode
 WHERE 1 = 1
   AND A.acmYear = @acmYear
   AND (A.acmNoTop = @acmNoTop OR NULLIF(@acmNoTop, 0) IS NULL)
   AND (A.M_acmNo = @acmNo OR NULLIF(@acmNo, 0) IS NULL)
   AND (A.acmNo1 = @acmNo1 OR NULLIF(@acmNo1, 0) IS NULL)
   AND (A.acmNo2 = @acmNo2 OR NULLIF(@acmNo2, 0) IS NULL)
   --AND Type='3'
 ORDER BY A.acmYear, A.acmNoTop, A.acmNo1, A.acmNo2, A.acvNo, A.acvNo1, A.acvNo2
--#endregion ↑↑ ---------------------------------------------------------------------------------------------------------
";
            // The outer select list is A.* plus plnPlanName and oulOutlayName; those are the
            // columns available to the pSELECT, pWHERE and pORDER fragments.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Builds the command without opening a connection or executing it. SelectBaseData runs it,
        /// and RptCash takes its CommandText to nest inside a larger query. All five parameters are
        /// always added, because the text references each of them even when a filter is not used.
        /// </summary>
        public static SqlCommand SelectBaseCmd(string pSELECT, string pWHERE, string pORDER, 
            object pacmYear, object pacmNoTop, object pacmNo, object pacmNo1, object pacmNo2, string pConnectionString)
        {
            gCmd = new SqlCommand();
            // With a null or empty connection string the command gets no connection here.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = SelectBaseSQL(pSELECT, pWHERE, pORDER);
            // Names are passed without the @ prefix that the SQL uses. A NULL or 0 value for
            // acmNoTop, acmNo, acmNo1 or acmNo2 turns that filter off, and acmNoTop also changes
            // the stage-1 join; acmYear has no such escape.
            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            DataBaseExt.SetParameter(gCmd, "acmNoTop", pacmNoTop);
            DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
            DataBaseExt.SetParameter(gCmd, "acmNo1", pacmNo1);
            DataBaseExt.SetParameter(gCmd, "acmNo2", pacmNo2);
            return gCmd;
        }

        /// <summary>
        /// Builds the command through SelectBaseCmd with the same arguments, runs it, and returns
        /// the rows as a DataTable named after the class.
        /// </summary>
        public static DataTable SelectBaseData(string pSELECT, string pWHERE, string pORDER, 
            object pacmYear, object pacmNoTop, object pacmNo, object pacmNo1, object pacmNo2, string pConnectionString)
        {
            gCmd = SelectBaseCmd(pSELECT, pWHERE, pORDER, 
                pacmYear, pacmNoTop, pacmNo, pacmNo1, pacmNo2, pConnectionString);
            // gCmd is passed by ref, so GetDBTable may replace the command the field holds.
            DataTable ResultTable = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
            ResultTable.TableName = gDbName;
            return ResultTable;
        }
    }

    /// <summary>
    /// 06：零用金
    /// </summary>
    public class RptCash
    {
        /// <summary>
        /// Thread-local like MainStage's fields; here gSql holds the grouping query that wraps the
        /// base text.
        /// </summary>
        [ThreadStatic]
        private static string gSql = "";
        /// <summary>
        /// On each call this points at the command that MainStage.SelectBaseCmd created, which is
        /// also what MainStage's own gCmd holds on this thread.
        /// </summary>
        [ThreadStatic]
        private static SqlCommand gCmd = null;
        /// <summary>
        /// Evaluates to "RptCash", the name given to the returned table.
        /// </summary>
        private static string gDbName = typeof(RptCash).Name;

        public static DataTable SelectCash06Data(string pSELECT, string pWHERE, string pORDER,
            object pacmYear, object pacmNoTop, object pacmNo1, string pConnectionString)
        {
            // SQL Server accepts an ORDER BY inside a derived table only together with TOP, which
            // the base SELECT has as TOP 100 PERCENT; the final row order comes from this query's
            // own ORDER BY.
            gCmd = MainStage.SelectBaseCmd(pSELECT, pWHERE, pORDER,
                pacmYear, pacmNoTop, null, pacmNo1, null, pConnectionString);

            // BarCode joins acmWordNum, '-' and acmNo1, so word number X12 with acmNo1 of 2 gives
            // "X12-2"; a NULL acmWordNum makes it NULL under the default concatenation rule. The
            // outlay pair is built as year:code, so one code in two outlay years counts twice, and
            // a NULL code makes the pair NULL and uncounted. AgentName is whichever basBaseData
            // row comes first, since no ORDER BY fixes it. dptName falls back to acmMarkUnitNo
            // when no department row matches.
            gSql = @"
SELECT
    acmYear, acmNoTop, acmNo1
    , '' AS GroupField
    , SUM(ISNULL(acvMoney, 0)) AS acvMoney
    --, SUM(ISNULL(acvAdjustMoney, 0)) AS acvAdjustMoney
    , (SELECT TOP 1 sysOrgName FROM basBaseData) AS AgentName
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop) AS acmWordNum
    , (SELECT acmWordNum FROM actMain WHERE acmYear=A.acmYear AND acmNo=A.acmNoTop)
        + '-' + CAST(A.acmNo1 AS NVARCHAR) AS BarCode
    , COUNT(DISTINCT A.acvPlanCode) AS [計畫個數]
    , COUNT(DISTINCT CAST(A.acvOutlayYear AS NVARCHAR) + ':' + A.acvOutlayCode) AS [用途別個數]

    , MAX(ISNULL(D.dptName, A.acmMarkUnitNo)) AS dptName

    , MAX(A.acmKidNum) AS acmKidNum, MAX(A.acmMonth) AS acmMonth, MAX(A.acmDay) AS acmDay
    , /*MAX(A.acmBgtKind) AS acmBgtKind, MAX(A.acmBgtYear) AS acmBgtYear
    , MAX(A.acmBgtMonth) AS acmBgtMonth, MAX(A.acmBgtAcmNo) AS acmBgtAcmNo
    ,*/ MAX(A.acmBgtUnitNo) AS acmBgtUnitNo, MAX(A.acmBgtUnitSubNo) AS acmBgtUnitSubNo
    , /*MAX(A.acmWord) AS acmWord,*/ MAX(A.acmMarkDate) AS acmMarkDate
    , MAX(A.acmTeaCode) AS acmTeaCode, MAX(A.acmMarkUnitNo) AS acmMarkUnitNo
    , MAX(A.acmMarkUnitSubNo) AS acmMarkUnitSubNo, MAX(A.acmMarkUserNo) AS acmMarkUserNo
    , MAX(A.acmWorkUnitNo) AS acmWorkUnitNo, MAX(A.acmWorkUnitSubNo) AS acmWorkUnitSubNo
    , MAX(A.acmWorkUserNo) AS acmWorkUserNo, MAX(A.acmWorkRankNo) AS acmWorkRankNo
    , MAX(A.acmWorkLevelNo) AS acmWorkLevelNo, MAX(A.acmWorkLevelName) AS acmWorkLevelName
    , MAX(A.acmWorkRankKind) AS acmWorkRankKind, MAX(A.acmWorkLevelKind) AS acmWorkLevelKind
    , MAX(A.acmWorkMapNo) AS acmWorkMapNo, MAX(A.acmMoney) AS acmMoney
    , MAX(A.acmMemo) AS acmMemo, MAX(A.acmSubMemo) AS acmSubMemo, MAX(A.acmBillCnt) AS acmBillCnt
    , MAX(A.acmRepayKind) AS acmRepayKind, MAX(A.acmDtlMoney) AS acmDtlMoney
    , MAX(A.acmProdLevelKind) AS acmProdLevelKind, MAX(A.acmProdVisaKind) AS acmProdVisaKind
    , MAX(A.acmProdKind) AS acmProdKind, MAX(A.acmPayName) AS acmPayName
    , MAX(A.acmPayReMoney) AS acmPayReMoney, MAX(A.acmPayReMemo) AS acmPayReMemo
    , MAX(A.acmCreateDTime) AS acmCreateDTime, MAX(A.acmCreateUser) AS acmCreateUser
    , MAX(A.acmModifyDTime) AS acmModifyDTime, MAX(A.acmModifyUser) AS acmModifyUser
    , MAX(A.acmPassFlag) AS acmPassFlag, MAX(A.acmPassDate) AS acmPassDate
    , MAX(A.acmPassDTime) AS acmPassDTime, MAX(A.acmPassUser) AS acmPassUser
    , MAX(A.acmFinalKind) AS acmFinalKind, MAX(A.acmFinalDate) AS acmFinalDate
    , MAX(A.acmSubsidyCode) AS acmSubsidyCode, MAX(A.acmPassMoney) AS acmPassMoney
    , MAX(A.acmPassMemo) AS acmPassMemo, MAX(A.acmEmpNo) AS acmEmpNo
    , MAX(A.acmAutoBidFlag) AS acmAutoBidFlag, MAX(A.acmDate) AS acmDate
    , MAX(A.acmUnitPassFlag) AS acmUnitPassFlag, MAX(A.acmUnitPassDate) AS acmUnitPassDate
    , MAX(A.acmUnitPassDTime) AS acmUnitPassDTime, MAX(A.acmUnitPassUser) AS acmUnitPassUser
    , MAX(A.acmUnitPassMoney) AS acmUnitPassMoney, MAX(A.acmUnitPassMemo) AS acmUnitPassMemo
    , MAX(A.acmBgtKindSet) AS acmBgtKindSet, /*MAX(A.acmAutoApplyFlag) AS acmAutoApplyFlag
    , MAX(A.acmProcessType) AS acmProcessType, MAX(A.acmActKind) AS acmActKind
    ,*/ MAX(A.acmAutoPrePayFlag) AS acmAutoPrePayFlag, MAX(A.acmBaseItemsKindCode) AS acmBaseItemsKindCode
    , /*MAX(A.acmBatchMemo) AS acmBatchMemo,*/ MAX(A.acmCateGrpFlag) AS acmCateGrpFlag
    , MAX(A.acmEtcPayment) AS acmEtcPayment, /*MAX(A.acmFimPK) AS acmFimPK
    ,*/ MAX(A.acmPayHour) AS acmPayHour, /*MAX(A.acmPayMethodCode) AS acmPayMethodCode
    ,*/ MAX(A.acmPrePayDate) AS acmPrePayDate, MAX(A.acmProdDepCode) AS acmProdDepCode
    , MAX(A.acmProdMethodCode) AS acmProdMethodCode, MAX(A.acmReadyFlag) AS acmReadyFlag
    , MAX(A.acmRequireDate) AS acmRequireDate, MAX(A.acmRequireDepCode) AS acmRequireDepCode
    , MAX(A.acmRequireUserName) AS acmRequireUserName, /*MAX(A.acmReserveFlag) AS acmReserveFlag
    , MAX(A.acmReserveWordNum) AS acmReserveWordNum,*/ MAX(A.acmReturnDate) AS acmReturnDate
    , MAX(A.acmSelfProdFlag) AS acmSelfProdFlag, MAX(A.acmUserModifyDTime) AS acmUserModifyDTime
    , MAX(A.acmVisaKindCode) AS acmVisaKindCode, /*MAX(A.FK_VisaNo) AS FK_VisaNo
    , MAX(A.A.inspect) AS inspect,*/ MAX(A.acmExt) AS acmExt
  FROM
(
    " + gCmd.CommandText + @"
) A
  LEFT JOIN codDepartName D ON D.dptCode=A.acmMarkUnitNo
 WHERE 1 = 1
   AND A.Type=(CASE WHEN ISNULL(@acmNo1, 0)>0 THEN '2' ELSE '1' END)
 GROUP BY acmYear, acmNoTop, acmNo1
 ORDER BY acmYear, acmNoTop, acmNo1
";
            // Replacing CommandText keeps the parameters already on gCmd. This text needs them
            // because it embeds the base query and uses @acmNo1 itself.
            gCmd.CommandText = gSql;

            // gCmd is passed by ref, as in SelectBaseData, so the field may hold a different
            // command afterwards.
            DataTable ResultTable = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
            ResultTable.TableName = gDbName;
            return ResultTable;
        }
    }
}
